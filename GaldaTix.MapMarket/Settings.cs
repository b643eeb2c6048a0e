/*
 * Holds the program's persisted preferences as typed properties over ApplicationSettingsBase. Each
 * getter and setter goes through the base indexer under the property's own name, and the attribute
 * text supplies the value used when nothing is stored. Default is the one shared instance, created
 * when the class is first used. User-scoped values can be changed and written back by Save, while
 * the single application-scoped value is read-only here. Save and OnSettingsSaving adjust how
 * values are written so that they read back the same under Mono.
 */
namespace GaldaTix.MapMarket
{
    namespace Properties
    {
        using GaldaTix.Controls.MapView;
        using System;
        using System.CodeDom.Compiler;
        using System.Configuration;
        using System.Diagnostics;
        using System.Drawing;
        using System.Runtime.CompilerServices;
        using System.Windows.Forms;

        [CompilerGenerated, GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0")]
        internal sealed class Settings : ApplicationSettingsBase
        {
            /// <summary>
            /// Synchronized marks this instance so that indexer access is locked, and hands back
            /// the same object, which is why the cast to Settings holds.
            /// </summary>
            private static Settings defaultInstance = (Settings) Synchronized(new Settings());

            /// <summary>
            /// Kept as plain text: the getter only casts the stored string, so the bracketed
            /// default reaches callers as written and nothing here checks its format.
            /// </summary>
            [DebuggerNonUserCode, DefaultSettingValue("[08:00:00;21:00:00]"), UserScopedSetting]
            public string AgentWorkTime
            {
                get
                {
                    // nameof ties the stored key to the property name. Renaming a property
                    // therefore renames its key, and a value saved under the old name is no longer
                    // read.
                    return (string) this[nameof(AgentWorkTime)];
                }
                set
                {
                    // Assigning through the indexer raises SettingChanging and changes only the
                    // in-memory value; it reaches the user's file when Save runs.
                    this[nameof(AgentWorkTime)] = value;
                }
            }

            /// <summary>
            /// When no value is stored, the default text "True" is converted to a bool by its type
            /// converter; later reads return the stored value instead.
            /// </summary>
            [DefaultSettingValue("True"), UserScopedSetting, DebuggerNonUserCode]
            public bool AgentByOrders
            {
                get
                {
                    return (bool) this[nameof(AgentByOrders)];
                }
                set
                {
                    this[nameof(AgentByOrders)] = value;
                }
            }

            /// <summary>
            /// Every access returns the same instance, so a change made through one caller is seen
            /// by all others in the process.
            /// </summary>
            public static Settings Default =>
                defaultInstance;

            /// <summary>
            /// Mono writes a value still at its default, or never read, as an empty text, which loads
            /// back as Color.Empty or ""; assigning each value to itself has it written as its text.
            /// </summary>
            protected override void OnSettingsSaving(object sender, System.ComponentModel.CancelEventArgs e)
            {
                // Reading PropertyValue gives the live object, built from stored text or the
                // default. Writing it back marks the entry dirty, so its text is rebuilt from that
                // object when serialized.
                foreach (SettingsPropertyValue value in PropertyValues)
                    value.PropertyValue = value.PropertyValue;
                // The base call raises SettingsSaving after the reassignment, so handlers see the
                // rewritten values and can still cancel the save.
                base.OnSettingsSaving(sender, e);
            }

            /// <summary>
            /// Mono's FontConverter writes a size with the current culture's decimal comma even in
            /// its invariant text ("8,25pt"), which loads back as 8 pixels; the values are written
            /// under the invariant culture, as .NET writes them.
            /// </summary>
            public override void Save()
            {
                // The thread's culture is kept so that it can be restored once writing is done.
                var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
                // Only the calling thread's culture changes; formatting on other threads is
                // unaffected during the save.
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture;
                // The finally block restores the culture even when base.Save throws, so later
                // formatting on this thread does not stay invariant.
                try { base.Save(); }
                finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
            }

            /// <summary>
            /// FontConverter turns the default "Verdana, 12pt" into a Verdana font of 12 points.
            /// </summary>
            [DefaultSettingValue("Verdana, 12pt"), UserScopedSetting, DebuggerNonUserCode]
            public Font ClientItemFont
            {
                get
                {
                    return (Font) this[nameof(ClientItemFont)];
                }
                set
                {
                    this[nameof(ClientItemFont)] = value;
                }
            }

            /// <summary>
            /// ColorConverter resolves named defaults such as "Black" to the known color of that
            /// name. A color built from ARGB values is written back as numbers rather than a name.
            /// </summary>
            [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("Black")]
            public Color ClientItemForegroundColor
            {
                get
                {
                    return (Color) this[nameof(ClientItemForegroundColor)];
                }
                set
                {
                    this[nameof(ClientItemForegroundColor)] = value;
                }
            }

            /// <summary>
            /// SizeConverter reads "410, 647" as Width 410 and Height 647.
            /// </summary>
            [DebuggerNonUserCode, DefaultSettingValue("410, 647"), UserScopedSetting]
            public Size c1CommandDock1_Size
            {
                get
                {
                    return (Size) this[nameof(c1CommandDock1_Size)];
                }
                set
                {
                    this[nameof(c1CommandDock1_Size)] = value;
                }
            }

            /// <summary>
            /// Starts true for any user with no stored value, and changes only when code assigns it
            /// and then saves.
            /// </summary>
            [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("True")]
            public bool CallUpgrade
            {
                get
                {
                    return (bool) this[nameof(CallUpgrade)];
                }
                set
                {
                    this[nameof(CallUpgrade)] = value;
                }
            }

            [DefaultSettingValue("True"), UserScopedSetting, DebuggerNonUserCode]
            public bool ForceShowTransportInfoFormOnSelection
            {
                get
                {
                    return (bool) this[nameof(ForceShowTransportInfoFormOnSelection)];
                }
                set
                {
                    this[nameof(ForceShowTransportInfoFormOnSelection)] = value;
                }
            }

            /// <summary>
            /// A bare int with default 0; nothing here limits its range or ties numbers to
            /// meanings.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("0")]
            public int GpsDataSource
            {
                get
                {
                    return (int) this[nameof(GpsDataSource)];
                }
                set
                {
                    this[nameof(GpsDataSource)] = value;
                }
            }

            /// <summary>
            /// Same shape as the previous setting: an int defaulting to 0 with no range check.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("0")]
            public int ObserveType
            {
                get
                {
                    return (int) this[nameof(ObserveType)];
                }
                set
                {
                    this[nameof(ObserveType)] = value;
                }
            }

            /// <summary>
            /// The default "White" is resolved by name like the other color settings.
            /// </summary>
            [DebuggerNonUserCode, DefaultSettingValue("White"), UserScopedSetting]
            public Color ClientItemBackgroundColor
            {
                get
                {
                    return (Color) this[nameof(ClientItemBackgroundColor)];
                }
                set
                {
                    this[nameof(ClientItemBackgroundColor)] = value;
                }
            }

            [DefaultSettingValue("Red"), DebuggerNonUserCode, UserScopedSetting]
            public Color ClientItemSelectColor
            {
                get
                {
                    return (Color) this[nameof(ClientItemSelectColor)];
                }
                set
                {
                    this[nameof(ClientItemSelectColor)] = value;
                }
            }

            [UserScopedSetting, DefaultSettingValue("Gray"), DebuggerNonUserCode]
            public Color ClientItemWithoutTransportColor
            {
                get
                {
                    return (Color) this[nameof(ClientItemWithoutTransportColor)];
                }
                set
                {
                    this[nameof(ClientItemWithoutTransportColor)] = value;
                }
            }

            /// <summary>
            /// The default text "True" applies until a stored value replaces it.
            /// </summary>
            [DefaultSettingValue("True"), DebuggerNonUserCode, UserScopedSetting]
            public bool LoadLastMap
            {
                get
                {
                    return (bool) this[nameof(LoadLastMap)];
                }
                set
                {
                    this[nameof(LoadLastMap)] = value;
                }
            }

            [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("False")]
            public bool ShowCommitedOrders
            {
                get
                {
                    return (bool) this[nameof(ShowCommitedOrders)];
                }
                set
                {
                    this[nameof(ShowCommitedOrders)] = value;
                }
            }

            /// <summary>
            /// With the default "", the getter returns an empty string rather than null until a
            /// value is stored.
            /// </summary>
            [DefaultSettingValue(""), UserScopedSetting, DebuggerNonUserCode]
            public string LastMap
            {
                get
                {
                    return (string) this[nameof(LastMap)];
                }
                set
                {
                    this[nameof(LastMap)] = value;
                }
            }

            /// <summary>
            /// Like the other string settings with an empty default, it reads as "" until first
            /// assigned.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("")]
            public string LastSettingsSubtab
            {
                get
                {
                    return (string) this[nameof(LastSettingsSubtab)];
                }
                set
                {
                    this[nameof(LastSettingsSubtab)] = value;
                }
            }

            /// <summary>
            /// Application-scoped, so it has only a getter, and Save does not write it. Under
            /// SqlClient, Connect Timeout=360 allows six minutes to open a connection, and
            /// Pooling=False makes each open create a new physical connection.
            /// </summary>
            [ApplicationScopedSetting, DebuggerNonUserCode, DefaultSettingValue("Data Source=SQL;Initial Catalog=Market;Integrated Security=True;Pooling=False;Connect Timeout=360"), SpecialSetting(SpecialSetting.ConnectionString)]
            public string MarketConnectionString =>
                (string) this[nameof(MarketConnectionString)];

            /// <summary>
            /// Empty default, so the first read returns "".
            /// </summary>
            [DebuggerNonUserCode, DefaultSettingValue(""), UserScopedSetting]
            public string LastTabPage
            {
                get
                {
                    return (string) this[nameof(LastTabPage)];
                }
                set
                {
                    this[nameof(LastTabPage)] = value;
                }
            }

            [DefaultSettingValue(""), UserScopedSetting, DebuggerNonUserCode]
            public string LastSubTabPage
            {
                get
                {
                    return (string) this[nameof(LastSubTabPage)];
                }
                set
                {
                    this[nameof(LastSubTabPage)] = value;
                }
            }

            /// <summary>
            /// A plain flag defaulting to true.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("True")]
            public bool MapViewBesqQualityDraw
            {
                get
                {
                    return (bool) this[nameof(MapViewBesqQualityDraw)];
                }
                set
                {
                    this[nameof(MapViewBesqQualityDraw)] = value;
                }
            }

            /// <summary>
            /// With no default attribute, a reference-type setting reads as null until a value is
            /// stored, so callers must handle a null array.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode]
            public MapFileInfo[] MapFileList
            {
                get
                {
                    return (MapFileInfo[]) this[nameof(MapFileList)];
                }
                set
                {
                    this[nameof(MapFileList)] = value;
                }
            }

            /// <summary>
            /// The enum converter parses "Lasso" by member name, so renaming that member of
            /// MapViewSelectionMode would break reading both the default and stored values.
            /// </summary>
            [DefaultSettingValue("Lasso"), DebuggerNonUserCode, UserScopedSetting]
            public MapViewSelectionMode MapViewSelectionMode
            {
                get
                {
                    return (MapViewSelectionMode) this[nameof(MapViewSelectionMode)];
                }
                set
                {
                    this[nameof(MapViewSelectionMode)] = value;
                }
            }

            /// <summary>
            /// Default color Red, resolved by name.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("Red")]
            public Color MainWarehouseColor
            {
                get
                {
                    return (Color) this[nameof(MainWarehouseColor)];
                }
                set
                {
                    this[nameof(MainWarehouseColor)] = value;
                }
            }

            /// <summary>
            /// Read as Width 856 and Height 659.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("856, 659")]
            public Size MainFormSize
            {
                get
                {
                    return (Size) this[nameof(MainFormSize)];
                }
                set
                {
                    this[nameof(MainFormSize)] = value;
                }
            }

            /// <summary>
            /// Read as X 0, Y 0.
            /// </summary>
            [DefaultSettingValue("0, 0"), DebuggerNonUserCode, UserScopedSetting]
            public Point MainFormLocation
            {
                get
                {
                    return (Point) this[nameof(MainFormLocation)];
                }
                set
                {
                    this[nameof(MainFormLocation)] = value;
                }
            }

            /// <summary>
            /// Parsed by name as FormWindowState.Normal; stored values are written back as member
            /// names.
            /// </summary>
            [DebuggerNonUserCode, DefaultSettingValue("Normal"), UserScopedSetting]
            public FormWindowState MainFormWindowState
            {
                get
                {
                    return (FormWindowState) this[nameof(MainFormWindowState)];
                }
                set
                {
                    this[nameof(MainFormWindowState)] = value;
                }
            }

            [UserScopedSetting, DefaultSettingValue("False"), DebuggerNonUserCode]
            public bool ShowPackAndUnloadCount
            {
                get
                {
                    return (bool) this[nameof(ShowPackAndUnloadCount)];
                }
                set
                {
                    this[nameof(ShowPackAndUnloadCount)] = value;
                }
            }

            /// <summary>
            /// An int defaulting to 100; no bounds are applied here.
            /// </summary>
            [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("100")]
            public int SequenceSensivity
            {
                get
                {
                    return (int) this[nameof(SequenceSensivity)];
                }
                set
                {
                    this[nameof(SequenceSensivity)] = value;
                }
            }

            [DefaultSettingValue("True"), DebuggerNonUserCode, UserScopedSetting]
            public bool ShowTransportInfo
            {
                get
                {
                    return (bool) this[nameof(ShowTransportInfo)];
                }
                set
                {
                    this[nameof(ShowTransportInfo)] = value;
                }
            }

            [UserScopedSetting, DefaultSettingValue("True"), DebuggerNonUserCode]
            public bool SelectAllocated
            {
                get
                {
                    return (bool) this[nameof(SelectAllocated)];
                }
                set
                {
                    this[nameof(SelectAllocated)] = value;
                }
            }

            /// <summary>
            /// Defaults to FormWindowState.Normal, parsed by member name.
            /// </summary>
            [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("Normal")]
            public FormWindowState TransportInfoFormWindowState
            {
                get
                {
                    return (FormWindowState) this[nameof(TransportInfoFormWindowState)];
                }
                set
                {
                    this[nameof(TransportInfoFormWindowState)] = value;
                }
            }

            /// <summary>
            /// Read as X -1 and Y -1; nothing here treats that point specially.
            /// </summary>
            [DefaultSettingValue("-1, -1"), DebuggerNonUserCode, UserScopedSetting]
            public Point TransportInfoFormLocation
            {
                get
                {
                    return (Point) this[nameof(TransportInfoFormLocation)];
                }
                set
                {
                    this[nameof(TransportInfoFormLocation)] = value;
                }
            }

            /// <summary>
            /// Read as Width 430 and Height 58.
            /// </summary>
            [DefaultSettingValue("430, 58"), DebuggerNonUserCode, UserScopedSetting]
            public Size TransportInfoFormSize
            {
                get
                {
                    return (Size) this[nameof(TransportInfoFormSize)];
                }
                set
                {
                    this[nameof(TransportInfoFormSize)] = value;
                }
            }

            [UserScopedSetting, DefaultSettingValue("False"), DebuggerNonUserCode]
            public bool TrackColorIndepend
            {
                get
                {
                    return (bool) this[nameof(TrackColorIndepend)];
                }
                set
                {
                    this[nameof(TrackColorIndepend)] = value;
                }
            }

            /// <summary>
            /// Named default Black.
            /// </summary>
            [UserScopedSetting, DefaultSettingValue("Black"), DebuggerNonUserCode]
            public Color TrackColor
            {
                get
                {
                    return (Color) this[nameof(TrackColor)];
                }
                set
                {
                    this[nameof(TrackColor)] = value;
                }
            }

            /// <summary>
            /// An int defaulting to 2; no lower or upper bound is enforced here.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("2")]
            public int TrackWidth
            {
                get
                {
                    return (int) this[nameof(TrackWidth)];
                }
                set
                {
                    this[nameof(TrackWidth)] = value;
                }
            }

            /// <summary>
            /// Converted from "Verdana, 12pt" to a 12-point Verdana font, like the client item
            /// font.
            /// </summary>
            [UserScopedSetting, DefaultSettingValue("Verdana, 12pt"), DebuggerNonUserCode]
            public Font TrackFont
            {
                get
                {
                    return (Font) this[nameof(TrackFont)];
                }
                set
                {
                    this[nameof(TrackFont)] = value;
                }
            }

            [DefaultSettingValue("False"), DebuggerNonUserCode, UserScopedSetting]
            public bool OverloadBlink
            {
                get
                {
                    return (bool) this[nameof(OverloadBlink)];
                }
                set
                {
                    this[nameof(OverloadBlink)] = value;
                }
            }

            /// <summary>
            /// Named default Red.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("Red")]
            public Color OverloadColor
            {
                get
                {
                    return (Color) this[nameof(OverloadColor)];
                }
                set
                {
                    this[nameof(OverloadColor)] = value;
                }
            }

            /// <summary>
            /// Empty by default, so the first read returns "".
            /// </summary>
            [DebuggerNonUserCode, DefaultSettingValue(""), UserScopedSetting]
            public string SfdExportOziTrack_InitialDirectory
            {
                get
                {
                    return (string) this[nameof(SfdExportOziTrack_InitialDirectory)];
                }
                set
                {
                    this[nameof(SfdExportOziTrack_InitialDirectory)] = value;
                }
            }

            /// <summary>
            /// An int defaulting to 0, with no range check here.
            /// </summary>
            [DefaultSettingValue("0"), DebuggerNonUserCode, UserScopedSetting]
            public int OziLoadTrackFormSourceType
            {
                get
                {
                    return (int) this[nameof(OziLoadTrackFormSourceType)];
                }
                set
                {
                    this[nameof(OziLoadTrackFormSourceType)] = value;
                }
            }

            /// <summary>
            /// Empty string until a value is stored.
            /// </summary>
            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("")]
            public string LastSubTabAgentsPage
            {
                get
                {
                    return (string) this[nameof(LastSubTabAgentsPage)];
                }
                set
                {
                    this[nameof(LastSubTabAgentsPage)] = value;
                }
            }

            [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("False")]
            public bool WorkListRange
            {
                get
                {
                    return (bool) this[nameof(WorkListRange)];
                }
                set
                {
                    this[nameof(WorkListRange)] = value;
                }
            }

            /// <summary>
            /// TimeSpanConverter reads "00:02:00" as two minutes, 120 seconds; a value of 90
            /// seconds would be written back as "00:01:30".
            /// </summary>
            [DebuggerNonUserCode, DefaultSettingValue("00:02:00"), UserScopedSetting]
            public TimeSpan TrackSplitInterval
            {
                get
                {
                    return (TimeSpan) this[nameof(TrackSplitInterval)];
                }
                set
                {
                    this[nameof(TrackSplitInterval)] = value;
                }
            }

            [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("False")]
            public bool TrackDontUseOffset
            {
                get
                {
                    return (bool) this[nameof(TrackDontUseOffset)];
                }
                set
                {
                    this[nameof(TrackDontUseOffset)] = value;
                }
            }

            /// <summary>
            /// The seven color settings that follow default to the named colors Red, Yellow, Green,
            /// Blue, Fuchsia, Gray and OrangeRed, each resolved by ColorConverter.
            /// </summary>
            [UserScopedSetting, DefaultSettingValue("Red"), DebuggerNonUserCode]
            public Color ЦветПонедельник
            {
                get
                {
                    return (Color) this[nameof(ЦветПонедельник)];
                }
                set
                {
                    this[nameof(ЦветПонедельник)] = value;
                }
            }

            [DebuggerNonUserCode, DefaultSettingValue("Yellow"), UserScopedSetting]
            public Color ЦветВторник
            {
                get
                {
                    return (Color) this[nameof(ЦветВторник)];
                }
                set
                {
                    this[nameof(ЦветВторник)] = value;
                }
            }

            [DefaultSettingValue("Green"), DebuggerNonUserCode, UserScopedSetting]
            public Color ЦветСреда
            {
                get
                {
                    return (Color) this[nameof(ЦветСреда)];
                }
                set
                {
                    this[nameof(ЦветСреда)] = value;
                }
            }

            [DefaultSettingValue("Blue"), DebuggerNonUserCode, UserScopedSetting]
            public Color ЦветЧетверг
            {
                get
                {
                    return (Color) this[nameof(ЦветЧетверг)];
                }
                set
                {
                    this[nameof(ЦветЧетверг)] = value;
                }
            }

            [DefaultSettingValue("Fuchsia"), DebuggerNonUserCode, UserScopedSetting]
            public Color ЦветПятница
            {
                get
                {
                    return (Color) this[nameof(ЦветПятница)];
                }
                set
                {
                    this[nameof(ЦветПятница)] = value;
                }
            }

            [UserScopedSetting, DefaultSettingValue("Gray"), DebuggerNonUserCode]
            public Color ЦветСуббота
            {
                get
                {
                    return (Color) this[nameof(ЦветСуббота)];
                }
                set
                {
                    this[nameof(ЦветСуббота)] = value;
                }
            }

            /// <summary>
            /// OrangeRed is a known color name, so it resolves the same way as the simpler names
            /// above.
            /// </summary>
            [DefaultSettingValue("OrangeRed"), DebuggerNonUserCode, UserScopedSetting]
            public Color ЦветВоскресенье
            {
                get
                {
                    return (Color) this[nameof(ЦветВоскресенье)];
                }
                set
                {
                    this[nameof(ЦветВоскресенье)] = value;
                }
            }
        }
    }
}
