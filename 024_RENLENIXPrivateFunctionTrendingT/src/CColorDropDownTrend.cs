using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using RENLENIX.PrivateFunction.Trending.Core;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
	/// <summary>
	/// Summary description for CColorDropDownTrend.
	/// </summary>
	public class CColorDropDownTrend : CColorDropDown
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		//
		public CColorDropDownTrend(C1FlexGrid grid, int row, int col) : base(grid, row, col)
		{
		}
		//
		public CColorDropDownTrend() : base()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			
			this.Size = new System.Drawing.Size(300, 300);
			this.Text = "ColorDropDownTrend";

		}
		#endregion

		protected override void SaveSelectionToFlexGrid(CellRange rgSource)
		{
			CellRange rg = m_ParentFlex.GetCellRange(m_Row, m_Col);
			rg.Style = m_ParentFlex.Styles[rgSource.Style.Name];
		}

	}
}
