/*
 * Shows the view model's licenses as tiles and lets the user add, reactivate or deactivate them.
 * When the form is first shown, RefreshLicenses detaches the grid and runs the view model's
 * Refresh on a BackgroundWorker. The completion handler then rebinds the grid and re-enables the
 * controls. Moving focus between tiles writes the focused license into the view model's
 * CurrentLicense. Reactivation and deactivation run synchronously on the UI thread behind a wait
 * cursor.
 */
using Ralrevio.LicenseCommon.ServerMessaging;
using System;
using System.ComponentModel;
using System.Windows.Forms;
using ZeusConfigurator.ViewModels;

namespace ZeusConfigurator.Views
{
    internal class LicensesForm : DevExpress.XtraEditors.XtraForm
    {
        #region private members

        LicensesViewModel _viewModel;
        /// <summary>
        /// Set at the start of each refresh and built into the tooltip key, so a row handle gets a
        /// different key after every refresh.
        /// </summary>
        DateTime _lastRefresh = DateTime.Now;

        #endregion

        #region Constructor

        public LicensesForm(LicensesViewModel viewModel)
        {
            // Must run before SetBinding, because the grid and buttons are only created here.
            InitializeComponent();

            _viewModel = viewModel;
            SetBinding();

            // These static calls configure LicenseInfo for every instance, not just this form's
            // licenses.
            LicenseInfo.SetStatusImages(
                Properties.Resources.license_ok,
                Properties.Resources.license_warning,
                Properties.Resources.license_error);
            LicenseInfo.SetCaptionAndDescriptor(
                LicensesViewModel.GetLicenseCaption,
                LicensesViewModel.GetLicenseDetails);

            // Assigning Localizer.Active replaces the DevExpress editors' localizer globally, not
            // only for this form.
            DevExpress.XtraEditors.Controls.Localizer.Active = new MessageBoxLocalizer();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Nastavenie databindingu
        /// </summary>
        private void SetBinding()
        {
            grdLicenses.DataSource = _viewModel.Licenses;
            // Both buttons' Enabled follows HasLicenseToWorkWith by binding, although the handlers
            // below also set Enabled directly.
            cmdReactivate.DataBindings.Add("Enabled", _viewModel, nameof(_viewModel.HasLicenseToWorkWith));
            cmdDeactivate.DataBindings.Add("Enabled", _viewModel, nameof(_viewModel.HasLicenseToWorkWith));
        }

        #region Refresh element

        private void RefreshLicenses()
        {
            _lastRefresh = DateTime.Now;
            // The chained assignment disables the grid and all three buttons until
            // bgw_RunWorkerCompleted re-enables them.
            grdLicenses.Enabled = cmdActivate.Enabled = cmdReactivate.Enabled = cmdDeactivate.Enabled = false;
            pnlRefresh.Visible = true;

            Cursor = Cursors.WaitCursor;
            // Detaching the grid stops it from reading Licenses while Refresh runs off the UI
            // thread.
            grdLicenses.DataSource = null;
            // RunWorkerAsync throws if the worker is still busy; in this class it is only started
            // from the Shown handler.
            bgw.RunWorkerAsync();
        }

        #endregion

        /// <summary>
        /// Maps the focused tile to its index in Licenses; for example, focusing the third source
        /// row gives index 2 and selects Licenses[2]. A negative index, meaning no focused row such
        /// as in an empty grid, clears CurrentLicense.
        /// </summary>
        private void SetCurrentLicense()
        {
            int index = viewLicenses.GetFocusedDataSourceRowIndex();
            if (index >= 0)
            {
                _viewModel.CurrentLicense = _viewModel.Licenses[index];
            }
            else
            {
                _viewModel.CurrentLicense = null;
            }
        }

        #endregion

        #region Events

        private void LicensesForm_Shown(object sender, EventArgs e)
        {
            RefreshLicenses();
        }

        private void cmdActivate_Click(object sender, EventArgs e)
        {
            bool result = _viewModel.ActivateLicense();

            if (result && _viewModel.CurrentLicense != null)
            {
                // IndexOf gives the source index and GetRowHandle turns it into a view handle.
                // Setting the focus raises FocusedRowChanged, which calls SetCurrentLicense again.
                viewLicenses.FocusedRowHandle = viewLicenses.GetRowHandle(_viewModel.Licenses.IndexOf(_viewModel.CurrentLicense));
            }
        }

        private void cmdReactivate_Click(object sender, EventArgs e)
        {
            grdLicenses.Enabled = cmdActivate.Enabled = cmdReactivate.Enabled = cmdDeactivate.Enabled = false;

            Cursor = Cursors.WaitCursor;
            _viewModel.ReactivateLicense();
            // Repaints the tiles so status changes made by ReactivateLicense become visible.
            grdLicenses.RefreshDataSource();
            Cursor = Cursors.Default;

            grdLicenses.Enabled = cmdActivate.Enabled = cmdReactivate.Enabled = cmdDeactivate.Enabled = true;
        }

        private void cmdDeactivate_Click(object sender, EventArgs e)
        {
            // The question is built from the license's Caption, and No is the default button, so
            // pressing Enter does not deactivate.
            if (DevExpress.XtraEditors.XtraMessageBox.Show(string.Format(
                ZeusConfigurator.Properties.Resources.DeactivatePrompt, _viewModel.LicenseToManage.Caption),
                ZeusConfigurator.Properties.Resources.DefaultCaption,
                MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2,
                DevExpress.Utils.DefaultBoolean.True) == DialogResult.Yes)
            {
                grdLicenses.Enabled = cmdActivate.Enabled = cmdReactivate.Enabled = cmdDeactivate.Enabled = false;
                Cursor = Cursors.WaitCursor;
                _viewModel.DeactivateLicense();
                // Re-reads the focused row, because deactivation can change what the focused index
                // points to.
                SetCurrentLicense();
                Cursor = Cursors.Default;

                grdLicenses.Enabled = cmdActivate.Enabled = true;
                // Reactivate and Deactivate are enabled only while the view model reports a
                // license to work with.
                cmdReactivate.Enabled = cmdDeactivate.Enabled = _viewModel.HasLicenseToWorkWith;
            }
        }
        #region BackgroundWorker events

        private void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            // Runs on a worker thread, so it must not touch any controls.
            _viewModel.Refresh();
        }

        private void bgw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // This handler runs back on the UI thread, so rebinding the grid here is allowed.
            grdLicenses.DataSource = _viewModel.Licenses;

            Cursor = Cursors.Default;
            pnlRefresh.Visible = false;
            grdLicenses.Enabled = cmdActivate.Enabled = true;
            cmdReactivate.Enabled = cmdDeactivate.Enabled = _viewModel.HasLicenseToWorkWith;
        }

        #endregion

        #region ViewLicenses events

        private void viewLicenses_CustomDrawEmptyForeground(object sender, DevExpress.XtraGrid.Views.Base.CustomDrawEventArgs e)
        {
            if (viewLicenses.RowCount == 0)
            {
                System.Drawing.StringFormat format = new System.Drawing.StringFormat
                {
                    Alignment = System.Drawing.StringAlignment.Center,
                    LineAlignment = System.Drawing.StringAlignment.Center
                };

                // Paints the placeholder text centred in the empty view.
                e.Graphics.DrawString("Nie sú pridané žiadne licencie", e.Appearance.Font,
                    System.Drawing.SystemBrushes.ControlDark, e.Bounds, format);
            }
        }

        private void viewLicenses_FocusedRowChanged(object sender, DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventArgs e)
        {
            SetCurrentLicense();
        }

        #endregion

        #region ToolTipControl events

        private void ttc_GetActiveObjectInfo(object sender, DevExpress.Utils.ToolTipControllerGetActiveObjectInfoEventArgs e)
        {
            if (e.SelectedControl == grdLicenses)
            {
                var viewInfo = viewLicenses.CalcHitInfo(e.ControlMousePosition);

                if (viewInfo.ItemInfo != null)
                {
                    LicenseInfo license = _viewModel.Licenses[viewLicenses.GetDataSourceRowIndex(viewInfo.RowHandle)];
                    // Elements[0] is the first tile-template element, the status image. The
                    // tooltip therefore appears only while the mouse is over that image.
                    if (viewInfo.ItemInfo.Elements[0].EntireElementBounds.Contains(e.ControlMousePosition))
                    {
                        // The key has the form "rowHandle_refreshTime", such as "2_" followed by
                        // the refresh time as dd.MM.yyyy HH:mm:ss. The same tile therefore yields
                        // a new key after each refresh.
                        e.Info = new DevExpress.Utils.ToolTipControlInfo(string.Format("{0}_{1:dd.MM.yyyy HH:mm:ss}",
                            viewInfo.RowHandle,
                            _lastRefresh), license.Tooltip);

                        var superTip = new DevExpress.Utils.SuperToolTip();
                        superTip.Items.Add(new DevExpress.Utils.ToolTipItem()
                        {
                            Text = license.Tooltip
                        });

                        e.Info.SuperTip = superTip;
                    }
                }
            }
        }

        #endregion

        #endregion

        #region Designer

        private IContainer components;
        private DevExpress.XtraGrid.GridControl grdLicenses;
        private DevExpress.XtraEditors.SimpleButton cmdActivate;
        private DevExpress.Utils.ImageCollection imcStatus;
        private DevExpress.XtraWaitForm.ProgressPanel pnlRefresh;
        private BackgroundWorker bgw;
        private DevExpress.Utils.ToolTipController ttc;
        private DevExpress.XtraGrid.Views.Tile.TileView viewLicenses;
        private DevExpress.XtraGrid.Columns.TileViewColumn colImage;
        private DevExpress.XtraGrid.Columns.TileViewColumn colDescription;
        private DevExpress.XtraGrid.Columns.TileViewColumn colCaption;
        private DevExpress.XtraGrid.Columns.TileViewColumn colLicNumber;
        private DevExpress.XtraEditors.SimpleButton cmdReactivate;
        private DevExpress.XtraEditors.SimpleButton cmdDeactivate;

        /// <summary>
        /// The components container owns ttc and imcStatus, which were created with it, so
        /// disposing it releases them as well.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The tile template lays out a 30×30 status image, with the caption anchored to its right.
        /// The license number sits below the caption, and the description sits below the number and
        /// stretches vertically.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement tileViewItemElement1 = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement tileViewItemElement2 = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement tileViewItemElement3 = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            DevExpress.XtraGrid.Views.Tile.TileViewItemElement tileViewItemElement4 = new DevExpress.XtraGrid.Views.Tile.TileViewItemElement();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LicensesForm));
            this.colImage = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colCaption = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colLicNumber = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.colDescription = new DevExpress.XtraGrid.Columns.TileViewColumn();
            this.grdLicenses = new DevExpress.XtraGrid.GridControl();
            this.viewLicenses = new DevExpress.XtraGrid.Views.Tile.TileView();
            this.ttc = new DevExpress.Utils.ToolTipController(this.components);
            this.imcStatus = new DevExpress.Utils.ImageCollection(this.components);
            this.cmdActivate = new DevExpress.XtraEditors.SimpleButton();
            this.pnlRefresh = new DevExpress.XtraWaitForm.ProgressPanel();
            this.bgw = new System.ComponentModel.BackgroundWorker();
            this.cmdReactivate = new DevExpress.XtraEditors.SimpleButton();
            this.cmdDeactivate = new DevExpress.XtraEditors.SimpleButton();
            ((System.ComponentModel.ISupportInitialize)(this.grdLicenses)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.viewLicenses)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.imcStatus)).BeginInit();
            this.SuspendLayout();
            // 
            // colImage
            // 
            this.colImage.FieldName = "StatusImage";
            this.colImage.Name = "colImage";
            this.colImage.Visible = true;
            this.colImage.VisibleIndex = 1;
            // 
            // colCaption
            // 
            this.colCaption.FieldName = "Caption";
            this.colCaption.Name = "colCaption";
            this.colCaption.Visible = true;
            this.colCaption.VisibleIndex = 2;
            // 
            // colLicNumber
            // 
            this.colLicNumber.FieldName = "LicNumber";
            this.colLicNumber.Name = "colLicNumber";
            this.colLicNumber.Visible = true;
            this.colLicNumber.VisibleIndex = 3;
            // 
            // colDescription
            // 
            this.colDescription.FieldName = "Description";
            this.colDescription.Name = "colDescription";
            this.colDescription.Visible = true;
            this.colDescription.VisibleIndex = 0;
            // 
            // grdLicenses
            // 
            this.grdLicenses.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdLicenses.Cursor = System.Windows.Forms.Cursors.Default;
            this.grdLicenses.Location = new System.Drawing.Point(12, 12);
            this.grdLicenses.MainView = this.viewLicenses;
            this.grdLicenses.Name = "grdLicenses";
            this.grdLicenses.Size = new System.Drawing.Size(282, 108);
            this.grdLicenses.TabIndex = 0;
            this.grdLicenses.ToolTipController = this.ttc;
            this.grdLicenses.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.viewLicenses});
            // 
            // viewLicenses
            // 
            this.viewLicenses.Appearance.ItemFocused.BackColor = System.Drawing.Color.FromArgb(232, 253, 223);
            this.viewLicenses.Appearance.ItemFocused.BorderColor = System.Drawing.Color.FromArgb(162, 177, 156);
            this.viewLicenses.Appearance.ItemFocused.Options.UseBackColor = true;
            this.viewLicenses.Appearance.ItemFocused.Options.UseBorderColor = true;
            this.viewLicenses.Appearance.ItemHovered.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.viewLicenses.Appearance.ItemHovered.Options.UseFont = true;
            this.viewLicenses.Appearance.ItemNormal.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.viewLicenses.Appearance.ItemNormal.Options.UseFont = true;
            this.viewLicenses.Appearance.ItemPressed.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.viewLicenses.Appearance.ItemPressed.Options.UseFont = true;
            this.viewLicenses.Columns.AddRange(new DevExpress.XtraGrid.Columns.GridColumn[] {
            this.colImage,
            this.colCaption,
            this.colLicNumber,
            this.colDescription});
            this.viewLicenses.FocusBorderColor = System.Drawing.Color.Transparent;
            this.viewLicenses.GridControl = this.grdLicenses;
            this.viewLicenses.Name = "viewLicenses";
            this.viewLicenses.OptionsFind.AllowFindPanel = false;
            this.viewLicenses.OptionsTiles.AllowPressAnimation = false;
            this.viewLicenses.OptionsTiles.HorizontalContentAlignment = DevExpress.Utils.HorzAlignment.Center;
            this.viewLicenses.OptionsTiles.IndentBetweenItems = 3;
            this.viewLicenses.OptionsTiles.ItemBorderVisibility = DevExpress.XtraEditors.TileItemBorderVisibility.Never;
            this.viewLicenses.OptionsTiles.ItemSize = new System.Drawing.Size(210, 85);
            this.viewLicenses.OptionsTiles.Orientation = System.Windows.Forms.Orientation.Vertical;
            this.viewLicenses.OptionsTiles.Padding = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.viewLicenses.OptionsTiles.ShowGroupText = false;
            this.viewLicenses.OptionsTiles.VerticalContentAlignment = DevExpress.Utils.VertAlignment.Top;
            this.viewLicenses.OptionsView.AnimationType = DevExpress.XtraGrid.Views.Base.GridAnimationType.AnimateFocusedItem;
            tileViewItemElement1.AnchorIndent = 0;
            tileViewItemElement1.Column = this.colImage;
            tileViewItemElement1.Height = 30;
            tileViewItemElement1.ImageAlignment = DevExpress.XtraEditors.TileItemContentAlignment.TopLeft;
            tileViewItemElement1.ImageToTextIndent = 0;
            tileViewItemElement1.Text = "colImage";
            tileViewItemElement1.TextAlignment = DevExpress.XtraEditors.TileItemContentAlignment.TopLeft;
            tileViewItemElement1.Width = 30;
            tileViewItemElement2.AnchorAlignment = DevExpress.Utils.AnchorAlignment.Right;
            tileViewItemElement2.AnchorElementIndex = 0;
            tileViewItemElement2.Appearance.Hovered.Options.UseTextOptions = true;
            tileViewItemElement2.Appearance.Hovered.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter;
            tileViewItemElement2.Appearance.Normal.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            tileViewItemElement2.Appearance.Normal.Options.UseFont = true;
            tileViewItemElement2.Appearance.Normal.Options.UseTextOptions = true;
            tileViewItemElement2.Appearance.Normal.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter;
            tileViewItemElement2.Appearance.Pressed.Options.UseTextOptions = true;
            tileViewItemElement2.Appearance.Pressed.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter;
            tileViewItemElement2.Column = this.colCaption;
            tileViewItemElement2.Height = 13;
            tileViewItemElement2.Text = "colCaption";
            tileViewItemElement2.Width = 150;
            tileViewItemElement3.AnchorAlignment = DevExpress.Utils.AnchorAlignment.Bottom;
            tileViewItemElement3.AnchorElementIndex = 1;
            tileViewItemElement3.AnchorIndent = 0;
            tileViewItemElement3.Appearance.Normal.ForeColor = System.Drawing.Color.Gray;
            tileViewItemElement3.Appearance.Normal.Options.UseForeColor = true;
            tileViewItemElement3.Appearance.Normal.Options.UseTextOptions = true;
            tileViewItemElement3.Appearance.Normal.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter;
            tileViewItemElement3.Column = this.colLicNumber;
            tileViewItemElement3.Height = 13;
            tileViewItemElement3.Text = "colLicNumber";
            tileViewItemElement3.Width = 150;
            tileViewItemElement4.AnchorAlignment = DevExpress.Utils.AnchorAlignment.Bottom;
            tileViewItemElement4.AnchorElementIndex = 2;
            tileViewItemElement4.AnchorIndent = 3;
            tileViewItemElement4.Appearance.Normal.ForeColor = System.Drawing.Color.Gray;
            tileViewItemElement4.Appearance.Normal.Options.UseForeColor = true;
            tileViewItemElement4.Column = this.colDescription;
            tileViewItemElement4.StretchVertical = true;
            tileViewItemElement4.Text = "colDescription";
            tileViewItemElement4.Width = 150;
            this.viewLicenses.TileTemplate.Add(tileViewItemElement1);
            this.viewLicenses.TileTemplate.Add(tileViewItemElement2);
            this.viewLicenses.TileTemplate.Add(tileViewItemElement3);
            this.viewLicenses.TileTemplate.Add(tileViewItemElement4);
            this.viewLicenses.CustomDrawEmptyForeground += new DevExpress.XtraGrid.Views.Base.CustomDrawEventHandler(this.viewLicenses_CustomDrawEmptyForeground);
            this.viewLicenses.FocusedRowChanged += new DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventHandler(this.viewLicenses_FocusedRowChanged);
            // 
            // ttc
            // 
            this.ttc.GetActiveObjectInfo += new DevExpress.Utils.ToolTipControllerGetActiveObjectInfoEventHandler(this.ttc_GetActiveObjectInfo);
            // 
            // imcStatus
            // 
            this.imcStatus.ImageSize = new System.Drawing.Size(24, 24);
            this.imcStatus.ImageStream = ((DevExpress.Utils.ImageCollectionStreamer)(resources.GetObject("imcStatus.ImageStream")));
            this.imcStatus.InsertImage(global::ZeusConfigurator.Properties.Resources.license_ok, "license_ok", typeof(global::ZeusConfigurator.Properties.Resources), 0);
            this.imcStatus.Images.SetKeyName(0, "license_ok");
            this.imcStatus.InsertImage(global::ZeusConfigurator.Properties.Resources.license_warning, "license_warning", typeof(global::ZeusConfigurator.Properties.Resources), 1);
            this.imcStatus.Images.SetKeyName(1, "license_warning");
            this.imcStatus.InsertImage(global::ZeusConfigurator.Properties.Resources.license_error, "license_error", typeof(global::ZeusConfigurator.Properties.Resources), 2);
            this.imcStatus.Images.SetKeyName(2, "license_error");
            // 
            // cmdActivate
            // 
            this.cmdActivate.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdActivate.Appearance.BackColor = System.Drawing.Color.FromArgb(0, 149, 217);
            this.cmdActivate.Appearance.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdActivate.Appearance.ForeColor = System.Drawing.Color.White;
            this.cmdActivate.Appearance.Options.UseBackColor = true;
            this.cmdActivate.Appearance.Options.UseBorderColor = true;
            this.cmdActivate.Appearance.Options.UseForeColor = true;
            this.cmdActivate.AppearanceDisabled.BackColor = System.Drawing.Color.LightGray;
            this.cmdActivate.AppearanceDisabled.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdActivate.AppearanceDisabled.ForeColor = System.Drawing.Color.White;
            this.cmdActivate.AppearanceDisabled.Options.UseBackColor = true;
            this.cmdActivate.AppearanceDisabled.Options.UseBorderColor = true;
            this.cmdActivate.AppearanceDisabled.Options.UseForeColor = true;
            this.cmdActivate.AppearanceHovered.BackColor = System.Drawing.Color.FromArgb(50, 170, 224);
            this.cmdActivate.AppearanceHovered.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdActivate.AppearanceHovered.Options.UseBackColor = true;
            this.cmdActivate.AppearanceHovered.Options.UseBorderColor = true;
            this.cmdActivate.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat;
            this.cmdActivate.Location = new System.Drawing.Point(12, 126);
            this.cmdActivate.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            this.cmdActivate.LookAndFeel.UseDefaultLookAndFeel = false;
            this.cmdActivate.Name = "cmdActivate";
            this.cmdActivate.Size = new System.Drawing.Size(90, 23);
            this.cmdActivate.TabIndex = 2;
            this.cmdActivate.Text = "Pridať licenciu";
            this.cmdActivate.Click += new System.EventHandler(this.cmdActivate_Click);
            // 
            // pnlRefresh
            // 
            this.pnlRefresh.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.pnlRefresh.Appearance.BackColor = System.Drawing.Color.Transparent;
            this.pnlRefresh.Appearance.Options.UseBackColor = true;
            this.pnlRefresh.BarAnimationElementThickness = 2;
            this.pnlRefresh.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple;
            this.pnlRefresh.Caption = "Čakajte prosím";
            this.pnlRefresh.Description = "Obnovuje sa zoznam licencií ...";
            this.pnlRefresh.Location = new System.Drawing.Point(38, 32);
            this.pnlRefresh.Name = "pnlRefresh";
            this.pnlRefresh.Size = new System.Drawing.Size(246, 66);
            this.pnlRefresh.TabIndex = 3;
            this.pnlRefresh.Visible = false;
            // 
            // bgw
            // 
            this.bgw.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bgw_DoWork);
            this.bgw.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bgw_RunWorkerCompleted);
            // 
            // cmdReactivate
            // 
            this.cmdReactivate.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdReactivate.Appearance.BackColor = System.Drawing.Color.FromArgb(0, 149, 217);
            this.cmdReactivate.Appearance.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdReactivate.Appearance.ForeColor = System.Drawing.Color.White;
            this.cmdReactivate.Appearance.Options.UseBackColor = true;
            this.cmdReactivate.Appearance.Options.UseBorderColor = true;
            this.cmdReactivate.Appearance.Options.UseForeColor = true;
            this.cmdReactivate.AppearanceDisabled.BackColor = System.Drawing.Color.LightGray;
            this.cmdReactivate.AppearanceDisabled.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdReactivate.AppearanceDisabled.ForeColor = System.Drawing.Color.White;
            this.cmdReactivate.AppearanceDisabled.Options.UseBackColor = true;
            this.cmdReactivate.AppearanceDisabled.Options.UseBorderColor = true;
            this.cmdReactivate.AppearanceDisabled.Options.UseForeColor = true;
            this.cmdReactivate.AppearanceHovered.BackColor = System.Drawing.Color.FromArgb(50, 170, 224);
            this.cmdReactivate.AppearanceHovered.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdReactivate.AppearanceHovered.Options.UseBackColor = true;
            this.cmdReactivate.AppearanceHovered.Options.UseBorderColor = true;
            this.cmdReactivate.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat;
            this.cmdReactivate.Enabled = false;
            this.cmdReactivate.Location = new System.Drawing.Point(108, 126);
            this.cmdReactivate.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            this.cmdReactivate.LookAndFeel.UseDefaultLookAndFeel = false;
            this.cmdReactivate.Name = "cmdReactivate";
            this.cmdReactivate.Size = new System.Drawing.Size(90, 23);
            this.cmdReactivate.TabIndex = 4;
            this.cmdReactivate.Text = "Aktualizácia";
            this.cmdReactivate.Click += new System.EventHandler(this.cmdReactivate_Click);
            // 
            // cmdDeactivate
            // 
            this.cmdDeactivate.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdDeactivate.Appearance.BackColor = System.Drawing.Color.FromArgb(0, 149, 217);
            this.cmdDeactivate.Appearance.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdDeactivate.Appearance.ForeColor = System.Drawing.Color.White;
            this.cmdDeactivate.Appearance.Options.UseBackColor = true;
            this.cmdDeactivate.Appearance.Options.UseBorderColor = true;
            this.cmdDeactivate.Appearance.Options.UseForeColor = true;
            this.cmdDeactivate.AppearanceDisabled.BackColor = System.Drawing.Color.LightGray;
            this.cmdDeactivate.AppearanceDisabled.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdDeactivate.AppearanceDisabled.ForeColor = System.Drawing.Color.White;
            this.cmdDeactivate.AppearanceDisabled.Options.UseBackColor = true;
            this.cmdDeactivate.AppearanceDisabled.Options.UseBorderColor = true;
            this.cmdDeactivate.AppearanceDisabled.Options.UseForeColor = true;
            this.cmdDeactivate.AppearanceHovered.BackColor = System.Drawing.Color.FromArgb(50, 170, 224);
            this.cmdDeactivate.AppearanceHovered.BorderColor = System.Drawing.Color.DarkGray;
            this.cmdDeactivate.AppearanceHovered.Options.UseBackColor = true;
            this.cmdDeactivate.AppearanceHovered.Options.UseBorderColor = true;
            this.cmdDeactivate.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat;
            this.cmdDeactivate.Enabled = false;
            this.cmdDeactivate.Location = new System.Drawing.Point(204, 126);
            this.cmdDeactivate.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            this.cmdDeactivate.LookAndFeel.UseDefaultLookAndFeel = false;
            this.cmdDeactivate.Name = "cmdDeactivate";
            this.cmdDeactivate.Size = new System.Drawing.Size(90, 23);
            this.cmdDeactivate.TabIndex = 5;
            this.cmdDeactivate.Text = "Deaktivácia";
            this.cmdDeactivate.Click += new System.EventHandler(this.cmdDeactivate_Click);
            // 
            // LicensesForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(306, 161);
            this.Controls.Add(this.cmdDeactivate);
            this.Controls.Add(this.cmdReactivate);
            this.Controls.Add(this.pnlRefresh);
            this.Controls.Add(this.cmdActivate);
            this.Controls.Add(this.grdLicenses);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(322, 1000);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(322, 200);
            this.Name = "LicensesForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Správca licencií";
            this.Shown += new System.EventHandler(this.LicensesForm_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.grdLicenses)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.viewLicenses)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.imcStatus)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion
    }
}
