/*
 * Dialog that takes a licence number and installation name, bound to a LicenseActivationViewModel.
 * The OK button validates the input, rejects a number that is already activated, then runs the
 * activation synchronously. The form closes with DialogResult.OK only when the server reports OK;
 * any other result shows the server's message and the form stays open.
 */
using Ralrevio.LicenseCommon.Messaging;
using Message = Ralrevio.LicenseCommon.Messaging.Message;
using System;
using System.Windows.Forms;
using ZeusConfigurator.ViewModels;

namespace ZeusConfigurator.Views
{
    internal class ActivationForm : DevExpress.XtraEditors.XtraForm
    {
        #region private members

        /// <summary>
        /// Supplied by the caller, which reads the entered values from it after the dialog closes.
        /// </summary>
        LicenseActivationViewModel _viewModel;

        #endregion

        #region Constructor

        public ActivationForm(LicenseActivationViewModel viewModel)
        {
            InitializeComponent();

            // Controls exist after InitializeComponent, and the view model must be set before
            // SetBinding uses it.
            _viewModel = viewModel;
            SetBinding();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Nastavenie databindingu
        /// </summary>
        private void SetBinding()
        {
            // OnPropertyChanged writes every keystroke to the view model, so Validate sees the
            // current text even if focus never leaves the box.
            txtLicenseNumber.DataBindings.Add("Text", _viewModel, nameof(_viewModel.LicenseNumber), false, DataSourceUpdateMode.OnPropertyChanged);
            txtInstallationName.DataBindings.Add("Text", _viewModel, nameof(_viewModel.InstallationName), false, DataSourceUpdateMode.OnPropertyChanged);
        }

        private void ShowError(string text)
        {
            Messager.ShowMessage(new Message() { MessageText = text, Caption = Properties.Resources.DefaultCaption, MessageType = MessagerEnums.eMessageType.Error });
        }

        #endregion

        #region Events

        private void cmdOk_Click(object sender, EventArgs e)
        {
            var validation = _viewModel.Validate();
            // Item1 tells whether the input is valid, and Item2 holds the message shown when it is
            // not.
            if (!validation.Item1)
            {
                ShowError(validation.Item2);
                return;
            }

            // This is checked before activating, so an activated number never reaches the server;
            // a fixed message is shown instead.
            if (_viewModel.IsActivated())
            {
                ShowError("Licencia s týmto číslom je už aktivovaná");
                return;
            }

            Cursor = Cursors.WaitCursor;
            // ActivateLicense blocks the UI thread, and both buttons stay disabled until it
            // returns so neither can queue another action.
            cmdOk.Enabled = cmdCancel.Enabled = false;
            var result = _viewModel.ActivateLicense();
            cmdOk.Enabled = cmdCancel.Enabled = true;
            Cursor = Cursors.Default;

            // Only an activated license closes the window; any other result shows its message.
            if (result?.ResponseData?.Result == Ralrevio.Licenses.Utils.GetLicenseResult.OK)
            {
                DialogResult = DialogResult.OK;
                Close();
            }
            else
            {
                Messager.ShowMessage(result?.ResponseMessage);
            }
        }

        #endregion

        #region Designer

        private System.ComponentModel.IContainer components;
        private Label lblLicenseNumber;
        private TextBox txtLicenseNumber;
        private Label lblInstallationName;
        private TextBox txtInstallationName;
        private DevExpress.XtraEditors.SimpleButton cmdOk;
        private DevExpress.XtraEditors.SimpleButton cmdCancel;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// AcceptButton makes Enter run cmdOk_Click. cmdCancel's DialogResult together with
        /// CancelButton makes Esc or the Cancel button close the dialog with DialogResult.Cancel
        /// without any handler.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblLicenseNumber = new Label();
            this.txtLicenseNumber = new TextBox();
            this.lblInstallationName = new Label();
            this.txtInstallationName = new TextBox();
            this.cmdOk = new DevExpress.XtraEditors.SimpleButton();
            this.cmdCancel = new DevExpress.XtraEditors.SimpleButton();
            this.SuspendLayout();
            // 
            // lblLicenseNumber
            // 
            this.lblLicenseNumber.AutoSize = true;
            this.lblLicenseNumber.Location = new System.Drawing.Point(12, 12);
            this.lblLicenseNumber.Name = "lblLicenseNumber";
            this.lblLicenseNumber.Text = Properties.Resources.LicenseNumber;
            // 
            // txtLicenseNumber
            // 
            this.txtLicenseNumber.Location = new System.Drawing.Point(12, 30);
            this.txtLicenseNumber.Name = "txtLicenseNumber";
            this.txtLicenseNumber.Size = new System.Drawing.Size(282, 20);
            this.txtLicenseNumber.TabIndex = 0;
            // 
            // lblInstallationName
            // 
            this.lblInstallationName.AutoSize = true;
            this.lblInstallationName.Location = new System.Drawing.Point(12, 60);
            this.lblInstallationName.Name = "lblInstallationName";
            this.lblInstallationName.Text = Properties.Resources.InstallationName;
            // 
            // txtInstallationName
            // 
            this.txtInstallationName.Location = new System.Drawing.Point(12, 78);
            this.txtInstallationName.Name = "txtInstallationName";
            this.txtInstallationName.Size = new System.Drawing.Size(282, 20);
            this.txtInstallationName.TabIndex = 1;
            // 
            // cmdOk
            // 
            this.cmdOk.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.cmdOk.Appearance.BackColor = System.Drawing.Color.FromArgb(0, 149, 217);
            this.cmdOk.Appearance.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdOk.Appearance.ForeColor = System.Drawing.Color.White;
            this.cmdOk.Appearance.Options.UseBackColor = true;
            this.cmdOk.Appearance.Options.UseBorderColor = true;
            this.cmdOk.Appearance.Options.UseForeColor = true;
            this.cmdOk.AppearanceDisabled.BackColor = System.Drawing.Color.LightGray;
            this.cmdOk.AppearanceDisabled.ForeColor = System.Drawing.Color.White;
            this.cmdOk.AppearanceDisabled.Options.UseBackColor = true;
            this.cmdOk.AppearanceDisabled.Options.UseForeColor = true;
            this.cmdOk.AppearanceHovered.BackColor = System.Drawing.Color.FromArgb(50, 170, 224);
            this.cmdOk.AppearanceHovered.Options.UseBackColor = true;
            this.cmdOk.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat;
            this.cmdOk.Location = new System.Drawing.Point(108, 112);
            this.cmdOk.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            this.cmdOk.LookAndFeel.UseDefaultLookAndFeel = false;
            this.cmdOk.Name = "cmdOk";
            this.cmdOk.Size = new System.Drawing.Size(90, 23);
            this.cmdOk.TabIndex = 2;
            this.cmdOk.Text = "Aktivovať";
            this.cmdOk.Click += new System.EventHandler(this.cmdOk_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.cmdCancel.Appearance.BackColor = System.Drawing.Color.FromArgb(0, 149, 217);
            this.cmdCancel.Appearance.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdCancel.Appearance.ForeColor = System.Drawing.Color.White;
            this.cmdCancel.Appearance.Options.UseBackColor = true;
            this.cmdCancel.Appearance.Options.UseBorderColor = true;
            this.cmdCancel.Appearance.Options.UseForeColor = true;
            this.cmdCancel.AppearanceDisabled.BackColor = System.Drawing.Color.LightGray;
            this.cmdCancel.AppearanceDisabled.ForeColor = System.Drawing.Color.White;
            this.cmdCancel.AppearanceDisabled.Options.UseBackColor = true;
            this.cmdCancel.AppearanceDisabled.Options.UseForeColor = true;
            this.cmdCancel.AppearanceHovered.BackColor = System.Drawing.Color.FromArgb(50, 170, 224);
            this.cmdCancel.AppearanceHovered.Options.UseBackColor = true;
            this.cmdCancel.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat;
            this.cmdCancel.DialogResult = DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(204, 112);
            this.cmdCancel.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            this.cmdCancel.LookAndFeel.UseDefaultLookAndFeel = false;
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(90, 23);
            this.cmdCancel.TabIndex = 3;
            this.cmdCancel.Text = "Zrušiť";
            // 
            // ActivationForm
            // 
            this.AcceptButton = this.cmdOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.cmdCancel;
            this.ClientSize = new System.Drawing.Size(306, 147);
            this.Controls.Add(this.lblLicenseNumber);
            this.Controls.Add(this.txtLicenseNumber);
            this.Controls.Add(this.lblInstallationName);
            this.Controls.Add(this.txtInstallationName);
            this.Controls.Add(this.cmdOk);
            this.Controls.Add(this.cmdCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Icon = Properties.Resources.Key;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ActivationForm";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Pridať licenciu";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
