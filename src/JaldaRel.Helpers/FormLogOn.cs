/*
 * A modal password dialog. The constructor applies the localized texts, and Load then picks the
 * title by licence edition, fills the description with FileName as a source or destination
 * archive, and focuses the password box. OK, whether clicked or triggered by Return, copies the
 * typed text into Password and the checkbox state into a private flag. Cancel and Escape close the
 * form without copying anything.
 */
using System;
using System.Windows.Forms;
using JaldaRel.Texts;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Password prompt for a source or destination archive. Set FileName and isSourcePst before
    /// showing it, and read Password after OK.
    /// </summary>
    public class FormLogOn : Form
    {
        public string FileName { get; set; }
        public string PstName { get; set; }
        public string Password { get; set; }
        /// <summary>
        /// This is private, so outside code can read the checkbox only through the public
        /// CheckBoxSave field.
        /// </summary>
        private bool SavePassword { get; set; }
        /// <summary>
        /// Load reads this, so it must be set before the form is shown; false selects the
        /// destination text.
        /// </summary>
        public bool isSourcePst { get; set; }

        public FormLogOn()
        {
            InitializeComponent();
            // Load replaces the title and description set here with versions chosen by licence and
            // by isSourcePst.
            this.Text = FormLogonTexts.Title;
            ButtonCancel.Text = FormLogonTexts.ButtonCancelText;
            ButtonOK.Text = FormLogonTexts.ButtonOKText;
            CheckBoxSave.Text = FormLogonTexts.CheckBoxSaveText;
            LabelDescription.Text = FormLogonTexts.LabelDescriptionText;
            LabelPassword.Text = FormLogonTexts.LabelPasswordText;
        }

        /// <summary>
        /// KeyPreview lets the form see Return and Escape while the text box has focus. Return runs
        /// the OK handler first, because setting DialogResult alone would not copy the typed
        /// password.
        /// </summary>
        private void FormLogon_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.KeyCode)
            {
                case Keys.Return:
                    ButtonOK_Click(sender, e);
                    // Setting DialogResult on a modal form closes it.
                    DialogResult = DialogResult.OK;
                    break;
                case Keys.Escape:
                    DialogResult = DialogResult.Cancel;
                    break;
            }
        }

        /// <summary>
        /// Values are copied only on OK, so a cancel leaves Password as it was.
        /// </summary>
        private void ButtonOK_Click(object sender, EventArgs e)
        {
            Password = TextBoxPass.Text;
            SavePassword = CheckBoxSave.Checked;
        }

        private void FormLogon_Load(object sender, EventArgs e)
        {
            // Only the Enterprise edition gets its own title; every other status uses the general
            // one.
            if (ProductLicensing.ActivationStatus() == Activationstatus.EnterpriseVersion)
            {
                this.Text = FormLogonTexts.FormTitleEnterprise;
            }
            else
            {
                this.Text = FormLogonTexts.Title;
            }

            if (isSourcePst)
            {
                // If FileName is null, string.Format inserts an empty string in its place.
                LabelDescription.Text = string.Format(FormLogonTexts.LabelDescriptionSource, FileName);
            }
            else
            {
                LabelDescription.Text = string.Format(FormLogonTexts.LabelDescriptionDestination, FileName);
            }
            TextBoxPass.Focus();
        }

        /// <summary>
        /// AutoSize lets a long file name widen the form, so it is centred again after each resize.
        /// </summary>
        private void FormLogon_SizeChanged(object sender, EventArgs e)
        {
            CenterToScreen();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// This field is public, unlike the buttons and labels, so callers can read or change it
        /// directly.
        /// </summary>
        public System.Windows.Forms.CheckBox CheckBoxSave;

        public System.Windows.Forms.TextBox TextBoxPass;

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Turns on KeyPreview for the Return and Escape handler and gives OK and Cancel their
        /// DialogResult, so a click closes the dialog. It also sets AutoSize with GrowAndShrink, so
        /// size changes raise SizeChanged and the form re-centres.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(JaldaRel.Helpers.FormLogOn));
            this.ButtonCancel = new System.Windows.Forms.Button();
            this.ButtonOK = new System.Windows.Forms.Button();
            this.TextBoxPass = new System.Windows.Forms.TextBox();

            this.CheckBoxSave = new System.Windows.Forms.CheckBox();
            this.LabelPassword = new System.Windows.Forms.Label();
            this.LabelDescription = new System.Windows.Forms.Label();
            this.SuspendLayout();
            this.ButtonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.ButtonCancel.Location = new System.Drawing.Point(179, 90);
            this.ButtonCancel.Name = "ButtonCancel";
            this.ButtonCancel.Size = new System.Drawing.Size(70, 23);
            this.ButtonCancel.TabIndex = 18;
            this.ButtonCancel.Text = "Cancel";
            this.ButtonCancel.UseVisualStyleBackColor = true;

            this.ButtonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.ButtonOK.Location = new System.Drawing.Point(103, 90);
            this.ButtonOK.Name = "ButtonOK";
            this.ButtonOK.Size = new System.Drawing.Size(70, 23);
            this.ButtonOK.TabIndex = 17;
            this.ButtonOK.Text = "OK";
            this.ButtonOK.UseVisualStyleBackColor = true;
            this.ButtonOK.Click += new System.EventHandler(this.ButtonOK_Click);

            this.TextBoxPass.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.TextBoxPass.Location = new System.Drawing.Point(94, 30);
            this.TextBoxPass.Name = "TextBoxPass";
            this.TextBoxPass.PasswordChar = '●';
            this.TextBoxPass.Size = new System.Drawing.Size(155, 20);
            this.TextBoxPass.TabIndex = 15;

            this.CheckBoxSave.AutoSize = true;
            this.CheckBoxSave.Location = new System.Drawing.Point(11, 56);
            this.CheckBoxSave.Name = "CheckBoxSave";
            this.CheckBoxSave.Size = new System.Drawing.Size(218, 17);
            this.CheckBoxSave.TabIndex = 16;
            this.CheckBoxSave.Text = "Save this password in your password list.";
            this.CheckBoxSave.UseVisualStyleBackColor = true;
            this.LabelPassword.Location = new System.Drawing.Point(8, 30);
            this.LabelPassword.Name = "LabelPassword";
            this.LabelPassword.Size = new System.Drawing.Size(80, 20);
            this.LabelPassword.TabIndex = 14;
            this.LabelPassword.Text = "Password:";
            this.LabelPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.LabelDescription.AutoSize = true;
            this.LabelDescription.Location = new System.Drawing.Point(8, 8);
            this.LabelDescription.Margin = new System.Windows.Forms.Padding(3, 0, 8, 0);
            this.LabelDescription.Name = "LabelDescription";
            this.LabelDescription.Size = new System.Drawing.Size(196, 13);
            this.LabelDescription.TabIndex = 13;
            this.LabelDescription.Text = "Type the password for the PstName.pst.";
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.ClientSize = new System.Drawing.Size(261, 125);
            this.Controls.Add(this.ButtonCancel);
            this.Controls.Add(this.ButtonOK);
            this.Controls.Add(this.TextBoxPass);
            this.Controls.Add(this.CheckBoxSave);
            this.Controls.Add(this.LabelPassword);
            this.Controls.Add(this.LabelDescription);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(267, 153);
            this.Name = "FormLogOn";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Safe PST Backup Free - Password";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.FormLogon_Load);
            this.SizeChanged += new System.EventHandler(this.FormLogon_SizeChanged);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FormLogon_KeyDown);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button ButtonCancel;

        private System.Windows.Forms.Button ButtonOK;

        private System.Windows.Forms.Label LabelPassword;

        private System.Windows.Forms.Label LabelDescription;
    }
}
