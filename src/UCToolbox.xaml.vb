' A WPF side-panel control that shows and edits settings for one loaded chart: which planets and
' aspects are active, the orb factor, the house system, the aspect recurrence mode, notes,
' time-step correction and jumps driven by CheckBoxVollmond/CheckBoxNeumond. The constructor
' styles the notes boxes and then calls LoadNewHoroscope, which rebuilds every list and control
' state from the chart and from the shared modules. The _Loaded flag is cleared while controls are
' filled in code, so the guarded handlers ignore those programmatic changes. User actions write
' into the shared modules (mPlaneten, mAspekte, mParameter, mNote) or into the chart, recalculate
' where needed, and raise RedrawAll so the host repaints.
Imports System.Windows.Controls.Primitives

Imports System.Windows

Imports System.Windows.Controls

Imports System.Windows.Media

Imports System.Windows.Media.Animation


Public Class UCToolbox

  ''' <summary>
  ''' Raised after every change that affects the drawn chart; the host must handle it to refresh the
  ''' display.
  ''' </summary>
  Public Event RedrawAll()
  ''' <summary>
  ''' Carries the person id of a chart clicked in GridZugehoerigeHoroskope; raised from
  ''' SelectHoroscope.
  ''' </summary>
  Public Event HoroskopClick(pPersonID As Integer)

  ''' <summary>
  ''' The chart that all handlers read and modify; LoadNewHoroscope replaces it.
  ''' </summary>
  Private _Horoskop As clHoroskop
  ''' <summary>
  ''' False while controls are being filled in code, so guarded handlers return at once instead of
  ''' writing back settings or raising redraws during setup.
  ''' </summary>
  Private _Loaded As Boolean = False

  Public Sub New(pHoroskop As clHoroskop, pWidth As Single, pHeight As Single)

    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    InitLanguage()

    _Horoskop = pHoroskop
    ' A missing chart is replaced by a fresh Radix chart so that later member access has an object
    ' to work on.
    If _Horoskop Is Nothing Then _Horoskop = New clHoroskop(clHoroskop.eHoroskopType.Radix)
    ' Returning here skips styling and loading and leaves _Loaded False, so every handler guarded
    ' by it stays inert.
    If pWidth <= 0.0F Or pHeight <= 0.0F Then Return

    TextBoxNotes.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden
    TextBoxNotes.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    TextBoxNotes.TextWrapping = TextWrapping.Wrap
    TextBoxNotes.AcceptsReturn = True
    TextBoxNotes.AcceptsTab = True
    TextBoxNotes.AutoWordSelection = True
    TextBoxNotes.BorderBrush = New SolidColorBrush(mGrafikConf.ColorMainForeground)
    TextBoxNotes.BorderThickness = New Thickness(2)
    TextBoxNotes.FontSize = 12
    TextBoxNotesTitle.FontSize = 12
    TextBoxNotesTitle.FontWeight = FontWeights.Bold
    TextBoxNotesTitle.BorderBrush = New SolidColorBrush(mGrafikConf.ColorMainForeground)
    TextBoxNotesTitle.BorderThickness = New Thickness(2)

    TabControl1.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)
    TextBoxNotes.Background = New SolidColorBrush(mGrafikConf.ColorMainBackground)

    ' LoadNewHoroscope ends by setting _Loaded True itself; the assignment below repeats that
    ' after the tab removal.
    Me.LoadNewHoroscope(_Horoskop)

    ' This tab removal happens only in the constructor, so a later LoadNewHoroscope with a
    ' different chart type does not bring these four tabs back.
    If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.SternenUhr Then
      TabControl1.Items.Remove(TabItemNotiz)
      TabControl1.Items.Remove(TabItemKorrection)
      TabControl1.Items.Remove(TabItemSettings)
      TabControl1.Items.Remove(TabItemZugehoerige)
      TabItemSelection.Focus()
    End If

    _Loaded = True

  End Sub

  ' use when the selected Horoscope changes!!!
  Public Sub LoadNewHoroscope(pHoroskop As clHoroskop)

    ' Cleared first so that setting IsChecked, SelectedIndex and the slider value below does not
    ' trigger the change handlers.
    _Loaded = False
    _Horoskop = pHoroskop
    mAspekte.AspekteSetHoroskoptyp(_Horoskop.HoroskopType)

    Me.ReadPlanets()
    Me.ReadAspekts()
    Me.NotesLoad()

    ' The simple-progression option is enabled only for Direktion and Progression charts; its
    ' stored value is read from mParameter, defaulting to False.
    If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
      ChkProgressionSimple.IsEnabled = True
      ChkProgressionSimple.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ProgressionSimple, False)
    Else
      ChkProgressionSimple.IsChecked = False
      ChkProgressionSimple.IsEnabled = False
    End If

    ' A negative HouseSystem means no houses. In that case the checkbox is cleared and the combo
    ' disabled, which matches the -1 that CheckBoxHouse_Click writes.
    mHouse.HousesFillCombo(ComboBoxHouseSystem, _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Komposit, _Horoskop.HouseSystem)
    If _Horoskop.HouseSystem < 0 Then
      Me.CheckBoxHouse.IsChecked = False
    Else
      Me.CheckBoxHouse.IsChecked = True
    End If
    ' IsChecked is a Boolean? and is assigned directly to the Boolean IsEnabled.
    ComboBoxHouseSystem.IsEnabled = Me.CheckBoxHouse.IsChecked

    ' Because _Loaded is False here, resetting the slider to 100 neither rewrites the header nor
    ' changes mAspekte.GlobalFaktor.
    Me.SliderOrbus.Value = 100.0

    ' Any stored mode other than the three listed, including Hauptaspekte, selects the main-aspect
    ' radio button.
    Select Case mAspekte.AspektWiederholungRefhoroskop
      Case = mAspekte.eAspektWiederholung.Alle : Me.RadAspWiederholungAlle.IsChecked = True
      Case = mAspekte.eAspektWiederholung.disabled : Me.RadAspWiederholungDisable.IsChecked = True
      Case = mAspekte.eAspektWiederholung.Exakt : Me.RadAspWiederholungExakt.IsChecked = True
      Case Else : Me.RadAspWiederholungHauptaspekt.IsChecked = True
    End Select

    Me.TabControl1.Items.Remove(TabItemZugehoerige)

    ' The time-unit list is rebuilt on every load. A Harmonic chart gets a single disabled entry
    ' whose ID stays Nothing; ZeitKorrektur handles Harmonic before it reads ID.
    Me.ComboBoxZeitEinheit.Items.Clear()
    Dim TimeUnitMax As UCToolbox.eTimeUnit
    If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then

      Dim tTimeUnitElement As New TimeUnitElement
      tTimeUnitElement.Str = mTexts.STxt(mTexts.eTxt.HoroskopType, _Horoskop.HoroskopType)
      Me.ComboBoxZeitEinheit.Items.Add(tTimeUnitElement)
      Me.ComboBoxZeitEinheit.SelectedIndex = 0
      Me.ComboBoxZeitEinheit.IsEnabled = False

    Else
      ' The upper bound limits the units offered: Solar gets only Year, Lunar gets Year and Month,
      ' and every other type gets all seven, from Year to Second.
      If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Then
        TimeUnitMax = eTimeUnit.Year
      ElseIf _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
        TimeUnitMax = eTimeUnit.Month
      Else
        TimeUnitMax = eTimeUnit.Second
      End If
      ' Items are added in enum order starting at 0, so each combo index equals its eTimeUnit
      ' value and index 0 is Year.
      For i As UCToolbox.eTimeUnit = eTimeUnit.Year To TimeUnitMax
        Dim tTimeUnitElement As New TimeUnitElement
        tTimeUnitElement.ID = CType(i, UCToolbox.eTimeUnit)
        tTimeUnitElement.Str = mTexts.STxt(mTexts.eTxt.TimeUnit, i)
        Me.ComboBoxZeitEinheit.Items.Add(tTimeUnitElement)
      Next
      Me.ComboBoxZeitEinheit.SelectedIndex = 0

    End If
    ' The group with the new-moon/full-moon jump buttons is disabled for Solar and Harmonic
    ' charts.
    If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Solar Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
      Me.GroupBoxEklipsen.IsEnabled = False
    Else
      Me.GroupBoxEklipsen.IsEnabled = True
    End If

    Me.ShowObjekte()
    _Loaded = True

  End Sub

  ''' <summary>
  ''' Lists the objects from PointOfFortune to GalacticCenter with their position and sign, skipping
  ''' any whose Length is negative. The column widths are fixed fractions of the panel's current
  ''' ActualWidth: a 360-pixel panel gives 200, 72 and 90. Before layout ActualWidth is 0, so the
  ''' columns are 0 wide until TabItemObjekte_GotFocus rebuilds the list.
  ''' </summary>
  Private Sub ShowObjekte()

    Me.StackPanelObjekte.Children.Clear()
    Dim fObjLen As Single
    For i = mObjects.objID_PointOfFortune To mObjects.objID_GalacticCenter
      fObjLen = _Horoskop.Planets(i).Length
      If fObjLen < 0 Then Continue For
      Dim tGrid As New Grid
      Dim tCol0 As New ColumnDefinition
      Dim tCol1 As New ColumnDefinition
      Dim tCol2 As New ColumnDefinition
      tCol0.Width = New GridLength(Me.StackPanelObjekte.ActualWidth / 1.8)
      tCol1.Width = New GridLength(Me.StackPanelObjekte.ActualWidth / 5.0)
      tCol2.Width = New GridLength(Me.StackPanelObjekte.ActualWidth / 4.0)
      tGrid.ColumnDefinitions.Add(tCol0)
      tGrid.ColumnDefinitions.Add(tCol1)
      tGrid.ColumnDefinitions.Add(tCol2)
      Dim tLbl As New Label
      tLbl.Content = mObjects.getName(i)
      tGrid.Children.Add(tLbl)
      Grid.SetColumn(tLbl, 0)
      tLbl = New Label
      tLbl.Content = mTierkreis.GradToGMS(fObjLen, False, True, True)
      tGrid.Children.Add(tLbl)
      Grid.SetColumn(tLbl, 1)
      tLbl = New Label
      tLbl.Content = mTierkreis.GradToTKZeichen(fObjLen)
      tGrid.Children.Add(tLbl)
      Grid.SetColumn(tLbl, 2)
      Me.StackPanelObjekte.Children.Add(tGrid)
    Next

  End Sub

  ''' <summary>
  ''' Sets every caption and tooltip from mTexts. It runs once in the constructor, before any chart
  ''' is loaded.
  ''' </summary>
  Friend Sub InitLanguage()

    comNoteSave.ToolTip = mTexts.Txt(mTexts.eTxt.DiaSpeichern)
    TabItemNotiz.Header = mTexts.Txt(mTexts.eTxt.DiaNotes)
    TabItemSelection.Header = mTexts.Txt(mTexts.eTxt.DiaSelection)
    comSelectionSave.ToolTip = mTexts.Txt(mTexts.eTxt.DiaSpeichern)
    comSelectionReset.ToolTip = mTexts.Txt(mTexts.eTxt.DiaReset)
    GroupBoxHouse.Header = mTexts.Txt(mTexts.eTxt.DiaHouses)
    GroupBoxOrbis.Header = mTexts.Txt(mTexts.eTxt.DiaOrbis)
    TabItemKorrection.Header = mTexts.Txt(mTexts.eTxt.DiaTimeCorrection)
    GroupBoxTimecorrection.Header = mTexts.Txt(mTexts.eTxt.DiaTimeCorrection)
    ' Combines the literal 10 with the localized steps word to match the ten-step buttons.
    LabZKorZeitEinheiten10.Content = "10 " & mTexts.Txt(mTexts.eTxt.DiaSteps)
    GroupBoxEklipsen.Header = mTexts.Txt(mTexts.eTxt.DiaMoonEclipses)
    CheckBoxVollmond.Content = mTexts.Txt(mTexts.eTxt.DiaFullMoon)
    CheckBoxNeumond.Content = mTexts.Txt(mTexts.eTxt.DiaNewMoon)
    TabItemSettings.Header = mTexts.Txt(mTexts.eTxt.DiaSettings)
    ComSaveGeneral.ToolTip = mTexts.Txt(mTexts.eTxt.DiaSpeichern)
    comRestoreGeneral.ToolTip = mTexts.Txt(mTexts.eTxt.DiaReset)
    TextBoxNotesTitle.ToolTip = mTexts.Txt(mTexts.eTxt.NoteHeader_Tooltip)
    TextBoxNotes.ToolTip = mTexts.Txt(mTexts.eTxt.NoteText_Tooltip)
    comZKorButtonDown.ToolTip = mTexts.Txt(mTexts.eTxt.StepBack_Tooltip)
    comZKorButtonUp.ToolTip = mTexts.Txt(mTexts.eTxt.StepVorward_Tooltip)
    comZKorButtonDown10.ToolTip = mTexts.Txt(mTexts.eTxt.Step10Back_Tooltip)
    comZKorButtonUp10.ToolTip = mTexts.Txt(mTexts.eTxt.Step10Vorward_Tooltip)
    GroupBox1.Header = mTexts.Txt(mTexts.eTxt.DiaAspectRecurrence)
    RadAspWiederholungDisable.Content = mTexts.Txt(mTexts.eTxt.DiaOff)
    RadAspWiederholungAlle.Content = mTexts.Txt(mTexts.eTxt.AspAny)
    RadAspWiederholungExakt.Content = mTexts.Txt(mTexts.eTxt.AspSame)
    RadAspWiederholungHauptaspekt.Content = mTexts.Txt(mTexts.eTxt.AspMainaspect)
    ChkProgressionSimple.ToolTip = mTexts.Txt(mTexts.eTxt.ProgressionChartMain)
    ChkProgressionSimple.Content = mTexts.Txt(mTexts.eTxt.ProgressionPlanetsInner)
    comEigenschaften.Content = mTexts.Txt(mTexts.eTxt.ChartProperties)
    TabItemObjekte.Header = mTexts.Txt(mTexts.eTxt.Objects)
    TabItemZugehoerige.Header = mTexts.Txt(mTexts.eTxt.DiaRelatedPlural)

  End Sub

  ''' <summary>
  ''' Without a stored note, the title defaults to the first name plus the last name with every #
  ''' removed, and the text stays empty. Trim drops the separating space when either name is empty.
  ''' </summary>
  Private Sub NotesLoad()

    Dim tTitle As String = ""
    Dim tText As String = ""
    If Not mNote.noteGetHoroscopeID(_Horoskop.PersonID, tTitle, tText, mNote.eNotesType.Notiz) Then
      tTitle = _Horoskop.FirstName & " " & _Horoskop.LastName.Replace("#", "")
    End If
    Me.TextBoxNotesTitle.Text = tTitle.Trim
    Me.TextBoxNotes.Text = tText

  End Sub

  Private Sub comSave_Click(sender As Object, e As RoutedEventArgs) Handles comNoteSave.Click

    ' Stores the trimmed title and the untrimmed text under the chart's PersonID; the two
    ' LostFocus handlers make the same call.
    mNote.noteWrite(_Horoskop.PersonID, Me.TextBoxNotesTitle.Text.Trim, Me.TextBoxNotes.Text, mNote.eNotesType.Notiz)

  End Sub

  ''' <summary>
  ''' Builds one checkbox for each available object id from 1 to PointOfFortune, except AC and MC.
  ''' The Tag holds the id that SettingsPlanet_Changed uses. Clearing the panel first discards the
  ''' old boxes together with their handlers.
  ''' </summary>
  Private Sub ReadPlanets()

    Me.StackPanelPlaneten.Children.Clear()
    ' The chart type is set first so that IsActive reports the selection for this type.
    mPlaneten.SetHoroskopTyp(_Horoskop.HoroskopType)
    Dim CB As CheckBox
    For i = 1 To mObjects.objID_PointOfFortune
      If mObjects.isObjectAvailable(i) And i <> mObjects.objID_AC And i <> mObjects.objID_MC Then
        CB = New CheckBox
        CB.IsChecked = mPlaneten.IsActive(i)
        CB.Content = mObjects.getName(i)
        CB.Margin = New Thickness(2.0, 2.0, 2.0, 2.0)
        CB.VerticalAlignment = System.Windows.VerticalAlignment.Center
        CB.BorderThickness = New Thickness(1.0, 1.0, 1.0, 1.0)
        CB.Tag = i
        Me.StackPanelPlaneten.Children.Add(CB)
        AddHandler CB.Click, New RoutedEventHandler(AddressOf SettingsPlanet_Changed)
      End If
    Next i

  End Sub

  ''' <summary>
  ''' Builds one checkbox per aspect id from 1 to MaxAspektID after selecting the chart type in
  ''' mAspekte, so each box shows that type's active state. The Tag holds the id.
  ''' </summary>
  Private Sub ReadAspekts()

    Me.StackPanelAspekte.Children.Clear()
    mAspekte.AspekteSetHoroskoptyp(_Horoskop.HoroskopType)
    Dim CB As CheckBox
    For i = 1 To mAspekte.MaxAspektID
      CB = New CheckBox
      CB.IsChecked = mAspekte.AspekteHoroskoptypActive(i)
      CB.Content = mAspekte.AspektName(i)
      CB.Margin = New Thickness(2.0, 2.0, 2.0, 2.0)
      CB.BorderThickness = New Thickness(1.0, 1.0, 1.0, 1.0)
      CB.Background = Media.Brushes.White
      CB.VerticalAlignment = System.Windows.VerticalAlignment.Center
      CB.Tag = i
      Me.StackPanelAspekte.Children.Add(CB)
      AddHandler CB.Click, New RoutedEventHandler(AddressOf SettingsAspekt_Changed)
    Next i

  End Sub

  ''' <summary>
  ''' Writes one planet's new state into the selection for the current chart type, then raises a
  ''' redraw. Nothing is saved to the database here; that happens in comSelectionSave_Click.
  ''' </summary>
  Private Sub SettingsPlanet_Changed(sender As Object, e As EventArgs)

    If Me._Loaded = False Then Return
    Dim tCB = CType(sender, CheckBox)

    mPlaneten.SetHoroskopTyp(_Horoskop.HoroskopType)
    mPlaneten.UpdatePlanetenHoroskoptyp(CInt(tCB.Tag), tCB.IsChecked, -1, False)

    RaiseEvent RedrawAll()

  End Sub

  Private Sub SettingsAspekt_Changed(sender As Object, e As EventArgs)

    If Me._Loaded = False Then Return
    Dim tCB = CType(sender, CheckBox)

    Dim tOrbis As Boolean

    mAspekte.AspekteSetHoroskoptyp(_Horoskop.HoroskopType)
    ' Reads the aspect's current ActiveZo flag and passes it back unchanged, so toggling the
    ' checkbox alters only the active state.
    tOrbis = mAspekte.AspekteHoroskoptypActiveZo(CInt(tCB.Tag))
    mAspekte.UpdateAspekteHoroskoptyp(CInt(tCB.Tag), tCB.IsChecked, tOrbis, -1, False)

    RaiseEvent RedrawAll()

  End Sub

  ''' <summary>
  ''' Only updates the header with the current percentage; the factor itself is committed in
  ''' SliderOrbus_MouseUp.
  ''' </summary>
  Private Sub SliderOrbus_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles SliderOrbus.ValueChanged

    If Me._Loaded = False Then Return
    Me.GroupBoxOrbis.Header = mTexts.Txt(mTexts.eTxt.DiaOrbis) & " " & Me.SliderOrbus.Value & "%"

  End Sub

  ''' <summary>
  ''' Handling PreviewMouseUp commits the factor and redraws once per mouse release rather than on
  ''' every value step while dragging. Changes made without a mouse release update only the header.
  ''' </summary>
  Private Sub SliderOrbus_MouseUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles SliderOrbus.PreviewMouseUp

    If Me._Loaded = False Then Return
    ' CInt rounds half to even, so 72.5 becomes 72 and 73.5 becomes 74.
    mAspekte.GlobalFaktor = CInt(Me.SliderOrbus.Value)
    RaiseEvent RedrawAll()

  End Sub

  Private Sub comSelectionSave_Click(sender As Object, e As RoutedEventArgs) Handles comSelectionSave.Click

    If _Loaded = False Then Return

    ' Both selections are committed before the chart is stored with the True flag;
    ' ComSaveGeneral_Click calls StoreToDB without it.
    mPlaneten.UpdatePlanetenHoroskoptyp()
    mAspekte.UpdateAspekteHoroskoptyp(True)

    _Horoskop.StoreToDB(True)

  End Sub

  ''' <summary>
  ''' Reinitialises both modules and rebuilds both checkbox lists. Setting the slider to 100 updates
  ''' the header through ValueChanged because _Loaded is True. The MouseUp handler is then called
  ''' directly with Nothing arguments, which it never reads, to commit GlobalFaktor 100 and redraw.
  ''' </summary>
  Private Sub comSelectionReset_Click(sender As Object, e As RoutedEventArgs) Handles comSelectionReset.Click

    If _Loaded = False Then Return

    mAspekte.Initialize()
    Me.ReadAspekts()
    mPlaneten.Initialize(True)
    Me.ReadPlanets()
    Me.SliderOrbus.Value = 100.0
    SliderOrbus_MouseUp(Nothing, Nothing)

  End Sub

  Private Sub comZKorButtonDown_Click(sender As Object, e As RoutedEventArgs) Handles comZKorButtonDown.Click

    Me.ZeitKorrektur(-1)

  End Sub

  Private Sub comZKorButtonUp_Click(sender As Object, e As RoutedEventArgs) Handles comZKorButtonUp.Click

    Me.ZeitKorrektur(1)

  End Sub

  Private Sub comZKorButtonDown10_Click(sender As Object, e As RoutedEventArgs) Handles comZKorButtonDown10.Click

    Me.ZeitKorrektur(-10)

  End Sub

  Private Sub comZKorButtonUp10_Click(sender As Object, e As RoutedEventArgs) Handles comZKorButtonUp10.Click

    Me.ZeitKorrektur(10)

  End Sub

  ''' <summary>
  ''' Returns the text of the unit used, or an empty string. For Harmonic charts the step changes
  ''' HarmonicsFactor, clamped to 2 through 999: a factor of 5 with step -10 gives -5 and is raised
  ''' to 2. For other charts the step becomes a day offset added to JD. For example, +10 with Hour
  ''' selected adds 10/24, about 0.4167 days.
  ''' </summary>
  Friend Function ZeitKorrektur(pStep As Integer) As String

    Dim fNewJD = 0.0F
    Dim tStr As String = ""

    If _Horoskop Is Nothing Then Return tStr

    Dim tTE = CType(Me.ComboBoxZeitEinheit.SelectedItem, TimeUnitElement)
    ' Must come before the Select Case because the Harmonic combo entry has no ID.
    If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Harmonic Then
      _Horoskop.HarmonicsFactor += pStep
      If _Horoskop.HarmonicsFactor < 2 Then _Horoskop.HarmonicsFactor = 2
      If _Horoskop.HarmonicsFactor > 999 Then _Horoskop.HarmonicsFactor = 999
      _Horoskop.Calculate()
      RaiseEvent RedrawAll()

      Return ""

    End If

    ' ID is an Object, so each case compares it with a boxed enum value.
    Select Case tTE.ID
      Case CType(eTimeUnit.Year, Object)
        fNewJD = 365.0 * pStep

      Case CType(eTimeUnit.Month, Object)
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
          ' A Lunar chart steps a month as 27.3 days; every other type uses 30.
          fNewJD = 27.3 * pStep
        Else
          fNewJD = 30.0 * pStep
        End If

      Case CType(eTimeUnit.Week, Object)
        fNewJD = 7 * pStep

      Case CType(eTimeUnit.Day, Object)
        fNewJD = pStep

      Case CType(eTimeUnit.Hour, Object)
        fNewJD = pStep / 24.0

      Case CType(eTimeUnit.Minute, Object)
        fNewJD = pStep / 1440.0
      Case CType(eTimeUnit.Second, Object)
        fNewJD = pStep / 86400.0

      Case Else
        MessageBox.Show("invalid ZeitEinheit: " + CInt(Me.ComboBoxZeitEinheit.SelectedItem.tag), _
              "Time Correction")
        Return tStr
    End Select

    ' CalcCaldat recomputes the calendar fields from the shifted JD before the chart is
    ' recalculated.
    _Horoskop.DateTime.JD += fNewJD
    _Horoskop.DateTime.CalcCaldat()
    _Horoskop.Calculate()

    RaiseEvent RedrawAll()

    tStr = mTexts.STxt(mTexts.eTxt.TimeUnit, tTE.ID)

    Return tStr

  End Function

  ''' <summary>
  ''' Up moves toward Year (index 0) and down toward finer units. Both are clamped at the list ends,
  ''' so Up at index 0 stays at 0. Returns the text of the newly selected unit.
  ''' </summary>
  Friend Function ZeitKorrekturChangeEinheit(pUp As Boolean) As String

    If pUp Then
      Me.ComboBoxZeitEinheit.SelectedIndex = Math.Max(Me.ComboBoxZeitEinheit.SelectedIndex - 1, 0)
    Else
      Me.ComboBoxZeitEinheit.SelectedIndex = Math.Min(Me.ComboBoxZeitEinheit.SelectedIndex + 1, Me.ComboBoxZeitEinheit.Items.Count - 1)
    End If

    Dim tTE = CType(Me.ComboBoxZeitEinheit.SelectedItem, TimeUnitElement)

    Return mTexts.STxt(mTexts.eTxt.TimeUnit, tTE.ID)

  End Function

  Private Sub comEklipseUp_Click(sender As Object, e As RoutedEventArgs) Handles comEklipseUp.Click

    Me.MoonEklipse(1)

  End Sub


  Private Sub comEklipseDown_Click(sender As Object, e As RoutedEventArgs) Handles comEklipseDown.Click

    Me.MoonEklipse(-1)

  End Sub

  ''' <summary>
  ''' Does nothing if neither checkbox is checked. Because Not Nothing is Nothing and an If treats
  ''' Nothing as False, an indeterminate checkbox does not count as unchecked.
  ''' </summary>
  Private Sub MoonEklipse(pDirection As Integer)

    Dim fNewJD As Double
    Dim bNo As Boolean? = Not CheckBoxNeumond.IsChecked
    Dim bFull As Boolean? = Not CheckBoxVollmond.IsChecked
    If bNo AndAlso bFull Then
      Exit Sub
    End If

    ' Searches from the current JD in the given direction (+1 or -1) with both checkbox states and
    ' the chart's zodiac; the result becomes the new JD.
    fNewJD = mPlaneten.CalcMoonEclipse(_Horoskop.DateTime.JD, pDirection, CheckBoxVollmond.IsChecked, CheckBoxNeumond.IsChecked, _Horoskop.Zodiac)

    _Horoskop.DateTime.JD = fNewJD
    ' The calendar is first computed with a zero offset so that IsSommerzeit gets the date for the
    ' new JD. The total offset is then set to the location's timezone plus the daylight value for
    ' the country, and the calendar is recomputed with it. Swapping these steps would pass a date
    ' shifted by the old offset.
    _Horoskop.DateTime.OffsetTotal = 0
    _Horoskop.DateTime.CalcCaldat()
    _Horoskop.DateTime.OffsetTotal = _Horoskop.OrtItem.TimezoneOffset + mDLS.IsSommerzeit(_Horoskop.LandItem.CountryCode, _Horoskop.DateTime)
    _Horoskop.DateTime.CalcCaldat()

    _Horoskop.Calculate()

    RaiseEvent RedrawAll()

  End Sub

  ''' <summary>
  ''' When checked, the house system comes from the Tag of the combo's selected item. When
  ''' unchecked, -1 marks no houses, which LoadNewHoroscope reads back as an unchecked box.
  ''' </summary>
  Private Sub CheckBoxHouse_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxHouse.Click

    If _Loaded = False Then Return
    If Me.CheckBoxHouse.IsChecked Then
      _Horoskop.HouseSystem = ComboBoxHouseSystem.SelectedItem.TAG
      Me.ComboBoxHouseSystem.IsEnabled = True
    Else
      _Horoskop.HouseSystem = -1
      Me.ComboBoxHouseSystem.IsEnabled = False
    End If

    _Horoskop.Calculate()
    RaiseEvent RedrawAll()

  End Sub

  Private Sub ComboBoxHouseSystem_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBoxHouseSystem.SelectionChanged

    If _Loaded = False Then Return
    ' Reuses the click logic, so a selection change while the checkbox is cleared still writes -1.
    Me.CheckBoxHouse_Click(sender, Nothing)

  End Sub

  Private Sub CloseHoroscope(sender As Object, e As RoutedEventArgs)

    ' The sender's grandparent must be a UCHoroskopGrafik; the cast fails for any other control
    ' tree.
    Dim UCH As UCHoroskopGrafik = CType(sender.parent.parent, UCHoroskopGrafik)
    Me.GridZugehoerigeHoroskope.Children.Remove(UCH)
    UCH = Nothing

  End Sub

  ''' <summary>
  ''' Removes the clicked related chart from the grid, then passes its person id to the host.
  ''' </summary>
  Private Sub SelectHoroscope(sender As Object, e As RoutedEventArgs)

    Dim UCH As UCHoroskopGrafik = CType(sender, UCHoroskopGrafik)
    Me.GridZugehoerigeHoroskope.Children.Remove(UCH)

    RaiseEvent HoroskopClick(UCH.GetPersonID)

    UCH = Nothing

  End Sub

  ''' <summary>
  ''' Each recurrence radio stores its mode in mAspekte.AspektWiederholungRefhoroskop and redraws;
  ''' during loading, _Loaded blocks these handlers.
  ''' </summary>
  Private Sub RadAspWiederholungAlle_Checked(sender As Object, e As RoutedEventArgs) Handles RadAspWiederholungAlle.Checked

    If _Loaded = False Then Return
    mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.Alle
    RaiseEvent RedrawAll()

  End Sub

  Private Sub RadAspWiederholungDisable_Checked(sender As Object, e As RoutedEventArgs) Handles RadAspWiederholungDisable.Checked

    If _Loaded = False Then Return
    mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.disabled
    RaiseEvent RedrawAll()

  End Sub

  Private Sub RadAspWiederholungHauptaspekt_Checked(sender As Object, e As RoutedEventArgs) Handles RadAspWiederholungHauptaspekt.Checked

    If _Loaded = False Then Return
    mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.Hauptaspekte
    RaiseEvent RedrawAll()

  End Sub

  Private Sub RadAspWiederholungExakt_Checked(sender As Object, e As RoutedEventArgs) Handles RadAspWiederholungExakt.Checked

    If _Loaded = False Then Return
    mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.Exakt
    RaiseEvent RedrawAll()

  End Sub

  ''' <summary>
  ''' Reloads the chart from the database by its PersonID and redraws; the checkbox lists and other
  ''' controls are not rebuilt.
  ''' </summary>
  Private Sub comRestoreGeneral_Click(sender As Object, e As RoutedEventArgs) Handles comRestoreGeneral.Click

    _Horoskop.LoadFromDB(_Horoskop.PersonID)
    RaiseEvent RedrawAll()

  End Sub

  Private Sub ComSaveGeneral_Click(sender As Object, e As RoutedEventArgs) Handles ComSaveGeneral.Click

    _Horoskop.StoreToDB()

  End Sub

  Private Sub UCToolbox_SizeChanged(sender As System.Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

    ' Gives the notes box the control height minus 90, never below 0; a 400-pixel control gives
    ' 310.
    Me.TextBoxNotes.Height = Math.Max(0.0, Me.ActualHeight - 90.0)

  End Sub

  ''' <summary>
  ''' Rebuilding on focus picks up the current positions and the panel's laid-out width.
  ''' </summary>
  Private Sub TabItemObjekte_GotFocus(sender As Object, e As RoutedEventArgs) Handles TabItemObjekte.GotFocus

    Me.ShowObjekte()

  End Sub

  Private Sub comEigenschaften_Click(sender As Object, e As RoutedEventArgs) Handles comEigenschaften.Click

    Dim tDialog As New DiaStichworte(_Horoskop)
    tDialog.ShowDialog()

  End Sub

  Private Sub ChkProgressionSimple_Click(sender As Object, e As RoutedEventArgs) Handles ChkProgressionSimple.Click

    ' Not guarded by _Loaded; the setting is written to mParameter at once, then the chart is
    ' redrawn.
    Dim bChecked As Boolean = Me.ChkProgressionSimple.IsChecked
    mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_ProgressionSimple, bChecked, True)
    RaiseEvent RedrawAll()

  End Sub

  Private Sub TextBoxNotesTitle_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxNotesTitle.LostFocus

    mNote.noteWrite(_Horoskop.PersonID, Me.TextBoxNotesTitle.Text.Trim, Me.TextBoxNotes.Text, mNote.eNotesType.Notiz)

  End Sub

  Private Sub TextBoxNotes_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxNotes.LostFocus

    mNote.noteWrite(_Horoskop.PersonID, Me.TextBoxNotesTitle.Text.Trim, Me.TextBoxNotes.Text, mNote.eNotesType.Notiz)

  End Sub

  ''' <summary>
  ''' The numeric values double as combo indices, loop bounds in LoadNewHoroscope and text ids for
  ''' mTexts.
  ''' </summary>
  Public Enum eTimeUnit
    Year = 0
    Month = 1
    Week = 2
    Day = 3
    Hour = 4
    Minute = 5
    Second = 6
  End Enum

  ''' <summary>
  ''' A combo item whose ToString supplies the displayed text; ID holds the eTimeUnit as an Object
  ''' and stays Nothing for the Harmonic entry.
  ''' </summary>
  Private Class TimeUnitElement
    Public Str As Object
    Public [ID] As Object
    Public Overrides Function ToString() As String
      Return CStr(Me.Str)
    End Function
  End Class

End Class
