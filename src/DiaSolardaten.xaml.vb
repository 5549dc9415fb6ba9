' Edits the name, year, optional month and location of a solar or lunar chart that is derived from
' a base chart, writing the results straight into the chart object passed in. The constructor
' fills the fields either from the base chart, when the chart is new, or from the chart itself. It
' then fills the country and place combos. A country change refills the places, and a place change
' updates the coordinate label. OK validates the input, stores it and sets ResultOK; Cancel
' reloads a stored chart, because the year is already written while the user types.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Public Class DiaSolardaten
    ''' <summary>
    ''' Stays False unless comOK accepts the input, so the caller can tell after closing whether
    ''' _Horoskop was updated.
    ''' </summary>
    Public ResultOK As Boolean
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' True when PersonID is not above zero, meaning the chart is not stored yet; it decides the
    ''' source of the initial values, the duplicate-name check and whether Cancel reloads.
    ''' </summary>
    Private _NewHoroskop As Boolean

    Public Sub New(ByVal pHoroskop As clHoroskop)
        Me.InitializeComponent()
        InitLanguage()
        AddHandler TextBoxName.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxSolarjahr.GotFocus, AddressOf TextBoxGotFocus
        Me.Window1.Background = New SolidColorBrush(ColorBackgroundDialog)

        _Horoskop = pHoroskop
        Me.Title = pHoroskop.ToString
        If pHoroskop.PersonID > 0 Then
            _NewHoroskop = False
        Else
            _NewHoroskop = True
        End If

        If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Solar And pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Lunar Then
            MessageBox.Show("Solar- or Lunar-Chart has to be supplied", "DiaSolardaten.New")
            Me.Close()
        End If

        ' The first reference is taken as the base chart; with no reference the constructor
        ' returns here, leaving the combos empty.
        If pHoroskop.RefHoroskopList.Count <= 0 Then
            MessageBox.Show("No base chart found", "DiaSolardaten.New")
            Exit Sub
        Else
            Dim BaseHoroskop As clHoroskop = pHoroskop.RefHoroskopList(0).RefHoroskop

            ' A new chart takes the name as "LastName FirstName" of the base chart and gets fresh
            ' copies of its date, country and place, so later edits leave the base chart
            ' untouched.
            If _NewHoroskop = True Then
                pHoroskop.LastName = BaseHoroskop.LastName & " " & BaseHoroskop.FirstName
                mCountry.CountryFillCombo(ComboLand, BaseHoroskop.LandItem.CountryCode)
                OrtFillCombo(BaseHoroskop.LandItem.CountryCode, ComboOrt, BaseHoroskop.OrtItem.OrtID)
                _Horoskop.DateTime = New clDateTime
                BaseHoroskop.DateTime.CloneItem(_Horoskop.DateTime)
                ' DateTime is assigned above before this text is set, because setting it raises
                ' TextChanged, which for lunar charts writes the year into DateTime and fills the
                ' month combo.
                TextBoxSolarjahr.Text = DateTime.Now.Year
                _Horoskop.LandItem = New mCountry.LandItem
                mCountry.CloneLandItem(_Horoskop.LandItem, BaseHoroskop.LandItem)
                _Horoskop.OrtItem = New OrtItem
                mOrte.CloneOrtItem(_Horoskop.OrtItem, BaseHoroskop.OrtItem)
            Else
                mCountry.CountryFillCombo(ComboLand, _Horoskop.LandItem.CountryCode)
                OrtFillCombo(_Horoskop.LandItem.CountryCode, ComboOrt, _Horoskop.OrtItem.OrtID)
                TextBoxSolarjahr.Text = _Horoskop.DateTime.Year
            End If
        End If
        ' Called directly so the coordinate label shows the place that was preselected; the
        ' handler does not use its event args.
        ComboOrt_SelectionChanged(ComboOrt, Nothing)

        ' Only lunar charts need a month, so the month row stays hidden for solar charts.
        If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Lunar Then
            labMonth.Visibility = Windows.Visibility.Hidden
            ComboBoxMonat.Visibility = Windows.Visibility.Hidden
        End If
        TextBoxName.Text = pHoroskop.LastName
        TextBoxName.Focus()
        ResultOK = False
    End Sub

    ''' <summary>
    ''' Name and year are written to the chart before the later checks, so a failed check can leave
    ''' them changed; Cancel undoes this only for stored charts.
    ''' </summary>
    Private Sub comOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comOK.Click
        If TextBoxName.Text.Length <= 0 Then
            MessageBox.Show(Txt(eTxt.Err_FamiliennameLeer), Txt(eTxt.DiaHeadDatainput))
            TextBoxName.Focus()
            Exit Sub
        End If
        _Horoskop.FirstName = ""
        _Horoskop.LastName = TextBoxName.Text

        Try
            _Horoskop.DateTime.Year = CInt(TextBoxSolarjahr.Text)
            ' For lunar charts the selected month's JD replaces the date, and CalcCaldat derives
            ' the calendar fields from it; with no month selected, i0 is Nothing, and the
            ' resulting exception ends in the year-format message.
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
                Dim i0 As New clHoroskop.clLunarMonth
                i0 = CType(ComboBoxMonat.SelectedItem, clHoroskop.clLunarMonth)
                _Horoskop.DateTime.JD = i0.JD
                _Horoskop.DateTime.CalcCaldat()
            End If
        Catch ex As Exception
            MessageBox.Show(Txt(eTxt.Err_InvalidYearFormat), Txt(eTxt.Head_Datainput))
            Exit Sub
        End Try

        Dim Person_ID As Integer
        ' Only new charts are checked for a duplicate; FirstName was cleared above, so the check
        ' runs on chart type and last name.
        If _NewHoroskop = True Then
            Dim QueryResult As DBServiceResult = PersonCheckUnique(_Horoskop.HoroskopType, _Horoskop.FirstName, _Horoskop.LastName, Person_ID, False)
            If QueryResult = DBServiceResult.Duplicate Then
                MessageBox.Show(Txt(eTxt.Err_DuplicateName), Txt(eTxt.Head_Datainput))
                TextBoxName.Focus()
                Exit Sub
            End If
        End If

        ' An empty combo selection keeps the country or place already on the chart.
        If ComboLand.SelectedIndex >= 0 Then _Horoskop.LandItem = CType(ComboLand.SelectedItem, mCountry.LandItem)
        If ComboOrt.SelectedIndex >= 0 Then _Horoskop.OrtItem = CType(ComboOrt.SelectedItem, OrtItem)
        ResultOK = True
        Me.Close()
    End Sub

    Private Sub comCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCancel.Click
        ' Reloading from the database discards the year set by TextChanged and any partial changes
        ' from a failed OK.
        If _NewHoroskop = False Then _Horoskop.LoadFromDB(_Horoskop.PersonID, False)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Selects the whole text on focus, so typing replaces the old value.
    ''' </summary>
    Private Sub TextBoxGotFocus(sender As TextBox, e As RoutedEventArgs)
        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length
    End Sub

    Private Sub ComboLand_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboLand.SelectionChanged
        Dim xval As LandItem = CType(ComboLand.SelectedItem, mCountry.LandItem)
        If xval IsNot Nothing Then
            ' Places are refilled for the new country with no place preselected.
            mOrte.OrtFillCombo(xval.CountryCode, ComboOrt, 0)
        End If
    End Sub

    ''' <summary>
    ''' A negative Laenge is labelled east and a positive one west, while a positive Breite is north
    ''' and any other value south; Laenge -13.4 gives GradMinuteString(13.4) followed by the east
    ''' text.
    ''' </summary>
    Private Sub ComboOrt_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboOrt.SelectionChanged
        Dim xval As OrtItem = CType(ComboOrt.SelectedItem, OrtItem)
        If xval IsNot Nothing Then
            Dim s As String = mOrte.GradMinuteString(Math.Abs(xval.Laenge))
            If xval.Laenge < 0 Then
                s += " " & Txt(eTxt.DiaOst)
            Else
                s += " " & Txt(eTxt.DiaWest)
            End If
            s += "; " & mOrte.GradMinuteString(Math.Abs(xval.Breite))
            If xval.Breite > 0 Then
                s += " " & Txt(eTxt.DiaNorth)
            Else
                s += " " & Txt(eTxt.DiaSouth)
            End If
            LabKoordinaten.Content = s
        End If
    End Sub

    ''' <summary>
    ''' The place database dialog opens on the current country and place, or on an empty code and ID
    ''' 0 when none is selected; both combos are refilled only if it reports changes.
    ''' </summary>
    Private Sub comOrtSuchen_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles comOrtSuchen.Click
        Dim xLand As New LandItem
        xLand = CType(ComboLand.SelectedItem, mCountry.LandItem)
        Dim CountryCode As String
        If xLand IsNot Nothing Then
            CountryCode = xLand.CountryCode
        Else
            CountryCode = ""
        End If

        Dim xOrt As OrtItem = CType(ComboOrt.SelectedItem, OrtItem)
        Dim OrtID As Integer
        If xOrt IsNot Nothing Then OrtID = xOrt.OrtID Else OrtID = 0
        Dim FM As New DiaOrteDatenbank(CountryCode, OrtID)
        FM.ShowDialog()
        If FM.Changes.Equals(True) Then
            mCountry.CountryFillCombo(ComboLand, FM.SelectedCountryCode)
            mOrte.OrtFillCombo(FM.SelectedCountryCode, ComboOrt, FM.SelectedOrtID)
        End If
    End Sub

    Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            HelpCall("10400")
        End If
    End Sub

    ''' <summary>
    ''' The title set here is replaced by the chart's own text in the constructor.
    ''' </summary>
    Private Sub InitLanguage()
        Me.Title = Txt(eTxt.Head_Solardata)
        Me.labName.Content = Txt(eTxt.DiaName)
        Me.labYear.Content = Txt(eTxt.DiaYear)
        Me.labMonth.Content = Txt(eTxt.DiaMonth)
        Me.labSolarLocation.Content = Txt(eTxt.SolarLocation)
        Me.labLand.Content = Txt(eTxt.DiaCountry)
        Me.labOrt.Content = Txt(eTxt.DiaPlace)
        Me.comOK.Content = Txt(eTxt.DiaOK)
        Me.comCancel.Content = Txt(eTxt.DiaCancel)
        Me.comOrtSuchen.ToolTip = Txt(eTxt.DiaSearchPlace)
    End Sub

    Private Sub TextBoxSolarjahr_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TextBoxSolarjahr.TextChanged
        ' Guards against events raised before the constructor assigns _Horoskop.
        If _Horoskop IsNot Nothing Then
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Lunar Then
                Try
                    _Horoskop.DateTime.Year = CInt(TextBoxSolarjahr.Text)
                Catch ex As Exception
                    ' A year that cannot be parsed leaves the month list as it was.
                    Exit Sub
                End Try
                Dim fb As Integer = _Horoskop.fillLunarDateCombobox(ComboBoxMonat)
                ' The returned index is applied only to stored charts, so a new lunar chart starts
                ' with no month chosen.
                If _NewHoroskop = False Then ComboBoxMonat.SelectedIndex = fb
            End If
        End If
    End Sub
End Class
