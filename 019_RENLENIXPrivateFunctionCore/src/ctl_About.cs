/*
 * Shows product and license details taken from the application environment, with captions that can
 * be translated. The public constructor builds the layout, then Initialize fills the value labels
 * from a string array of at least eleven entries and stores the license right, the registration
 * flag and the trial day count in fields. UpdateLanguage later reads those fields and the language
 * table to set every caption, the registered or unregistered text and the composed license line.
 * Clicking the web value opens it as an http address unless the environment reports private
 * dialogs as disabled.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

namespace RENLENIX.PrivateFunction.Core
{
    /// <summary>
    /// About page showing product and license information.
    /// </summary>
    public class ctl_About : ctl_PrivateFunctionCore
    {
        /// <summary>
        /// Keys looked up in the language table by UpdateLanguage and the web click handler;
        /// about_license labels the registration row, not the license-right row.
        /// </summary>
        protected const string about_product = "About.Product";
        protected const string about_version = "About.Version";
        protected const string about_license = "About.License";
        protected const string about_license_right = "About.LicenseRight";
        protected const string about_licensee = "About.Licensee";
        protected const string about_copyright = "About.Copyright";
        protected const string about_company = "About.Company";
        protected const string about_city = "About.City";
        protected const string about_country = "About.Country";
        protected const string about_web = "About.Web";
        protected const string about_registered = "About.Registered";
        protected const string about_unregistered = "About.Unregistered";
        protected const string about_days = "About.Days";   //Trial Days
        protected const string about_msgPrivateDialogNotYetEnable = "About.MsgPrivateDialogNotYetEnable";

        /// <summary>
        /// Caption labels sit at x=0 and value labels at x=112 inside pnlLicTexts; value labels
        /// turn UseMnemonic off, so an ampersand in license data shows literally.
        /// </summary>
        private Label lblWebValue;

        private Label lblWeb;

        private Label lblCountryValue;

        private Label lblCountry;

        private Label lblCityValue;

        private Label lblCity;
        private Label lblVersionValue;

        private Label lblLicenseeValue;

        private Label lblCompanyValue;

        private Label lblCompany;

        private Label lblCopyright;

        private Label lblLicensee;

        private Label lblLicense;

        private Label lblVersion;

        private Label lblProduct;
        private Label lblProductValue;

        private Label lblCopyrightValue;

        private PictureBox pictImage;
        private Panel pnlLicTexts;

        private Label lblLicenseValue;
        private Label lblRegistered;
        private Label lblRegisteredValue;

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;
        /// <summary>
        /// components is disposed only on an explicit dispose, not during finalization, before the
        /// base control releases its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(ctl_About));
            pictImage = new PictureBox();
            pnlLicTexts = new Panel();
            lblRegisteredValue = new Label();
            lblRegistered = new Label();
            lblWebValue = new Label();
            lblWeb = new Label();
            lblCountryValue = new Label();
            lblCountry = new Label();
            lblCityValue = new Label();
            lblCity = new Label();
            lblVersionValue = new Label();
            lblLicenseeValue = new Label();
            lblCompanyValue = new Label();
            lblCompany = new Label();
            lblCopyright = new Label();
            lblLicensee = new Label();
            lblLicense = new Label();
            lblVersion = new Label();
            lblProduct = new Label();
            lblProductValue = new Label();
            lblCopyrightValue = new Label();
            lblLicenseValue = new Label();
            pnlLicTexts.SuspendLayout();
            SuspendLayout();
            // 
            // pictImage
            // 
            pictImage.Dock = DockStyle.Left;
            pictImage.Image = (Image)resources.GetObject("pictImage.Image");
            pictImage.Location = new Point(0, 0);
            pictImage.Name = "pictImage";
            pictImage.Size = new Size(120, 280);
            pictImage.SizeMode = PictureBoxSizeMode.StretchImage;
            pictImage.TabIndex = 58;
            pictImage.TabStop = false;
            // 
            // pnlLicTexts
            // 
            pnlLicTexts.Controls.Add(lblRegisteredValue);
            pnlLicTexts.Controls.Add(lblRegistered);
            pnlLicTexts.Controls.Add(lblWebValue);
            pnlLicTexts.Controls.Add(lblWeb);
            pnlLicTexts.Controls.Add(lblCountryValue);
            pnlLicTexts.Controls.Add(lblCountry);
            pnlLicTexts.Controls.Add(lblCityValue);
            pnlLicTexts.Controls.Add(lblCity);
            pnlLicTexts.Controls.Add(lblVersionValue);
            pnlLicTexts.Controls.Add(lblLicenseeValue);
            pnlLicTexts.Controls.Add(lblCompanyValue);
            pnlLicTexts.Controls.Add(lblCompany);
            pnlLicTexts.Controls.Add(lblCopyright);
            pnlLicTexts.Controls.Add(lblLicensee);
            pnlLicTexts.Controls.Add(lblLicense);
            pnlLicTexts.Controls.Add(lblVersion);
            pnlLicTexts.Controls.Add(lblProduct);
            pnlLicTexts.Controls.Add(lblProductValue);
            pnlLicTexts.Controls.Add(lblCopyrightValue);
            pnlLicTexts.Controls.Add(lblLicenseValue);
            pnlLicTexts.Dock = DockStyle.Fill;
            pnlLicTexts.Location = new Point(120, 0);
            pnlLicTexts.Name = "pnlLicTexts";
            pnlLicTexts.Size = new Size(380, 280);
            pnlLicTexts.TabIndex = 59;
            // 
            // lblRegisteredValue
            // 
            lblRegisteredValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblRegisteredValue.Location = new Point(112, 200);
            lblRegisteredValue.Name = "lblRegisteredValue";
            lblRegisteredValue.Size = new Size(264, 16);
            lblRegisteredValue.TabIndex = 50;
            lblRegisteredValue.Text = "- - -";
            lblRegisteredValue.UseMnemonic = false;
            // 
            // lblRegistered
            // 
            lblRegistered.Location = new Point(0, 200);
            lblRegistered.Name = "lblRegistered";
            lblRegistered.Size = new Size(104, 16);
            lblRegistered.TabIndex = 49;
            lblRegistered.Text = "License:";
            // 
            // lblWebValue
            // 
            lblWebValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblWebValue.Cursor = Cursors.Hand;
            lblWebValue.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Underline, GraphicsUnit.Point, ((byte)(0)));
            lblWebValue.ForeColor = Color.Blue;
            lblWebValue.Location = new Point(112, 168);
            lblWebValue.Name = "lblWebValue";
            lblWebValue.Size = new Size(264, 16);
            lblWebValue.TabIndex = 48;
            lblWebValue.Text = "- - -";
            lblWebValue.UseMnemonic = false;
            lblWebValue.Click += lblWebValue_Click;
            // 
            // lblWeb
            // 
            lblWeb.Location = new Point(0, 168);
            lblWeb.Name = "lblWeb";
            lblWeb.Size = new Size(104, 16);
            lblWeb.TabIndex = 47;
            lblWeb.Text = "Web:";
            // 
            // lblCountryValue
            // 
            lblCountryValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblCountryValue.Location = new Point(112, 144);
            lblCountryValue.Name = "lblCountryValue";
            lblCountryValue.Size = new Size(264, 16);
            lblCountryValue.TabIndex = 46;
            lblCountryValue.Text = "- - -";
            lblCountryValue.UseMnemonic = false;
            // 
            // lblCountry
            // 
            lblCountry.Location = new Point(0, 144);
            lblCountry.Name = "lblCountry";
            lblCountry.Size = new Size(104, 16);
            lblCountry.TabIndex = 45;
            lblCountry.Text = "Country:";
            // 
            // lblCityValue
            // 
            lblCityValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblCityValue.Location = new Point(112, 120);
            lblCityValue.Name = "lblCityValue";
            lblCityValue.Size = new Size(264, 16);
            lblCityValue.TabIndex = 44;
            lblCityValue.Text = "- - -";
            lblCityValue.UseMnemonic = false;
            // 
            // lblCity
            // 
            lblCity.Location = new Point(0, 120);
            lblCity.Name = "lblCity";
            lblCity.Size = new Size(104, 16);
            lblCity.TabIndex = 43;
            lblCity.Text = "City:";
            // 
            // lblVersionValue
            // 
            lblVersionValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblVersionValue.Location = new Point(112, 48);
            lblVersionValue.Name = "lblVersionValue";
            lblVersionValue.Size = new Size(264, 16);
            lblVersionValue.TabIndex = 41;
            lblVersionValue.Text = "- - -";
            lblVersionValue.UseMnemonic = false;
            // 
            // lblLicenseeValue
            // 
            lblLicenseeValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblLicenseeValue.Location = new Point(112, 248);
            lblLicenseeValue.Name = "lblLicenseeValue";
            lblLicenseeValue.Size = new Size(264, 16);
            lblLicenseeValue.TabIndex = 39;
            lblLicenseeValue.Text = "- - -";
            lblLicenseeValue.UseMnemonic = false;
            // 
            // lblCompanyValue
            // 
            lblCompanyValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblCompanyValue.Location = new Point(112, 96);
            lblCompanyValue.Name = "lblCompanyValue";
            lblCompanyValue.Size = new Size(264, 16);
            lblCompanyValue.TabIndex = 37;
            lblCompanyValue.Text = "- - -";
            lblCompanyValue.UseMnemonic = false;
            // 
            // lblCompany
            // 
            lblCompany.Location = new Point(0, 96);
            lblCompany.Name = "lblCompany";
            lblCompany.Size = new Size(104, 16);
            lblCompany.TabIndex = 36;
            lblCompany.Text = "Company:";
            // 
            // lblCopyright
            // 
            lblCopyright.Location = new Point(0, 72);
            lblCopyright.Name = "lblCopyright";
            lblCopyright.Size = new Size(104, 16);
            lblCopyright.TabIndex = 35;
            lblCopyright.Text = "Copyright:";
            // 
            // lblLicensee
            // 
            lblLicensee.Location = new Point(0, 248);
            lblLicensee.Name = "lblLicensee";
            lblLicensee.Size = new Size(104, 16);
            lblLicensee.TabIndex = 34;
            lblLicensee.Text = "Licensed for:";
            // 
            // lblLicense
            // 
            lblLicense.Location = new Point(0, 224);
            lblLicense.Name = "lblLicense";
            lblLicense.Size = new Size(104, 16);
            lblLicense.TabIndex = 33;
            lblLicense.Text = "License right:";
            // 
            // lblVersion
            // 
            lblVersion.Location = new Point(0, 48);
            lblVersion.Name = "lblVersion";
            lblVersion.Size = new Size(104, 16);
            lblVersion.TabIndex = 32;
            lblVersion.Text = "Version:";
            // 
            // lblProduct
            // 
            lblProduct.Location = new Point(0, 24);
            lblProduct.Name = "lblProduct";
            lblProduct.Size = new Size(104, 16);
            lblProduct.TabIndex = 31;
            lblProduct.Text = "Product:";
            // 
            // lblProductValue
            // 
            lblProductValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblProductValue.Location = new Point(112, 24);
            lblProductValue.Name = "lblProductValue";
            lblProductValue.Size = new Size(264, 16);
            lblProductValue.TabIndex = 42;
            lblProductValue.Text = "- - -";
            lblProductValue.UseMnemonic = false;
            // 
            // lblCopyrightValue
            // 
            lblCopyrightValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblCopyrightValue.Location = new Point(112, 72);
            lblCopyrightValue.Name = "lblCopyrightValue";
            lblCopyrightValue.Size = new Size(264, 16);
            lblCopyrightValue.TabIndex = 38;
            lblCopyrightValue.Text = "- - -";
            lblCopyrightValue.UseMnemonic = false;
            // 
            // lblLicenseValue
            // 
            lblLicenseValue.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
            | AnchorStyles.Right)));
            lblLicenseValue.Location = new Point(112, 224);
            lblLicenseValue.Name = "lblLicenseValue";
            lblLicenseValue.Size = new Size(264, 16);
            lblLicenseValue.TabIndex = 40;
            lblLicenseValue.Text = "- - -";
            lblLicenseValue.UseMnemonic = false;
            // 
            // ctl_About
            // 
            AutoScroll = true;
            AutoScrollMinSize = new Size(400, 280);
            Controls.Add(pnlLicTexts);
            Controls.Add(pictImage);
            Name = "ctl_About";
            Size = new Size(500, 280);
            pnlLicTexts.ResumeLayout(false);
            ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// Filled by Initialize and read by UpdateLanguage, which rebuilds the license and
        /// registration texts from them.
        /// </summary>
        private string m_LicenseRight = string.Empty;
        private bool m_Registered = false;
        private string m_TrialDays = string.Empty;

        /// <summary>
        /// Used only for the designer; it lays out the labels without reading any license data.
        /// </summary>
        private ctl_About()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
        }

        /// <summary>
        /// InitializeComponent must run first because Initialize writes into the labels it creates.
        /// </summary>
        public ctl_About(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
            Initialize(a_args, a_env);
        }

        protected override bool Initialize(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
            try
            {
                base.Initialize(a_args, a_env);

                string[] licenseInformation = (string[])a_env.GetObjectFromToken("PrivateFunction.Core.LicenseInformation");

                lblProductValue.Text = licenseInformation[0];
                lblVersionValue.Text = licenseInformation[1];
                // Kept apart from the label because UpdateLanguage resets the label from this
                // field before appending trial days.
                m_LicenseRight = licenseInformation[2];
                lblLicenseValue.Text = licenseInformation[2];
                lblLicenseeValue.Text = licenseInformation[3];
                lblCopyrightValue.Text = licenseInformation[4];
                lblCompanyValue.Text = licenseInformation[5];
                lblCityValue.Text = licenseInformation[6];
                lblCountryValue.Text = licenseInformation[7];
                lblWebValue.Text = licenseInformation[8];

                // Case-sensitive ordinal match against "True", so "True" sets the flag while
                // "true" or "1" leaves it false.
                m_Registered = (String.Compare(licenseInformation[9], bool.TrueString, false) == 0);
                m_TrialDays = licenseInformation[10];

                return true;
            }
            catch (Exception e)
            {
                // A wrong token type, a null array or fewer than eleven entries all end here; the
                // error and its stack trace are shown and false is returned.
                string errmsg = "Exception: " + e.Message + Environment.NewLine + Environment.NewLine + e.StackTrace;

                a_env.ShowMessage(errmsg, a_env.AppropriateGuiLabel, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                return false;
            }
        }

        protected override string GetDatabaseName()
        {
            return DatabaseNameFomClassname(this);
        }

        protected override void UpdateLanguage(bool showInfoMsgBox)
        {
            // With no language table, the captions keep the English texts set in
            // InitializeComponent.
            if (m_LanguageTable == null) return;

            lblProduct.Text = m_LanguageTable.GetRefName(about_product);
            lblVersion.Text = m_LanguageTable.GetRefName(about_version);
            lblRegistered.Text = m_LanguageTable.GetRefName(about_license);
            lblLicense.Text = m_LanguageTable.GetRefName(about_license_right);
            lblLicensee.Text = m_LanguageTable.GetRefName(about_licensee);
            lblCopyright.Text = m_LanguageTable.GetRefName(about_copyright);
            lblCompany.Text = m_LanguageTable.GetRefName(about_company);
            lblCity.Text = m_LanguageTable.GetRefName(about_city);
            lblCountry.Text = m_LanguageTable.GetRefName(about_country);
            lblWeb.Text = m_LanguageTable.GetRefName(about_web);
            string regkey = m_Registered ? about_registered : about_unregistered;
            lblRegisteredValue.Text = m_LanguageTable.GetRefName(regkey);

            // Resetting from the stored value first keeps repeated calls from appending the trial
            // suffix more than once.
            lblLicenseValue.Text = m_LicenseRight;
            // With license right "Standard", trial days "14" and a day text of "days", an
            // unregistered install shows "Standard, 14 days"; a registered one shows "Standard".
            if (!m_Registered && m_TrialDays != String.Empty)
            {
                string appendDayText = m_LanguageTable.GetRefName(about_days);
                lblLicenseValue.Text += ", " + m_TrialDays + " " + appendDayText;
            }
        }

        /// <summary>
        /// Both exchange hooks are empty, so the page ignores later external updates.
        /// </summary>
        public override void UpdateDataFromExternalControl(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
        }

        public override void UpdateDataToExternalControl(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_parameters, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_env)
        {
        }

        private void ctl_About_Load(object sender, EventArgs e)
        {
            this.AutoScroll = true;
        }

        private void lblWebValue_Click(object sender, EventArgs e)
        {
            // When no environment is set, the check is skipped and the link opens anyway.
            if ((m_Env != null) && !m_Env.PrivateDialogEnabled)
            {
                m_Env.ShowMessage(m_LanguageTable.GetRefName(about_msgPrivateDialogNotYetEnable),
                    m_Env.AppropriateGuiLabel, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
                return;
            }

            try
            {
                string url = lblWebValue.Text;
                if (!url.StartsWith(Uri.UriSchemeHttp + Uri.SchemeDelimiter))
                {
                    UriBuilder uri = new UriBuilder(Uri.UriSchemeHttp, url);
                    url = uri.Uri.AbsoluteUri;
                }

                Process.Start(url);
            }
            catch (Exception ex)
            {
                // Any failure while building or opening the address is reported as a warning
                // instead of propagating out of the click handler.
                string msg = "Exception: " + ex.Message;
                m_Env.ShowMessage(msg, m_Env.AppropriateGuiLabel, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
            }
        }
    }

}
