/*
 * Shows one image file in a picture box and reloads it when the caller passes new arguments. Both
 * the public constructor, through Initialize, and UpdateDataToExternalControl call DisplayImage
 * with an argument list whose first entry is the file name and whose optional second entry names a
 * PictureBoxSizeMode. DisplayImage caches the last resolved path and reloads only when the path or
 * the size mode changes, disposing the image it replaces.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;

namespace RENLENIX.PrivateFunction.Core
{
    /// <summary>
    /// Displays an image file in a picture box.
    /// </summary>
    public class ctl_DisplayImage : ctl_PrivateFunctionCore
    {
        private PictureBox pictureBox;

        /// <summary>
        /// Null until the first successful load, so the first call to DisplayImage always reads the
        /// file.
        /// </summary>
        private string m_LastImageName = null;

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Protected, so it serves the designer and the public constructor, which chains here to
        /// build the picture box before loading.
        /// </summary>
        protected ctl_DisplayImage()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
        }

        public ctl_DisplayImage(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
            : this()
        {
            Initialize(a_args, a_env);
        }

        private bool DisplayImage(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            // arguments are (list may continue):
            // 1)	image file name   (or path relative to DTM installation directory)
            // 2)   optional size mode (member name of PictureBoxSizeMode)

            if (a_parameters.Length < 1) return false;

            // Path.Combine returns a rooted argument unchanged, so an absolute path ignores
            // AppPath.
            string imagePath = Path.Combine(a_env.AppPath, a_parameters[0].Value);

            PictureBoxSizeMode sizeMode = PictureBoxSizeMode.AutoSize;
            if (a_parameters.Length >= 2)
            {
                try
                {
                    string strSizeMode = a_parameters[1].Value;
                    // The match ignores case, so "zoom" selects Zoom; a name that does not parse
                    // is swallowed and AutoSize stays.
                    sizeMode = (PictureBoxSizeMode)Enum.Parse(typeof(PictureBoxSizeMode), strSizeMode, true);
                }
                catch (Exception) { }
            }

            // Calls with the same path and mode return true without touching the file.
            if (imagePath != m_LastImageName || sizeMode != pictureBox.SizeMode)
            {
                Image newImage;
                try
                {
                    // The new image is loaded before the old one is released, so a missing or
                    // unreadable file returns false and leaves the current picture showing.
                    newImage = Image.FromFile(imagePath);
                }
                catch (Exception)
                {
                    return false;
                }

                // Disposing the old image frees the file that Image.FromFile holds open for as
                // long as the image lives.
                if (pictureBox.Image != null)
                {
                    pictureBox.Image.Dispose();
                    pictureBox.Image = null;
                }

                pictureBox.SizeMode = sizeMode;
                pictureBox.Image = newImage;
                m_LastImageName = imagePath;

                // In AutoSize the picture box takes the image size and the control is resized to
                // match it; every other mode docks the box to fill the control.
                if (sizeMode == PictureBoxSizeMode.AutoSize)
                {
                    pictureBox.Dock = DockStyle.None;
                    this.Size = pictureBox.Size;
                }
                else
                {
                    pictureBox.Dock = DockStyle.Fill;
                }
            }

            return true;
        }

        protected override bool Initialize(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            base.Initialize(a_args, a_env);

            // The result reports whether an image is shown; fewer than one argument or a failed
            // load gives false.
            return DisplayImage(a_args, a_env);
        }

        public override void UpdateDataFromExternalControl(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
        }

        public override void UpdateDataToExternalControl(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            // The boolean result is discarded here, so a failed reload keeps the previous image
            // without any notice.
            DisplayImage(a_parameters, a_env);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.pictureBox = new System.Windows.Forms.PictureBox();
            this.SuspendLayout();
            // 
            // pictureBox
            // 
            this.pictureBox.Location = new System.Drawing.Point(0, 0);
            this.pictureBox.Name = "pictureBox";
            this.pictureBox.Size = new System.Drawing.Size(104, 56);
            this.pictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.pictureBox.TabIndex = 0;
            this.pictureBox.TabStop = false;
            // 
            // ctl_DisplayImage
            // 
            this.Controls.Add(this.pictureBox);
            this.Name = "ctl_DisplayImage";
            this.Size = new System.Drawing.Size(136, 96);
            this.ResumeLayout(false);

        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
    }
}
