using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace RENLENIX.PrivateFunction.Core
{
	/// <summary>
	/// Public class that defines a bit list control.
	/// </summary>
	public class ctl_BitList : System.Windows.Forms.CheckedListBox
	{
		#region Member-Variablen
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		#endregion

		#region CheckBoxList 
		private System.Drawing.Rectangle m_RequiredClientRectangle = System.Drawing.Rectangle.Empty;
		/// <summary>
		/// Public constructor. Initializes the new instance.
		/// </summary>
		public ctl_BitList()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Protected method that is called when the instance is disposed.
		/// </summary>
		/// <param name="disposing">Indicates whether the instance has been disposed by the user.</param>
		protected override void Dispose( bool disposing )
		{
			if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Init
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			// Always set selection mode to none, because we do not want the item to be selectable:
			this.SelectionMode = SelectionMode.None;
		}
		#endregion
		#region Private methods
		private void _CreateBitList(byte bitValues, string[] bitLabels, bool createOnlySetBits)
		{
			// Clear bit list first:
			this.Items.Clear();
			m_RequiredClientRectangle = Rectangle.Empty;

			// Start with bit 0 and iterate up to bit 7:
			for (byte bit = 0; (bit < 8) && (bit < bitLabels.Length); bit++)
			{
				string bitString = String.Empty;

				// Get bit label for bit:
				{
					// Add label:
					bitString = bit.ToString() + " " + bitLabels[bit];
				}

				// Get state of bit in bit value:
				bool bitValue = ((bitValues & (1<<bit)) != 0);

				// Add bit to the bit list:
				// Level 0: Add the bit always
				// Level 1: only Add the bit, if it is set (bitValue != 0)
				if(	!createOnlySetBits || (createOnlySetBits && (bitValue != false)))
				{
					int bitItemIndex = this.Items.Add(bitString);

					// Set state of bit accordingly:
					if (bitValue) 
						this.SetItemCheckState(bitItemIndex, CheckState.Checked);

					Rectangle itemBounds = this.GetItemRectangle(bitItemIndex);
					itemBounds.Width = (int)Math.Ceiling(this.GetRequiredItemSize(bitItemIndex).Width);
					itemBounds.Height = this.GetItemHeight(bitItemIndex);

					m_RequiredClientRectangle = Rectangle.Union(m_RequiredClientRectangle, itemBounds);
				}
			}
		}

		private SizeF GetRequiredItemSize(int itemIndex)
		{
			Graphics graphics = this.CreateGraphics();
			
			if (graphics == null) 
				return SizeF.Empty;

			SizeF size = graphics.MeasureString(this.Items[itemIndex].ToString(), this.Font);

			graphics.Dispose();

			return new SizeF(size.Width + 20, size.Height);
		}
		#endregion

		public void CreateBitList(byte bitValue, string[] bitLabels)
		{
			//update state always
			_CreateBitList(bitValue, bitLabels, false);
		}
		public void CreateBitList(byte bitValue, string[] bitLabels, bool createOnlySetBits)
		{
			//update state only if needed
			_CreateBitList(bitValue, bitLabels, createOnlySetBits);
		}

		public Size RequiredClientSize { get { return m_RequiredClientRectangle.Size; } }
		/// <summary>
		/// Optimize the size of the control considering its labels
		/// </summary>
		public void AdjustClientSize()
		{
			if (Parent == null) return;
			if (this.RequiredClientSize.Equals(System.Drawing.Size.Empty)) return;

			this.HorizontalScrollbar = false;
			this.ScrollAlwaysVisible = false;
			
			//Größe einstellen
			this.ClientSize = this.RequiredClientSize;
		}
		#endregion
	}
}
