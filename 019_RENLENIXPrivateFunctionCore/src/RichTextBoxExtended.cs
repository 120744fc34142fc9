using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;

namespace RENLENIX.PrivateFunction.Core
{
	/// <summary>
	/// Extended RichtextBox with capabilities to controll selectability of text
	/// and to load a .RTF from within a .Dll, which is especially helpfull for localization.
	/// </summary>
	public class RichTextBoxExtended : System.Windows.Forms.RichTextBox
	{
		const int WM_USER = 0x0400;
		const int EM_HIDESELECTION = WM_USER + 63;

	[DllImport("user32", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
	private static extern IntPtr SendMessage(IntPtr hWnd, int msg, int wParam, IntPtr lParam);


		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}
		private System.ComponentModel.Container components = null;

		private bool m_Selectable = true;

		public RichTextBoxExtended()
		{
			InitializeComponent();
		}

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

		protected override void OnSelectionChanged(System.EventArgs e)
		{
			if (!m_Selectable)
			{
      			this.SelectionLength = 0;
				this.SetHideSelection(true);
			}
			base.OnSelectionChanged (e);
		}

		private void SetHideSelection(bool hide) 
		{
			if (hide) 
			{
				SendMessage(Handle, EM_HIDESELECTION, 1, IntPtr.Zero);
			} 
			else 
			{
				SendMessage(Handle, EM_HIDESELECTION, 0, IntPtr.Zero);
			}
		}
		/// <summary>
		/// Determines wether the text inside RichtextBoxEx control can be selected or not.
		/// </summary>
		[DefaultValue(true)]
		public bool Selectable
		{
			get
			{
				return this.m_Selectable;
			}
			set
			{
				this.m_Selectable = value;
				OnSelectionChanged(new EventArgs());
			}
		}

		/// <summary>
		/// Loads a .rtf from the file system or, if it does not exist there,
		/// from the language assembly belonging to its directory.
		/// </summary>
		public void LoadFile(string aFilePath, string astrLanguageId)
		{
			if(File.Exists(aFilePath)) // loads .rtf from file system
			{
				FileStream rtfFile = File.Open(aFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
				base.LoadFile(rtfFile, RichTextBoxStreamType.RichText);
			}
			else
			{
				// The simple LoadFile(..) method in the richtextbox class will check on the existance of a file
				// you pass to it. If the file exists it loads that file, if not an exception will occur.
				// We need to load the file from an assembly so here we catch 
				// the physical path using Path.GetDirectoryName(..) and the filename using Path.GetFileName(..).
				string path = Path.GetDirectoryName(aFilePath);
				string rtfName = Path.GetFileName(aFilePath);
				string langassemblyName = path + "_" + astrLanguageId +".dll";
				try
				{
					Assembly satellite = Assembly.LoadFile(langassemblyName);
					// If loading succeeds we can pass the file as a datastream, which can now be catched
					// with the GetManifestResourceStream method.
					Stream rtfStream = satellite.GetManifestResourceStream(rtfName);
					// Now that we have a stream the richtextbox knows what to do with it.
					base.LoadFile(rtfStream, RichTextBoxStreamType.RichText);
				}
				catch (Exception e)
				{
					throw new Exception("Trying to extract the specified file from a related assembly failed! " + e.Message,e);
				}
			}
		}
	}
}
