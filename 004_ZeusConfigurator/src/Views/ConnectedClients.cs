/*
 * Window that lists the clients connected to the server, bound to ClientsViewModel.Clients. It
 * reloads the list once when first shown and again on each Refresh click, both through
 * RefreshClients.
 */
using System;
using System.Windows.Forms;
using ZeusConfigurator.ViewModels;

namespace ZeusConfigurator.Views
{
    internal class ConnectedClients : DevExpress.XtraEditors.XtraForm
    {
        #region private members

        ClientsViewModel _viewModel;

        #endregion

        #region Constructor

        public ConnectedClients(ClientsViewModel viewModel)
        {
            InitializeComponent();

            _viewModel = viewModel;
            // The list is bound once here, and RefreshClients does not rebind it.
            lstClients.DataSource = _viewModel.Clients;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Refresh runs on the UI thread. The wait cursor and disabled button mark the time it
        /// takes and block a second refresh.
        /// </summary>
        private void RefreshClients()
        {
            Cursor = Cursors.WaitCursor;
            cmdRefresh.Enabled = false;
            _viewModel.Refresh();
            cmdRefresh.Enabled = true;
            Cursor = Cursors.Default;
        }

        #endregion

        #region Events

        /// <summary>
        /// Loading on Shown rather than in the constructor lets the window appear before the first
        /// query runs.
        /// </summary>
        private void ConnectedClients_Shown(object sender, EventArgs e)
        {
            RefreshClients();
        }

        private void cmdRefresh_Click(object sender, EventArgs e)
        {
            RefreshClients();
        }

        #endregion

        #region Designer

        private System.ComponentModel.IContainer components;
        private ListBox lstClients;
        private DevExpress.XtraEditors.SimpleButton cmdRefresh;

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
            this.lstClients = new ListBox();
            this.cmdRefresh = new DevExpress.XtraEditors.SimpleButton();
            this.SuspendLayout();
            // 
            // lstClients
            // 
            this.lstClients.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
            | AnchorStyles.Left)
            | AnchorStyles.Right)));
            this.lstClients.IntegralHeight = false;
            this.lstClients.Location = new System.Drawing.Point(12, 12);
            this.lstClients.Name = "lstClients";
            this.lstClients.Size = new System.Drawing.Size(282, 150);
            this.lstClients.TabIndex = 0;
            // 
            // cmdRefresh
            // 
            this.cmdRefresh.Anchor = ((AnchorStyles)((AnchorStyles.Bottom | AnchorStyles.Right)));
            this.cmdRefresh.Appearance.BackColor = System.Drawing.Color.FromArgb(0, 149, 217);
            this.cmdRefresh.Appearance.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdRefresh.Appearance.ForeColor = System.Drawing.Color.White;
            this.cmdRefresh.Appearance.Options.UseBackColor = true;
            this.cmdRefresh.Appearance.Options.UseBorderColor = true;
            this.cmdRefresh.Appearance.Options.UseForeColor = true;
            this.cmdRefresh.AppearanceDisabled.BackColor = System.Drawing.Color.LightGray;
            this.cmdRefresh.AppearanceDisabled.ForeColor = System.Drawing.Color.White;
            this.cmdRefresh.AppearanceDisabled.Options.UseBackColor = true;
            this.cmdRefresh.AppearanceDisabled.Options.UseForeColor = true;
            this.cmdRefresh.AppearanceHovered.BackColor = System.Drawing.Color.FromArgb(50, 170, 224);
            this.cmdRefresh.AppearanceHovered.Options.UseBackColor = true;
            this.cmdRefresh.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat;
            this.cmdRefresh.Location = new System.Drawing.Point(204, 168);
            this.cmdRefresh.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            this.cmdRefresh.LookAndFeel.UseDefaultLookAndFeel = false;
            this.cmdRefresh.Name = "cmdRefresh";
            this.cmdRefresh.Size = new System.Drawing.Size(90, 23);
            this.cmdRefresh.TabIndex = 1;
            this.cmdRefresh.Text = "Obnoviť";
            this.cmdRefresh.Click += new System.EventHandler(this.cmdRefresh_Click);
            // 
            // ConnectedClients
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(306, 203);
            this.Controls.Add(this.lstClients);
            this.Controls.Add(this.cmdRefresh);
            this.Icon = Properties.Resources.Key;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(322, 200);
            this.Name = "ConnectedClients";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Pripojení klienti";
            this.Shown += new System.EventHandler(this.ConnectedClients_Shown);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
