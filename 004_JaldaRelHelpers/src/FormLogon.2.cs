using System;
using System.ComponentModel;
using System.Windows.Forms;
using JaldaRel.Checker.Code.Checker;
using JaldaRel.Helpers.Texts;
using JaldaRel.Licensing.Wrapper;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Password prompt for a source or destination archive. Set FileName and isSourcePst before
    /// showing it, and read Password after OK.
    /// </summary>
    public class FormLogon : Form
    {
        private IContainer components;
        private Button ButtonCancel;
        private Button ButtonOK;
        public CheckBox CheckBoxSave;
        private Label LabelPassword;
        public TextBox TextBoxPass;
        private Label LabelDescription;

        public FormLogon()
        {
            InitializeComponent();
        }

        public string FileName { get; set; }

        public string PstName { get; set; }

        public string Password { get; set; }

        private bool SavePassword { get; set; }

        public bool isSourcePst { get; set; }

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
            LabelPassword.Text = Texts.FormLogon.LabelPassword;
            CheckBoxSave.Text = Texts.FormLogon.CheckBoxSave;

            if (ProductLicensing.ActivationStatus() == ActivationStatus.EnterpriseVersion)
            {
                Text = Texts.FormLogon.FormTitleEnterprise;
            }
            else
            {
                Text = Texts.FormLogon.FormTitle;
            }

            ButtonOK.Text = Texts.FormLogon.ButtonOK;
            ButtonCancel.Text = Texts.FormLogon.ButtonCancel;

            if (isSourcePst)
            {
                LabelDescription.Text = string.Format(Texts.FormLogon.LabelDescriptionSource, FileName);
            }
            else
            {
                LabelDescription.Text = string.Format(Texts.FormLogon.LabelDescriptionDestination, FileName);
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
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(FormLogon));
            ButtonCancel = new Button();
            ButtonOK = new Button();
            TextBoxPass = new TextBox();
            CheckBoxSave = new CheckBox();
            LabelPassword = new Label();
            LabelDescription = new Label();
            SuspendLayout();
            // 
            // ButtonCancel
            // 
            ButtonCancel.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            ButtonCancel.DialogResult = DialogResult.Cancel;
            ButtonCancel.Location = new System.Drawing.Point(179, 90);
            ButtonCancel.Name = "ButtonCancel";
            ButtonCancel.Size = new System.Drawing.Size(70, 23);
            ButtonCancel.TabIndex = 18;
            ButtonCancel.Text = "Cancel";
            ButtonCancel.UseVisualStyleBackColor = true;
            // 
            // ButtonOK
            // 
            ButtonOK.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            ButtonOK.DialogResult = DialogResult.OK;
            ButtonOK.Location = new System.Drawing.Point(103, 90);
            ButtonOK.Name = "ButtonOK";
            ButtonOK.Size = new System.Drawing.Size(70, 23);
            ButtonOK.TabIndex = 17;
            ButtonOK.Text = "OK";
            ButtonOK.UseVisualStyleBackColor = true;
            ButtonOK.Click += new EventHandler(ButtonOK_Click);
            // 
            // TextBoxPass
            // 
            TextBoxPass.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left) 
            | AnchorStyles.Right)));
            TextBoxPass.Location = new System.Drawing.Point(94, 30);
            TextBoxPass.Name = "TextBoxPass";
            TextBoxPass.PasswordChar = '●';
            TextBoxPass.Size = new System.Drawing.Size(155, 20);
            TextBoxPass.TabIndex = 15;
            // 
            // CheckBoxSave
            // 
            CheckBoxSave.AutoSize = true;
            CheckBoxSave.Location = new System.Drawing.Point(11, 56);
            CheckBoxSave.Name = "CheckBoxSave";
            CheckBoxSave.Size = new System.Drawing.Size(218, 17);
            CheckBoxSave.TabIndex = 16;
            CheckBoxSave.Text = "Save this password in your password list.";
            CheckBoxSave.UseVisualStyleBackColor = true;
            // 
            // LabelPassword
            // 
            LabelPassword.Location = new System.Drawing.Point(8, 30);
            LabelPassword.Name = "LabelPassword";
            LabelPassword.Size = new System.Drawing.Size(80, 20);
            LabelPassword.TabIndex = 14;
            LabelPassword.Text = "Password:";
            LabelPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // LabelDescription
            // 
            LabelDescription.AutoSize = true;
            LabelDescription.Location = new System.Drawing.Point(8, 8);
            LabelDescription.Margin = new Padding(3, 0, 8, 0);
            LabelDescription.Name = "LabelDescription";
            LabelDescription.Size = new System.Drawing.Size(196, 13);
            LabelDescription.TabIndex = 13;
            LabelDescription.Text = "Type the password for the PstName.pst.";
            // 
            // FormLogon
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            ClientSize = new System.Drawing.Size(261, 125);
            Controls.Add(ButtonCancel);
            Controls.Add(ButtonOK);
            Controls.Add(TextBoxPass);
            Controls.Add(CheckBoxSave);
            Controls.Add(LabelPassword);
            Controls.Add(LabelDescription);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            KeyPreview = true;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(267, 153);
            Name = "FormLogon";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Safe PST Backup - Password";
            TopMost = true;
            Load += new EventHandler(FormLogon_Load);
            SizeChanged += new EventHandler(FormLogon_SizeChanged);
            KeyDown += new KeyEventHandler(FormLogon_KeyDown);
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
