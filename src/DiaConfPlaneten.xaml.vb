' Dialog that edits, per chart type, which planets and aspects are computed and their orbs, plus
' the Lilith, lunar node, planet-in-house, zodiac and progression house options. Picking a chart
' type in ComboHoroskoptyp rebuilds one row Grid per planet and per aspect, each tagged with a
' holder object whose controls SaveAll and IsChanges later read back by walking the two panels.
' IsChanges sums the visible settings into a number and compares it with the baseline stored by
' its last call with pReset True. The constructor, a type switch and a successful save reset that
' baseline, while Cancel and a type switch ask to save when it differs. SaveAll checks each orb as
' it writes and raises RedrawAll only when it completes.
Option Explicit On
Option Strict Off
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DiaConfPlaneten
#Region "Declarations"
    ''' <summary>
    ''' Raised at the end of a successful SaveAll so listeners can redraw with the new settings.
    ''' </summary>
    Public Event RedrawAll()
    ''' <summary>
    ''' Holds one planet row's ID and its two controls; the object itself sits in the row Grid's
    ''' Tag, while its controls are placed in the Grid's columns.
    ''' </summary>
    Private Class PlanetItem
        Inherits UIElement
        Friend PlanetID As Integer
        Friend isActive As CheckBox = New CheckBox
        Friend Orbis As TextBox = New TextBox
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Holds one aspect row: per the row tooltips, isActive marks the aspect as computed and
    ''' isActiveZo as shown in the zodiac graphic; Orbis holds a percentage.
    ''' </summary>
    Private Class AspektItem
        Inherits UIElement
        Friend AspektID As Integer
        Friend isActive As CheckBox = New CheckBox
        Friend isActiveZo As CheckBox = New CheckBox
        Friend Orbis As TextBox = New TextBox
        Public Sub New()
        End Sub
    End Class
    Private _ParseError As Boolean
    ''' <summary>
    ''' Baseline for IsChanges, replaced whenever IsChanges is called with pReset True; it starts at
    ''' 0.
    ''' </summary>
    Private _ChangesHash As Double
    ''' <summary>
    ''' Zodiac value that SaveAll writes; updateZodiac and comboZodiacChange keep it in step with
    ''' the radios and the ayanamsa combo.
    ''' </summary>
    Private _zodiac As mTierkreis.eZodiac
#End Region
#Region "Init"
    Public Sub New(pHoroskopTyp As clHoroskop.eHoroskopType)
        Me.InitializeComponent()
        InitLanguage()
        ' Relocation charts are edited with the Radix settings, so the combo opens on Radix.
        If pHoroskopTyp = clHoroskop.eHoroskopType.Relokation Then
            pHoroskopTyp = clHoroskop.eHoroskopType.Radix
        End If
        ' Without the ZodiacTypes license the tropical radio is forced and the stored zodiac is
        ' not read.
        If mLicense.LicenseIsAllowed(mLicense.eFeature.ZodiacTypes) Then
            'Variante Tropisch / Siderisch
            _zodiac = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDZodiac, 0)
            mTierkreis.fillComboSideral(ComboSidericAyanamsa, _zodiac)
            _zodiac = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDZodiac, 0)
            ' A stored 0 means tropical; any other value selects the sidereal radio.
            If _zodiac = 0 Then
                Me.RadZodiacTropic.IsChecked = True
            Else
                Me.RadZodiacSiderical.IsChecked = True
            End If
        Else
            Me.RadZodiacTropic.IsChecked = True
        End If
        updateZodiac()
        ' Filling the combo selects the type, and its SelectionChanged runs ReadPlanets, which calls
        ' updateZodiac; so the zodiac radios and the ayanamsa combo are set first.
        IsChanges(True)
        clHoroskop.HoroskopartFillCombo(Me.ComboHoroskoptyp, False, pHoroskopTyp)
        Me.ComboHoroskoptyp.Focus()
    End Sub
    Private Sub InitLanguage()
        Title = mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype)
        grpMain.Header = mTexts.Txt(mTexts.eTxt.TBConfPlaneten_Tooltip)
        labHoroskopart.Content = mTexts.Txt(mTexts.eTxt.DiaHoroskopType)
        labAktivPlanet.Content = mTexts.Txt(mTexts.eTxt.DiaActivePlanet)
        labAktivAspekt.Content = mTexts.Txt(mTexts.eTxt.DiaActiveAspect)
        labMaxOrbis.Content = mTexts.Txt(mTexts.eTxt.DiaMaxOrbisGrad)
        labOrbisPercent.Content = mTexts.Txt(mTexts.eTxt.DiaMaxOrbisPercent)
        labAktivZodiak.Content = mTexts.Txt(mTexts.eTxt.inZodiacGraphic)
        'Lilith
        RadLilithMean.Content = mTexts.Txt(mTexts.eTxt.LilithMean)
        RadLilithInterpolated.Content = mTexts.Txt(mTexts.eTxt.LilithInterpolated)
        RadLilithTrue.Content = mTexts.Txt(mTexts.eTxt.LilithTrue)
        'Moonnode
        TabItemMoonnode.Header = mTexts.STxt(mTexts.eTxt.ArrObjectName, mObjects.objID_AscendingMoonnode)
        RadMoonnodeMean.Content = mTexts.Txt(mTexts.eTxt.MoonnodeMean)
        RadMoonnodeTrue.Content = mTexts.Txt(mTexts.eTxt.MoonnodeTrue)
        'Restore
        comRestore.ToolTip = mTexts.Txt(mTexts.eTxt.RestoreStandardOrb)
        comSave.ToolTip = mTexts.Txt(mTexts.eTxt.DiaSpeichern)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
        'PlanetImHaus
        TabItemPlanetImHaus.Header = mTexts.Txt(mTexts.eTxt.DiaPlanetenImHaus)
        GrpPlanetImHaus.Header = mTexts.Txt(mTexts.eTxt.PIHDescription)
        RadPlanetImHausExakt.Content = mTexts.Txt(mTexts.eTxt.PIHNever)
        RadPlanetImHausGrad.Content = mTexts.Txt(mTexts.eTxt.PIHGrad)
        RadPlanetImHausOrbis.Content = mTexts.Txt(mTexts.eTxt.PIHOrbis)
        RadPlanetImHausTeil.Content = mTexts.Txt(mTexts.eTxt.PIHTeil)
        TabItemZodiac.Header = mTexts.Txt(mTexts.eTxt.DiaZodiac)
        RadZodiacTropic.Content = mTexts.Txt(mTexts.eTxt.DiaZodiacTropical)
        RadZodiacSiderical.Content = mTexts.Txt(mTexts.eTxt.DiaZodiacSideral)
        TabItemHousevariant.Header = mTexts.Txt(mTexts.eTxt.DiaHousesVariant)
        RadHousevariant1.Content = mTexts.Txt(mTexts.eTxt.DiaHousesVariantProg1)
        RadHousevariant2.Content = mTexts.Txt(mTexts.eTxt.DiaHousesVariantProg2)
    End Sub
    ''' <summary>
    ''' After mPlaneten is switched to the chart type, each available object from 1 up to
    ''' objID_PointOfFortune gets a row. Then the Lilith, node, planet-in-house, zodiac and house
    ''' variant controls are reloaded from stored values, which replaces any unsaved choices in
    ''' them.
    ''' </summary>
    Private Sub ReadPlanets(pHoroskopart As clHoroskop.eHoroskopType)
        Me.StackPanelPlaneten.Children.Clear()
        mPlaneten.SetHoroskopTyp(pHoroskopart)
        'read all planets
        For i = 1 To mObjects.objID_PointOfFortune
            If mObjects.isObjectAvailable(i) Then
                'Neue Zeile
                Dim PI As New PlanetItem
                Dim myRow As New Grid()
                Dim myColumnDefinition1 As New ColumnDefinition()
                Dim myColumnDefinition2 As New ColumnDefinition()
                'Breite der Spalte definieren
                myColumnDefinition1.Width = New GridLength(80, GridUnitType.Star)
                myColumnDefinition2.Width = New GridLength(40)
                'Spalten der Zeile hinzufügen
                myRow.ColumnDefinitions.Add(myColumnDefinition1)
                myRow.ColumnDefinitions.Add(myColumnDefinition2)
                PI.PlanetID = i
                PI.isActive.IsChecked = mPlaneten.IsActive(i)
                PI.isActive.Content = mObjects.getName(i)
                PI.isActive.Margin = New Thickness(5, 0, 0, 0)
                PI.isActive.VerticalAlignment = VerticalAlignment.Center
                ' Orb in degrees; SaveAll accepts 0 to 12.
                PI.Orbis.Text = mPlaneten.GetPlanetOrbis(i)
                PI.Orbis.VerticalAlignment = VerticalAlignment.Center
                PI.Orbis.BorderThickness = New Thickness(0, 0, 0, 0)
                ' Selecting all text on focus lets a typed value replace the old one at once.
                AddHandler PI.Orbis.GotFocus, AddressOf PlanetOrbisGotFocus
                'isActive in die erste Spalte setzen
                myRow.Children.Add(PI.isActive)
                Grid.SetColumn(PI.isActive, 0)
                'Orbis in die zweite Spalte setzen
                myRow.Children.Add(PI.Orbis)
                Grid.SetColumn(PI.Orbis, 1)
                myRow.Background = Brushes.White
                myRow.Margin = New Thickness(2, 2, 0, 0)
                ' The Tag is how SaveAll and IsChanges get back from a row to its item.
                myRow.Tag = PI
                Me.StackPanelPlaneten.Children.Add(myRow)
            End If
        Next
        setLilithRadiobox()
        setMoonnodeRadiobox()
        setPlanetHouseRadiobox()
        updateZodiac()
        updateHousevariant(pHoroskopart)
    End Sub
    Private Sub PlanetOrbisGotFocus(sender As Object, e As System.EventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub
    ''' <summary>
    ''' Builds one aspect row for every ID from 1 to MaxAspektID, with no availability filter, in
    ''' three columns: name checkbox, orb percentage, zodiac-graphic checkbox.
    ''' </summary>
    Private Sub ReadAspekts(pHoroskopArt As Integer)
        Me.StackPanelAspekte.Children.Clear()
        mAspekte.AspekteSetHoroskoptyp(pHoroskopArt)
        Dim maxAspectID As Integer = mAspekte.MaxAspektID
        For i = 1 To maxAspectID
            Dim AI As New AspektItem
            Dim myRow As New Grid()
            Dim myColumnDefinition1 As New ColumnDefinition()
            Dim myColumnDefinition2 As New ColumnDefinition()
            Dim myColumnDefinition3 As New ColumnDefinition()
            'Breite der Spalte definieren
            myColumnDefinition1.Width = New GridLength(150)
            myColumnDefinition2.Width = New GridLength(60)
            myColumnDefinition3.Width = New GridLength(50)
            'Spalten der Zeile hinzufügen
            myRow.ColumnDefinitions.Add(myColumnDefinition1)
            myRow.ColumnDefinitions.Add(myColumnDefinition2)
            myRow.ColumnDefinitions.Add(myColumnDefinition3)
            AI.AspektID = i
            AI.isActive.IsChecked = mAspekte.AspekteHoroskoptypActive(i)
            AI.isActive.Margin = New Thickness(5, 0, 0, 0)
            AI.isActive.VerticalAlignment = VerticalAlignment.Center
            AI.isActive.ToolTip = "Aspekt wird berechnet"
            AI.isActive.Content = mAspekte.AspektName(i)
            AI.isActiveZo.IsChecked = mAspekte.AspekteHoroskoptypActiveZo(i)
            AI.isActiveZo.Content = ""
            AI.isActiveZo.VerticalAlignment = VerticalAlignment.Center
            AI.isActiveZo.HorizontalAlignment = HorizontalAlignment.Center
            AI.isActiveZo.ToolTip = "Aspekt wird in Tierkreisgrafik angezeigt"
            ' Orb as a percentage; SaveAll accepts whole numbers 0 to 100.
            AI.Orbis.Text = (mAspekte.AspekteHoroskoptypOrbisPercent(i))
            AI.Orbis.VerticalAlignment = VerticalAlignment.Center
            AI.Orbis.BorderThickness = New Thickness(0, 0, 0, 0)
            AddHandler AI.Orbis.GotFocus, AddressOf AspektOrbisGotFocus
            'isActive in die erste Spalte setzen
            myRow.Children.Add(AI.isActive)
            Grid.SetColumn(AI.isActive, 0)
            'Orbis in die zweite Spalte setzen
            myRow.Children.Add(AI.Orbis)
            Grid.SetColumn(AI.Orbis, 1)
            ' isActiveZo is added after Orbis so that Orbis stays Children(1), as SaveAll expects.
            myRow.Children.Add(AI.isActiveZo)
            Grid.SetColumn(AI.isActiveZo, 2)
            myRow.Background = Brushes.White
            myRow.Margin = New Thickness(2, 2, 0, 0)
            myRow.Tag = AI
            StackPanelAspekte.Children.Add(myRow)
        Next
    End Sub
    Private Sub AspektOrbisGotFocus(sender As Object, e As System.EventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub
    ''' <summary>
    ''' True when the text converts to Single and lies in 0 to 12 inclusive: "12" passes, "12.5" and
    ''' "-1" fail. Text such as "abc" throws inside the Try and yields False.
    ''' </summary>
    Private Function ValidateOrbis(pOrbisBox As TextBox) As Boolean
        Dim OrbisGrad As Single
        Dim _ret As Boolean = False
        Try
            OrbisGrad = CType(pOrbisBox.Text, Single)
            _ret = True
            If OrbisGrad > 12 Or OrbisGrad < 0 Then
                _ret = False
            End If
        Catch ex As Exception
            _ret = False
        End Try
        Return _ret
    End Function
    ''' <summary>
    ''' Same check for whole-number percentages from 0 to 100 inclusive.
    ''' </summary>
    Private Function ValidateOrbisPercent(pOrbisBox As TextBox) As Boolean
        Dim OrbisPercent As Integer
        Dim _ret As Boolean = False
        Try
            OrbisPercent = CType(pOrbisBox.Text, Integer)
            _ret = True
            If OrbisPercent > 100 Or OrbisPercent < 0 Then
                _ret = False
            End If
        Catch ex As Exception
            _ret = False
        End Try
        Return _ret
    End Function
#End Region
#Region "Buttons / Options"
    ''' <summary>
    ''' Runs on every type change, including the one raised by the initial fill. If the settings
    ''' differ from the baseline the user is asked to save; a failed save puts the old item back and
    ''' stops, so the edited rows stay on screen for correction. Answering No drops the edits and
    ''' loads the new type.
    ''' </summary>
    Private Sub ComboHoroskoptyp_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboHoroskoptyp.SelectionChanged
        If Me.IsChanges(False) Then
            If MessageBox.Show(mTexts.Txt(mTexts.eTxt.DiaSaveChanges), mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype), MessageBoxButton.YesNo) = Windows.MessageBoxResult.Yes Then
                If Not SaveAll() Then
                    ' The handler is detached so that putting the old item back does not re-enter
                    ' this method and prompt again.
                    RemoveHandler Me.ComboHoroskoptyp.SelectionChanged, AddressOf ComboHoroskoptyp_SelectionChanged
                    ' RemovedItems is empty on the first selection, and then nothing is restored.
                    If e.RemovedItems.Count > 0 Then Me.ComboHoroskoptyp.SelectedItem = e.RemovedItems(0)
                    AddHandler Me.ComboHoroskoptyp.SelectionChanged, AddressOf ComboHoroskoptyp_SelectionChanged
                    Exit Sub
                End If
            End If
        End If
        ' Combo items are Labels whose Tag holds the chart type.
        Dim _selComboItem As Label = Me.ComboHoroskoptyp.SelectedItem
        Dim _selHoroskopart As clHoroskop.eHoroskopType = _selComboItem.Tag
        ReadPlanets(_selHoroskopart)
        ReadAspekts(_selHoroskopart)
        ' The freshly loaded values become the baseline, so they count as unchanged.
        IsChanges(True)
    End Sub
    ''' <summary>
    ''' Closes only after a successful save; on a bad orb the dialog stays open with that box
    ''' focused.
    ''' </summary>
    Private Sub comOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comOK.Click
        If Me.SaveAll() Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Closes without asking when nothing changed. If the user agrees to save and the save fails,
    ''' the dialog stays open; answering No closes and discards the edits.
    ''' </summary>
    Private Sub comCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comCancel.Click
        If Me.IsChanges(False) Then
            If MessageBox.Show(mTexts.Txt(mTexts.eTxt.DiaSaveChanges), mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype), MessageBoxButton.YesNo) = Windows.MessageBoxResult.Yes Then
                If Not SaveAll() Then Exit Sub
            End If
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Saves without closing; SaveAll shows its own message on a bad orb.
    ''' </summary>
    Private Sub comSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comSave.Click
        SaveAll()
    End Sub
    ''' <summary>
    ''' Writes in a fixed order: planet rows, aspect rows, Lilith, node, planet-in-house, zodiac,
    ''' house variant. At the first invalid orb it shows a message, focuses that box and returns
    ''' False; rows already passed to mPlaneten or mAspekte before that point stay passed and
    ''' nothing after it is written. On success the baseline is reset and RedrawAll is raised.
    ''' </summary>
    Private Function SaveAll() As Boolean
        For i As Integer = 0 To Me.StackPanelPlaneten.Children.Count - 1
            Dim myGrid As Grid = CType(Me.StackPanelPlaneten.Children(i), Grid)
            Dim PI As PlanetItem = CType(myGrid.Tag, PlanetItem)
            Dim OrbisGrad As Single
            If Not PI.Orbis Is Nothing Then
                If Not Me.ValidateOrbis(PI.Orbis) Then
                    MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidOrbisGrad) & "0 .. 12", mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype))
                    Dim myOrbisBox As TextBox = CType(myGrid.Children(1), TextBox)
                    myOrbisBox.Focus()
                    myOrbisBox.SelectAll()
                    Return False
                Else
                    OrbisGrad = CType(PI.Orbis.Text, Single)
                End If
            Else
                OrbisGrad = 0
            End If
            ' Each row passes False as the last argument; the call without arguments follows once
            ' every row has been passed.
            mPlaneten.UpdatePlanetenHoroskoptyp(PI.PlanetID, CType(PI.isActive.IsChecked, Boolean), OrbisGrad, False)
        Next
        mPlaneten.UpdatePlanetenHoroskoptyp()
        For i As Integer = 0 To Me.StackPanelAspekte.Children.Count - 1
            Dim myGrid As Grid = CType(Me.StackPanelAspekte.Children(i), Grid)
            Dim AI As AspektItem = CType(myGrid.Tag, AspektItem)
            If Not Me.ValidateOrbisPercent(AI.Orbis) Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidOrbisGrad) & "0 .. 100 %", mTexts.Txt(mTexts.eTxt.DiaHeadConfHoroskoptype))
                Dim myOrbisBox As TextBox = CType(myGrid.Children(1), TextBox)
                myOrbisBox.Focus()
                myOrbisBox.SelectAll()
                Return False
            End If
            ' The orb text already passed ValidateOrbisPercent, so the conversion to Integer
            ' succeeds here.
            mAspekte.UpdateAspekteHoroskoptyp(AI.AspektID, CType(AI.isActive.IsChecked, Boolean), CType(AI.isActiveZo.IsChecked, Boolean), CType(AI.Orbis.Text, Integer), False)
        Next
        mAspekte.UpdateAspekteHoroskoptyp(True)
        ' Codes: 3 true, 2 interpolated, otherwise 1 mean, the same mapping setLilithRadiobox
        ' reads back.
        If RadLilithTrue.IsChecked Then
            mPlaneten.setLilithType(3)
        ElseIf RadLilithInterpolated.IsChecked Then
            mPlaneten.setLilithType(2)
        Else
            mPlaneten.setLilithType(1)
        End If
        ' Mean is stored as 1, the true node as 2.
        If RadMoonnodeMean.IsChecked Then
            mPlaneten.setMoonnodeType(1)
        Else
            mPlaneten.setMoonnodeType(2)
        End If
        'Planet In Haus Grad
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHausGrad, CType(InpGradHouseend.Text, Integer), False)
        ' Codes: 0 exact, 1 orb, 2 degrees, otherwise 3 share, the same codes
        ' setPlanetHouseRadiobox reads.
        If RadPlanetImHausExakt.IsChecked = True Then
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHaus, 0, False)
        ElseIf RadPlanetImHausOrbis.IsChecked = True Then
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHaus, 1, False)
        ElseIf RadPlanetImHausGrad.IsChecked = True Then
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHaus, 2, False)
        Else
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHaus, 3, False)
        End If
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHausTeil, ComboGradHouseTeil.SelectedIndex, False)
        ' _zodiac is Tropical while the tropical radio is checked, otherwise the ayanamsa item's
        ' Tag, as updateZodiac sets it.
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDZodiac, CInt(_zodiac), False)
        'Housevariante
        If RadHousevariant1.IsChecked = True Then
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDProgressionHouseVariant, 0, True)
        Else
            mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDProgressionHouseVariant, 1, True)
        End If
        ' The saved state becomes the baseline, so Cancel and a type switch no longer prompt.
        IsChanges(True)
        RaiseEvent RedrawAll()
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the current sum differs from _ChangesHash; with pReset True it also stores
    ''' the sum as the new baseline, so one call both reports and clears. For each planet row,
    ''' iAmount gains orb*10*ID, or -10*ID for an invalid orb, plus 1000*ID when active. iAmount is
    ''' not reset between rows, and iHash adds it after each row. Example: ID 1 with orb "8",
    ''' active, gives iAmount 1080 and iHash 1080; then ID 2 with orb "6", unchecked, gives iAmount
    ''' 1200 and iHash 2280.
    ''' </summary>
    Private Function IsChanges(pReset As Boolean) As Boolean
        Dim result As Boolean = False
        Dim pItem As PlanetItem
        Dim aItem As AspektItem
        Dim iAmount As Double
        Dim iHash As Double = 0
        For i As Integer = 0 To Me.StackPanelPlaneten.Children.Count - 1
            Dim myGrid As Grid = CType(Me.StackPanelPlaneten.Children(i), Grid)
            ' The header row from the XAML has no Tag; it is there until ReadPlanets clears the panel.
            If myGrid.Tag Is Nothing Then Continue For
            pItem = CType(myGrid.Tag, PlanetItem)
            If Not Me.ValidateOrbis(pItem.Orbis) Then
                iAmount = iAmount + (-1 * pItem.PlanetID * 10)
            Else
                iAmount = iAmount + CType(pItem.Orbis.Text, Single) * 10 * pItem.PlanetID
            End If
            If pItem.isActive.IsChecked Then
                iAmount = iAmount + 1000 * pItem.PlanetID
            End If
            iHash = iHash + iAmount
        Next
        For i As Integer = 0 To Me.StackPanelAspekte.Children.Count - 1
            Dim myGrid As Grid = CType(Me.StackPanelAspekte.Children(i), Grid)
            If myGrid.Tag Is Nothing Then Continue For
            aItem = CType(myGrid.Tag, AspektItem)
            ' Aspect rows continue the same running iAmount. For each row it adds 100000*ID per
            ' orb unit, or -10000*ID for an invalid percentage, 1000000*ID when active and
            ' 10000000*ID when shown in the zodiac graphic.
            If Not Me.ValidateOrbisPercent(aItem.Orbis) Then
                iAmount = iAmount + (-1 * aItem.AspektID * 10000)
            Else
                iAmount = iAmount + CType(aItem.Orbis.Text, Single) * 100000 * aItem.AspektID
            End If
            If aItem.isActive.IsChecked Then
                iAmount = iAmount + 1000000 * aItem.AspektID
            End If
            If aItem.isActiveZo.IsChecked Then
                iAmount = iAmount + 10000000 * aItem.AspektID
            End If
            iHash = iHash + iAmount
        Next
        ' Radio groups add small distinct constants; mean Lilith, mean node, the share mode and
        ' variant 1 add nothing, so they are told apart from the other choices by the constant
        ' being absent.
        If RadLilithInterpolated.IsChecked Then
            iHash = iHash + 1
        End If
        If RadLilithTrue.IsChecked Then
            iHash = iHash + 2
        End If
        If RadMoonnodeTrue.IsChecked Then
            iHash = iHash + 1
        End If
        ' Expects the field to hold a whole number, which setPlanetHouseRadiobox and the LostFocus
        ' rewrite provide.
        iHash = iHash + CType(InpGradHouseend.Text, Integer) * 2
        iHash = iHash + ComboGradHouseTeil.SelectedIndex * 3
        If RadPlanetImHausExakt.IsChecked Then
            iHash = iHash + 23
        End If
        If RadPlanetImHausGrad.IsChecked Then
            iHash = iHash + 25
        End If
        If RadPlanetImHausOrbis.IsChecked Then
            iHash = iHash + 27
        End If
        If RadHousevariant2.IsChecked Then
            iHash = iHash + 31
        End If
        ' The ayanamsa counts only while sidereal is checked, as its Tag times 17.
        If RadZodiacSiderical.IsChecked Then
            iHash = iHash + (17 * ComboSidericAyanamsa.SelectedItem.tag)
        End If
        ' Returning every value to its original gives the same sum, so an edit that is undone is
        ' not reported.
        If iHash <> _ChangesHash Then
            result = True
        End If
        If pReset Then
            _ChangesHash = iHash
        End If
        Return result
    End Function
    ''' <summary>
    ''' After confirmation, resets the selected type to defaults: standard orbs are set in mPlaneten
    ''' and mAspekte and reloaded into the rows, Lilith is set to mean in mPlaneten, and the zodiac
    ''' and house variant radios are reset. The baseline is not reset, so the restored values count
    ''' as changes until saved.
    ''' </summary>
    Private Sub comRestore_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles comRestore.Click
        If MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgRestorePlanetDefaultQuestion), mTexts.Txt(mTexts.eTxt.HeadRestoreDefaults), MessageBoxButton.YesNo) = Windows.MessageBoxResult.No Then
            Exit Sub
        End If
        ' The item's Tag holds the chart type (Harmonic is listed last, after type 15).
        Dim _selCombo As Integer = CType(Me.ComboHoroskoptyp.SelectedItem, Label).Tag
        Dim _selHoroskopart As clHoroskop.eHoroskopType = CInt(_selCombo)
        mPlaneten.setLilithType(1)
        setLilithRadiobox()
        setMoonnodeRadiobox()
        RadMoonnodeMean.IsChecked = True
        setPlanetHouseRadiobox()
        RadPlanetImHausExakt.IsChecked = True
        mPlaneten.SetHoroskopTyp(_selHoroskopart)
        ' Standard orbs are applied before ReadPlanets so the rebuilt rows show them.
        mPlaneten.SetStandardOrb(_selCombo)
        ReadPlanets(_selHoroskopart)
        mAspekte.AspekteSetHoroskoptyp(_selCombo)
        ' Likewise the aspect orbs are reset before ReadAspekts rebuilds the rows.
        mAspekte.ResetStandardHoroskopartOrbis(_selCombo)
        ReadAspekts(_selCombo)
        RadZodiacTropic.IsChecked = True
        ' Set directly as well, so SaveAll writes tropical even if updateZodiac were not reached.
        _zodiac = mTierkreis.eZodiac.Tropical
        updateZodiac()
        RadHousevariant2.IsChecked = True
    End Sub
#End Region
#Region "Lilith"
    ''' <summary>
    ''' Shows the stored Lilith type in the radios. Without the license both the radio and mPlaneten
    ''' are forced to mean, so a stored other type is reset whenever a chart type is loaded.
    ''' </summary>
    Private Sub setLilithRadiobox()
        If mLicense.LicenseIsAllowed(mLicense.eFeature.LilithVersions) Then
            If mPlaneten.getLilithType() = 3 Then
                RadLilithTrue.IsChecked = True
            ElseIf mPlaneten.getLilithType() = 2 Then
                RadLilithInterpolated.IsChecked = True
            Else
                RadLilithMean.IsChecked = True
            End If
        Else
            RadLilithMean.IsChecked = True
            mPlaneten.setLilithType(1)
        End If
    End Sub
    ''' <summary>
    ''' Without the license a message is shown and the choice falls back to mean; otherwise the
    ''' choice reaches mPlaneten only in SaveAll.
    ''' </summary>
    Private Sub radLilithTrue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RadLilithTrue.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.LilithVersions) Then
            Dim _Funk As New DiaLiteMsg(False)
            _Funk.ShowDialog()
            RadLilithMean.IsChecked = True
        End If
    End Sub
    Private Sub radLilithInterpolated_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RadLilithInterpolated.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.LilithVersions) Then
            Dim _Funk As New DiaLiteMsg(False)
            _Funk.ShowDialog()
            RadLilithMean.IsChecked = True
        End If
    End Sub
#End Region
#Region "Moonnode"
    ''' <summary>
    ''' Stored 1 selects mean, any other value true. Without the license both the radio and
    ''' mPlaneten are forced to mean.
    ''' </summary>
    Private Sub setMoonnodeRadiobox()
        If mLicense.LicenseIsAllowed(mLicense.eFeature.MoonnodeVersions) Then
            If mPlaneten.getMoonnodeType() = 1 Then
                RadMoonnodeMean.IsChecked = True
            Else
                RadMoonnodeTrue.IsChecked = True
            End If
        Else
            RadMoonnodeMean.IsChecked = True
            mPlaneten.setMoonnodeType(1)
        End If
    End Sub
    ''' <summary>
    ''' Same license fallback as for the Lilith radios.
    ''' </summary>
    Private Sub RadMoonnodeTrue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RadMoonnodeTrue.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.MoonnodeVersions) Then
            Dim _Funk As New DiaLiteMsg(False)
            _Funk.ShowDialog()
            RadMoonnodeMean.IsChecked = True
        End If
    End Sub
#End Region
#Region "PlanetHouse"
    ''' <summary>
    ''' Defaults are set first, so without the license the group keeps exact, "0" and the first
    ''' entry and is disabled; the message dialog then appears on every ReadPlanets call. With the
    ''' license the stored values are read, with defaults 5 degrees, mode 0 and share index 0.
    ''' </summary>
    Private Sub setPlanetHouseRadiobox()
        Me.RadPlanetImHausExakt.IsChecked = True
        Me.InpGradHouseend.Text = "0"
        Me.ComboGradHouseTeil.SelectedIndex = 0
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.PlanetsInNextHouse) Then
            Me.GrpPlanetImHaus.IsEnabled = False
            Dim _Funk As New DiaLiteMsg(False)
            _Funk.ShowDialog()
            Exit Sub
        End If
        InpGradHouseend.Text = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHausGrad, 5)
        Dim _iTemp As Integer = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHaus, 0)
        ' Codes 0 exact, 1 orb, 2 degrees; any other value selects the share mode.
        Select Case _iTemp
            Case 0
                RadPlanetImHausExakt.IsChecked = True
            Case 1
                RadPlanetImHausOrbis.IsChecked = True
            Case 2
                RadPlanetImHausGrad.IsChecked = True
            Case Else
                RadPlanetImHausTeil.IsChecked = True
        End Select
        'Combobox einlesen!
        ComboGradHouseTeil.Items.Clear()
        ' Five share entries, indices 0 to 4, taken from ArrPIHTeil; the stored index is applied
        ' after the refill.
        For k As Integer = 0 To 4
            ComboGradHouseTeil.Items.Add(mTexts.STxt(mTexts.eTxt.ArrPIHTeil, k))
        Next
        ComboGradHouseTeil.SelectedIndex = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDPlanetImHausTeil, 0)
    End Sub
#End Region
#Region "Variant Tropisch/ Siderisch"
    ''' <summary>
    ''' Keeps the ayanamsa controls' visibility and _zodiac in step with the radio.
    ''' </summary>
    Private Sub radZodiacTropical() Handles RadZodiacTropic.Click
        updateZodiac()
    End Sub
    ''' <summary>
    ''' Without the license the radio returns to tropical before the message, so updateZodiac then
    ''' hides the combo and keeps _zodiac Tropical.
    ''' </summary>
    Private Sub radZodiacSideral() Handles RadZodiacSiderical.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.ZodiacTypes) Then
            RadZodiacTropic.IsChecked = True
            Dim _Funk As New DiaLiteMsg(False)
            _Funk.ShowDialog()
        End If
        updateZodiac()
    End Sub
    ''' <summary>
    ''' The selected item's Tag is the zodiac value.
    ''' </summary>
    Private Sub comboZodiacChange() Handles ComboSidericAyanamsa.SelectionChanged
        _zodiac = ComboSidericAyanamsa.SelectedItem.tag
    End Sub
    ''' <summary>
    ''' Tropical hides the ayanamsa combo and its label and sets _zodiac to Tropical; sidereal shows
    ''' them and takes _zodiac from the selected item's Tag.
    ''' </summary>
    Private Sub updateZodiac()
        If RadZodiacTropic.IsChecked Then
            ComboSidericAyanamsa.Visibility = Visibility.Hidden
            labAyanamsha.Visibility = Visibility.Hidden
            _zodiac = mTierkreis.eZodiac.Tropical
        Else
            ComboSidericAyanamsa.Visibility = Visibility.Visible
            labAyanamsha.Visibility = Visibility.Visible
            If ComboSidericAyanamsa.SelectedItem.tag = 0 Then ComboSidericAyanamsa.SelectedItem = 1
            _zodiac = ComboSidericAyanamsa.SelectedItem.tag
        End If
    End Sub
#End Region
#Region "Housevariants"
    ''' <summary>
    ''' The house variant tab is shown only for Progression. There a stored 0 selects variant 1, any
    ''' other value variant 2.
    ''' </summary>
    Private Sub updateHousevariant(pHoroskopart As clHoroskop.eHoroskopType)
        If pHoroskopart = clHoroskop.eHoroskopType.Progression Then
            TabItemHousevariant.IsEnabled = True
            TabItemHousevariant.Visibility = Visibility.Visible
            If mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDProgressionHouseVariant, 0) = 0 Then
                RadHousevariant1.IsChecked = True
            Else
                RadHousevariant2.IsChecked = True
            End If
        Else
            ' Selection moves to the Lilith tab before hiding, so the hidden tab's content is not
            ' left showing.
            If TabItemHousevariant.IsSelected Then
                TabItemLilith.IsSelected = True
            End If
            TabItemHousevariant.IsEnabled = False
            TabItemHousevariant.Visibility = Visibility.Hidden
        End If
    End Sub
#End Region
#Region "sonstiges"
    ''' <summary>
    ''' F1 opens this dialog's help topic.
    ''' </summary>
    Private Sub Me_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.F1 Then
            mHelpProvider.HelpCall("20100")
            Exit Sub
        End If
    End Sub
    Private Sub InpGradHouseend_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles InpGradHouseend.LostFocus
        ' Rewrites the field as a whole number, for example "07" becomes "7" and "5.4" becomes
        ' "5". Text that is no number becomes "0".
        Dim _grad As Double
        If Not Double.TryParse(InpGradHouseend.Text, _grad) Then _grad = 0
        ' CInt rounds to the nearest whole number and sends halves to the even one: "5.6" becomes
        ' "6", "2.5" becomes "2".
        InpGradHouseend.Text = CInt(_grad).ToString()
    End Sub
#End Region
End Class
