Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Window1
    Inherits System.Windows.Window


    ''' <summary>
    ''' Nothing until a horoscope is assigned, so members that use it must not run before then.
    ''' </summary>
    Private myHoroskop As clHoroskop
    Private _DateTime As clDateTime
    Private _LeftDBpanel As d
    Private _MainTKGrafik As UCHoroskopGrafik
    Private _MainAspektarium As UCAspektarium
    Private _MainToolbox As UCToolbox
    ''' <summary>
    ''' Defaults to False, so the toolbox starts in its normal size.
    ''' </summary>
    Private _MainToolboxMaximized As Boolean
    Private _mainTimePeriode As UCTimePeriod
    ''' <summary>
    ''' Defaults to False, so the window starts outside full-screen mode.
    ''' </summary>
    Private _FullScreen As Boolean
    Private _RightWindowAuto As Boolean
    Private _UCGrafik As UCGrafikConf
    Private _GeoGrafik As UCGeo
    Private _7Rhythm As UC7Rhythm

    ''' <summary>
    ''' Friend rather than Private, so other types in the assembly can read and write it directly.
    ''' Its default is 0 until it is assigned.
    ''' </summary>
    Friend _SliderHSOrbisValue As Single
    Private _Mappe As UCMappe
    Private _PartnerHoroskopEingabe As UCPartnerHoroskop
    Private _PartnerAssistent As UCPartnerAssistent

    ''' <summary>
    ''' Both saved widths default to 0. Restoring a column from them before they are recorded would
    ''' collapse it.
    ''' </summary>
    Private _SavLeftgridWidth As Single
    Private _SavRightgridWidth As Single
    ''' <summary>
    ''' Defaults to False, so size-change handling is active from the start.
    ''' </summary>
    Private _DisableSizeChange As Boolean

    ''' <summary>
    ''' This flag and the next one default to False. They are meaningful only after being set, and a
    ''' stale True would outlast the drag it belongs to.
    ''' </summary>
    Private _GridSplitter1MouseDown As Boolean
    Private _GridSplitter2MouseDown As Boolean

    Private _MainTexte As UCTexte
    Private _SeriendruckEingabe As UCSeriendruck
    Private _AspekteExt As UCAspekteExt

    ''' <summary>
    ''' Defaults to False, so selection handling is active until this is set.
    ''' </summary>
    Private _GeburtstagListeSelectionAktiv As Boolean

    Private _StartForm As AquariusStart

    ''' <summary>
    ''' RaiseEvent on this event does nothing when no handler is attached, so raising it needs no
    ''' Nothing check.
    ''' </summary>
    Public Event HighlightPlanet As HighlightPlanetEventHandler

    ''' <summary>
    ''' Because the controls are declared WithEvents, assigning a new object to one of these fields
    ''' detaches every Handles-clause handler from the old instance and attaches it to the new one.
    ''' </summary>
    Friend WithEvents OuterGrid As System.Windows.Controls.Grid
    Friend WithEvents MainMenu As System.Windows.Controls.Menu
    Friend WithEvents MenDatei As System.Windows.Controls.MenuItem
    Friend WithEvents MenDateiExportImport As System.Windows.Controls.MenuItem
    Friend WithEvents MenDateiUpdateHoroskopDB As System.Windows.Controls.MenuItem
    Friend WithEvents MenDateiDBBackup As System.Windows.Controls.MenuItem
    Friend WithEvents MenDateiDBReset As System.Windows.Controls.MenuItem
    Friend WithEvents MenDateiSync As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsicht As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsichtFullscreen As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsichtMultiview As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsichtMultiview1 As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsichtMultiview3 As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsichtMultiview4 As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsichtErweiterteSuche As System.Windows.Controls.MenuItem
    Friend WithEvents MenAnsichtErweitertesAspektarium As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskope As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesRadix As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesSolar As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesLunar As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesTransite As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesProgression As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesDirektion As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesSynastrie As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesCombin As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeNeuesKomposit As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeZeitraum As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeZeitraumTransit As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeZeitraumProgression As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopeZeitraumDirektion As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopNeueRelokation As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopPlanetenuhr As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopPlanetenuhrZeitraum As System.Windows.Controls.MenuItem
    Friend WithEvents MenHoroskopHarmonic As System.Windows.Controls.MenuItem
    Friend WithEvents MenSonderberechnungen As System.Windows.Controls.MenuItem
    Friend WithEvents MenSonderberechnungenHorizontsystem As System.Windows.Controls.MenuItem
    Friend WithEvents MenSonderberechnungenGeo As System.Windows.Controls.MenuItem
    Friend WithEvents MenSonderberechnungenMondkalender As System.Windows.Controls.MenuItem
    Friend WithEvents MenDrucken As System.Windows.Controls.MenuItem
    Friend WithEvents MenDruckenHauptgrafik As System.Windows.Controls.MenuItem
    Friend WithEvents MenDruckenSeriendruck As System.Windows.Controls.MenuItem
    Friend WithEvents MenTexte As System.Windows.Controls.MenuItem
    Friend WithEvents MenTexteScreen As System.Windows.Controls.MenuItem
    Friend WithEvents MenTextePrint As System.Windows.Controls.MenuItem
    Friend WithEvents MenTextePrintJahresvorschau As System.Windows.Controls.MenuItem
    ''' <summary>
    ''' Unlike its neighbours, this is a ComboBox, not a MenuItem. It has no IsChecked or Click
    ''' member, and code that loops over the menu's items as MenuItem must skip it.
    ''' </summary>
    Friend WithEvents MenTexteSetCombo As System.Windows.Controls.ComboBox
    Friend WithEvents MenTexteEdit As System.Windows.Controls.MenuItem
    Friend WithEvents MenTexteSeriennummer As System.Windows.Controls.MenuItem
    Friend WithEvents MenOrtedatenbank As System.Windows.Controls.MenuItem
    Friend WithEvents MenOrteVerwalten As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungen As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenHoroskopMappen As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenStichworte As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenPlanetenAspekte As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenElementverteilung As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenGrafikLayout As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenAllgemeine As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenSprache As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenSpracheDeutsch As System.Windows.Controls.MenuItem
    Friend WithEvents MenEinstellungenSpracheEnglish As System.Windows.Controls.MenuItem
    Friend WithEvents MenHilfe As System.Windows.Controls.MenuItem
    Friend WithEvents MenHelp As System.Windows.Controls.MenuItem
    Friend WithEvents MenHelpInfo As System.Windows.Controls.MenuItem
    Friend WithEvents MenHelpReleaseInfo As System.Windows.Controls.MenuItem
    Friend WithEvents MenHelpCheckUpdate As System.Windows.Controls.MenuItem
    Friend WithEvents comFullScreen As System.Windows.Controls.Button
    ''' <summary>
    ''' Declared as an Image rather than a Button, so it has no Click event of its own.
    ''' </summary>
    Friend WithEvents TBFullscreen As System.Windows.Controls.Image
    Friend WithEvents comMultiview1 As System.Windows.Controls.Button
    Friend WithEvents comMultiview3 As System.Windows.Controls.Button
    Friend WithEvents comMultiview4 As System.Windows.Controls.Button
    Friend WithEvents ToolbarTray As System.Windows.Controls.ToolBarTray
    Friend WithEvents TBPeriodGraphic As System.Windows.Controls.Button
    ''' <summary>
    ''' This and the next two period entries are Labels, which have no Click event. Reacting to a
    ''' click on them has to use mouse events such as MouseLeftButtonUp.
    ''' </summary>
    Friend WithEvents TBPeriodTransite As System.Windows.Controls.Label
    Friend WithEvents TBPeriodProgression As System.Windows.Controls.Label
    Friend WithEvents TBPeriodDirektion As System.Windows.Controls.Label
    Friend WithEvents TBDatainput As System.Windows.Controls.Button
    Friend WithEvents TBDataModify As System.Windows.Controls.Button
    Friend WithEvents TBPrint As System.Windows.Controls.Button
    Friend WithEvents TBSubHoroskop As System.Windows.Controls.Button
    ''' <summary>
    ''' The sub-horoscope entries from here down to TBHarmonic are Labels, so a click on them is
    ''' only seen through mouse events, not a Click handler.
    ''' </summary>
    Friend WithEvents TBSolar As System.Windows.Controls.Label
    Friend WithEvents TBLunar As System.Windows.Controls.Label
    Friend WithEvents TBTransit As System.Windows.Controls.Label
    Friend WithEvents TBProgression As System.Windows.Controls.Label
    Friend WithEvents TBDirektion As System.Windows.Controls.Label
    Friend WithEvents TBRelokation As System.Windows.Controls.Label
    Friend WithEvents TBHarmonic As System.Windows.Controls.Label
    Friend WithEvents TBPartner As System.Windows.Controls.Button
    ''' <summary>
    ''' As with the sub-horoscope entries, the partner entries are Labels and need mouse events
    ''' rather than Click.
    ''' </summary>
    Friend WithEvents TBSynastrie As System.Windows.Controls.Label
    Friend WithEvents TBKomposit As System.Windows.Controls.Label
    Friend WithEvents TBCombin As System.Windows.Controls.Label
    Friend WithEvents TBHorizont As System.Windows.Controls.Button
    Friend WithEvents TBGeo As System.Windows.Controls.Button
    Friend WithEvents TBMondkalender As System.Windows.Controls.Button
    Friend WithEvents TBAstroclock As System.Windows.Controls.Button
    Friend WithEvents TBTexte As System.Windows.Controls.Button
    Friend WithEvents TBConfPlaneten As System.Windows.Controls.Button
    Friend WithEvents TBConfigGrafik As System.Windows.Controls.Button
    Friend WithEvents TBConfigSettings As System.Windows.Controls.Button
    Friend WithEvents TBOrteDB As System.Windows.Controls.Button
    Friend WithEvents TBMappe As System.Windows.Controls.Button
    Friend WithEvents ToolBarDevelopment As System.Windows.Controls.ToolBar
    Friend WithEvents TBToolsIntern As System.Windows.Controls.Button
    Friend WithEvents TBSymbol As System.Windows.Controls.Button
    Friend WithEvents CheckBoxHSAlleAsp As System.Windows.Controls.CheckBox
    Friend WithEvents comPrintHalbsummen As System.Windows.Controls.Button
    Friend WithEvents ScrollViewerHalbsummen As System.Windows.Controls.ScrollViewer
    Friend WithEvents StackPanelHalbsummen As System.Windows.Controls.StackPanel
    Friend WithEvents TabCtrlRight7Rhythm As System.Windows.Controls.TabItem
    Friend WithEvents TabCtrl7Rhythm As System.Windows.Controls.Grid
    Friend WithEvents comPrint7er As System.Windows.Controls.Button
    ''' <summary>
    ''' StatusBar and StatusBarItem come from System.Windows.Controls.Primitives, which is why that
    ''' namespace is imported.
    ''' </summary>
    Friend WithEvents StatusBar1 As System.Windows.Controls.Primitives.StatusBar
    Friend WithEvents StatusBarTitle As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents StatusBarItemGeburtstageTitel As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents StatusBarItemGeburtstage As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents ComboBoxGeburtstage As System.Windows.Controls.ComboBox
    Friend WithEvents StatusBarItemRight As System.Windows.Controls.Primitives.StatusBarItem

End Class
