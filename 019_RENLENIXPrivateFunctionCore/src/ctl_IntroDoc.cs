/*
 * Shows a rich text document read only, filling the whole control. Initialize, SetLanguage and
 * UpdateDataToExternalControl all go through DisplayDocument, which builds the path from the first
 * argument and the environment's AppPath. It reloads the box only when that path or the language
 * differs from the last successful load.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;

namespace RENLENIX.PrivateFunction.Core
{
    /// <summary>
    /// Displays an introduction document (.rtf) read only.
    /// </summary>
    public class ctl_IntroDoc : ctl_PrivateFunctionCore
    {
        private RichTextBoxExtended rtbDocument;

        /// <summary>
        /// Both start as null; Path.Combine never returns null, so the first display always loads.
        /// </summary>
        private string m_LastDocumentName = null;
        private string m_LastLanguage = null;

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        protected ctl_IntroDoc()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
        }

        public ctl_IntroDoc(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
            : this()
        {
            Initialize(a_args, a_env);
        }

        /// <summary>
        /// Returns false without loading when there are no arguments or no environment, and true
        /// otherwise, even when nothing had to be reloaded; exceptions from LoadFile reach the
        /// callers, which catch them.
        /// </summary>
        private bool DisplayDocument(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, string a_strLanguage)
        {
            // arguments are (list may continue):
            // 1)	document file name (or path relative to DTM installation directory);
            //      when the file does not exist, it is taken from the language assembly of its directory

            if ((a_parameters == null) || (a_parameters.Length < 1) || (m_Env == null)) return false;

            // With AppPath "C:\App" and value "Docs\intro.rtf" this gives "C:\App\Docs\intro.rtf";
            // an absolute value replaces AppPath entirely, as Path.Combine then keeps only the
            // second path.
            string documentPath = Path.Combine(m_Env.AppPath, a_parameters[0].Value);

            if (documentPath != m_LastDocumentName || a_strLanguage != m_LastLanguage)
            {
                rtbDocument.LoadFile(documentPath, a_strLanguage);
                // The cache is updated only after LoadFile returns, so a load that threw is tried
                // again on the next call.
                m_LastDocumentName = documentPath;
                m_LastLanguage = a_strLanguage;
            }

            return true;
        }

        protected override bool Initialize(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            // Runs first, as DisplayDocument reads the inherited m_Env.
            base.Initialize(a_args, a_env);

            try
            {
                // A null a_env throws here and ends in the catch, which returns false.
                return DisplayDocument(a_args, a_env.Language);
            }
            catch (Exception ex)
            {
                OutputException(ex);
                return false;
            }
        }

        public override void SetLanguage(string a_strLanguage)
        {
            // Before initialization there is no document to redisplay.
            if (!m_bInitialized) return;
            try
            {
                DisplayDocument(m_Args, a_strLanguage);
            }
            catch (Exception ex)
            {
                OutputException(ex);
            }
        }

        /// <summary>
        /// Nothing flows back, as the document is display only and changes no argument.
        /// </summary>
        public override void UpdateDataFromExternalControl(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
        }

        public override void UpdateDataToExternalControl(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            try
            {
                // Stored so that a later SetLanguage redisplays this new document.
                m_Args = a_parameters;
                DisplayDocument(a_parameters, a_env.Language);
            }
            catch (Exception ex)
            {
                OutputException(ex);
            }
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.rtbDocument = new RichTextBoxExtended();
            this.SuspendLayout();
            // 
            // rtbDocument
            // 
            this.rtbDocument.BackColor = System.Drawing.SystemColors.Window;
            this.rtbDocument.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.rtbDocument.Dock = System.Windows.Forms.DockStyle.Fill;
            this.rtbDocument.Location = new System.Drawing.Point(0, 0);
            this.rtbDocument.Name = "rtbDocument";
            this.rtbDocument.ReadOnly = true;
            this.rtbDocument.Size = new System.Drawing.Size(400, 300);
            this.rtbDocument.TabIndex = 0;
            this.rtbDocument.Text = "";
            // 
            // ctl_IntroDoc
            // 
            this.Controls.Add(this.rtbDocument);
            this.Name = "ctl_IntroDoc";
            this.Size = new System.Drawing.Size(400, 300);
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
