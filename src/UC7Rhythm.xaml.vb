' Computes, for one selected age period, an age for each active chart object and for the sign
' boundaries inside the period's house, and shows them as rows of labels in a WPF panel. The
' interval combo sets the years per house. The age combo picks the period, and each control change
' calls UpdateRH7. UpdateRH7 runs RH7CalculatePeriod to fill the shared arrays aAuslPlanet and
' aZeichenUebergang, then turns them into grid rows with dates from Alter2Date. DrawPanelOnly
' builds the same rows into a panel supplied by the caller. RH7CalculatePeriod must run before
' either array is read, and it only works when _Horoskop has a house system (HouseSystem not below
' zero).
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Partial Public Class UC7Rhythm
    ''' <summary>
    ''' Chart passed to the constructor; every calculation and every date conversion reads cusps,
    ''' longitudes and the birth JD from it.
    ''' </summary>
    Private _Horoskop As clHoroskop

    ''' <summary>
    ''' House being traversed in the current period, set by RH7CalculatePeriod; for the backward
    ''' direction it holds the value after the one-step decrement, which is also what the title
    ''' label and the highlight event show.
    ''' </summary>
    Friend Haus As Integer
    ''' <summary>
    ''' Object id of the ruler of the sign on the starting cusp, used to mark the ruler row and to
    ''' name it in the title.
    ''' </summary>
    Private PhHerrscher As Integer

    ''' <summary>
    ''' Years per house (1 to 10), set from the interval combo; it is both the multiplier for period
    ''' start ages and the length that a whole house is scaled to.
    ''' </summary>
    Public _Periode As Integer

    ''' <summary>
    ''' Gate for UpdateRH7: while it is False nothing is rebuilt. It is not set in this class, so
    ''' the owner must set it before updates take effect.
    ''' </summary>
    Public isFocused As Boolean

    ''' <summary>
    ''' Result for one chart object; entries are reset and refilled by every RH7CalculatePeriod
    ''' call, then sorted by Ausloesung.
    ''' </summary>
    Private Structure tAuslPlanet
        ''' <summary>
        ''' Object id, kept in the record because sorting moves records away from the index that
        ''' equals their id.
        ''' </summary>
        Dim Planet As Integer
        ''' <summary>
        ''' Age in years at which the object is reached; -1 marks an inactive or skipped object, and
        ''' rows are drawn only for values of 0 or more.
        ''' </summary>
        Dim Ausloesung As Single
        Dim Herrscher As Boolean
        Dim Haus As Integer
        ''' <summary>
        ''' True when the object's own house equals Haus.
        ''' </summary>
        Dim Direkt As Boolean
    End Structure

    ''' <summary>
    ''' Only indices 1 to objID_House1 - 1 are filled and read; index 0 and the upper part stay
    ''' untouched.
    ''' </summary>
    Private aAuslPlanet(mObjects.maxObjectExtended) As tAuslPlanet

    ''' <summary>
    ''' One sign boundary crossed inside the traversed house: the 1-based sign entered and the age
    ''' at which it is entered.
    ''' </summary>
    Private Structure tZeichenUebergang
        Dim ZielZeichen As Integer
        Dim Zeitpunkt As Single
    End Structure
    ''' <summary>
    ''' Two slots, because a house spanning three signs crosses two boundaries; ZielZeichen of -1
    ''' means the slot is unused.
    ''' </summary>
    Private aZeichenUebergang(1) As tZeichenUebergang

    ''' <summary>
    ''' Raised with Haus after each rebuild in UpdateRH7, and with 0 on unload, which lies outside
    ''' the 1 to 12 range.
    ''' </summary>
    Public Event RedrawGraphicHighlightHouse(ByVal house As Integer)

    ''' <summary>
    ''' Fills the interval list and selects the stored period. The selection raises
    ''' ComboBoxInterval_SelectionChanged, which fills the age list and in turn reaches UpdateRH7.
    ''' _Horoskop is only assigned afterwards, so that chain stops at UpdateRH7's isFocused or
    ''' Nothing check.
    ''' </summary>
    Sub New(ByVal pHoroskop As clHoroskop)

        InitializeComponent()

        InitLanguage()

        'fill combobx with intervals
        Dim i As Integer
        Dim objName As String
        For i = 1 To 10
            objName = i & " " & mTexts.Txt(mTexts.eTxt.DiaYears)
            ComboBoxInterval.Items.Add(objName)
        Next i
        ' The stored period in years is 1-based and becomes a 0-based index, so a stored 7 selects
        ' "7 years" at index 6; this assignment also rewrites the parameter via the selection
        ' handler.
        ComboBoxInterval.SelectedIndex = CInt(mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_RH7Periode, 7)) - 1

        _Horoskop = pHoroskop
    End Sub

    ''' <summary>
    ''' Rebuilds StackPanelRH7 from scratch: it clears the panel, enables or disables the controls
    ''' by house system, recalculates the selected period and adds one row per shown object, a blank
    ''' row, a header and up to two sign-change rows. It ends by raising the highlight event.
    ''' </summary>
    Friend Sub UpdateRH7()
        Dim i As Integer
        Dim iPeriode As Integer
        Dim objName As Integer
        Dim gColumn As Grid
        Dim lab As Label

        If Me.isFocused Then

            ' Clearing happens before the chart checks, so with no chart or no house system the
            ' panel is left empty.
            StackPanelRH7.Children.Clear()
            If _Horoskop Is Nothing Then Exit Sub
            If _Horoskop.HouseSystem < 0 Then
                'disable controls
                ComboBoxAlter.IsEnabled = False
                ButtonDown.IsEnabled = False
                ButtonUp.IsEnabled = False
                RBDirekt.IsEnabled = False
                RBRueck.IsEnabled = False
                CheckBoxSekundaer.IsEnabled = False
                CheckBoxAlterspunkt.IsEnabled = False

                LabelHaus.Content = ""

            Else

                'enable controls
                ComboBoxAlter.IsEnabled = True
                ButtonDown.IsEnabled = True
                ButtonUp.IsEnabled = True
                RBDirekt.IsEnabled = True
                ' The backward direction stays unavailable while the age-point mode is checked,
                ' matching what CheckBoxAlterspunkt_Click sets.
                RBRueck.IsEnabled = Not (CheckBoxAlterspunkt.IsChecked = True)
                CheckBoxSekundaer.IsEnabled = True
                CheckBoxAlterspunkt.IsEnabled = True

                LabelHaus.Content = ""
                ' SelectedIndex is -1 while the age list is being refilled, so no calculation runs
                ' then.
                If ComboBoxAlter.SelectedIndex >= 0 Then
                    ' Start age of the period: index 3 with a 7-year period gives 21.
                    iPeriode = ComboBoxAlter.SelectedIndex * Me._Periode

                    Call Me.RH7CalculatePeriod(iPeriode, Me.RBRueck.IsChecked)
                    LabelHaus.Content = mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & Me.Haus & " " & mTexts.Txt(mTexts.eTxt.DiaRuler) & " " & mObjects.getName(Me.PhHerrscher)

                    ' After sorting, i is the rank by age and not an object id, so rows come out
                    ' in ascending age and the object is read from the Planet field.
                    For i = 1 To mObjects.objID_House1 - 1

                        ' Objects of other houses are shown only with the secondary box checked;
                        ' the current house's objects and the ruler are always shown. Entries left
                        ' at -1 are excluded in every case.
                        If ((CheckBoxSekundaer.IsChecked = True) Or (Me.aAuslPlanet(i).Direkt = True) Or (Me.aAuslPlanet(i).Herrscher = True)) _
                           And (Me.aAuslPlanet(i).Ausloesung >= 0) Then
                            gColumn = New Grid
                            Dim gColumn1 As New ColumnDefinition
                            Dim gColumn2 As New ColumnDefinition
                            Dim gColumn3 As New ColumnDefinition
                            Dim gColumn4 As New ColumnDefinition

                            Dim gesWidth As Single
                            ' All column widths derive from 95 % of the control's Width; the four
                            ' shares (10, 30, 43, 17 %) add up to the full 95 %.
                            gesWidth = Me.Width * 0.95
                            'Set Widths

                            gColumn1.Width = New System.Windows.GridLength(gesWidth * 0.1)
                            gColumn2.Width = New System.Windows.GridLength(gesWidth * 0.3)
                            gColumn3.Width = New System.Windows.GridLength(gesWidth * 0.43)
                            gColumn4.Width = New System.Windows.GridLength(gesWidth * 0.17)


                            gColumn.ColumnDefinitions.Add(gColumn1)
                            gColumn.ColumnDefinitions.Add(gColumn2)
                            gColumn.ColumnDefinitions.Add(gColumn3)
                            gColumn.ColumnDefinitions.Add(gColumn4)

                            'Sign
                            objName = aAuslPlanet(i).Planet

                            'Erste Spalte: Planetensymbol

                            Dim pSymbol As UCSymbol = New UCSymbol(mObjects.Ext2GraphicID(objName), 15, 15, 1, "", mObjects.getName(objName), 0, Brushes.Transparent, Brushes.Black)
                            pSymbol.Margin = New System.Windows.Thickness(2, 0, 0, 0)
                            pSymbol.HorizontalAlignment = HorizontalAlignment.Left
                            gColumn.Children.Add(pSymbol)
                            Grid.SetColumn(pSymbol, 0)

                            'Zweite Spalte: alterpunkt
                            lab = New Label()
                            lab.Width = gColumn2.Width.Value
                            ' Converts the trigger age into a calendar date counted from the birth
                            ' moment.
                            lab.Content = Alter2Date(aAuslPlanet(i).Ausloesung)


                            If aAuslPlanet(i).Herrscher Then
                                lab.FontWeight = System.Windows.FontWeights.Bold
                            End If
                            lab.HorizontalAlignment = HorizontalAlignment.Left
                            lab.Padding = New Thickness(1, 1, 1, 2)
                            gColumn.Children.Add(lab)
                            Grid.SetColumn(lab, 1)

                            'Dritte Spalte: direkt 
                            lab = New Label()
                            lab.Width = gColumn3.Width.Value

                            If aAuslPlanet(i).Direkt Then
                                lab.Content = mTexts.Txt(mTexts.eTxt.DirectionDirect)
                            End If
                            ' When an object is both in the current house and the ruler, the ruler
                            ' text replaces the direct text.
                            If aAuslPlanet(i).Herrscher Then
                                lab.Content = mTexts.Txt(mTexts.eTxt.PhaseRuler)

                                lab.FontWeight = System.Windows.FontWeights.Bold
                            End If
                            lab.HorizontalAlignment = HorizontalAlignment.Left
                            lab.Padding = New Thickness(1, 1, 1, 2)
                            gColumn.Children.Add(lab)
                            Grid.SetColumn(lab, 2)

                            'Vierte Spalte: genauer Alterspunkt
                            lab = New Label()
                            lab.Width = gColumn4.Width.Value
                            ' Raw age with one decimal, e.g. 24.5 for an object halfway through a
                            ' 7-year house in the period starting at 21.
                            lab.Content = Format(aAuslPlanet(i).Ausloesung, "0.0")
                            lab.HorizontalAlignment = HorizontalAlignment.Left

                            If aAuslPlanet(i).Herrscher Then
                                lab.FontWeight = System.Windows.FontWeights.Bold
                            End If

                            lab.Padding = New Thickness(1, 1, 1, 2)


                            gColumn.Children.Add(lab)
                            Grid.SetColumn(lab, 3)

                            gColumn.Width = gColumn1.Width.Value + gColumn2.Width.Value + gColumn3.Width.Value + gColumn4.Width.Value
                            gColumn.HorizontalAlignment = HorizontalAlignment.Left
                            StackPanelRH7.Children.Add(gColumn)
                            ' Hover handlers only exist on rows built here; DrawPanelOnly's rows
                            ' get none.
                            AddHandler gColumn.MouseEnter, AddressOf RH7HighlightOn
                            AddHandler gColumn.MouseLeave, AddressOf RH7HighlightOff

                        End If
                    Next i


                    'Leerzeile
                    gColumn = New Grid
                    lab = New Label()
                    lab.Content = " "
                    lab.Padding = New Thickness(1)
                    gColumn.Children.Add(lab)
                    StackPanelRH7.Children.Add(gColumn)


                    'Zeichenwechsel
                    gColumn = New Grid
                    lab = New Label()
                    lab.Content = mTexts.Txt(mTexts.eTxt.SignChanges)
                    lab.Padding = New Thickness(1)
                    lab.FontWeight = System.Windows.FontWeights.Bold
                    gColumn.Children.Add(lab)
                    StackPanelRH7.Children.Add(gColumn)
                    ' Slot 0 is drawn before slot 1, matching the order in which
                    ' RH7CalculatePeriod fills them along the traversal.
                    For i = 0 To 1
                        If (aZeichenUebergang(i).ZielZeichen >= 0) Then
                            gColumn = New Grid
                            Dim gColumn1 As New ColumnDefinition
                            Dim gColumn2 As New ColumnDefinition
                            Dim gColumn3 As New ColumnDefinition

                            Dim gesWidth As Single
                            ' These three shares (30, 35, 25 %) add up to 90 % of the 95 %, so
                            ' sign-change rows are narrower than object rows.
                            gesWidth = Me.Width * 0.95
                            'Set Widths

                            gColumn1.Width = New System.Windows.GridLength(gesWidth * 0.3)
                            gColumn2.Width = New System.Windows.GridLength(gesWidth * 0.35)
                            gColumn3.Width = New System.Windows.GridLength(gesWidth * 0.25)


                            gColumn.ColumnDefinitions.Add(gColumn1)
                            gColumn.ColumnDefinitions.Add(gColumn2)
                            gColumn.ColumnDefinitions.Add(gColumn3)

                            'Erste Spalte: Symbol nächstes zeichen
                            lab = New Label()
                            lab.Width = gColumn1.Width.Value
                            lab.Content = mTierkreis.TkzName(Me.aZeichenUebergang(i).ZielZeichen)
                            lab.HorizontalAlignment = HorizontalAlignment.Left
                            lab.Padding = New Thickness(1, 1, 1, 1)
                            gColumn.Children.Add(lab)
                            Grid.SetColumn(lab, 0)

                            'Zweite Spalte: Erreichtes Alter
                            lab = New Label()
                            lab.Width = gColumn2.Width.Value
                            lab.Content = Me.Alter2Date(Me.aZeichenUebergang(i).Zeitpunkt)
                            lab.HorizontalAlignment = HorizontalAlignment.Left
                            lab.Padding = New Thickness(1, 1, 1, 1)
                            gColumn.Children.Add(lab)
                            Grid.SetColumn(lab, 1)

                            'Dritte Spalte: genauer Alterspunkt
                            lab = New Label()
                            lab.Width = gColumn3.Width.Value

                            lab.Content = Format(Me.aZeichenUebergang(i).Zeitpunkt, "0.0")
                            lab.HorizontalAlignment = HorizontalAlignment.Left
                            lab.Padding = New Thickness(1, 1, 1, 1)

                            gColumn.Children.Add(lab)
                            Grid.SetColumn(lab, 2)

                            gColumn.Width = gColumn1.Width.Value + gColumn2.Width.Value + gColumn3.Width.Value
                            gColumn.HorizontalAlignment = HorizontalAlignment.Left
                            StackPanelRH7.Children.Add(gColumn)
                            AddHandler gColumn.MouseEnter, AddressOf RH7HighlightOn
                            AddHandler gColumn.MouseLeave, AddressOf RH7HighlightOff

                        End If
                    Next i

                    ' Lets the graphic highlight the house just computed; for the backward
                    ' direction this is the decremented house.
                    RaiseEvent RedrawGraphicHighlightHouse(Me.Haus)

                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by all rows; sender is the Grid the handler was attached to.
    ''' </summary>
    Private Sub RH7HighlightOn(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim gridRow As Grid
        gridRow = sender
        gridRow.Background = Brushes.Wheat
    End Sub


    Private Sub RH7HighlightOff(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim gridRow As Grid
        gridRow = sender
        gridRow.Background = Brushes.Transparent
    End Sub


    ''' <summary>
    ''' Computes Haus and PhHerrscher from the period start age pPeriode, fills aAuslPlanet with
    ''' each active object's age, sorts it by age and fills aZeichenUebergang with the sign
    ''' boundaries of house Haus. pDirection True means the backward direction, where ages are
    ''' measured from the closing cusp toward the opening cusp.
    ''' </summary>
    Public Sub RH7CalculatePeriod(ByVal pPeriode As Integer, ByVal pDirection As Boolean)
        Dim hausGrad As Double
        Dim gehaltenGrad As Double
        Dim OwnPointNext As Double
        Dim alterproPlanet As Double
        Dim objAlter As tAuslPlanet
        Dim i As Integer
        Dim h As Integer
        Dim direktID As Boolean
        Dim sort As Boolean

        ' Both arrays keep their previous contents when this exits early.
        If (_Horoskop Is Nothing) OrElse (_Horoskop.HouseSystem < 0) Then Exit Sub

        If pDirection = True Then
            ' In VB, / binds tighter than Mod, so this is 12 - ((index Mod 12)) + 1, with index =
            ' pPeriode / _Periode. Index 0 gives 13 (wrapped to 1), index 1 gives 12, index 2
            ' gives 11.
            Me.Haus = 12 - pPeriode / _Periode Mod 12 + 1
        Else
            ' Index 14 gives 14 Mod 12 = 2, so house 3; the houses repeat every 12 periods.
            Me.Haus = pPeriode / _Periode Mod 12 + 1
        End If

        ' Only the backward formula can produce 13, for an index that is a multiple of 12.
        If Me.Haus = 13 Then
            Me.Haus = 1
        End If

        If (Me.Haus < 1) Or (Me.Haus > 12) Then
            MessageBox.Show("House value invalid: " & Me.Haus, "RH7CalculatePeriod")
            Exit Sub
        End If

        'Housesign
        h = mTierkreis.GradToTKZeichenNumber(_Horoskop.Houses(Me.Haus))
        Me.PhHerrscher = mTierkreis.HerrscherID(h)


        'Calculate age for planets
        If pDirection Then
            Me.Haus = Me.Haus - 1
        End If

        If Me.Haus < 1 Then
            Me.Haus = 12
        End If

        ' Every entry is reset first, so objects skipped by the filter below keep Ausloesung -1
        ' and sort to the front.
        For i = 1 To mObjects.objID_House1 - 1
            direktID = False

            With Me.aAuslPlanet(i)
                .Planet = 0
                .Ausloesung = -1
                .Herrscher = False
                .Haus = -1
                .Direkt = False
            End With

            ' The four axis points are skipped even when active, so they never get a row.
            If (_Horoskop.HoroskopPlanetActive(i)) And (Not i = mObjects.objID_AC) And (Not i = mObjects.objID_MC) And _
               (Not i = mObjects.objID_DC) And (Not i = mObjects.objID_IC) Then

                h = mHouse.InHouse(_Horoskop, i, _Horoskop.Planets(i).Length, True)
                ' Cusp of the object's own house, not of Haus; each object is scaled within its
                ' own house.
                hausGrad = _Horoskop.Houses(h)
                If h < 12 Then
                    OwnPointNext = _Horoskop.Houses(h + 1)
                Else
                    OwnPointNext = _Horoskop.Houses(1)
                End If

                ' When the house spans 0 degrees the next cusp is lifted by 360: cusp 350 and next
                ' cusp 20 become 350 and 380.
                If OwnPointNext < hausGrad Then
                    OwnPointNext = OwnPointNext + 360
                End If

                gehaltenGrad = _Horoskop.Planets(i).Length
                ' Keeps the longitude on the same side as the lifted cusps: a longitude of 5 in
                ' that house becomes 365.
                If gehaltenGrad < hausGrad Then
                    gehaltenGrad = gehaltenGrad + 360
                End If

                ' The fraction of the house already passed, times the years per house. Cusps 10
                ' and 40 with the object at 19 give 9/30*7 = 2.1 forward and 21/30*7 = 4.9
                ' backward.
                If pDirection = True Then
                    alterproPlanet = (OwnPointNext - gehaltenGrad) / (OwnPointNext - hausGrad) * Me._Periode
                Else
                    alterproPlanet = (gehaltenGrad - hausGrad) / (OwnPointNext - hausGrad) * Me._Periode
                End If

                If h = Me.Haus Then
                    direktID = True
                End If

                With Me.aAuslPlanet(i)
                    .Planet = i
                    ' Adds the period start, so an object at the middle of its house in the period
                    ' starting at 21 with 7-year houses gets 24.5.
                    .Ausloesung = alterproPlanet + pPeriode
                    ' Ruler and current-house flags are set independently; one object can carry
                    ' both.
                    .Herrscher = CBool(i = Me.PhHerrscher)
                    .Haus = h
                    .Direkt = CBool(direktID)
                End With

            End If

        Next i

        'Sortieren
        sort = True
        While sort
            sort = False
            For i = 1 To mObjects.objID_House1 - 2
                If (Me.aAuslPlanet(i).Ausloesung > Me.aAuslPlanet(i + 1).Ausloesung) Then
                    sort = True
                    objAlter = Me.aAuslPlanet(i)
                    Me.aAuslPlanet(i) = Me.aAuslPlanet(i + 1)
                    Me.aAuslPlanet(i + 1) = objAlter
                End If
            Next i
        End While

        '------------- Zeichenübergänge ----------------------------
        Me.aZeichenUebergang(0).ZielZeichen = -1
        Me.aZeichenUebergang(1).ZielZeichen = -1

        ' From here on, Haus is the already-adjusted house, so the boundaries belong to the house
        ' actually traversed.
        hausGrad = _Horoskop.Houses(Me.Haus)

        If Me.Haus < 12 Then
            OwnPointNext = _Horoskop.Houses(Me.Haus + 1)
        Else
            OwnPointNext = _Horoskop.Houses(1)
        End If

        If OwnPointNext < hausGrad Then
            OwnPointNext = OwnPointNext + 360
        End If

        'wenn nicht gleiches Zeichen
        If Int(hausGrad / 30) <> Int(OwnPointNext / 30) Then
            ' Mod 12 with 0 mapped to 12 gives the 1-based number of the sign before the next
            ' cusp's sign. That is the sign entered when moving backward.
            Me.aZeichenUebergang(0).ZielZeichen = Int(OwnPointNext / 30) Mod 12
            If Me.aZeichenUebergang(0).ZielZeichen < 1 Then Me.aZeichenUebergang(0).ZielZeichen = 12
            ' Backward, the first boundary reached is the start of the next cusp's sign. Cusps 25
            ' and 50 give (50 - 30)/25*7 = 5.6 years into the period, entering sign 1.
            If pDirection Then
                Me.aZeichenUebergang(0).Zeitpunkt = ((OwnPointNext - (Int(OwnPointNext / 30) * 30)) / (OwnPointNext - hausGrad) * Me._Periode) + pPeriode
            Else
                ' Forward, the first boundary is the end of the starting cusp's sign. Cusps 25 and
                ' 50 give (30 - 25)/25*7 = 1.4 years, and the +1 turns the index into the next
                ' cusp's 1-based sign, 2.
                Me.aZeichenUebergang(0).Zeitpunkt = ((30 - hausGrad Mod 30) / (OwnPointNext - hausGrad) * Me._Periode) + pPeriode
                Me.aZeichenUebergang(0).ZielZeichen = Me.aZeichenUebergang(0).ZielZeichen + 1
                If Me.aZeichenUebergang(0).ZielZeichen > 12 Then Me.aZeichenUebergang(0).ZielZeichen = 1
            End If

            ' A difference above 1 means the house spans three signs and crosses two boundaries.
            If Math.Abs(Int(hausGrad / 30) - Int(OwnPointNext / 30)) > 1 Then
                If pDirection Then
                    ' Backward, the second boundary is the start of the starting cusp's sign,
                    ' entering its 1-based sign. Cusps 25 and 70 give 7 - 5/45*7 = 6.22, i.e. 40
                    ' of 45 degrees covered.
                    Me.aZeichenUebergang(1).ZielZeichen = Int(hausGrad / 30) + 1
                    If Me.aZeichenUebergang(1).ZielZeichen > 12 Then Me.aZeichenUebergang(1).ZielZeichen = 1
                    Me.aZeichenUebergang(1).Zeitpunkt = Me._Periode - ((30 - (hausGrad - (Int(hausGrad / 30) * 30))) / (OwnPointNext - hausGrad) * Me._Periode) + pPeriode
                Else
                    ' Forward, slot 0 so far holds the sign two ahead. It moves to slot 1 as the
                    ' second sign entered, and slot 0 steps back one sign to the one in between.
                    ' Cusps 25 and 70 give signs 2 and 3 at 0.78 and 35/45*7 = 5.44.
                    Me.aZeichenUebergang(1).ZielZeichen = Me.aZeichenUebergang(0).ZielZeichen
                    Me.aZeichenUebergang(0).ZielZeichen = Me.aZeichenUebergang(0).ZielZeichen - 1
                    If Me.aZeichenUebergang(0).ZielZeichen < 1 Then Me.aZeichenUebergang(0).ZielZeichen = 12
                    Me.aZeichenUebergang(1).Zeitpunkt = ((30 - hausGrad Mod 30 + 30) / (OwnPointNext - hausGrad) * Me._Periode) + pPeriode
                End If
            End If

        End If
    End Sub


    ''' <summary>
    ''' Turns an age in years into a date string by adding that many days to the chart's Julian day.
    ''' Age 3.5 adds 3.5 * 365.25636042, about 1278.4 days. It needs _Horoskop to be set.
    ''' </summary>
    Public Function Alter2Date(ByVal pAlter As Single) As String
        Dim datum As New clDateTime
        Dim tage As Single  'Tage nach Beginn House System
        Dim StrDate As String

        tage = pAlter * 365.25636042      'Umwandlung in Tage nach 0 Grad
        datum.JD = _Horoskop.DateTime.JD + tage
        ' JD alone does not update the calendar fields, so CalcCaldat must run before StrDate
        ' reads them.
        datum.CalcCaldat()

        StrDate = datum.StrDate(True, False)

        Return StrDate
    End Function


    ''' <summary>
    ''' Shows the current selection as soon as the control appears, provided isFocused is already
    ''' True.
    ''' </summary>
    Private Sub UC7Rhythm_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Call Me.UpdateRH7()

    End Sub

    Private Sub UC7Rhythm_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Sends 0, outside the 1 to 12 house range, so the graphic stops highlighting the house of
        ' this view.
        RaiseEvent RedrawGraphicHighlightHouse(0)

    End Sub

    ''' <summary>
    ''' Rebuilds the age list for the new years per house and persists the choice. With period 7 it
    ''' lists 21 ranges from "0 .. 7" to "140 .. 147".
    ''' </summary>
    Private Sub ComboBoxInterval_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxInterval.SelectionChanged
        Dim objName As String
        Dim i As Integer
        Me._Periode = ComboBoxInterval.SelectedIndex + 1


        ' Clearing drops the age selection to -1, and the SelectionChanged it raises reaches
        ' UpdateRH7 with nothing selected. Setting index 0 below then triggers the real rebuild.
        ComboBoxAlter.Items.Clear()
        For i = 0 To 20
            objName = Me._Periode * i & " .. " & Me._Periode * i + Me._Periode
            ComboBoxAlter.Items.Add(objName)
        Next i

        ComboBoxAlter.Focus()
        ' A new interval always starts again at the first period.
        ComboBoxAlter.SelectedIndex = 0

        Call mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDHor_RH7Periode, Me._Periode, False)


    End Sub

    Private Sub ComboBoxAlter_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBoxAlter.SelectionChanged
        Call UpdateRH7()
    End Sub

    Private Sub CheckBoxSekundaer_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxSekundaer.Click
        Call UpdateRH7()
    End Sub

    Private Sub RBDirekt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RBDirekt.Click
        Call UpdateRH7()
    End Sub

    Private Sub RBRueck_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RBRueck.Click
        Call UpdateRH7()
    End Sub

    ''' <summary>
    ''' Changing SelectedIndex already triggers UpdateRH7 through the selection handler. The
    ''' explicit call also covers the last entry, where the index does not change.
    ''' </summary>
    Private Sub ButtonUp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonUp.Click
        If ComboBoxAlter.SelectedIndex < ComboBoxAlter.Items.Count - 1 Then
            ComboBoxAlter.SelectedIndex += 1
        End If
        Call UpdateRH7()
    End Sub

    ''' <summary>
    ''' At index 0 the index stays and only the explicit call refreshes the panel.
    ''' </summary>
    Private Sub ButtonDown_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonDown.Click
        If ComboBoxAlter.SelectedIndex > 0 Then
            ComboBoxAlter.SelectedIndex -= 1
        End If
        Call UpdateRH7()
    End Sub

    ''' <summary>
    ''' Builds the same object and sign-change rows as UpdateRH7, appending them to pStackPanel and
    ''' writing the title into pLabTitle. It does not clear the panel, attach hover handlers, change
    ''' control states or raise the highlight event, and it ignores isFocused. It returns False when
    ''' an argument is missing or the chart has no house system, and True once the rows are added.
    ''' </summary>
    Friend Function DrawPanelOnly(ByVal pStackPanel As System.Windows.Controls.StackPanel, ByVal pLabTitle As System.Windows.Controls.Label) As Boolean
        'liefert FALSE wenn keine gültigen Daten vorhanden sind

        Dim i As Integer
        Dim iPeriode As Integer
        Dim objName As Integer
        Dim gColumn As Grid
        Dim lab As Label

        DrawPanelOnly = False
        If pStackPanel Is Nothing Or pLabTitle Is Nothing Then
            MessageBox.Show("Technical error; function has to be called with objects", "UC7Rhythm.DrawPanelOnly")
            Exit Function
        End If

        If _Horoskop Is Nothing Then Exit Function
        If _Horoskop.HouseSystem < 0 Then
            ' This branch writes to the control's own label, not to pLabTitle, and returns False.
            LabelHaus.Content = ""
        Else

            ' Uses the age combo's current index directly; the caller relies on this control's
            ' selection and direction settings.
            iPeriode = ComboBoxAlter.SelectedIndex * _Periode

            Call Me.RH7CalculatePeriod(iPeriode, RBRueck.IsChecked)
            pLabTitle.Content = mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & Me.Haus & " " & mTexts.Txt(mTexts.eTxt.DiaRuler) & " " & mObjects.getName(PhHerrscher)

            For i = 1 To mObjects.objID_House1 - 1
                If ((CheckBoxSekundaer.IsChecked = True) Or (Me.aAuslPlanet(i).Direkt = True) Or (Me.aAuslPlanet(i).Herrscher = True)) _
                  And (Me.aAuslPlanet(i).Ausloesung >= 0) Then
                    gColumn = New Grid
                    Dim gColumn1 As New ColumnDefinition
                    Dim gColumn2 As New ColumnDefinition
                    Dim gColumn3 As New ColumnDefinition
                    Dim gColumn4 As New ColumnDefinition

                    Dim gesWidth As Single
                    gesWidth = Me.Width * 0.95
                    'Set Widths

                    gColumn1.Width = New System.Windows.GridLength(gesWidth * 0.1)
                    gColumn2.Width = New System.Windows.GridLength(gesWidth * 0.3)
                    ' The shares differ from UpdateRH7 (40 and 20 % instead of 43 and 17 %) but
                    ' still add up to the full 95 %.
                    gColumn3.Width = New System.Windows.GridLength(gesWidth * 0.4)
                    gColumn4.Width = New System.Windows.GridLength(gesWidth * 0.2)


                    gColumn.ColumnDefinitions.Add(gColumn1)
                    gColumn.ColumnDefinitions.Add(gColumn2)
                    gColumn.ColumnDefinitions.Add(gColumn3)
                    gColumn.ColumnDefinitions.Add(gColumn4)

                    'Sign
                    objName = aAuslPlanet(i).Planet

                    'Erste Spalte: Planetensymbol

                    Dim pSymbol As UCSymbol = New UCSymbol(mObjects.Ext2GraphicID(objName), 15, 15, 1, "", mObjects.getName(objName), 0, Brushes.Transparent, Brushes.Black)
                    pSymbol.Margin = New System.Windows.Thickness(2, 0, 0, 0)
                    pSymbol.HorizontalAlignment = HorizontalAlignment.Left
                    gColumn.Children.Add(pSymbol)
                    Grid.SetColumn(pSymbol, 0)

                    'Zweite Spalte: alterpunkt
                    lab = New Label()
                    lab.Width = gColumn2.Width.Value
                    lab.Content = Alter2Date(aAuslPlanet(i).Ausloesung)
                    If aAuslPlanet(i).Herrscher Then
                        lab.FontWeight = System.Windows.FontWeights.Bold
                    End If
                    lab.HorizontalAlignment = HorizontalAlignment.Left
                    lab.Padding = New Thickness(1, 1, 1, 1)
                    gColumn.Children.Add(lab)
                    Grid.SetColumn(lab, 1)

                    'Dritte Spalte: direkt 
                    lab = New Label()
                    lab.Width = gColumn3.Width.Value
                    If aAuslPlanet(i).Direkt Then
                        lab.Content = mTexts.Txt(mTexts.eTxt.DirectionDirect)
                    End If
                    If aAuslPlanet(i).Herrscher Then
                        lab.Content = mTexts.Txt(mTexts.eTxt.PhaseRuler)
                        lab.FontWeight = System.Windows.FontWeights.Bold
                    End If
                    lab.HorizontalAlignment = HorizontalAlignment.Left
                    lab.Padding = New Thickness(1, 1, 1, 1)
                    gColumn.Children.Add(lab)
                    Grid.SetColumn(lab, 2)

                    'Vierte Spalte: genauer Alterspunkt
                    lab = New Label()
                    lab.Width = gColumn4.Width.Value
                    lab.Content = Format(aAuslPlanet(i).Ausloesung, "0.0")
                    lab.HorizontalAlignment = HorizontalAlignment.Left
                    If aAuslPlanet(i).Herrscher Then
                        lab.FontWeight = System.Windows.FontWeights.Bold
                    End If
                    lab.Padding = New Thickness(1, 1, 1, 1)


                    gColumn.Children.Add(lab)
                    Grid.SetColumn(lab, 3)

                    gColumn.Width = gColumn1.Width.Value + gColumn2.Width.Value + gColumn3.Width.Value + gColumn4.Width.Value
                    gColumn.HorizontalAlignment = HorizontalAlignment.Left
                    pStackPanel.Children.Add(gColumn)

                End If
            Next i

            'Leerzeile
            gColumn = New Grid
            lab = New Label()
            lab.Content = " "
            lab.Padding = New Thickness(1)
            gColumn.Children.Add(lab)
            pStackPanel.Children.Add(gColumn)


            'Zeichenwechsel
            gColumn = New Grid
            lab = New Label()
            lab.Content = mTexts.Txt(mTexts.eTxt.SignChanges)
            lab.Padding = New Thickness(1)
            lab.FontWeight = System.Windows.FontWeights.Bold
            gColumn.Children.Add(lab)
            pStackPanel.Children.Add(gColumn)
            For i = 0 To 1
                If (Me.aZeichenUebergang(i).ZielZeichen >= 0) Then
                    gColumn = New Grid
                    Dim gColumn1 As New ColumnDefinition
                    Dim gColumn2 As New ColumnDefinition
                    Dim gColumn3 As New ColumnDefinition

                    Dim gesWidth As Single
                    gesWidth = Me.Width * 0.95
                    'Set Widths

                    gColumn1.Width = New System.Windows.GridLength(gesWidth * 0.3)
                    gColumn2.Width = New System.Windows.GridLength(gesWidth * 0.35)
                    gColumn3.Width = New System.Windows.GridLength(gesWidth * 0.25)


                    gColumn.ColumnDefinitions.Add(gColumn1)
                    gColumn.ColumnDefinitions.Add(gColumn2)
                    gColumn.ColumnDefinitions.Add(gColumn3)

                    'Erste Spalte: Symbol nächstes zeichen
                    lab = New Label()
                    lab.Width = gColumn1.Width.Value
                    lab.Content = mTierkreis.TkzName(Me.aZeichenUebergang(i).ZielZeichen)
                    lab.HorizontalAlignment = HorizontalAlignment.Left
                    lab.Padding = New Thickness(1, 1, 1, 1)
                    gColumn.Children.Add(lab)
                    Grid.SetColumn(lab, 0)

                    'Zweite Spalte: alterpunkt
                    lab = New Label()
                    lab.Width = gColumn2.Width.Value
                    lab.Content = Alter2Date(aZeichenUebergang(i).Zeitpunkt)
                    lab.HorizontalAlignment = HorizontalAlignment.Left
                    lab.Padding = New Thickness(1, 1, 1, 1)
                    gColumn.Children.Add(lab)
                    Grid.SetColumn(lab, 1)

                    'Dritte Spalte: genauer Alterspunkt
                    lab = New Label()
                    lab.Width = gColumn3.Width.Value
                    lab.Content = Format(aZeichenUebergang(i).Zeitpunkt, "0.0")
                    lab.HorizontalAlignment = HorizontalAlignment.Left
                    lab.Padding = New Thickness(1, 1, 1, 1)


                    gColumn.Children.Add(lab)
                    Grid.SetColumn(lab, 2)

                    gColumn.Width = gColumn1.Width.Value + gColumn2.Width.Value + gColumn3.Width.Value
                    gColumn.HorizontalAlignment = HorizontalAlignment.Left
                    pStackPanel.Children.Add(gColumn)

                End If
            Next i

            DrawPanelOnly = True

        End If

    End Function


    ''' <summary>
    ''' Checking switches to a fixed 6-year interval (index 5) in the forward direction and locks
    ''' both choices. The interval change resets the age list to the first period and stores 6 as
    ''' the period. Unchecking only unlocks the controls and keeps the current values.
    ''' </summary>
    Private Sub CheckBoxAlterspunkt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxAlterspunkt.Click
        If CheckBoxAlterspunkt.IsChecked Then
            ComboBoxInterval.SelectedIndex = 5
            RBDirekt.IsChecked = True
            ' Runs before the controls are locked, so the panel already shows the forced settings.
            Call UpdateRH7()
            ComboBoxInterval.IsEnabled = False
            RBRueck.IsEnabled = False
        Else
            ComboBoxInterval.IsEnabled = True
            RBRueck.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Puts the current language's texts on the labels, radio buttons, check boxes and tooltips;
    ''' the interval and age list entries built elsewhere are not touched here.
    ''' </summary>
    Friend Sub InitLanguage()
        ' init language
        labAge.Content = mTexts.Txt(mTexts.eTxt.Age)
        ButtonDown.ToolTip = mTexts.Txt(mTexts.eTxt.Younger_tooltip)
        ButtonUp.ToolTip = mTexts.Txt(mTexts.eTxt.Older_tooltip)
        RBDirekt.Content = mTexts.Txt(mTexts.eTxt.TxDirect)
        RBRueck.Content = mTexts.Txt(mTexts.eTxt.TxRetrograd)
        CheckBoxSekundaer.Content = mTexts.Txt(mTexts.eTxt.Dia7yearSecondary)

        ComboBoxInterval.ToolTip = mTexts.Txt(mTexts.eTxt.Dia7PeriodeTooltip)
        CheckBoxAlterspunkt.ToolTip = mTexts.Txt(mTexts.eTxt.Dia7PeriodeSetAlterspunktTooltip)
        CheckBoxAlterspunkt.Content = mTexts.Txt(mTexts.eTxt.Dia7Alterspunkt)
        CheckBoxSekundaer.ToolTip = mTexts.Txt(mTexts.eTxt.Dia7PeriodeAllAspektsTooltip)

    End Sub

End Class
