/*
 * Sets up the map market window. The constructor rejects a null single-instance object or
 * database, then runs setup steps in a fixed order: designer controls, the transport and agent
 * tables bound to their settings grids, default list filters, table adapter connections, settings
 * events, grid layouts and cursors. Every filter registration and every table adapter uses the
 * same MarketDB, and the filter keys come from MarketDB.Spid plus a fixed offset. The many flags
 * and dictionaries hold per-tab state, such as which tab has been opened once and which map items
 * each list shows. The transport info window is made on first use and forgotten when it is
 * disposed.
 */
namespace GaldaTix.MapMarket
{
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1Command;
using C1.Win.C1FlexGrid;
using C1.Win.C1SuperTooltip;
using GaldaTix.Controls;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Market;
using GaldaTix.MapMarket.Properties;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;

public partial class MainForm : Form
{
	private const string FormName_MapDocuments = "MapMarket.Список накладных";
	private const string FormName_ClientList = "MapMarket.Список партнеров";
	private const string FormName_AgentList = "MapMarket.Список агентов";
	private const string FormName_WarehouseList = "MapMarket.Список складов";

	/// <summary> Смещение для идентификаторов пользователя </summary>
	private const int SpidOffset = 2000;
	/// <summary>
	/// These four multipliers line up with the offsets written out in the Spid properties below:
	/// SpidOffset 2000 times 1, 2, 3 and 4 gives 2000, 4000, 6000 and 8000.
	/// </summary>
	private const int ClientSpidMultiplier = 1;
	private const int AgentSpidMultiplier = 2;
	private const int DocumentSpidMultiplier = 3;
	private const int WarehouseSpidMultiplier = 4;
	private const int WarehouseDelta = 32;

	private bool _cpsChanged;
	private DegreeEditor _degreeEditor;
	private DockingTabSwitchMan _dockingTabSwitcher;
	private DockingTabSwitchMan _dockingSubTabSettingsSwitcher;
	private DockingTabSwitchMan _dockingSubTabAgentsSwitcher;
	private bool _clientsItemsLoaded;
	private bool _warehouseItemsLoaded;
	private DragTypeEnum _dragType;
	private DragDropInfo _wtDragInfo;
	private Rectangle _wtDragRectangle;
	private Cursor _mlistDragCursor;
	private Cursor _naklDragCursor;
	private Cursor _autoDragCursor;
	private Cursor _newNaklOneDragCursor;
	private Cursor _newNaklManyDragCursor;
	private Cursor _crossCursor;
	private Cursor _clientItemDragCursor;
	private Cursor _sequenceCursor;
	private bool _dragging;
	private readonly Color[] _transportColor = new Color[17];
	private bool _initialization;
	private bool _isInMapViewSelectionHandler;
	private bool _tabPageWorkFirstOpen= true;
	private bool _tabPageAgentsOrdersFirstOpen = true;
	private bool _tabPageObserveFirstOpen = true;
	/// <summary> The partners' map items were loaded again (the map bound again) since the monitoring tab read its sources. </summary>
	private bool _tabPageObserveItemsReloaded;
	/// <summary>
	/// Set to the construction time, so the first drag-over check measures from when the form was
	/// built.
	/// </summary>
	private DateTime _lastDragOverTime = DateTime.Now;
	private List<CollapseInfoItem> _workTransCollapse;
	private SelectedItem _workTransSelItem;
	private Node _lastDragOverNode;
	private MapViewWorkItem _lastDropClientItem;
	/// <summary> Фильтр ИД партнеров </summary>
	private string _clientWorkListFilter = string.Empty;
	private string _clientSearchFilter = string.Empty;
	/// <summary>
	/// Look up the map item for a partner or warehouse by its integer key, so a grid row can find
	/// its marker without searching the map.
	/// </summary>
	private readonly Dictionary<int, MapViewClientItem> _clientIdToClientItem = new Dictionary<int, MapViewClientItem>();
	private readonly Dictionary<int, MapViewWarehouseItem> _warehouseIdToWarehouseItem = new Dictionary<int, MapViewWarehouseItem>();
	private MapViewClientItemCommonProperties _clientsProperties;
	private MapViewClientItemCommonPropertiesProxy _clientsPropertiesProxy;
	private readonly Dictionary<int, MapViewClientItem> _workDocClientsVisibility = new Dictionary<int, MapViewClientItem>();
	private readonly Dictionary<int, MapViewClientItem> _workTransClientsVisibility = new Dictionary<int, MapViewClientItem>();
	private readonly Dictionary<int, MapViewWarehouseItem> _workDocWarehousesVisibility = new Dictionary<int, MapViewWarehouseItem>();
	private readonly Dictionary<int, MapViewWarehouseItem> _workTransWarehousesVisibility = new Dictionary<int, MapViewWarehouseItem>();
	private readonly Dictionary<int, MapViewClientItem> _agentsClientsVisibility = new Dictionary<int, MapViewClientItem>();
	private readonly Dictionary<int, MapViewTrack> _agentsOrderTrackVisibility= new Dictionary<int, MapViewTrack>();
	private readonly Dictionary<int, MapViewTrack> _agentsCommitedOrderTrackVisibility = new Dictionary<int, MapViewTrack>();
	private readonly Dictionary<int, MapViewCommitedOrderItem> _agentsCommitedOrderItemVisibility= new Dictionary<int, MapViewCommitedOrderItem>();
	private MapFile _currentMap;
	private MapInfo[] _mapInfo;
	private bool _disableMapSwitch;
	private bool _nowSwitchMap;
	private readonly Dictionary<int,GeoPoint> _mainWarehousePosMap = new Dictionary<int, GeoPoint>();
	/// <summary>
	/// Uses "." as the decimal separator whatever the current culture is, so numbers formatted or
	/// parsed with it look the same on any locale.
	/// </summary>
	private readonly System.Globalization.NumberFormatInfo _nfiFullStop = new System.Globalization.NumberFormatInfo {NumberDecimalSeparator="."};
	private readonly ColorImageCache _autoImages = new ColorImageCache(Resources.auto);
	private readonly ColorImageCache _mapAutoImages = new ColorImageCache(Resources.map_auto);
	private readonly ColorImageCache _mapAgentImages = new ColorImageCache(Resources.map_agent2);
	private readonly ColorImageCache _warehouseImages = new ColorImageCache(Resources.mainWarehouse);
	internal MarketDB MarketDB { get; private set; }
	internal Market.AgentTable _agentTable;
	internal Market.TransportTable _transportTable;
	private Market.AgentCOTable _agentByContractTable;
	private Market.AgentCOTable _agentByOrderTable;
	private Market.GpsSourceTable _gpsSourceTable;
	private Market.AgenByUserTable _agentByUserTable;
	private TransportInfoForm _transportInfo;
	private bool _sequenceMode;
	private SequenceModeForm sequenceModeForm;
	private РазвозSequenceOperations развозSequenceOperations;
	private string sequenceNameMainWareHouse;
	private int sequenceIdMainWarehouse;
	private bool sequenceMouseOverWarehouse;
	private GeoPoint sequenceMainwarehouseGeoPoint;
	private bool _notCenterAtClientItem;
	private bool _notCenterAtWarehouseItem;
	private DataRow _tabPageClientCurrentDataRow;
	private DataRow _tabPageWarehouseCurrentDataRow;
	private bool _agentsScheduleInitialized= false;
	private Node swdПонедельник;
	private Node swdВторник;
	private Node swdСреда;
	private Node swdЧетверг;
	private Node swdПятница;
	private Node swdСуббота;
	private Node swdВоскресенье;
	private readonly Dictionary<int,List<AgentScheduleJob>> _scheduleAgentToJobMap = new Dictionary<int, List<AgentScheduleJob>>();
	private readonly Dictionary<int,WeekDayToAgentScheduleJobMap> _scheduleAgentToWeekDayJobs = new Dictionary<int, WeekDayToAgentScheduleJobMap>();
	private readonly Dictionary<int,List<MapViewClientItem>> _agentsScheduleClientsMap = new Dictionary<int,List<MapViewClientItem>>();
	private MapViewSettingsInfo _mapViewSettinfsInfoScheduleAgents;
	private bool _scheduleSequenceMode;

	private SequenceOperations<ПосещениеSequenceData> посещенияSequenceOperations;
	private SingleInstance SingleInstance { get; set; }
	private string посещенияДеньНедели;
	private VisitTimeEditor visitTimeEditor;
	private int idDocumentFilter;

	private IContainer components;
	private GaldaTix.Controls.MapView.MapView mapView;
	private C1SuperTooltip sttMapView;
	private ContextMenuStrip contextMenuMapView;
	private C1CommandDock c1CommandDock1;
	private C1DockingTab dockingTab;
	private C1DockingTabPage tabPageClients;
	private C1DockingTabPage tabPageSettings;
	private C1CommandHolder c1CommandHolder1;
	private C1CommandControl cmdSelection;
	private C1ContextMenu mnuSelect;
	private C1CommandLink cmdLinkSelectionRectangle;
	private C1Command c1Command1;
	private C1CommandLink cmdLinkSelectionEllipse;
	private C1Command cmdSelectRectangle;
	private C1CommandLink cmdLinkSelectionLasso;
	private C1Command cmdSelectLasso;
	private C1Command cmdSelectEllipse;
	private Button btnClientFilter;
	private C1FlexGrid grdClients;
	private BindingSource rSСписокпартнеровдлякартыBindingSource;
	private MarketDataSetTableAdapters.RS_Список_партнеров_для_картыTableAdapter rS_Список_партнеров_для_картыTableAdapter;
	private MarketDataSetTableAdapters.Список_маршрутных_листовTableAdapter список_маршрутных_листовTableAdapter1;
	private MarketDataSetTableAdapters.Список_накладныхTableAdapter список_накладныхTableAdapter1;
	private BindingSource rSСписокдокументовдлякартыBindingSource;
	private MarketDataSetTableAdapters.RS_Список_документов_для_картыTableAdapter rS_Список_документов_для_картыTableAdapter;
	private C1ContextMenu mnuFilterSelection;
	private C1CommandLink c1CommandLink1;
	private C1CommandMenu SelectAllocated;
	private C1CommandLink c1CommandLink3;
	private C1Command cmdSelectAllocated;
	private C1SuperTooltip sttMapItem;
	private C1Command c1Command2;
	private C1CommandControl c1CommandControl1;
	private C1CommandLink c1CommandLink2;
	private TextBox txtClientsFilter;
	private Label label7;
	private CheckBox cbxWorkListRange;
	private C1SuperTooltip sttWorkDocuments;
	private OpenFileDialog ofdOziMap;
	private C1DockingTabPage tabPageWork;
	private SplitContainer splitContainer1;
	private C1FlexGrid grdWorkTransport;
	private Button btnWorkDocRefresh;
	private Button btnWorkDocumentFilter;
	private C1FlexGrid grdWorkDocuments;
	private RangeDatesInput rangeDatesDocuments;
	private C1DockingTabPage tabPageAgentsOrders;
	private Button btnAgentsOrdersRefresh;
	private Button btnAgentsOrdersFilter;
	private RangeDatesInput rangeDatesAgentsOrders;
	private C1FlexGrid gridAgentsOrders;
	private SelectDeselect selectDeselectAllAgentsOrders;
	private ComboBox cbxAgentOrdersGridType;
	private C1CommandControl c1Command3;
	private SplitContainer splitMapViewAndAgentTrackBar;
	private Track.AgentsTrackPanel agentsTrackPanel1;
	private MarketDataSet marketDataSet;
	private C1DockingTab dockingTabSettings;
	private C1DockingTab dockingTabAgents;
	private C1DockingTabPage tabPageSettingsApplication;
	private C1DockingTabPage tabPageAgentsClientsBase;
	private PropertyGrid propertyGridSettings;
	private C1DockingTabPage tabPageSettingsTransport;
	private Button btnColoring;
	private C1FlexGrid grdTransport;
	private C1DockingTabPage tabPageSettingsAgents;
	private Button btnAgentsColoring;
	private C1FlexGrid gridAgents;
	private C1DockingTabPage tabPageGpsObserve;
	private C1FlexGrid gridGpsDataSources;
	private ComboBox cbxGpsDataSource;
	private RangeDatesInput rangeDatesGpsSources;
	private SelectDeselect selectDeselectAllObserveItems;
	private Button btnObserveRefresh;
	private ComboBox cbxObserveType;
	private C1DockingTabPage tabPageSettingsMap;
	private GroupBox groupBox4;
	private Button btnRefreshMapList;
	private Label label8;
	private C1FlexGrid grdMaps;
	private GroupBox groupBox3;
	private Label lblMapLong;
	private Label lblMapLat;
	private Label lblMapY;
	private Label lblMapX;
	private Label label6;
	private Label label3;
	private Label label5;
	private Label label4;
	private GroupBox bindingGroupBox;
	private Button btnLoadOziMap;
	private Label label2;
	private C1FlexGrid grdControlPoints;
	private Button btnBind;
	private GroupBox groupBox1;
	private Label label1;
	private Label lblMapSize;
	private Button btnOpenMap;
	private Button btnCloseMap;
	private Button btnCreateMap;
	private C1CommandControl c1Command4;
	private C1SuperTooltip sttGridItemInfo;
	private ContextMenuStrip ctxGridGpsSource;
	private ToolStripMenuItem GpsTrackUnloadToolStripMenuItem;
	private ToolStripSeparator toolStripMenuItem1;
	private ToolStripMenuItem GpsTrackDeleteToolStripMenuItem;
	private SaveFileDialog sfdExportOziTrack;
	private ToolStripMenuItem GpsTrackLoadToolStripMenuItem;
	private MenuStrip mainMenu;
	private ToolStripMenuItem mniSelection;
	private ToolStripMenuItem mniSelectionModeRectangle;
	private ToolStripMenuItem mniSelectionModeEllipse;
	private ToolStripMenuItem mniSelectionModeLasso;
	private ToolStripSeparator toolStripMenuItem2;
	private ToolStripMenuItem mniSelectAllocated;
	private ToolStripMenuItem mniView;
	private ToolStripMenuItem mniInfoAboutSelected;
	private Button allowBindingButton;
	private CheckBox cbxShowCommitedOrders;
	private C1DockingTabPage tabPageWarehouse;
	private MarketDataSetTableAdapters.RS_Список_складов_для_картыTableAdapter rS_Список_складов_для_картыTableAdapter;
	private C1FlexGrid grdWarehouses;
	private BindingSource rSСписокскладовдлякартыBindingSource;
	private Button btnWarehouseFilter;
	private C1DockingTabPage tabPageAgentsScheduleOfVisits;
	private ComboBox cbxScheduleAgents;
	private Label label9;
	private Label label10;
	private C1FlexGrid grdScheduleWeekdays;
	private Label label11;
	private C1FlexGrid grdScheduleAgentClients;
	private Button btnRefreshScheduleAgents;

	/// <summary>
	/// Both arguments are checked before any other step, so a null never reaches the setup code
	/// that reads MarketDB.
	/// </summary>
	public MainForm(SingleInstance singleInstance, MarketDB marketDb)
	{
		_lastDropClientItem = null;
		if (singleInstance == null)
			throw new ArgumentNullException("singleInstance");
		if (marketDb == null)
			throw new ArgumentNullException("marketDb");
		SingleInstance = singleInstance;
		MarketDB = marketDb;
		// This must run before the steps below, because they assign data sources and connections
		// to the grids and adapters it creates.
		InitializeComponent();
		// InitializeTables must come before the grid layout steps that use the same grids, and
		// InitializeFilters needs MarketDB.Spid, which is only safe to read now that MarketDB is
		// set.
		InitializeTables();
		InitializeFilters();
		InitializeTableAdapters();
		InitializeSettings();
		InitializeDockingTabPagesEventHandlers();
		InitializeColorTable();
		InitializeControlPointGrid();
		InitializeTransportGrid();
		InitializeWorkTransportGrid();
		InitializeScheduleWeekdaysGrid();
		InitializeScheduleAgentClientsGrid();
		LoadCursors();
	}

	private void InitializeTables()
	{
		// Each table is built on the shared MarketDB with a caption string, and it becomes the
		// data source of its settings grid straight away.
		_transportTable = new Market.TransportTable(MarketDB, "Транспорт");
		_agentTable = new Market.AgentTable(MarketDB, "Торговые агенты");
		InitializeGridTransport();
		InitializeGridAgents();
	}

	private void InitializeGridTransport()
	{
		// DataMember is cleared first, so the grid binds to the table object itself and no member
		// path is applied to the new source.
		grdTransport.DataMember=null;
		grdTransport.DataSource = _transportTable;
		// Columns are found by name, so every string here must match a column name in
		// TransportTable. Each one is moved to a fixed index and given a fixed pixel width.
		grdTransport.Cols["Цветовой код"].Move(1);
		grdTransport.Cols["Цветовой код"].Width = 60;
		grdTransport.Cols["Цветовой код"].Caption = "Цвет";
		grdTransport.Cols["AT"].Move(2);
		grdTransport.Cols["AT"].Width = 30;
		grdTransport.Cols["Вес"].Move(3);
		grdTransport.Cols["Вес"].Width = 42;
		grdTransport.Cols["Объем"].Move(4);
		grdTransport.Cols["Объем"].Width = 59;
		grdTransport.Cols["Наименование марки автомобиля"].Move(5);
		grdTransport.Cols["Наименование марки автомобиля"].Width = 67;
		grdTransport.Cols["Номер транспорта"].Move(6);
		grdTransport.Cols["Номер транспорта"].Width = 57;
		grdTransport.Cols["Наименование модели автомобиля"].Move(7);
		grdTransport.Cols["Наименование модели автомобиля"].Width = 50;
		grdTransport.Cols["Прицеп"].Move(8);
		grdTransport.Cols["Прицеп"].Width = 100;
		grdTransport.Cols["Номер прицепа"].Move(9);
		grdTransport.Cols["Номер прицепа"].Width = 100;
		grdTransport.Cols["Наименование модификации автомобиля"].Move(10);
		grdTransport.Cols["Наименование модификации автомобиля"].Width = 145;
		grdTransport.Cols["Цвет автомобиля"].Move(11);
		grdTransport.Cols["Цвет автомобиля"].Width = 100;
		grdTransport.Cols["VIN"].Move(12);
		grdTransport.Cols["VIN"].Width = 100;
		// The code columns stay in the data source but are hidden, so rows still carry their keys
		// for lookups while users do not see them.
		grdTransport.Cols["Код водителя"].Visible = false;
		grdTransport.Cols["Код партнера"].Visible = false;
		grdTransport.Cols["Код транспорта"].Visible = false;
	}

	private void InitializeGridAgents()
	{
		// Follows the same pattern as the transport grid: bind to the agent table directly, order
		// the name and colour columns, and hide the agent key.
		gridAgents.DataMember = null;
		gridAgents.DataSource = _agentTable;
		gridAgents.Cols["Цвет"].Move(1);
		gridAgents.Cols["Цвет"].Width = 60;
		gridAgents.Cols["ФИО агента"].Move(2);
		gridAgents.Cols["Фамилия"].Move(3);
		gridAgents.Cols["Имя"].Move(4);
		gridAgents.Cols["Отчество"].Move(5);
		gridAgents.Cols["Код торгового агента"].Visible = false;
	}
	/// <summary>
	/// Each list gets its own band of filter keys for the current session. For example, with
	/// MarketDB.Spid = 55 the keys are client 2055, agent 4055, document 6055 and warehouse 8055,
	/// so the lists never share a key while Spid stays below 2000.
	/// </summary>
	private int ClientSpid { get { return SpidOffset + MarketDB.Spid; } }
	private int WarehouseSpid { get { return 8000 + MarketDB.Spid; } }
	private int AgentSpid { get { return 4000 + MarketDB.Spid; } }
	private int MapDocumentSpid { get { return 6000 + MarketDB.Spid; } }

	private static MapMarketSettings MapMarketSettings
	{
		get { return MapMarketSettings.Instance; }
	}

	/// <summary>
	/// Setting the value to true also clears _clientsItemsLoaded, which forces the client map items
	/// to load again against the changed control points. Setting it to false leaves that flag
	/// alone. Either way the map tab controls are enabled or disabled again, even when the value
	/// did not change.
	/// </summary>
	private bool IsControlPointChanged
	{
		get { return _cpsChanged; }
		set
		{
			if (value)
				_clientsItemsLoaded = false;
			_cpsChanged = value;
			EnableDisableTabPageMapControls();
		}
	}

	/// <summary>
	/// True only when a map is loaded and it can transform coordinates. If no map is open, the
	/// check stops at the null test.
	/// </summary>
	private bool HaveBinding { get { return mapView.Map != null && mapView.Map.CanTransform; } }

	/// <summary>
	/// The property is stored inverted. Because the field starts as false, Initialization reads
	/// true until something assigns false, and assigning false sets _initialization to true.
	/// </summary>
	private bool Initialization { get { return !_initialization; } set { _initialization = !value; } }

	/// <summary>
	/// The info window is created lazily on first read, placed over the map view area in screen
	/// coordinates, showing the pack label as the setting says, and owned by this form. The
	/// Disposed handler clears the field, so the next read builds a new window.
	/// </summary>
	private TransportInfoForm TransportInfo
	{
		get
		{
			if (_transportInfo == null)
			{
				// The map view's on-screen rectangle is read only here, when the window is first
				// made, so later moves or resizes of the map view do not change where it sits.
				_transportInfo = new TransportInfoForm(new Rectangle(mapView.PointToScreen(Point.Empty), mapView.ClientSize)) { Owner = this };
				_transportInfo.lblPackAndUnloadCount.Visible = MapMarketSettings.ShowPackAndUnloadCount;
				// ReSharper disable UseNameofExpression
				_transportInfo.Disposed += TransportInfo_Disposed;
				// ReSharper restore UseNameofExpression
			}
			return _transportInfo;
		}
		set
		{
			// Only null may be assigned, and it closes any open window. The field is not cleared
			// here; TransportInfo_Disposed does that once the window is disposed.
			if (value != null)
				throw new Exception("Присвоить TransportInfo можно только null");
			if (_transportInfo != null)
				_transportInfo.Close();
		}
	}

	/// <summary>
	/// The null check makes a repeated Disposed call do nothing. The handler is removed and the
	/// field set to null, so the next read of TransportInfo builds a fresh window instead of
	/// returning a disposed one.
	/// </summary>
	private void TransportInfo_Disposed(object sender, EventArgs e)
	{
		if (_transportInfo == null)
			return;
		// ReSharper disable once UseNameofExpression
		_transportInfo.Disposed -= TransportInfo_Disposed;
		_transportInfo = null;
	}

	/// <summary>
	/// The client, warehouse and agent lists each get the default filter stored under their form
	/// name, keyed by the session's Spid band.
	/// </summary>
	private void InitializeFilters()
	{
		MarketDB.SetDefaultMarketFilter(ClientSpid, FormName_ClientList);
		MarketDB.SetDefaultMarketFilter(WarehouseSpid, FormName_WarehouseList);
		MarketDB.SetDefaultMarketFilter(AgentSpid, FormName_AgentList);
		// A result of 0 means no default document filter was found, so the form-name overload is
		// used. Any other id is kept in idDocumentFilter and registered directly.
		idDocumentFilter=MarketDB.FindDefaultFilterForDocument(FormName_MapDocuments);
		if (idDocumentFilter==0)
			MarketDB.SetDefaultMarketFilter(MapDocumentSpid, FormName_MapDocuments);
		else
			MarketDB.SetDefaultMarketFilter(MapDocumentSpid, idDocumentFilter);
	}

	/// <summary>
	/// All five adapters share MarketDB's one connection, so every list query runs on the same
	/// session whose Spid keys the filters above.
	/// </summary>
	private void InitializeTableAdapters()
	{
		rS_Список_документов_для_картыTableAdapter.Connection = MarketDB.Connection;
		rS_Список_партнеров_для_картыTableAdapter.Connection = MarketDB.Connection;
		rS_Список_складов_для_картыTableAdapter.Connection = MarketDB.Connection;
		список_маршрутных_листовTableAdapter1.Connection = MarketDB.Connection;
		список_накладныхTableAdapter1.Connection = MarketDB.Connection;
	}

	private void InitializeSettings()
	{
		// The handlers are attached before the upgrade step, so assigning CallUpgrade below
		// already raises PropertyChanged to Settings_PropertyChanged.
		Settings.Default.PropertyChanged += Settings_PropertyChanged;
		MapMarketSettings.MapViewChange += Settings_MapViewChange;
		MapMarketSettings.ClientItemChange += Settings_ClientItemChange;
		// Upgrade runs only while CallUpgrade is true. Setting the flag to false afterward keeps
		// it from running again for these settings values.
		if (!Settings.Default.CallUpgrade)
			return;
		Settings.Default.Upgrade();
		Settings.Default.CallUpgrade = false;
	}
}
}
