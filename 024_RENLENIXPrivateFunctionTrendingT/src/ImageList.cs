using System.ComponentModel;
using System.Resources;

namespace RENLENIX.PrivateFunction.Trending.Trend
{
	public class ImageList : System.ComponentModel.Component
	{
		internal System.Windows.Forms.ImageList ImageListToolBar;

		//---	Require designer variable.

		private System.ComponentModel.IContainer components;

		public ImageList(System.ComponentModel.IContainer container)
		{
			// or "Build a Component" was chosen from the shortcut menu of the component

			container.Add(this);
			InitializeComponent();
		}

		public ImageList()
		{
			// A simple component not running within a container,
			// for example as the Form Class member variables.
			InitializeComponent();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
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
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ImageList));
			this.ImageListToolBar = new System.Windows.Forms.ImageList(this.components);
			// 
			// ImageListToolBar
			// 
			this.ImageListToolBar.ImageSize = new System.Drawing.Size(16, 16);
			this.ImageListToolBar.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ImageListToolBar.ImageStream")));
			this.ImageListToolBar.TransparentColor = System.Drawing.Color.Transparent;

		}
		#endregion

	}
}
