using System;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using C1.Win.C1FlexGrid.Util;
using C1.Win.C1SuperTooltip;
using C1.Win.C1Command;
using GaldaTix.Controls;
using GaldaTix.Controls.MapView;
using System.Drawing;
using C1.Win.C1FlexGrid;
using C1.Win.C1FlexGrid.Util;

namespace GaldaTix.MapMarket
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// Suspends layout and grid initialisation for every control until all properties and
        /// handlers are set, then resumes them together.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.sttMapView = new C1.Win.C1SuperTooltip.C1SuperTooltip(this.components);
            this.btnWorkDocRefresh = new System.Windows.Forms.Button();
            this.contextMenuMapView = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.c1CommandDock1 = new C1.Win.C1Command.C1CommandDock();
            this.dockingTab = new C1.Win.C1Command.C1DockingTab();
            this.tabPageWork = new C1.Win.C1Command.C1DockingTabPage();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.grdWorkTransport = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.btnWorkDocumentFilter = new System.Windows.Forms.Button();
            this.grdWorkDocuments = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.rSСписокдокументовдлякартыBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.marketDataSet = new GaldaTix.MapMarket.MarketDataSet();
            this.rangeDatesDocuments = new GaldaTix.Controls.RangeDatesInput();
            this.tabPageAgentsOrders = new C1.Win.C1Command.C1DockingTabPage();
            this.dockingTabAgents = new C1.Win.C1Command.C1DockingTab();
            this.tabPageAgentsClientsBase = new C1.Win.C1Command.C1DockingTabPage();
            this.cbxShowCommitedOrders = new System.Windows.Forms.CheckBox();
            this.cbxAgentOrdersGridType = new System.Windows.Forms.ComboBox();
            this.selectDeselectAllAgentsOrders = new GaldaTix.Controls.SelectDeselect();
            this.gridAgentsOrders = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.btnAgentsOrdersFilter = new System.Windows.Forms.Button();
            this.btnAgentsOrdersRefresh = new System.Windows.Forms.Button();
            this.rangeDatesAgentsOrders = new GaldaTix.Controls.RangeDatesInput();
            this.tabPageAgentsScheduleOfVisits = new C1.Win.C1Command.C1DockingTabPage();
            this.btnRefreshScheduleAgents = new System.Windows.Forms.Button();
            this.label11 = new System.Windows.Forms.Label();
            this.grdScheduleAgentClients = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.grdScheduleWeekdays = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.label10 = new System.Windows.Forms.Label();
            this.cbxScheduleAgents = new System.Windows.Forms.ComboBox();
            this.label9 = new System.Windows.Forms.Label();
            this.tabPageGpsObserve = new C1.Win.C1Command.C1DockingTabPage();
            this.cbxObserveType = new System.Windows.Forms.ComboBox();
            this.btnObserveRefresh = new System.Windows.Forms.Button();
            this.selectDeselectAllObserveItems = new GaldaTix.Controls.SelectDeselect();
            this.gridGpsDataSources = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.cbxGpsDataSource = new System.Windows.Forms.ComboBox();
            this.rangeDatesGpsSources = new GaldaTix.Controls.RangeDatesInput();
            this.tabPageClients = new C1.Win.C1Command.C1DockingTabPage();
            this.cbxWorkListRange = new System.Windows.Forms.CheckBox();
            this.grdClients = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.rSСписокпартнеровдлякартыBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.label7 = new System.Windows.Forms.Label();
            this.txtClientsFilter = new System.Windows.Forms.TextBox();
            this.btnClientFilter = new System.Windows.Forms.Button();
            this.tabPageWarehouse = new C1.Win.C1Command.C1DockingTabPage();
            this.grdWarehouses = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.rSСписокскладовдлякартыBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.btnWarehouseFilter = new System.Windows.Forms.Button();
            this.tabPageSettings = new C1.Win.C1Command.C1DockingTabPage();
            this.dockingTabSettings = new C1.Win.C1Command.C1DockingTab();
            this.tabPageSettingsApplication = new C1.Win.C1Command.C1DockingTabPage();
            this.propertyGridSettings = new System.Windows.Forms.PropertyGrid();
            this.tabPageSettingsMap = new C1.Win.C1Command.C1DockingTabPage();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.btnRefreshMapList = new System.Windows.Forms.Button();
            this.label8 = new System.Windows.Forms.Label();
            this.grdMaps = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.lblMapLong = new System.Windows.Forms.Label();
            this.lblMapLat = new System.Windows.Forms.Label();
            this.lblMapY = new System.Windows.Forms.Label();
            this.lblMapX = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.bindingGroupBox = new System.Windows.Forms.GroupBox();
            this.allowBindingButton = new System.Windows.Forms.Button();
            this.btnLoadOziMap = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.grdControlPoints = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.btnBind = new System.Windows.Forms.Button();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.lblMapSize = new System.Windows.Forms.Label();
            this.btnOpenMap = new System.Windows.Forms.Button();
            this.btnCloseMap = new System.Windows.Forms.Button();
            this.btnCreateMap = new System.Windows.Forms.Button();
            this.tabPageSettingsTransport = new C1.Win.C1Command.C1DockingTabPage();
            this.btnColoring = new System.Windows.Forms.Button();
            this.grdTransport = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.tabPageSettingsAgents = new C1.Win.C1Command.C1DockingTabPage();
            this.btnAgentsColoring = new System.Windows.Forms.Button();
            this.gridAgents = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.ctxGridGpsSource = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.GpsTrackUnloadToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.GpsTrackLoadToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.GpsTrackDeleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.c1CommandHolder1 = new C1.Win.C1Command.C1CommandHolder();
            this.cmdSelection = new C1.Win.C1Command.C1CommandControl();
            this.mnuSelect = new C1.Win.C1Command.C1ContextMenu();
            this.cmdLinkSelectionRectangle = new C1.Win.C1Command.C1CommandLink();
            this.cmdSelectRectangle = new C1.Win.C1Command.C1Command();
            this.cmdLinkSelectionEllipse = new C1.Win.C1Command.C1CommandLink();
            this.cmdSelectEllipse = new C1.Win.C1Command.C1Command();
            this.cmdLinkSelectionLasso = new C1.Win.C1Command.C1CommandLink();
            this.cmdSelectLasso = new C1.Win.C1Command.C1Command();
            this.c1Command1 = new C1.Win.C1Command.C1Command();
            this.mnuFilterSelection = new C1.Win.C1Command.C1ContextMenu();
            this.c1CommandLink1 = new C1.Win.C1Command.C1CommandLink();
            this.cmdSelectAllocated = new C1.Win.C1Command.C1Command();
            this.SelectAllocated = new C1.Win.C1Command.C1CommandMenu();
            this.c1CommandLink3 = new C1.Win.C1Command.C1CommandLink();
            this.c1Command2 = new C1.Win.C1Command.C1Command();
            this.c1CommandControl1 = new C1.Win.C1Command.C1CommandControl();
            this.c1Command3 = new C1.Win.C1Command.C1CommandControl();
            this.c1Command4 = new C1.Win.C1Command.C1CommandControl();
            this.mainMenu = new System.Windows.Forms.MenuStrip();
            this.mniSelection = new System.Windows.Forms.ToolStripMenuItem();
            this.mniSelectionModeRectangle = new System.Windows.Forms.ToolStripMenuItem();
            this.mniSelectionModeEllipse = new System.Windows.Forms.ToolStripMenuItem();
            this.mniSelectionModeLasso = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator();
            this.mniSelectAllocated = new System.Windows.Forms.ToolStripMenuItem();
            this.mniView = new System.Windows.Forms.ToolStripMenuItem();
            this.mniInfoAboutSelected = new System.Windows.Forms.ToolStripMenuItem();
            this.sttMapItem = new C1.Win.C1SuperTooltip.C1SuperTooltip(this.components);
            this.c1CommandLink2 = new C1.Win.C1Command.C1CommandLink();
            this.sttWorkDocuments = new C1.Win.C1SuperTooltip.C1SuperTooltip(this.components);
            this.ofdOziMap = new System.Windows.Forms.OpenFileDialog();
            this.splitMapViewAndAgentTrackBar = new System.Windows.Forms.SplitContainer();
            this.mapView = new GaldaTix.Controls.MapView.MapView();
            this.agentsTrackPanel1 = new GaldaTix.MapMarket.Track.AgentsTrackPanel();
            this.sttGridItemInfo = new C1.Win.C1SuperTooltip.C1SuperTooltip(this.components);
            this.sfdExportOziTrack = new System.Windows.Forms.SaveFileDialog();
            this.rS_Список_партнеров_для_картыTableAdapter = new GaldaTix.MapMarket.MarketDataSetTableAdapters.RS_Список_партнеров_для_картыTableAdapter();
            this.список_маршрутных_листовTableAdapter1 = new GaldaTix.MapMarket.MarketDataSetTableAdapters.Список_маршрутных_листовTableAdapter();
            this.список_накладныхTableAdapter1 = new GaldaTix.MapMarket.MarketDataSetTableAdapters.Список_накладныхTableAdapter();
            this.rS_Список_документов_для_картыTableAdapter = new GaldaTix.MapMarket.MarketDataSetTableAdapters.RS_Список_документов_для_картыTableAdapter();
            this.rS_Список_складов_для_картыTableAdapter = new GaldaTix.MapMarket.MarketDataSetTableAdapters.RS_Список_складов_для_картыTableAdapter();
            ((System.ComponentModel.ISupportInitialize)(this.c1CommandDock1)).BeginInit();
            this.c1CommandDock1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dockingTab)).BeginInit();
            this.dockingTab.SuspendLayout();
            this.tabPageWork.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdWorkTransport)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.grdWorkDocuments)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.rSСписокдокументовдлякартыBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.marketDataSet)).BeginInit();
            this.tabPageAgentsOrders.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dockingTabAgents)).BeginInit();
            this.dockingTabAgents.SuspendLayout();
            this.tabPageAgentsClientsBase.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridAgentsOrders)).BeginInit();
            this.tabPageAgentsScheduleOfVisits.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdScheduleAgentClients)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.grdScheduleWeekdays)).BeginInit();
            this.tabPageGpsObserve.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridGpsDataSources)).BeginInit();
            this.tabPageClients.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdClients)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.rSСписокпартнеровдлякартыBindingSource)).BeginInit();
            this.tabPageWarehouse.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdWarehouses)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.rSСписокскладовдлякартыBindingSource)).BeginInit();
            this.tabPageSettings.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dockingTabSettings)).BeginInit();
            this.dockingTabSettings.SuspendLayout();
            this.tabPageSettingsApplication.SuspendLayout();
            this.tabPageSettingsMap.SuspendLayout();
            this.groupBox4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdMaps)).BeginInit();
            this.groupBox3.SuspendLayout();
            this.bindingGroupBox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdControlPoints)).BeginInit();
            this.groupBox1.SuspendLayout();
            this.tabPageSettingsTransport.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdTransport)).BeginInit();
            this.tabPageSettingsAgents.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridAgents)).BeginInit();
            this.ctxGridGpsSource.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.c1CommandHolder1)).BeginInit();
            this.mainMenu.SuspendLayout();
            this.splitMapViewAndAgentTrackBar.Panel1.SuspendLayout();
            this.splitMapViewAndAgentTrackBar.Panel2.SuspendLayout();
            this.splitMapViewAndAgentTrackBar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.agentsTrackPanel1)).BeginInit();
            this.SuspendLayout();
            // 
            // sttMapView
            // 
            this.sttMapView.AutomaticDelay = 0;
            this.sttMapView.AutoPopDelay = 99999999;
            this.sttMapView.BackgroundGradient = C1.Win.C1SuperTooltip.BackgroundGradient.None;
            this.sttMapView.Font = new System.Drawing.Font("Tahoma", 8F);
            this.sttMapView.RoundedCorners = true;
            this.sttMapView.ShowAlways = true;
            // 
            // btnWorkDocRefresh
            // 
            this.btnWorkDocRefresh.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnWorkDocRefresh.BackColor = System.Drawing.SystemColors.Control;
            this.btnWorkDocRefresh.Image = global::GaldaTix.MapMarket.Properties.Resources.refresh;
            this.btnWorkDocRefresh.Location = new System.Drawing.Point(393, 5);
            this.btnWorkDocRefresh.Name = "btnWorkDocRefresh";
            this.btnWorkDocRefresh.Size = new System.Drawing.Size(34, 31);
            this.btnWorkDocRefresh.TabIndex = 3;
            this.sttMapView.SetToolTip(this.btnWorkDocRefresh, "Обновить список накладных");
            this.btnWorkDocRefresh.UseVisualStyleBackColor = true;
            this.btnWorkDocRefresh.Click += new System.EventHandler(this.btnWorkDocRefresh_Click);
            // 
            // contextMenuMapView
            // 
            this.contextMenuMapView.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.contextMenuMapView.Name = "ctxMapView";
            this.contextMenuMapView.Size = new System.Drawing.Size(61, 4);
            // 
            // c1CommandDock1
            // 
            this.c1CommandDock1.Controls.Add(this.dockingTab);
            this.c1CommandDock1.Dock = System.Windows.Forms.DockStyle.Right;
            this.c1CommandDock1.Id = 1;
            this.c1CommandDock1.Location = new System.Drawing.Point(398, 23);
            this.c1CommandDock1.MinimumSize = new System.Drawing.Size(400, 400);
            this.c1CommandDock1.Name = "c1CommandDock1";
            this.c1CommandDock1.Size = new System.Drawing.Size(450, 748);
            // 
            // dockingTab
            // 
            this.dockingTab.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.dockingTab.CanAutoHide = true;
            this.dockingTab.Controls.Add(this.tabPageWork);
            this.dockingTab.Controls.Add(this.tabPageAgentsOrders);
            this.dockingTab.Controls.Add(this.tabPageGpsObserve);
            this.dockingTab.Controls.Add(this.tabPageClients);
            this.dockingTab.Controls.Add(this.tabPageWarehouse);
            this.dockingTab.Controls.Add(this.tabPageSettings);
            this.dockingTab.Location = new System.Drawing.Point(0, 0);
            this.dockingTab.Name = "dockingTab";
            this.dockingTab.SelectedIndex = 5;
            this.dockingTab.SelectedTabBold = true;
            this.dockingTab.Size = new System.Drawing.Size(450, 748);
            this.dockingTab.SplitterWidth = 5;
            this.dockingTab.TabIndex = 0;
            this.dockingTab.TabLook = C1.Win.C1Command.ButtonLookFlags.Text;
            this.dockingTab.TabsSpacing = -1;
            this.dockingTab.TabStyle = C1.Win.C1Command.TabStyleEnum.Office2007;
            this.dockingTab.UIStrings.Content = new string[] {
        "DockingTabListTooltip:Список закладок",
        "DockingTabScrollPrevTooltip:Прокрутка влево",
        "DockingTabScrollNextTooltip:Прокрутка вправо",
        "DockingTabPinTooltip:Автоматически скрывать",
        "DockingTabCloseTooltip:Закрыть"};
            this.dockingTab.VisualStyle = C1.Win.C1Command.VisualStyle.Custom;
            this.dockingTab.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue;
            this.dockingTab.SelectedIndexChanged += new System.EventHandler(this.dockingTab_SelectedIndexChanged);
            // 
            // tabPageWork
            // 
            this.tabPageWork.CaptionText = "Транспорт";
            this.tabPageWork.Controls.Add(this.splitContainer1);
            this.tabPageWork.Location = new System.Drawing.Point(6, 24);
            this.tabPageWork.Name = "tabPageWork";
            this.tabPageWork.Size = new System.Drawing.Size(443, 723);
            this.tabPageWork.TabIndex = 4;
            this.tabPageWork.Text = "Транспорт";
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.grdWorkTransport);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.btnWorkDocRefresh);
            this.splitContainer1.Panel2.Controls.Add(this.btnWorkDocumentFilter);
            this.splitContainer1.Panel2.Controls.Add(this.grdWorkDocuments);
            this.splitContainer1.Panel2.Controls.Add(this.rangeDatesDocuments);
            this.splitContainer1.Size = new System.Drawing.Size(443, 723);
            this.splitContainer1.SplitterDistance = 338;
            this.splitContainer1.TabIndex = 0;
            // 
            // grdWorkTransport
            // 
            this.grdWorkTransport.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.grdWorkTransport.AllowEditing = false;
            this.grdWorkTransport.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this.grdWorkTransport.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdWorkTransport.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None;
            this.grdWorkTransport.ColumnInfo = "1,0,0,0,0,85,Columns:";
            this.grdWorkTransport.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
            this.grdWorkTransport.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.grdWorkTransport.Location = new System.Drawing.Point(3, 3);
            this.grdWorkTransport.Name = "grdWorkTransport";
            this.grdWorkTransport.Rows.Count = 2;
            this.grdWorkTransport.Rows.DefaultSize = 17;
            this.grdWorkTransport.Rows.Fixed = 2;
            this.grdWorkTransport.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.grdWorkTransport.Size = new System.Drawing.Size(436, 332);
            this.grdWorkTransport.StyleInfo = resources.GetString("grdWorkTransport.StyleInfo");
            this.grdWorkTransport.TabIndex = 0;
            this.grdWorkTransport.MouseClick += new System.Windows.Forms.MouseEventHandler(this.grdWorkTransport_MouseClick);
            this.grdWorkTransport.BeforeMouseDown += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.grdWorkTransport_BeforeMouseDown);
            this.grdWorkTransport.KeyDown += new System.Windows.Forms.KeyEventHandler(this.grdWorkTransport_KeyDown);
            this.grdWorkTransport.SelChange += new System.EventHandler(this.grdWorkTransport_SelChange);
            this.grdWorkTransport.DragOver += new System.Windows.Forms.DragEventHandler(this.grdWorkTransport_DragOver);
            this.grdWorkTransport.DragDrop += new System.Windows.Forms.DragEventHandler(this.grdWorkTransport_DragDrop);
            this.grdWorkTransport.MouseMove += new System.Windows.Forms.MouseEventHandler(this.grdWorkTransport_MouseMove);
            this.grdWorkTransport.GiveFeedback += new System.Windows.Forms.GiveFeedbackEventHandler(this.grdWorkTransport_GiveFeedback);
            // 
            // btnWorkDocumentFilter
            // 
            this.btnWorkDocumentFilter.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnWorkDocumentFilter.BackColor = System.Drawing.SystemColors.Control;
            this.btnWorkDocumentFilter.Image = global::GaldaTix.MapMarket.Properties.Resources.Фильтр22х22;
            this.btnWorkDocumentFilter.Location = new System.Drawing.Point(353, 5);
            this.btnWorkDocumentFilter.Name = "btnWorkDocumentFilter";
            this.btnWorkDocumentFilter.Size = new System.Drawing.Size(34, 31);
            this.btnWorkDocumentFilter.TabIndex = 2;
            this.btnWorkDocumentFilter.UseVisualStyleBackColor = true;
            this.btnWorkDocumentFilter.Click += new System.EventHandler(this.btnWorkDocumentFilter_Click);
            // 
            // grdWorkDocuments
            // 
            this.grdWorkDocuments.AllowEditing = false;
            this.grdWorkDocuments.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdWorkDocuments.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None;
            this.grdWorkDocuments.ColumnInfo = resources.GetString("grdWorkDocuments.ColumnInfo");
            this.grdWorkDocuments.DataSource = this.rSСписокдокументовдлякартыBindingSource;
            this.grdWorkDocuments.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
            this.grdWorkDocuments.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.grdWorkDocuments.Location = new System.Drawing.Point(3, 41);
            this.grdWorkDocuments.Name = "grdWorkDocuments";
            this.grdWorkDocuments.Rows.Count = 1;
            this.grdWorkDocuments.Rows.DefaultSize = 17;
            this.grdWorkDocuments.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.RowRange;
            this.grdWorkDocuments.Size = new System.Drawing.Size(433, 337);
            this.grdWorkDocuments.StyleInfo = resources.GetString("grdWorkDocuments.StyleInfo");
            this.grdWorkDocuments.TabIndex = 1;
            this.grdWorkDocuments.BeforeMouseDown += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.grdWorkDocuments_BeforeMouseDown);
            this.grdWorkDocuments.SelChange += new System.EventHandler(this.grdWorkDocuments_SelChange);
            this.grdWorkDocuments.DragOver += new System.Windows.Forms.DragEventHandler(this.grdWorkDocuments_DragOver);
            this.grdWorkDocuments.AfterSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.grdWorkDocuments_AfterSort);
            this.grdWorkDocuments.DragDrop += new System.Windows.Forms.DragEventHandler(this.grdWorkDocuments_DragDrop);
            this.grdWorkDocuments.MouseMove += new System.Windows.Forms.MouseEventHandler(this.grdWorkDocuments_MouseMove);
            this.grdWorkDocuments.GiveFeedback += new System.Windows.Forms.GiveFeedbackEventHandler(this.grdWorkDocuments_GiveFeedback);
            // 
            // rSСписокдокументовдлякартыBindingSource
            // 
            this.rSСписокдокументовдлякартыBindingSource.DataMember = "RS_Список_документов_для_карты";
            this.rSСписокдокументовдлякартыBindingSource.DataSource = this.marketDataSet;
            // 
            // marketDataSet
            // 
            this.marketDataSet.DataSetName = "MarketDataSet";
            this.marketDataSet.EnforceConstraints = false;
            this.marketDataSet.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema;
            // 
            // rangeDatesDocuments
            // 
            this.rangeDatesDocuments.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rangeDatesDocuments.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.rangeDatesDocuments.DynamicRaiseDateTimeChangeEvent = false;
            this.rangeDatesDocuments.EndDate = new System.DateTime(2007, 10, 12, 18, 27, 10, 109);
            this.rangeDatesDocuments.Location = new System.Drawing.Point(130, 8);
            this.rangeDatesDocuments.Name = "rangeDatesDocuments";
            this.rangeDatesDocuments.Size = new System.Drawing.Size(217, 27);
            this.rangeDatesDocuments.StartDate = new System.DateTime(2007, 10, 12, 18, 27, 10, 109);
            this.rangeDatesDocuments.TabIndex = 0;
            // 
            // tabPageAgentsOrders
            // 
            this.tabPageAgentsOrders.Controls.Add(this.dockingTabAgents);
            this.tabPageAgentsOrders.Location = new System.Drawing.Point(6, 24);
            this.tabPageAgentsOrders.Name = "tabPageAgentsOrders";
            this.tabPageAgentsOrders.Size = new System.Drawing.Size(443, 723);
            this.tabPageAgentsOrders.TabIndex = 7;
            this.tabPageAgentsOrders.Text = "Агенты";
            // 
            // dockingTabAgents
            // 
            this.dockingTabAgents.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.dockingTabAgents.Controls.Add(this.tabPageAgentsClientsBase);
            this.dockingTabAgents.Controls.Add(this.tabPageAgentsScheduleOfVisits);
            this.dockingTabAgents.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dockingTabAgents.Location = new System.Drawing.Point(0, 0);
            this.dockingTabAgents.Name = "dockingTabAgents";
            this.dockingTabAgents.SelectedIndex = 1;
            this.dockingTabAgents.SelectedTabBold = true;
            this.dockingTabAgents.Size = new System.Drawing.Size(443, 723);
            this.dockingTabAgents.TabIndex = 1;
            this.dockingTabAgents.TabLook = C1.Win.C1Command.ButtonLookFlags.Text;
            this.dockingTabAgents.TabsSpacing = -1;
            this.dockingTabAgents.TabStyle = C1.Win.C1Command.TabStyleEnum.Office2007;
            this.dockingTabAgents.VisualStyle = C1.Win.C1Command.VisualStyle.Custom;
            this.dockingTabAgents.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue;
            this.dockingTabAgents.SelectedIndexChanged += new System.EventHandler(this.dockingTabAgents_SelectedIndexChanged);
            // 
            // tabPageAgentsClientsBase
            // 
            this.tabPageAgentsClientsBase.Controls.Add(this.cbxShowCommitedOrders);
            this.tabPageAgentsClientsBase.Controls.Add(this.cbxAgentOrdersGridType);
            this.tabPageAgentsClientsBase.Controls.Add(this.selectDeselectAllAgentsOrders);
            this.tabPageAgentsClientsBase.Controls.Add(this.gridAgentsOrders);
            this.tabPageAgentsClientsBase.Controls.Add(this.btnAgentsOrdersFilter);
            this.tabPageAgentsClientsBase.Controls.Add(this.btnAgentsOrdersRefresh);
            this.tabPageAgentsClientsBase.Controls.Add(this.rangeDatesAgentsOrders);
            this.tabPageAgentsClientsBase.Location = new System.Drawing.Point(1, 24);
            this.tabPageAgentsClientsBase.Name = "tabPageAgentsClientsBase";
            this.tabPageAgentsClientsBase.Size = new System.Drawing.Size(441, 698);
            this.tabPageAgentsClientsBase.TabIndex = 0;
            this.tabPageAgentsClientsBase.Text = "Клиентская база";
            // 
            // cbxShowCommitedOrders
            // 
            this.cbxShowCommitedOrders.AutoSize = true;
            this.cbxShowCommitedOrders.Location = new System.Drawing.Point(3, 67);
            this.cbxShowCommitedOrders.Name = "cbxShowCommitedOrders";
            this.cbxShowCommitedOrders.Size = new System.Drawing.Size(238, 17);
            this.cbxShowCommitedOrders.TabIndex = 8;
            this.cbxShowCommitedOrders.Text = "отображать GPS подтверждения заказов";
            this.cbxShowCommitedOrders.UseVisualStyleBackColor = true;
            this.cbxShowCommitedOrders.CheckedChanged += new System.EventHandler(this.cbxShowCommitedOrders_CheckedChanged);
            // 
            // cbxAgentOrdersGridType
            // 
            this.cbxAgentOrdersGridType.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.cbxAgentOrdersGridType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxAgentOrdersGridType.FormattingEnabled = true;
            this.cbxAgentOrdersGridType.Items.AddRange(new object[] {
            "по заказам за указанный период",
            "по договорам"});
            this.cbxAgentOrdersGridType.Location = new System.Drawing.Point(3, 9);
            this.cbxAgentOrdersGridType.MaxDropDownItems = 3;
            this.cbxAgentOrdersGridType.Name = "cbxAgentOrdersGridType";
            this.cbxAgentOrdersGridType.Size = new System.Drawing.Size(210, 21);
            this.cbxAgentOrdersGridType.TabIndex = 7;
            this.cbxAgentOrdersGridType.SelectedIndexChanged += new System.EventHandler(this.cbxAgentOrdersGridType_SelectedIndexChanged);
            // 
            // selectDeselectAllAgentsOrders
            // 
            this.selectDeselectAllAgentsOrders.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.selectDeselectAllAgentsOrders.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.selectDeselectAllAgentsOrders.Location = new System.Drawing.Point(3, 685);
            this.selectDeselectAllAgentsOrders.Name = "selectDeselectAllAgentsOrders";
            this.selectDeselectAllAgentsOrders.Size = new System.Drawing.Size(438, 10);
            this.selectDeselectAllAgentsOrders.TabIndex = 6;
            this.selectDeselectAllAgentsOrders.ButtonClick += new System.EventHandler<GaldaTix.Controls.SelectDeselectButtonClickEventAgrs>(this.selectDeselectAllAgentsOrders_ButtonClick);
            // 
            // gridAgentsOrders
            // 
            this.gridAgentsOrders.AllowEditing = false;
            this.gridAgentsOrders.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gridAgentsOrders.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Fixed3D;
            this.gridAgentsOrders.ColumnInfo = resources.GetString("gridAgentsOrders.ColumnInfo");
            this.gridAgentsOrders.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.gridAgentsOrders.ExtendLastCol = true;
            this.gridAgentsOrders.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.gridAgentsOrders.Location = new System.Drawing.Point(3, 90);
            this.gridAgentsOrders.Name = "gridAgentsOrders";
            this.gridAgentsOrders.Rows.Count = 1;
            this.gridAgentsOrders.Rows.DefaultSize = 17;
            this.gridAgentsOrders.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.gridAgentsOrders.Size = new System.Drawing.Size(438, 593);
            this.gridAgentsOrders.StyleInfo = resources.GetString("gridAgentsOrders.StyleInfo");
            this.gridAgentsOrders.TabIndex = 5;
            this.gridAgentsOrders.Click += new System.EventHandler(this.gridAgentsOrders_Click);
            this.gridAgentsOrders.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.gridAgentsOrders_OwnerDrawCell);
            this.gridAgentsOrders.DoubleClick += new System.EventHandler(this.gridAgentsOrders_DoubleClick);
            // 
            // btnAgentsOrdersFilter
            // 
            this.btnAgentsOrdersFilter.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAgentsOrdersFilter.BackColor = System.Drawing.SystemColors.Control;
            this.btnAgentsOrdersFilter.Image = global::GaldaTix.MapMarket.Properties.Resources.Фильтр22х22;
            this.btnAgentsOrdersFilter.Location = new System.Drawing.Point(364, 3);
            this.btnAgentsOrdersFilter.Name = "btnAgentsOrdersFilter";
            this.btnAgentsOrdersFilter.Size = new System.Drawing.Size(34, 31);
            this.btnAgentsOrdersFilter.TabIndex = 3;
            this.btnAgentsOrdersFilter.UseVisualStyleBackColor = true;
            this.btnAgentsOrdersFilter.Click += new System.EventHandler(this.btnAgentsOrdersFilter_Click);
            // 
            // btnAgentsOrdersRefresh
            // 
            this.btnAgentsOrdersRefresh.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAgentsOrdersRefresh.BackColor = System.Drawing.SystemColors.Control;
            this.btnAgentsOrdersRefresh.Image = global::GaldaTix.MapMarket.Properties.Resources.refresh;
            this.btnAgentsOrdersRefresh.Location = new System.Drawing.Point(404, 3);
            this.btnAgentsOrdersRefresh.Name = "btnAgentsOrdersRefresh";
            this.btnAgentsOrdersRefresh.Size = new System.Drawing.Size(34, 31);
            this.btnAgentsOrdersRefresh.TabIndex = 0;
            this.btnAgentsOrdersRefresh.UseVisualStyleBackColor = true;
            this.btnAgentsOrdersRefresh.Click += new System.EventHandler(this.btnAgentsOrdersRefresh_Click);
            // 
            // rangeDatesAgentsOrders
            // 
            this.rangeDatesAgentsOrders.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rangeDatesAgentsOrders.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.rangeDatesAgentsOrders.DynamicRaiseDateTimeChangeEvent = false;
            this.rangeDatesAgentsOrders.EndDate = new System.DateTime(2008, 3, 26, 12, 14, 25, 893);
            this.rangeDatesAgentsOrders.Location = new System.Drawing.Point(3, 36);
            this.rangeDatesAgentsOrders.Name = "rangeDatesAgentsOrders";
            this.rangeDatesAgentsOrders.Size = new System.Drawing.Size(213, 26);
            this.rangeDatesAgentsOrders.StartDate = new System.DateTime(2008, 3, 26, 12, 14, 25, 908);
            this.rangeDatesAgentsOrders.TabIndex = 4;
            // 
            // tabPageAgentsScheduleOfVisits
            // 
            this.tabPageAgentsScheduleOfVisits.Controls.Add(this.btnRefreshScheduleAgents);
            this.tabPageAgentsScheduleOfVisits.Controls.Add(this.label11);
            this.tabPageAgentsScheduleOfVisits.Controls.Add(this.grdScheduleAgentClients);
            this.tabPageAgentsScheduleOfVisits.Controls.Add(this.grdScheduleWeekdays);
            this.tabPageAgentsScheduleOfVisits.Controls.Add(this.label10);
            this.tabPageAgentsScheduleOfVisits.Controls.Add(this.cbxScheduleAgents);
            this.tabPageAgentsScheduleOfVisits.Controls.Add(this.label9);
            this.tabPageAgentsScheduleOfVisits.Location = new System.Drawing.Point(1, 24);
            this.tabPageAgentsScheduleOfVisits.Name = "tabPageAgentsScheduleOfVisits";
            this.tabPageAgentsScheduleOfVisits.Size = new System.Drawing.Size(441, 698);
            this.tabPageAgentsScheduleOfVisits.TabIndex = 1;
            this.tabPageAgentsScheduleOfVisits.Text = "Расписание посещений";
            // 
            // btnRefreshScheduleAgents
            // 
            this.btnRefreshScheduleAgents.BackColor = System.Drawing.SystemColors.Control;
            this.btnRefreshScheduleAgents.Image = global::GaldaTix.MapMarket.Properties.Resources.refresh;
            this.btnRefreshScheduleAgents.Location = new System.Drawing.Point(404, 3);
            this.btnRefreshScheduleAgents.Name = "btnRefreshScheduleAgents";
            this.btnRefreshScheduleAgents.Size = new System.Drawing.Size(34, 31);
            this.btnRefreshScheduleAgents.TabIndex = 6;
            this.btnRefreshScheduleAgents.UseVisualStyleBackColor = true;
            this.btnRefreshScheduleAgents.Click += new System.EventHandler(this.btnRefreshScheduleAgents_Click);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(3, 363);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(54, 13);
            this.label11.TabIndex = 5;
            this.label11.Text = "Клиенты:";
            // 
            // grdScheduleAgentClients
            // 
            this.grdScheduleAgentClients.AllowEditing = false;
            this.grdScheduleAgentClients.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdScheduleAgentClients.AutoGenerateColumns = false;
            this.grdScheduleAgentClients.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None;
            this.grdScheduleAgentClients.ColumnInfo = "10,1,0,0,0,85,Columns:";
            this.grdScheduleAgentClients.ExtendLastCol = true;
            this.grdScheduleAgentClients.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.grdScheduleAgentClients.Location = new System.Drawing.Point(2, 379);
            this.grdScheduleAgentClients.Name = "grdScheduleAgentClients";
            this.grdScheduleAgentClients.Rows.DefaultSize = 17;
            this.grdScheduleAgentClients.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox;
            this.grdScheduleAgentClients.Size = new System.Drawing.Size(436, 316);
            this.grdScheduleAgentClients.StyleInfo = resources.GetString("grdScheduleAgentClients.StyleInfo");
            this.grdScheduleAgentClients.TabIndex = 4;
            this.grdScheduleAgentClients.MouseClick += new System.Windows.Forms.MouseEventHandler(this.grdScheduleAgentClients_MouseClick);
            // 
            // grdScheduleWeekdays
            // 
            this.grdScheduleWeekdays.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.grdScheduleWeekdays.AllowEditing = false;
            this.grdScheduleWeekdays.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this.grdScheduleWeekdays.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdScheduleWeekdays.AutoGenerateColumns = false;
            this.grdScheduleWeekdays.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.None;
            this.grdScheduleWeekdays.ColumnInfo = "1,0,0,0,0,85,Columns:";
            this.grdScheduleWeekdays.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.grdScheduleWeekdays.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
            this.grdScheduleWeekdays.ExtendLastCol = true;
            this.grdScheduleWeekdays.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
        
            this.grdScheduleWeekdays.Location = new System.Drawing.Point(2, 43);
            this.grdScheduleWeekdays.Name = "grdScheduleWeekdays";
            this.grdScheduleWeekdays.Rows.Count = 2;
            this.grdScheduleWeekdays.Rows.DefaultSize = 17;
            this.grdScheduleWeekdays.Rows.Fixed = 2;
            this.grdScheduleWeekdays.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.grdScheduleWeekdays.Size = new System.Drawing.Size(436, 317);
            this.grdScheduleWeekdays.StyleInfo = resources.GetString("grdScheduleWeekdays.StyleInfo");
            this.grdScheduleWeekdays.TabIndex = 3;
            this.grdScheduleWeekdays.MouseClick += new System.Windows.Forms.MouseEventHandler(this.grdScheduleWeekdays_MouseClick);
            this.grdScheduleWeekdays.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.grdScheduleWeekdays_OwnerDrawCell);
            this.grdScheduleWeekdays.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.grdScheduleWeekdays_MouseDoubleClick);
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(3, 27);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(70, 13);
            this.label10.TabIndex = 2;
            this.label10.Text = "Дни недели:";
            // 
            // cbxScheduleAgents
            // 
            this.cbxScheduleAgents.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxScheduleAgents.FormattingEnabled = true;
            this.cbxScheduleAgents.Location = new System.Drawing.Point(48, 3);
            this.cbxScheduleAgents.Name = "cbxScheduleAgents";
            this.cbxScheduleAgents.Size = new System.Drawing.Size(350, 21);
            this.cbxScheduleAgents.TabIndex = 1;
            this.cbxScheduleAgents.SelectionChangeCommitted += new System.EventHandler(this.cbxScheduleAgents_SelectionChangeCommitted);
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(3, 6);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(39, 13);
            this.label9.TabIndex = 0;
            this.label9.Text = "Агент:";
            // 
            // tabPageGpsObserve
            // 
            this.tabPageGpsObserve.Controls.Add(this.cbxObserveType);
            this.tabPageGpsObserve.Controls.Add(this.btnObserveRefresh);
            this.tabPageGpsObserve.Controls.Add(this.selectDeselectAllObserveItems);
            this.tabPageGpsObserve.Controls.Add(this.gridGpsDataSources);
            this.tabPageGpsObserve.Controls.Add(this.cbxGpsDataSource);
            this.tabPageGpsObserve.Controls.Add(this.rangeDatesGpsSources);
            this.tabPageGpsObserve.Location = new System.Drawing.Point(6, 24);
            this.tabPageGpsObserve.Name = "tabPageGpsObserve";
            this.tabPageGpsObserve.Size = new System.Drawing.Size(443, 723);
            this.tabPageGpsObserve.TabIndex = 8;
            this.tabPageGpsObserve.Text = "Мониторинг";
            // 
            // cbxObserveType
            // 
            this.cbxObserveType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxObserveType.FormattingEnabled = true;
            this.cbxObserveType.Items.AddRange(new object[] {
            "Маршрут",
            "Последнее положение"});
            this.cbxObserveType.Location = new System.Drawing.Point(4, 11);
            this.cbxObserveType.Name = "cbxObserveType";
            this.cbxObserveType.Size = new System.Drawing.Size(138, 21);
            this.cbxObserveType.TabIndex = 6;
            this.cbxObserveType.SelectedIndexChanged += new System.EventHandler(this.cbxObserveType_SelectedIndexChanged);
            // 
            // btnObserveRefresh
            // 
            this.btnObserveRefresh.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnObserveRefresh.BackColor = System.Drawing.SystemColors.Control;
            this.btnObserveRefresh.Image = global::GaldaTix.MapMarket.Properties.Resources.refresh;
            this.btnObserveRefresh.Location = new System.Drawing.Point(406, 4);
            this.btnObserveRefresh.Name = "btnObserveRefresh";
            this.btnObserveRefresh.Size = new System.Drawing.Size(34, 31);
            this.btnObserveRefresh.TabIndex = 5;
            this.btnObserveRefresh.UseVisualStyleBackColor = true;
            this.btnObserveRefresh.Click += new System.EventHandler(this.btnObserveRefresh_Click);
            // 
            // selectDeselectAllObserveItems
            // 
            this.selectDeselectAllObserveItems.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.selectDeselectAllObserveItems.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.selectDeselectAllObserveItems.Location = new System.Drawing.Point(3, 709);
            this.selectDeselectAllObserveItems.Name = "selectDeselectAllObserveItems";
            this.selectDeselectAllObserveItems.Size = new System.Drawing.Size(438, 10);
            this.selectDeselectAllObserveItems.TabIndex = 4;
            this.selectDeselectAllObserveItems.ButtonClick += new System.EventHandler<GaldaTix.Controls.SelectDeselectButtonClickEventAgrs>(this.selectDeselectGpsSources_ButtonClick);
            // 
            // gridGpsDataSources
            // 
            this.gridGpsDataSources.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gridGpsDataSources.ColumnInfo = resources.GetString("gridGpsDataSources.ColumnInfo");
            this.gridGpsDataSources.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.gridGpsDataSources.ExtendLastCol = true;
            this.gridGpsDataSources.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.gridGpsDataSources.Location = new System.Drawing.Point(3, 68);
            this.gridGpsDataSources.Name = "gridGpsDataSources";
            this.gridGpsDataSources.Rows.Count = 1;
            this.gridGpsDataSources.Rows.DefaultSize = 17;
            this.gridGpsDataSources.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.gridGpsDataSources.Size = new System.Drawing.Size(437, 644);
            this.gridGpsDataSources.StyleInfo = resources.GetString("gridGpsDataSources.StyleInfo");
            this.gridGpsDataSources.TabIndex = 3;
            this.gridGpsDataSources.MouseDown += new System.Windows.Forms.MouseEventHandler(this.gridGpsDataSources_MouseDown);
            this.gridGpsDataSources.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.gridGpsDataSources_OwnerDrawCell);
            this.gridGpsDataSources.DoubleClick += new System.EventHandler(this.gridGpsDataSources_DoubleClick);
            // 
            // cbxGpsDataSource
            // 
            this.cbxGpsDataSource.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.cbxGpsDataSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbxGpsDataSource.FormattingEnabled = true;
            this.cbxGpsDataSource.Items.AddRange(new object[] {
            "Агенты",
            "Транспорт"});
            this.cbxGpsDataSource.Location = new System.Drawing.Point(190, 41);
            this.cbxGpsDataSource.Name = "cbxGpsDataSource";
            this.cbxGpsDataSource.Size = new System.Drawing.Size(250, 21);
            this.cbxGpsDataSource.TabIndex = 2;
            this.cbxGpsDataSource.SelectedIndexChanged += new System.EventHandler(this.cbxGpsDataSource_SelectedIndexChanged);
            // 
            // rangeDatesGpsSources
            // 
            this.rangeDatesGpsSources.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rangeDatesGpsSources.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.rangeDatesGpsSources.DynamicRaiseDateTimeChangeEvent = false;
            this.rangeDatesGpsSources.EndDate = new System.DateTime(2008, 6, 10, 13, 9, 53, 476);
            this.rangeDatesGpsSources.Location = new System.Drawing.Point(187, 9);
            this.rangeDatesGpsSources.Name = "rangeDatesGpsSources";
            this.rangeDatesGpsSources.Size = new System.Drawing.Size(213, 26);
            this.rangeDatesGpsSources.StartDate = new System.DateTime(2008, 6, 10, 13, 9, 53, 492);
            this.rangeDatesGpsSources.TabIndex = 0;
            // 
            // tabPageClients
            // 
            this.tabPageClients.Controls.Add(this.cbxWorkListRange);
            this.tabPageClients.Controls.Add(this.grdClients);
            this.tabPageClients.Controls.Add(this.label7);
            this.tabPageClients.Controls.Add(this.txtClientsFilter);
            this.tabPageClients.Controls.Add(this.btnClientFilter);
            this.tabPageClients.Location = new System.Drawing.Point(6, 24);
            this.tabPageClients.Name = "tabPageClients";
            this.tabPageClients.Size = new System.Drawing.Size(443, 723);
            this.tabPageClients.TabIndex = 2;
            this.tabPageClients.Text = "Клиенты";
            // 
            // cbxWorkListRange
            // 
            this.cbxWorkListRange.AutoSize = true;
            this.cbxWorkListRange.Location = new System.Drawing.Point(3, 11);
            this.cbxWorkListRange.Name = "cbxWorkListRange";
            this.cbxWorkListRange.Size = new System.Drawing.Size(178, 17);
            this.cbxWorkListRange.TabIndex = 7;
            this.cbxWorkListRange.Text = "Ограничить рабочим списком";
            this.cbxWorkListRange.UseVisualStyleBackColor = true;
            this.cbxWorkListRange.CheckedChanged += new System.EventHandler(this.cbxWorkListRange_CheckedChanged);
            // 
            // grdClients
            // 
            this.grdClients.AllowEditing = false;
            this.grdClients.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdClients.AutoResize = false;
            this.grdClients.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Fixed3D;
            this.grdClients.ColumnInfo = resources.GetString("grdClients.ColumnInfo");
            this.grdClients.DataSource = this.rSСписокпартнеровдлякартыBindingSource;
            this.grdClients.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.grdClients.Location = new System.Drawing.Point(3, 60);
            this.grdClients.Name = "grdClients";
            this.grdClients.Rows.Count = 1;
            this.grdClients.Rows.DefaultSize = 17;
            this.grdClients.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.grdClients.Size = new System.Drawing.Size(437, 660);
            this.grdClients.StyleInfo = resources.GetString("grdClients.StyleInfo");
            this.grdClients.TabIndex = 0;
            this.grdClients.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.grdClients_OwnerDrawCell);
            this.grdClients.SelChange += new System.EventHandler(this.grdClients_SelChange);
            this.grdClients.AfterSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.grdClients_AfterSort);
            this.grdClients.BeforeSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.grdClients_BeforeSort);
            // 
            // rSСписокпартнеровдлякартыBindingSource
            // 
            this.rSСписокпартнеровдлякартыBindingSource.DataMember = "RS_Список_партнеров_для_карты";
            this.rSСписокпартнеровдлякартыBindingSource.DataSource = this.marketDataSet;
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(38, 37);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(42, 13);
            this.label7.TabIndex = 6;
            this.label7.Text = "Поиск:";
            // 
            // txtClientsFilter
            // 
            this.txtClientsFilter.Location = new System.Drawing.Point(86, 34);
            this.txtClientsFilter.Name = "txtClientsFilter";
            this.txtClientsFilter.Size = new System.Drawing.Size(171, 20);
            this.txtClientsFilter.TabIndex = 5;
            this.txtClientsFilter.TextChanged += new System.EventHandler(this.txtClientsFilter_TextChanged);
            // 
            // btnClientFilter
            // 
            this.btnClientFilter.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClientFilter.BackColor = System.Drawing.SystemColors.Control;
            this.btnClientFilter.Image = global::GaldaTix.MapMarket.Properties.Resources.Фильтр22х22;
            this.btnClientFilter.Location = new System.Drawing.Point(406, 3);
            this.btnClientFilter.Name = "btnClientFilter";
            this.btnClientFilter.Size = new System.Drawing.Size(34, 31);
            this.btnClientFilter.TabIndex = 1;
            this.btnClientFilter.UseVisualStyleBackColor = true;
            this.btnClientFilter.Click += new System.EventHandler(this.btnClientFilter_Click);
            // 
            // tabPageWarehouse
            // 
            this.tabPageWarehouse.Controls.Add(this.grdWarehouses);
            this.tabPageWarehouse.Controls.Add(this.btnWarehouseFilter);
            this.tabPageWarehouse.Location = new System.Drawing.Point(6, 24);
            this.tabPageWarehouse.Name = "tabPageWarehouse";
            this.tabPageWarehouse.Size = new System.Drawing.Size(443, 723);
            this.tabPageWarehouse.TabIndex = 2;
            this.tabPageWarehouse.Text = "Склады";
            // 
            // grdWarehouses
            // 
            this.grdWarehouses.AllowEditing = false;
            this.grdWarehouses.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdWarehouses.AutoResize = false;
            this.grdWarehouses.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Fixed3D;
            this.grdWarehouses.ColumnInfo = resources.GetString("grdWarehouses.ColumnInfo");
            this.grdWarehouses.DataSource = this.rSСписокскладовдлякартыBindingSource;
            this.grdWarehouses.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.grdWarehouses.Location = new System.Drawing.Point(3, 36);
            this.grdWarehouses.Name = "grdWarehouses";
            this.grdWarehouses.Rows.Count = 1;
            this.grdWarehouses.Rows.DefaultSize = 17;
            this.grdWarehouses.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.grdWarehouses.Size = new System.Drawing.Size(437, 688);
            this.grdWarehouses.StyleInfo = resources.GetString("grdWarehouses.StyleInfo");
            this.grdWarehouses.TabIndex = 3;
            this.grdWarehouses.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.grdWarehouses_OwnerDrawCell);
            this.grdWarehouses.SelChange += new System.EventHandler(this.grdWarehouses_SelChange);
            this.grdWarehouses.AfterSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.grdWarehouses_AfterSort);
            this.grdWarehouses.BeforeSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.grdWarehouses_BeforeSort);
            // 
            // rSСписокскладовдлякартыBindingSource
            // 
            this.rSСписокскладовдлякартыBindingSource.DataMember = "RS_Список_складов_для_карты";
            this.rSСписокскладовдлякартыBindingSource.DataSource = this.marketDataSet;
            // 
            // btnWarehouseFilter
            // 
            this.btnWarehouseFilter.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnWarehouseFilter.BackColor = System.Drawing.SystemColors.Control;
            this.btnWarehouseFilter.Image = global::GaldaTix.MapMarket.Properties.Resources.Фильтр22х22;
            this.btnWarehouseFilter.Location = new System.Drawing.Point(406, 3);
            this.btnWarehouseFilter.Name = "btnWarehouseFilter";
            this.btnWarehouseFilter.Size = new System.Drawing.Size(34, 31);
            this.btnWarehouseFilter.TabIndex = 2;
            this.btnWarehouseFilter.UseVisualStyleBackColor = true;
            this.btnWarehouseFilter.Click += new System.EventHandler(this.btnWarehouseFilter_Click);
            // 
            // tabPageSettings
            // 
            this.tabPageSettings.Controls.Add(this.dockingTabSettings);
            this.tabPageSettings.Location = new System.Drawing.Point(6, 24);
            this.tabPageSettings.Name = "tabPageSettings";
            this.tabPageSettings.Size = new System.Drawing.Size(443, 723);
            this.tabPageSettings.TabIndex = 3;
            this.tabPageSettings.Text = "Настройка";
            // 
            // dockingTabSettings
            // 
            this.dockingTabSettings.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.dockingTabSettings.Controls.Add(this.tabPageSettingsApplication);
            this.dockingTabSettings.Controls.Add(this.tabPageSettingsMap);
            this.dockingTabSettings.Controls.Add(this.tabPageSettingsTransport);
            this.dockingTabSettings.Controls.Add(this.tabPageSettingsAgents);
            this.dockingTabSettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dockingTabSettings.Location = new System.Drawing.Point(0, 0);
            this.dockingTabSettings.Name = "dockingTabSettings";
            this.dockingTabSettings.SelectedIndex = 3;
            this.dockingTabSettings.SelectedTabBold = true;
            this.dockingTabSettings.Size = new System.Drawing.Size(443, 723);
            this.dockingTabSettings.TabIndex = 1;
            this.dockingTabSettings.TabLook = C1.Win.C1Command.ButtonLookFlags.Text;
            this.dockingTabSettings.TabsSpacing = -1;
            this.dockingTabSettings.TabStyle = C1.Win.C1Command.TabStyleEnum.Office2007;
            this.dockingTabSettings.VisualStyle = C1.Win.C1Command.VisualStyle.Custom;
            this.dockingTabSettings.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue;
            this.dockingTabSettings.SelectedIndexChanged += new System.EventHandler(this.dockingTabSettings_SelectedIndexChanged);
            // 
            // tabPageSettingsApplication
            // 
            this.tabPageSettingsApplication.Controls.Add(this.propertyGridSettings);
            this.tabPageSettingsApplication.Location = new System.Drawing.Point(1, 24);
            this.tabPageSettingsApplication.Name = "tabPageSettingsApplication";
            this.tabPageSettingsApplication.Size = new System.Drawing.Size(441, 698);
            this.tabPageSettingsApplication.TabIndex = 0;
            this.tabPageSettingsApplication.Text = "Общие";
            // 
            // propertyGridSettings
            // 
            this.propertyGridSettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.propertyGridSettings.LineColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.propertyGridSettings.Location = new System.Drawing.Point(0, 0);
            this.propertyGridSettings.Name = "propertyGridSettings";
            this.propertyGridSettings.PropertySort = System.Windows.Forms.PropertySort.Categorized;
            this.propertyGridSettings.Size = new System.Drawing.Size(441, 698);
            this.propertyGridSettings.TabIndex = 1;
            // 
            // tabPageSettingsMap
            // 
            this.tabPageSettingsMap.Controls.Add(this.groupBox4);
            this.tabPageSettingsMap.Controls.Add(this.groupBox3);
            this.tabPageSettingsMap.Controls.Add(this.bindingGroupBox);
            this.tabPageSettingsMap.Controls.Add(this.groupBox1);
            this.tabPageSettingsMap.Location = new System.Drawing.Point(1, 24);
            this.tabPageSettingsMap.Name = "tabPageSettingsMap";
            this.tabPageSettingsMap.Size = new System.Drawing.Size(441, 698);
            this.tabPageSettingsMap.TabIndex = 3;
            this.tabPageSettingsMap.Text = "Карта";
            // 
            // groupBox4
            // 
            this.groupBox4.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox4.Controls.Add(this.btnRefreshMapList);
            this.groupBox4.Controls.Add(this.label8);
            this.groupBox4.Controls.Add(this.grdMaps);
            this.groupBox4.Location = new System.Drawing.Point(12, 390);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(416, 268);
            this.groupBox4.TabIndex = 9;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Переключение карт";
            // 
            // btnRefreshMapList
            // 
            this.btnRefreshMapList.BackColor = System.Drawing.SystemColors.Control;
            this.btnRefreshMapList.Location = new System.Drawing.Point(12, 239);
            this.btnRefreshMapList.Name = "btnRefreshMapList";
            this.btnRefreshMapList.Size = new System.Drawing.Size(75, 23);
            this.btnRefreshMapList.TabIndex = 2;
            this.btnRefreshMapList.Text = "Обновить";
            this.btnRefreshMapList.UseVisualStyleBackColor = true;
            this.btnRefreshMapList.Click += new System.EventHandler(this.btnRefreshMapList_Click);
            // 
            // label8
            // 
            this.label8.Location = new System.Drawing.Point(9, 16);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(146, 23);
            this.label8.TabIndex = 1;
            this.label8.Text = "Список доступных карт:";
            // 
            // grdMaps
            // 
            this.grdMaps.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.grdMaps.AllowEditing = false;
            this.grdMaps.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this.grdMaps.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdMaps.ColumnInfo = resources.GetString("grdMaps.ColumnInfo");
            this.grdMaps.ExtendLastCol = true;
            this.grdMaps.Location = new System.Drawing.Point(9, 42);
            this.grdMaps.Name = "grdMaps";
            this.grdMaps.Rows.DefaultSize = 17;
            this.grdMaps.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.grdMaps.Size = new System.Drawing.Size(398, 191);
            this.grdMaps.StyleInfo = resources.GetString("grdMaps.StyleInfo");
            this.grdMaps.TabIndex = 0;
            this.grdMaps.Click += new System.EventHandler(this.grdMaps_Click);
            // 
            // groupBox3
            // 
            this.groupBox3.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox3.Controls.Add(this.lblMapLong);
            this.groupBox3.Controls.Add(this.lblMapLat);
            this.groupBox3.Controls.Add(this.lblMapY);
            this.groupBox3.Controls.Add(this.lblMapX);
            this.groupBox3.Controls.Add(this.label6);
            this.groupBox3.Controls.Add(this.label3);
            this.groupBox3.Controls.Add(this.label5);
            this.groupBox3.Controls.Add(this.label4);
            this.groupBox3.Location = new System.Drawing.Point(12, 319);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Padding = new System.Windows.Forms.Padding(6);
            this.groupBox3.Size = new System.Drawing.Size(416, 65);
            this.groupBox3.TabIndex = 8;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Координаты";
            // 
            // lblMapLong
            // 
            this.lblMapLong.Location = new System.Drawing.Point(241, 19);
            this.lblMapLong.Name = "lblMapLong";
            this.lblMapLong.Size = new System.Drawing.Size(123, 13);
            this.lblMapLong.TabIndex = 4;
            // 
            // lblMapLat
            // 
            this.lblMapLat.Location = new System.Drawing.Point(241, 43);
            this.lblMapLat.Name = "lblMapLat";
            this.lblMapLat.Size = new System.Drawing.Size(123, 13);
            this.lblMapLat.TabIndex = 4;
            // 
            // lblMapY
            // 
            this.lblMapY.Location = new System.Drawing.Point(WarehouseDelta, 43);
            this.lblMapY.Name = "lblMapY";
            this.lblMapY.Size = new System.Drawing.Size(123, 13);
            this.lblMapY.TabIndex = 4;
            // 
            // lblMapX
            // 
            this.lblMapX.Location = new System.Drawing.Point(WarehouseDelta, 19);
            this.lblMapX.Name = "lblMapX";
            this.lblMapX.Size = new System.Drawing.Size(123, 13);
            this.lblMapX.TabIndex = 4;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(182, 19);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(53, 13);
            this.label6.TabIndex = 3;
            this.label6.Text = "Долгота:";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(187, 43);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(48, 13);
            this.label3.TabIndex = 2;
            this.label3.Text = "Широта:";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(9, 43);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(17, 13);
            this.label5.TabIndex = 1;
            this.label5.Text = "Y:";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(9, 19);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(17, 13);
            this.label4.TabIndex = 1;
            this.label4.Text = "X:";
            // 
            // bindingGroupBox
            // 
            this.bindingGroupBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.bindingGroupBox.Controls.Add(this.allowBindingButton);
            this.bindingGroupBox.Controls.Add(this.btnLoadOziMap);
            this.bindingGroupBox.Controls.Add(this.label2);
            this.bindingGroupBox.Controls.Add(this.grdControlPoints);
            this.bindingGroupBox.Controls.Add(this.btnBind);
            this.bindingGroupBox.Location = new System.Drawing.Point(12, 100);
            this.bindingGroupBox.Name = "bindingGroupBox";
            this.bindingGroupBox.Padding = new System.Windows.Forms.Padding(6);
            this.bindingGroupBox.Size = new System.Drawing.Size(416, 213);
            this.bindingGroupBox.TabIndex = 7;
            this.bindingGroupBox.TabStop = false;
            this.bindingGroupBox.Text = "Привязка";
            // 
            // allowBindingButton
            // 
            this.allowBindingButton.BackColor = System.Drawing.SystemColors.Control;
            this.allowBindingButton.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.allowBindingButton.ForeColor = System.Drawing.Color.Red;
            this.allowBindingButton.Location = new System.Drawing.Point(89, 95);
            this.allowBindingButton.Name = "allowBindingButton";
            this.allowBindingButton.Size = new System.Drawing.Size(198, 23);
            this.allowBindingButton.TabIndex = 6;
            this.allowBindingButton.Text = "Включить режим привязки";
            this.allowBindingButton.UseVisualStyleBackColor = true;
            this.allowBindingButton.Visible = false;
            this.allowBindingButton.Click += new System.EventHandler(this.allowBindingButton_Click);
            // 
            // btnLoadOziMap
            // 
            this.btnLoadOziMap.BackColor = System.Drawing.SystemColors.Control;
            this.btnLoadOziMap.Location = new System.Drawing.Point(97, 176);
            this.btnLoadOziMap.Name = "btnLoadOziMap";
            this.btnLoadOziMap.Size = new System.Drawing.Size(75, 23);
            this.btnLoadOziMap.TabIndex = 5;
            this.btnLoadOziMap.Text = "Загрузить...";
            this.btnLoadOziMap.UseVisualStyleBackColor = true;
            this.btnLoadOziMap.Click += new System.EventHandler(this.btnLoadOziMap_Click);
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(9, 19);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(100, 23);
            this.label2.TabIndex = 3;
            this.label2.Text = "Точки привязки:";
            // 
            // grdControlPoints
            // 
            this.grdControlPoints.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.grdControlPoints.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
            this.grdControlPoints.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdControlPoints.ColumnInfo = "2,1,0,0,0,85,Columns:";
            this.grdControlPoints.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.grdControlPoints.Enabled = false;
            this.grdControlPoints.Location = new System.Drawing.Point(9, 45);
            this.grdControlPoints.Name = "grdControlPoints";
            this.grdControlPoints.Rows.Count = 2;
            this.grdControlPoints.Rows.DefaultSize = 17;
            this.grdControlPoints.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal;
            this.grdControlPoints.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Column;
            this.grdControlPoints.ShowSort = false;
            this.grdControlPoints.Size = new System.Drawing.Size(398, 122);
            this.grdControlPoints.StyleInfo = resources.GetString("grdControlPoints.StyleInfo");
            this.grdControlPoints.TabIndex = 2;
            this.grdControlPoints.AfterSelChange += new C1.Win.C1FlexGrid.RangeEventHandler(this.grdControlPoints_AfterSelChange);
            this.grdControlPoints.StartEdit += new C1.Win.C1FlexGrid.RowColEventHandler(this.grdControlPoints_StartEdit);
            this.grdControlPoints.AfterEdit += new C1.Win.C1FlexGrid.RowColEventHandler(this.grdControlPoints_AfterEdit);
            this.grdControlPoints.AfterScroll += new C1.Win.C1FlexGrid.RangeEventHandler(this.grdControlPoints_AfterScroll);
            this.grdControlPoints.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.grdControlPoints_OwnerDrawCell);
            this.grdControlPoints.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.grdControlPoints_KeyPress);
            // 
            // btnBind
            // 
            this.btnBind.BackColor = System.Drawing.SystemColors.Control;
            this.btnBind.Enabled = false;
            this.btnBind.Location = new System.Drawing.Point(12, 176);
            this.btnBind.Margin = new System.Windows.Forms.Padding(6);
            this.btnBind.Name = "btnBind";
            this.btnBind.Size = new System.Drawing.Size(75, 23);
            this.btnBind.TabIndex = 4;
            this.btnBind.Text = "Привязать";
            this.btnBind.UseVisualStyleBackColor = true;
            this.btnBind.Click += new System.EventHandler(this.btnBind_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.lblMapSize);
            this.groupBox1.Controls.Add(this.btnOpenMap);
            this.groupBox1.Controls.Add(this.btnCloseMap);
            this.groupBox1.Controls.Add(this.btnCreateMap);
            this.groupBox1.Location = new System.Drawing.Point(12, 6);
            this.groupBox1.Margin = new System.Windows.Forms.Padding(6);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(416, 85);
            this.groupBox1.TabIndex = 6;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Карта";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(9, 60);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(49, 13);
            this.label1.TabIndex = 4;
            this.label1.Text = "Размер:";
            // 
            // lblMapSize
            // 
            this.lblMapSize.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblMapSize.Location = new System.Drawing.Point(64, 60);
            this.lblMapSize.Name = "lblMapSize";
            this.lblMapSize.Size = new System.Drawing.Size(236, 13);
            this.lblMapSize.TabIndex = 3;
            // 
            // btnOpenMap
            // 
            this.btnOpenMap.BackColor = System.Drawing.SystemColors.Control;
            this.btnOpenMap.Location = new System.Drawing.Point(96, 22);
            this.btnOpenMap.Name = "btnOpenMap";
            this.btnOpenMap.Size = new System.Drawing.Size(75, 23);
            this.btnOpenMap.TabIndex = 2;
            this.btnOpenMap.Text = "Открыть...";
            this.btnOpenMap.UseVisualStyleBackColor = true;
            this.btnOpenMap.Click += new System.EventHandler(this.btnOpenMap_Click);
            // 
            // btnCloseMap
            // 
            this.btnCloseMap.BackColor = System.Drawing.SystemColors.Control;
            this.btnCloseMap.Location = new System.Drawing.Point(180, 22);
            this.btnCloseMap.Margin = new System.Windows.Forms.Padding(6);
            this.btnCloseMap.Name = "btnCloseMap";
            this.btnCloseMap.Size = new System.Drawing.Size(75, 23);
            this.btnCloseMap.TabIndex = 1;
            this.btnCloseMap.Text = "Закрыть";
            this.btnCloseMap.UseVisualStyleBackColor = true;
            this.btnCloseMap.Click += new System.EventHandler(this.btnCloseMap_Click);
            // 
            // btnCreateMap
            // 
            this.btnCreateMap.AutoSize = true;
            this.btnCreateMap.BackColor = System.Drawing.SystemColors.Control;
            this.btnCreateMap.Location = new System.Drawing.Point(12, 22);
            this.btnCreateMap.Margin = new System.Windows.Forms.Padding(6);
            this.btnCreateMap.Name = "btnCreateMap";
            this.btnCreateMap.Size = new System.Drawing.Size(75, 23);
            this.btnCreateMap.TabIndex = 0;
            this.btnCreateMap.Text = "Создать...";
            this.btnCreateMap.UseVisualStyleBackColor = true;
            this.btnCreateMap.Click += new System.EventHandler(this.btnLoadImage_Click);
            // 
            // tabPageSettingsTransport
            // 
            this.tabPageSettingsTransport.Controls.Add(this.btnColoring);
            this.tabPageSettingsTransport.Controls.Add(this.grdTransport);
            this.tabPageSettingsTransport.Location = new System.Drawing.Point(1, 24);
            this.tabPageSettingsTransport.Name = "tabPageSettingsTransport";
            this.tabPageSettingsTransport.Size = new System.Drawing.Size(441, 698);
            this.tabPageSettingsTransport.TabIndex = 1;
            this.tabPageSettingsTransport.Text = "Транcпорт";
            // 
            // btnColoring
            // 
            this.btnColoring.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnColoring.BackColor = System.Drawing.SystemColors.Control;
            this.btnColoring.Location = new System.Drawing.Point(356, 3);
            this.btnColoring.Name = "btnColoring";
            this.btnColoring.Size = new System.Drawing.Size(75, 31);
            this.btnColoring.TabIndex = 4;
            this.btnColoring.Text = "Раскраска";
            this.btnColoring.UseVisualStyleBackColor = true;
            this.btnColoring.Click += new System.EventHandler(this.btnColoring_Click);
            // 
            // grdTransport
            // 
            this.grdTransport.AllowEditing = false;
            this.grdTransport.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdTransport.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Fixed3D;
            this.grdTransport.ColumnInfo = resources.GetString("grdTransport.ColumnInfo");
            this.grdTransport.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.grdTransport.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.grdTransport.Location = new System.Drawing.Point(2, 40);
            this.grdTransport.Name = "grdTransport";
            this.grdTransport.Rows.Count = 1;
            this.grdTransport.Rows.DefaultSize = 17;
            this.grdTransport.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.grdTransport.Size = new System.Drawing.Size(437, 656);
            this.grdTransport.StyleInfo = resources.GetString("grdTransport.StyleInfo");
            this.grdTransport.TabIndex = 3;
            this.grdTransport.Click += new System.EventHandler(this.grdTransport_Click);
            this.grdTransport.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.grdTransport_OwnerDrawCell);
            this.grdTransport.DoubleClick += new System.EventHandler(this.grdTransport_DoubleClick);
            // 
            // tabPageSettingsAgents
            // 
            this.tabPageSettingsAgents.Controls.Add(this.btnAgentsColoring);
            this.tabPageSettingsAgents.Controls.Add(this.gridAgents);
            this.tabPageSettingsAgents.Location = new System.Drawing.Point(1, 24);
            this.tabPageSettingsAgents.Name = "tabPageSettingsAgents";
            this.tabPageSettingsAgents.Size = new System.Drawing.Size(441, 698);
            this.tabPageSettingsAgents.TabIndex = 2;
            this.tabPageSettingsAgents.Text = "Агенты";
            // 
            // btnAgentsColoring
            // 
            this.btnAgentsColoring.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAgentsColoring.BackColor = System.Drawing.SystemColors.Control;
            this.btnAgentsColoring.Location = new System.Drawing.Point(356, 3);
            this.btnAgentsColoring.Name = "btnAgentsColoring";
            this.btnAgentsColoring.Size = new System.Drawing.Size(75, 31);
            this.btnAgentsColoring.TabIndex = 4;
            this.btnAgentsColoring.Text = "Раскраска";
            this.btnAgentsColoring.UseVisualStyleBackColor = true;
            this.btnAgentsColoring.Click += new System.EventHandler(this.btnAgentsColoring_Click);
            // 
            // gridAgents
            // 
            this.gridAgents.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.gridAgents.AllowEditing = false;
            this.gridAgents.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gridAgents.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.Fixed3D;
            this.gridAgents.ColumnInfo = resources.GetString("gridAgents.ColumnInfo");
            this.gridAgents.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw;
            this.gridAgents.ExtendLastCol = true;
            this.gridAgents.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.gridAgents.Location = new System.Drawing.Point(2, 40);
            this.gridAgents.Name = "gridAgents";
            this.gridAgents.Rows.Count = 1;
            this.gridAgents.Rows.DefaultSize = 17;
            this.gridAgents.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.gridAgents.Size = new System.Drawing.Size(437, 656);
            this.gridAgents.StyleInfo = resources.GetString("gridAgents.StyleInfo");
            this.gridAgents.TabIndex = 3;
            this.gridAgents.OwnerDrawCell += new C1.Win.C1FlexGrid.OwnerDrawCellEventHandler(this.gridAgents_OwnerDrawCell);
            this.gridAgents.DoubleClick += new System.EventHandler(this.gridAgents_DoubleClick);
            // 
            // ctxGridGpsSource
            // 
            this.ctxGridGpsSource.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.GpsTrackUnloadToolStripMenuItem,
            this.GpsTrackLoadToolStripMenuItem,
            this.toolStripMenuItem1,
            this.GpsTrackDeleteToolStripMenuItem});
            this.ctxGridGpsSource.Name = "ctxGridGpsSource";
            this.ctxGridGpsSource.Size = new System.Drawing.Size(141, 76);
            // 
            // GpsTrackUnloadToolStripMenuItem
            // 
            this.GpsTrackUnloadToolStripMenuItem.Name = "GpsTrackUnloadToolStripMenuItem";
            this.GpsTrackUnloadToolStripMenuItem.Size = new System.Drawing.Size(140, 22);
            this.GpsTrackUnloadToolStripMenuItem.Text = "Выгрузить...";
            this.GpsTrackUnloadToolStripMenuItem.Click += new System.EventHandler(this.GpsTrackUnloadToolStripMenuItem_Click);
            // 
            // GpsTrackLoadToolStripMenuItem
            // 
            this.GpsTrackLoadToolStripMenuItem.Name = "GpsTrackLoadToolStripMenuItem";
            this.GpsTrackLoadToolStripMenuItem.Size = new System.Drawing.Size(140, 22);
            this.GpsTrackLoadToolStripMenuItem.Text = "Загрузить...";
            this.GpsTrackLoadToolStripMenuItem.Click += new System.EventHandler(this.GpsTrackLoadToolStripMenuItem_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(137, 6);
            // 
            // GpsTrackDeleteToolStripMenuItem
            // 
            this.GpsTrackDeleteToolStripMenuItem.Name = "GpsTrackDeleteToolStripMenuItem";
            this.GpsTrackDeleteToolStripMenuItem.Size = new System.Drawing.Size(140, 22);
            this.GpsTrackDeleteToolStripMenuItem.Text = "Удалить...";
            this.GpsTrackDeleteToolStripMenuItem.Click += new System.EventHandler(this.GpsTrackDeleteToolStripMenuItem_Click);
            // 
            // c1CommandHolder1
            // 
            this.c1CommandHolder1.Commands.Add(this.cmdSelection);
            this.c1CommandHolder1.Commands.Add(this.mnuSelect);
            this.c1CommandHolder1.Commands.Add(this.c1Command1);
            this.c1CommandHolder1.Commands.Add(this.cmdSelectRectangle);
            this.c1CommandHolder1.Commands.Add(this.cmdSelectLasso);
            this.c1CommandHolder1.Commands.Add(this.cmdSelectEllipse);
            this.c1CommandHolder1.Commands.Add(this.mnuFilterSelection);
            this.c1CommandHolder1.Commands.Add(this.SelectAllocated);
            this.c1CommandHolder1.Commands.Add(this.cmdSelectAllocated);
            this.c1CommandHolder1.Commands.Add(this.c1Command2);
            this.c1CommandHolder1.Commands.Add(this.c1CommandControl1);
            this.c1CommandHolder1.Commands.Add(this.c1Command3);
            this.c1CommandHolder1.Commands.Add(this.c1Command4);
            this.c1CommandHolder1.Owner = this;
            // 
            // cmdSelection
            // 
            this.cmdSelection.DropDown = true;
            this.cmdSelection.Name = "cmdSelection";
            this.cmdSelection.Text = "Выделение";
            // 
            // mnuSelect
            // 
            this.mnuSelect.CommandLinks.AddRange(new C1.Win.C1Command.C1CommandLink[] {
            this.cmdLinkSelectionRectangle,
            this.cmdLinkSelectionEllipse,
            this.cmdLinkSelectionLasso});
            this.mnuSelect.HideNonRecentLinks = false;
            this.mnuSelect.Name = "mnuSelect";
            this.mnuSelect.ShowToolTips = true;
            this.mnuSelect.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue;
            // 
            // cmdLinkSelectionRectangle
            // 
            this.cmdLinkSelectionRectangle.Command = this.cmdSelectRectangle;
            this.cmdLinkSelectionRectangle.Text = "Прямоугольник";
            // 
            // cmdSelectRectangle
            // 
            this.cmdSelectRectangle.Name = "cmdSelectRectangle";
            this.cmdSelectRectangle.Text = "Элипс";
            // 
            // cmdLinkSelectionEllipse
            // 
            this.cmdLinkSelectionEllipse.Command = this.cmdSelectEllipse;
            this.cmdLinkSelectionEllipse.SortOrder = 1;
            // 
            // cmdSelectEllipse
            // 
            this.cmdSelectEllipse.Name = "cmdSelectEllipse";
            this.cmdSelectEllipse.Text = "Элипс";
            // 
            // cmdLinkSelectionLasso
            // 
            this.cmdLinkSelectionLasso.Command = this.cmdSelectLasso;
            this.cmdLinkSelectionLasso.SortOrder = 2;
            // 
            // cmdSelectLasso
            // 
            this.cmdSelectLasso.Name = "cmdSelectLasso";
            this.cmdSelectLasso.Text = "Лассо";
            // 
            // c1Command1
            // 
            this.c1Command1.Name = "c1Command1";
            this.c1Command1.Text = "Прямоугольник";
            // 
            // mnuFilterSelection
            // 
            this.mnuFilterSelection.CommandLinks.AddRange(new C1.Win.C1Command.C1CommandLink[] {
            this.c1CommandLink1});
            this.mnuFilterSelection.HideNonRecentLinks = false;
            this.mnuFilterSelection.Name = "mnuFilterSelection";
            this.mnuFilterSelection.ShowToolTips = true;
            this.mnuFilterSelection.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue;
            // 
            // c1CommandLink1
            // 
            this.c1CommandLink1.Command = this.cmdSelectAllocated;
            // 
            // cmdSelectAllocated
            // 
            this.cmdSelectAllocated.Checked = true;
            this.cmdSelectAllocated.Name = "cmdSelectAllocated";
            this.cmdSelectAllocated.Text = "Выделять распределенные";
            this.cmdSelectAllocated.Click += new C1.Win.C1Command.ClickEventHandler(this.cmdSelectAllocated_Click);
            // 
            // SelectAllocated
            // 
            this.SelectAllocated.CommandLinks.AddRange(new C1.Win.C1Command.C1CommandLink[] {
            this.c1CommandLink3});
            this.SelectAllocated.HideNonRecentLinks = false;
            this.SelectAllocated.Name = "SelectAllocated";
            this.SelectAllocated.ShowToolTips = true;
            this.SelectAllocated.Text = "Выделять распределенные";
            this.SelectAllocated.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2007Blue;
            // 
            // c1CommandLink3
            // 
            this.c1CommandLink3.Text = "New Command";
            // 
            // c1Command2
            // 
            this.c1Command2.Name = "c1Command2";
            this.c1Command2.Text = "Информация о выделении";
            // 
            // c1CommandControl1
            // 
            this.c1CommandControl1.HotFrame = C1.Win.C1Command.HotFrameEnum.Flat;
            this.c1CommandControl1.Name = "c1CommandControl1";
            // 
            // c1Command3
            // 
            this.c1Command3.Name = "c1Command3";
            this.c1Command3.Text = "New Command";
            // 
            // c1Command4
            // 
            this.c1Command4.HotFrame = C1.Win.C1Command.HotFrameEnum.Flat;
            this.c1Command4.Name = "c1Command4";
            this.c1Command4.ShowTextAsToolTip = false;
            this.c1Command4.Text = " ";
            // 
            // mainMenu
            // 
            this.mainMenu.BackColor = System.Drawing.SystemColors.Control;
            this.mainMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mniSelection,
            this.mniView});
            this.mainMenu.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow;
            this.mainMenu.Location = new System.Drawing.Point(0, 0);
            this.mainMenu.Name = "mainMenu";
            this.mainMenu.Size = new System.Drawing.Size(848, 23);
            this.mainMenu.TabIndex = 3;
            // 
            // mniSelection
            // 
            this.mniSelection.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mniSelectionModeRectangle,
            this.mniSelectionModeEllipse,
            this.mniSelectionModeLasso,
            this.toolStripMenuItem2,
            this.mniSelectAllocated});
            this.mniSelection.Name = "mniSelection";
            this.mniSelection.Size = new System.Drawing.Size(80, 19);
            this.mniSelection.Text = "Выделение";
            // 
            // mniSelectionModeRectangle
            // 
            this.mniSelectionModeRectangle.BackColor = System.Drawing.SystemColors.Control;
            this.mniSelectionModeRectangle.Name = "mniSelectionModeRectangle";
            this.mniSelectionModeRectangle.ShowShortcutKeys = false;
            this.mniSelectionModeRectangle.Size = new System.Drawing.Size(215, 22);
            this.mniSelectionModeRectangle.Text = "Прямоугольник";
            this.mniSelectionModeRectangle.Click += new System.EventHandler(this.mniSelectionModeRectangle_Click);
            // 
            // mniSelectionModeEllipse
            // 
            this.mniSelectionModeEllipse.Name = "mniSelectionModeEllipse";
            this.mniSelectionModeEllipse.ShowShortcutKeys = false;
            this.mniSelectionModeEllipse.Size = new System.Drawing.Size(215, 22);
            this.mniSelectionModeEllipse.Text = "Элипс";
            this.mniSelectionModeEllipse.Click += new System.EventHandler(this.mniSelectionModeEllipse_Click);
            // 
            // mniSelectionModeLasso
            // 
            this.mniSelectionModeLasso.Name = "mniSelectionModeLasso";
            this.mniSelectionModeLasso.ShowShortcutKeys = false;
            this.mniSelectionModeLasso.Size = new System.Drawing.Size(215, 22);
            this.mniSelectionModeLasso.Text = "Лассо";
            this.mniSelectionModeLasso.Click += new System.EventHandler(this.mniSelectionModeLasso_Click);
            // 
            // toolStripMenuItem2
            // 
            this.toolStripMenuItem2.Name = "toolStripMenuItem2";
            this.toolStripMenuItem2.Size = new System.Drawing.Size(212, 6);
            // 
            // mniSelectAllocated
            // 
            this.mniSelectAllocated.Name = "mniSelectAllocated";
            this.mniSelectAllocated.ShowShortcutKeys = false;
            this.mniSelectAllocated.Size = new System.Drawing.Size(215, 22);
            this.mniSelectAllocated.Text = "Выделять распределенные";
            this.mniSelectAllocated.Click += new System.EventHandler(this.mniSelectAllocated_Click);
            // 
            // mniView
            // 
            this.mniView.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mniInfoAboutSelected});
            this.mniView.Name = "mniView";
            this.mniView.Size = new System.Drawing.Size(39, 19);
            this.mniView.Text = "Вид";
            // 
            // mniInfoAboutSelected
            // 
            this.mniInfoAboutSelected.Name = "mniInfoAboutSelected";
            this.mniInfoAboutSelected.Size = new System.Drawing.Size(229, 22);
            this.mniInfoAboutSelected.Text = "Информация о выделенных";
            this.mniInfoAboutSelected.Click += new System.EventHandler(this.mniInfoAboutSelected_Click);
            // 
            // sttMapItem
            // 
            this.sttMapItem.BackgroundGradient = C1.Win.C1SuperTooltip.BackgroundGradient.None;
            this.sttMapItem.Font = new System.Drawing.Font("Tahoma", 8F);
            this.sttMapItem.IsBalloon = true;
            this.sttMapItem.RoundedCorners = true;
            // 
            // sttWorkDocuments
            // 
            this.sttWorkDocuments.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Bold);
            this.sttWorkDocuments.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(155)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.sttWorkDocuments.IsBalloon = true;
            this.sttWorkDocuments.RoundedCorners = true;
            // 
            // ofdOziMap
            // 
            this.ofdOziMap.DefaultExt = "map";
            this.ofdOziMap.Filter = "OziExplorer Map Data File(*.map)|*.map";
            this.ofdOziMap.Title = "Загрузка точек привязки из файла Ozi Map";
            // 
            // splitMapViewAndAgentTrackBar
            // 
            this.splitMapViewAndAgentTrackBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitMapViewAndAgentTrackBar.IsSplitterFixed = true;
            this.splitMapViewAndAgentTrackBar.Location = new System.Drawing.Point(0, 23);
            this.splitMapViewAndAgentTrackBar.Name = "splitMapViewAndAgentTrackBar";
            this.splitMapViewAndAgentTrackBar.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitMapViewAndAgentTrackBar.Panel1
            // 
            this.splitMapViewAndAgentTrackBar.Panel1.Controls.Add(this.mapView);
            // 
            // splitMapViewAndAgentTrackBar.Panel2
            // 
            this.splitMapViewAndAgentTrackBar.Panel2.Controls.Add(this.agentsTrackPanel1);
            this.splitMapViewAndAgentTrackBar.Size = new System.Drawing.Size(398, 748);
            this.splitMapViewAndAgentTrackBar.SplitterDistance = 637;
            this.splitMapViewAndAgentTrackBar.SplitterWidth = 1;
            this.splitMapViewAndAgentTrackBar.TabIndex = 8;
            this.splitMapViewAndAgentTrackBar.Resize += new System.EventHandler(this.splitMapViewAndAgentTrackBar_Resize);
            // 
            // mapView
            // 
            this.mapView.AllowDrop = true;
            this.mapView.AutoScroll = true;
            this.mapView.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.mapView.DataBindings.Add(new System.Windows.Forms.Binding("BestQualityDraw", global::GaldaTix.MapMarket.Properties.Settings.Default, "MapViewBesqQualityDraw", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.mapView.BestQualityDraw = global::GaldaTix.MapMarket.Properties.Settings.Default.MapViewBesqQualityDraw;
            this.mapView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.mapView.CanDragItem = false;
            this.mapView.CanSelectItem = false;
            this.mapView.CenterMap = new System.Drawing.Point(0, 0);
            this.mapView.ControlPoints = null;
            this.mapView.Cursor = System.Windows.Forms.Cursors.Default;
            this.mapView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mapView.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.mapView.Location = new System.Drawing.Point(0, 0);
            this.mapView.Map = null;
            this.mapView.Name = "mapView";
            this.mapView.SelectedIndexControlPoint = 0;
            this.mapView.SelectionMode = GaldaTix.Controls.MapView.MapViewSelectionMode.Rectangle;
            this.mapView.ShowItems = false;
            this.mapView.ShowTrack = false;
            this.mapView.Size = new System.Drawing.Size(398, 637);
            this.mapView.TabIndex = 2;
            this.mapView.TopLeftOffset = new System.Drawing.Point(0, 0);
            this.mapView.VisibleMapRectangle = new System.Drawing.Rectangle(0, 0, 0, 0);
            this.mapView.WorkMode = GaldaTix.Controls.MapView.MapViewWorkMode.EditMap;
            this.mapView.ItemMouseLeave += new System.EventHandler<GaldaTix.Controls.MapView.MapViewItemMouseLeaveEventArgs>(this.mapView_ItemMouseLeave);
            this.mapView.MouseClick += new System.Windows.Forms.MouseEventHandler(this.mapView_MouseClick);
            this.mapView.DragOver += new System.Windows.Forms.DragEventHandler(this.mapView_DragOver);
            this.mapView.ZoomChanged += new System.EventHandler<GaldaTix.Controls.MapView.MapViewZoomChangedEventArgs>(this.mapView_ZoomChanged);
            this.mapView.DoubleClick += new System.EventHandler(this.mapView_DoubleClick);
            this.mapView.AfterPaint += new System.EventHandler<System.Windows.Forms.PaintEventArgs>(this.mapView_AfterPaint);
            this.mapView.SelectionItemsChanging += new System.EventHandler<GaldaTix.Controls.MapView.MapViewSelectionItemsChangingEventArgs>(this.mapView_SelectionItemsChanging);
            this.mapView.DragDrop += new System.Windows.Forms.DragEventHandler(this.mapView_DragDrop);
            this.mapView.MouseMove += new System.Windows.Forms.MouseEventHandler(this.mapView_MouseMove);
            this.mapView.MouseLeave += new System.EventHandler(this.mapView_MouseLeave);
            this.mapView.ZoomChanging += new System.EventHandler<GaldaTix.Controls.MapView.MapViewZoomChangingEventArgs>(this.mapView_ZoomChanging);
            this.mapView.GiveFeedback += new System.Windows.Forms.GiveFeedbackEventHandler(this.mapView_GiveFeedback);
            this.mapView.DragDropDetected += new System.EventHandler<GaldaTix.Controls.MapView.MapViewDragDropDetectedEventArgs>(this.mapView_DragDropDetected);
            this.mapView.SelectionItemsChange += new System.EventHandler<GaldaTix.Controls.MapView.MapViewSelectionItemsChangeEventArgs>(this.mapView_SelectionItemsChange);
            this.mapView.MouseHover += new System.EventHandler(this.mapView_MouseHover);
            this.mapView.ControlPointChange += new System.EventHandler<GaldaTix.Controls.MapView.MapViewControlPointChangeEventArgs>(this.mapView_ControlPointChange);
            this.mapView.ItemMouseEnter += new System.EventHandler<GaldaTix.Controls.MapView.MapViewItemMouseEnterEventArgs>(this.mapView_ItemMouseEnter);
            // 
            // agentsTrackPanel1
            // 
            this.agentsTrackPanel1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.agentsTrackPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.agentsTrackPanel1.Location = new System.Drawing.Point(0, 0);
            this.agentsTrackPanel1.Maximum = new System.DateTime(2008, 4, 1, 0, 0, 0, 0);
            this.agentsTrackPanel1.MaximumSize = new System.Drawing.Size(0, 100);
            this.agentsTrackPanel1.Minimum = new System.DateTime(2008, 4, 1, 0, 0, 0, 0);
            this.agentsTrackPanel1.MinimumSize = new System.Drawing.Size(300, 100);
            this.agentsTrackPanel1.Name = "agentsTrackPanel1";
            this.agentsTrackPanel1.Size = new System.Drawing.Size(398, 100);
            this.agentsTrackPanel1.Step = System.TimeSpan.Parse("00:00:01");
            this.agentsTrackPanel1.TabIndex = 0;
            this.agentsTrackPanel1.Value = new System.DateTime(2008, 4, 1, 0, 0, 0, 0);
            this.agentsTrackPanel1.ValueChanged += new System.EventHandler<System.EventArgs>(this.agentsTrackPanel1_ValueChanged);
            // 
            // sttGridItemInfo
            // 
            this.sttGridItemInfo.Font = new System.Drawing.Font("Tahoma", 8F);
            this.sttGridItemInfo.InitialDelay = 1000;
            this.sttGridItemInfo.IsBalloon = true;
            // 
            // sfdExportOziTrack
            // 
            this.sfdExportOziTrack.Filter = "Ozi трек (*.plt)|*.plt";
            this.sfdExportOziTrack.InitialDirectory = global::GaldaTix.MapMarket.Properties.Settings.Default.SfdExportOziTrack_InitialDirectory;
            this.sfdExportOziTrack.Title = "Выгрузить трек в Ozi трек";
            // 
            // rS_Список_партнеров_для_картыTableAdapter
            // 
            this.rS_Список_партнеров_для_картыTableAdapter.ClearBeforeFill = true;
            // 
            // список_маршрутных_листовTableAdapter1
            // 
            this.список_маршрутных_листовTableAdapter1.ClearBeforeFill = true;
            // 
            // список_накладныхTableAdapter1
            // 
            this.список_накладныхTableAdapter1.ClearBeforeFill = true;
            // 
            // rS_Список_документов_для_картыTableAdapter
            // 
            this.rS_Список_документов_для_картыTableAdapter.ClearBeforeFill = true;
            // 
            // rS_Список_складов_для_картыTableAdapter
            // 
            this.rS_Список_складов_для_картыTableAdapter.ClearBeforeFill = true;
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
            this.ClientSize = new System.Drawing.Size(848, 771);
            this.Controls.Add(this.splitMapViewAndAgentTrackBar);
            this.Controls.Add(this.c1CommandDock1);
            this.Controls.Add(this.mainMenu);
            this.DoubleBuffered = true;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.mainMenu;
            this.Name = "MainForm";
            this.Text = "MapMarket";
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.MainForm_FormClosed);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.MouseMoveControlHandler);
            ((System.ComponentModel.ISupportInitialize)(this.c1CommandDock1)).EndInit();
            this.c1CommandDock1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dockingTab)).EndInit();
            this.dockingTab.ResumeLayout(false);
            this.tabPageWork.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grdWorkTransport)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.grdWorkDocuments)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.rSСписокдокументовдлякартыBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.marketDataSet)).EndInit();
            this.tabPageAgentsOrders.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dockingTabAgents)).EndInit();
            this.dockingTabAgents.ResumeLayout(false);
            this.tabPageAgentsClientsBase.ResumeLayout(false);
            this.tabPageAgentsClientsBase.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridAgentsOrders)).EndInit();
            this.tabPageAgentsScheduleOfVisits.ResumeLayout(false);
            this.tabPageAgentsScheduleOfVisits.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdScheduleAgentClients)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.grdScheduleWeekdays)).EndInit();
            this.tabPageGpsObserve.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridGpsDataSources)).EndInit();
            this.tabPageClients.ResumeLayout(false);
            this.tabPageClients.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.grdClients)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.rSСписокпартнеровдлякартыBindingSource)).EndInit();
            this.tabPageWarehouse.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grdWarehouses)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.rSСписокскладовдлякартыBindingSource)).EndInit();
            this.tabPageSettings.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dockingTabSettings)).EndInit();
            this.dockingTabSettings.ResumeLayout(false);
            this.tabPageSettingsApplication.ResumeLayout(false);
            this.tabPageSettingsMap.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grdMaps)).EndInit();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.bindingGroupBox.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grdControlPoints)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.tabPageSettingsTransport.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.grdTransport)).EndInit();
            this.tabPageSettingsAgents.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridAgents)).EndInit();
            this.ctxGridGpsSource.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.c1CommandHolder1)).EndInit();
            this.mainMenu.ResumeLayout(false);
            this.mainMenu.PerformLayout();
            this.splitMapViewAndAgentTrackBar.Panel1.ResumeLayout(false);
            this.splitMapViewAndAgentTrackBar.Panel2.ResumeLayout(false);
            this.splitMapViewAndAgentTrackBar.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.agentsTrackPanel1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
