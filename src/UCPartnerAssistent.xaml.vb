' Builds a partner analysis from a Combin, Komposit or Synastrie horoskop. The constructor loads
' each reference person as a Radix, then creates, calculates and stores a temporary Synastrie,
' Combin and Komposit horoskop from them. The StackPanelSelection Loaded handler adds one mini
' graphic per base horoskop and creates graphics for the three derived ones, which
' ShowHidePartnerhoroskop shows according to the checkboxes. Graphic clicks, inner-chart changes
' and aspect-recurrence changes all end in ClickAufMinigrafik, which raises HoroskopClick. The
' Initialisiert flag blocks the checkbox and combobox handlers until the graphics exist, and
' CleanUp decides whether the temporary records are kept or deleted.
Imports System.Windows
Imports System.Windows.Controls
Public Class UCPartnerAssistent

    Public Event HoroskopClick(pPersonID As Integer)
    Private _hor As clHoroskop


    Private BasisHoroskopList As New ArrayList
    Private BasisGrafikListe As New ArrayList
    Private SynastrieHoroskop As clHoroskop
    Private SynastrieGrafik As UCHoroskopGrafik
    Private CombinHoroskop As clHoroskop
    Private CombinGrafik As UCHoroskopGrafik
    Private KompositHoroskop As clHoroskop
    Private KompositGrafik As UCHoroskopGrafik

    Private Initialisiert As Boolean

    Sub New(pHoroskop As clHoroskop)

        InitializeComponent()
        InitLanguage()

        _hor = pHoroskop

        ' The double negation is true exactly when the type is Combin, Komposit or Synastrie; for
        ' any other type the lists stay empty and the derived horoskops are never created.
        If Not (pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Combin And pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Komposit And pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Synastrie) Then

            'RefHoroskope aus dem Basishoroskop auslesen
            Dim lHor As clHoroskop
            ' Each reference is reloaded fresh from the database by PersonID; the combobox item's
            ' Tag keeps that PersonID for UpdateAspektwiederholung, in the same order as
            ' BasisHoroskopList.
            For i As Integer = 0 To pHoroskop.RefHoroskopList.Count - 1
                lHor = New clHoroskop(clHoroskop.eHoroskopType.Radix)
                lHor.LoadFromDB(pHoroskop.RefHoroskopList(i).RefHoroskop.PersonID, True)
                BasisHoroskopList.Add(lHor)

                Dim lCombBoxItem As New ComboBoxItem
                lCombBoxItem.Tag = lHor.PersonID
                lCombBoxItem.Content = (lHor.FirstName & " " & lHor.LastName).Trim
                ComboBoxWiederholung.Items.Add(lCombBoxItem)
            Next

            'Synastrie erstellen
            SynastrieHoroskop = New clHoroskop(clHoroskop.eHoroskopType.Synastrie)
            SynastrieHoroskop.FirstName = ""
            ' Indexes 0 and 1 are used directly, so at least two reference horoskops are required.
            ' The trailing "#" marks the name as temporary, e.g. "A & B#", and StoreHoroskope
            ' strips it when the record is kept.
            SynastrieHoroskop.LastName = BasisHoroskopList(0).LastName + " & " + BasisHoroskopList(1).LastName + "#"

            ' The first base horoskop gets True and the second False; RadioButtonInnenHor2_Click
            ' repeats or swaps this pairing, depending on which base horoskop is chosen as the
            ' inner chart.
            SynastrieHoroskop.AddSubHoroskop(BasisHoroskopList(0), True)
            SynastrieHoroskop.AddSubHoroskop(BasisHoroskopList(1), False)
            ' The stored record gives the Synastrie a PersonID, which ClickAufMinigrafik compares
            ' against and CleanUp later keeps or deletes.
            FinalizeAndStore(SynastrieHoroskop)

            'Combin erstellen
            CombinHoroskop = New clHoroskop(clHoroskop.eHoroskopType.Combin)
            CombinHoroskop.FirstName = ""
            CombinHoroskop.LastName = BasisHoroskopList(0).LastName + " Combin#"
            ' Combin and Komposit take every base horoskop, not just the first two, and use the
            ' house system of the opened horoskop; Komposit also copies its place and country.
            CombinHoroskop.HouseSystem = _hor.HouseSystem

            For i As Integer = 0 To BasisHoroskopList.Count - 1
                CombinHoroskop.AddSubHoroskop(BasisHoroskopList(i), False)
            Next
            FinalizeAndStore(CombinHoroskop)

            'Komposit erstellen
            KompositHoroskop = New clHoroskop(clHoroskop.eHoroskopType.Komposit)
            KompositHoroskop.FirstName = ""
            KompositHoroskop.LastName = BasisHoroskopList(0).LastName + " Komposit#"
            KompositHoroskop.HouseSystem = _hor.HouseSystem
            KompositHoroskop.OrtItem = _hor.OrtItem
            KompositHoroskop.LandItem = _hor.LandItem

            For i As Integer = 0 To BasisHoroskopList.Count - 1
                KompositHoroskop.AddSubHoroskop(BasisHoroskopList(i), False)
            Next
            FinalizeAndStore(KompositHoroskop)

            'Check Anzuzeigende Horoskope markieren
            If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Combin Then
                CheckBoxCombin.IsChecked = True
            ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Komposit Then
                CheckBoxKomposit.IsChecked = True
            ElseIf pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                CheckBoxSynastrie.IsChecked = True
            End If

            'Sort
            RadioButtonInnenHor1.Content = BasisHoroskopList(0).FirstName + " " + BasisHoroskopList(0).LastName
            RadioButtonInnenHor2.Content = BasisHoroskopList(1).FirstName + " " + BasisHoroskopList(1).LastName
            RadioButtonInnenHor1.IsChecked = True

            ' The inner-chart choice only reorders the Synastrie, so the group starts enabled only
            ' for a Synastrie; ClickAufMinigrafik toggles it afterwards.
            If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Synastrie Then
                GroupInnenhoroskop.IsEnabled = False
            End If

            ' These assignments raise SelectionChanged, but Initialisiert is still False here, so
            ' UpdateAspektwiederholung does nothing yet.
            ComboBoxWiederholungAspekte.SelectedIndex = 0
            ComboBoxWiederholung.SelectedIndex = 0

        End If

    End Sub
    ''' <summary>
    ''' Replaces a missing place, country or date with empty objects before Calculate, then stores
    ''' the result.
    ''' </summary>
    Private Sub FinalizeAndStore(ByRef pHor As clHoroskop)

        If pHor.OrtItem Is Nothing Then
            pHor.OrtItem = New mLocation.OrtItem
        End If
        If pHor.LandItem Is Nothing Then
            pHor.LandItem = New mCountry.LandItem
        End If
        If pHor.DateTime Is Nothing Then
            pHor.DateTime = New clDateTime
        End If
        pHor.Calculate(False)
        pHor.StoreToDB(True)

    End Sub

    ''' <summary>
    ''' Enables the inner-chart group only when the clicked ID is the Synastrie's PersonID, then
    ''' forwards the ID to the host.
    ''' </summary>
    Private Sub ClickAufMinigrafik(pHoroskopID As Integer)
        If pHoroskopID = SynastrieHoroskop.PersonID Then
            GroupInnenhoroskop.IsEnabled = True
        Else
            GroupInnenhoroskop.IsEnabled = False
        End If

        RaiseEvent HoroskopClick(pHoroskopID)
    End Sub

    Private Sub StackPanelSelection_Loaded(sender As Object, e As RoutedEventArgs) Handles StackPanelSelection.Loaded

        'Anzeige der Basishoroskope
        Dim x As Single = ScrollViewerSelection.ActualWidth
        Dim y As Single = x

        Dim lUCHoro As UCHoroskopGrafik
        For i As Integer = 0 To BasisHoroskopList.Count - 1
            lUCHoro = New UCHoroskopGrafik(BasisHoroskopList(i), UCHoroskopGrafik.eHorMode.Full, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Minigrafik, x, y, mGrafikConf.ColorMainBackground, False)

            lUCHoro.Margin = New Thickness(0, 0, 0, 0)
            lUCHoro.VerticalAlignment = System.Windows.VerticalAlignment.Top
            lUCHoro.HorizontalAlignment = Windows.HorizontalAlignment.Left
            ' Base graphics are always shown; the three derived graphics are added only through
            ' ShowHidePartnerhoroskop.
            BasisGrafikListe.Add(lUCHoro)
            StackPanelSelection.Children.Add(lUCHoro)

            AddHandler lUCHoro.ReloadHoroskop, AddressOf ClickAufMinigrafik

            ' Pending window messages are processed between graphics so the panel updates while
            ' the list is built.
            System.Windows.Forms.Application.DoEvents()
        Next

        'Anzeige der weiteren Partnerhoroskope
        SynastrieGrafik = New UCHoroskopGrafik(SynastrieHoroskop, UCHoroskopGrafik.eHorMode.Full, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Minigrafik, x, y, mGrafikConf.ColorMainBackground, False)
        CombinGrafik = New UCHoroskopGrafik(CombinHoroskop, UCHoroskopGrafik.eHorMode.Full, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Minigrafik, x, y, mGrafikConf.ColorMainBackground, False)
        KompositGrafik = New UCHoroskopGrafik(KompositHoroskop, UCHoroskopGrafik.eHorMode.Full, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Minigrafik, x, y, mGrafikConf.ColorMainBackground, False)

        AddHandler SynastrieGrafik.ReloadHoroskop, AddressOf ClickAufMinigrafik
        AddHandler CombinGrafik.ReloadHoroskop, AddressOf ClickAufMinigrafik
        AddHandler KompositGrafik.ReloadHoroskop, AddressOf ClickAufMinigrafik

        ' The flag is set only after all three derived graphics exist, because
        ' ShowHidePartnerhoroskop and the combobox handlers reference them.
        Initialisiert = True
        ShowHidePartnerhoroskop()

    End Sub
    Public Sub SetSize(pWidth As Single, pHeight As Single)

        Me.Width = pWidth
        Me.Height = pHeight

    End Sub

    Private Sub CheckBoxCombin_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxCombin.Click
        If Initialisiert Then ShowHidePartnerhoroskop()
    End Sub
    Private Sub CheckBoxKomposit_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxKomposit.Click
        If Initialisiert Then ShowHidePartnerhoroskop()
    End Sub
    Private Sub CheckBoxSynastrie_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxSynastrie.Click
        If Initialisiert Then ShowHidePartnerhoroskop()
    End Sub
    ''' <summary>
    ''' All three are removed first and the checked ones re-added, so derived graphics never appear
    ''' twice and always follow the base graphics in Synastrie, Combin, Komposit order.
    ''' </summary>
    Private Sub ShowHidePartnerhoroskop()

        StackPanelSelection.Children.Remove(SynastrieGrafik)
        StackPanelSelection.Children.Remove(CombinGrafik)
        StackPanelSelection.Children.Remove(KompositGrafik)

        If CheckBoxSynastrie.IsChecked Then
            StackPanelSelection.Children.Add(SynastrieGrafik)
            System.Windows.Forms.Application.DoEvents()
        End If
        If CheckBoxCombin.IsChecked Then
            StackPanelSelection.Children.Add(CombinGrafik)
            System.Windows.Forms.Application.DoEvents()
        End If
        If CheckBoxKomposit.IsChecked Then
            StackPanelSelection.Children.Add(KompositGrafik)
        End If

    End Sub

    ''' <summary>
    ''' Returns False only on Cancel, which keeps the host dialog open. Yes keeps each checked
    ''' derived horoskop as a permanent record, while No deletes all three temporary records.
    ''' </summary>
    Public Function CleanUp() As Boolean

        'Markierte Horoskope speichern
        Dim lResult As MessageBoxResult
        lResult = MessageBox.Show(mTexts.Txt(mTexts.eTxt.PartnerAssStoreQuestion), mTexts.Txt(mTexts.eTxt.PartnerAssClose), MessageBoxButton.YesNoCancel)

        Me.Cursor = System.Windows.Input.Cursors.Wait
        System.Windows.Forms.Application.DoEvents()

        If lResult = MessageBoxResult.Yes Then
            'Markierte Horoskope speichern

            If CheckBoxCombin.IsChecked And _hor.HoroskopType <> clHoroskop.eHoroskopType.Combin Then
                StoreHoroskope(CombinHoroskop)
            Else
                mDBServiceHoroskop.DeleteAllPersonID(CombinHoroskop.PersonID, False)
            End If

            If CheckBoxKomposit.IsChecked And _hor.HoroskopType <> clHoroskop.eHoroskopType.Komposit Then
                StoreHoroskope(KompositHoroskop)
            Else
                mDBServiceHoroskop.DeleteAllPersonID(KompositHoroskop.PersonID, False)
            End If

            If CheckBoxSynastrie.IsChecked And _hor.HoroskopType <> clHoroskop.eHoroskopType.Synastrie Then
                StoreHoroskope(SynastrieHoroskop)
            Else
                mDBServiceHoroskop.DeleteAllPersonID(SynastrieHoroskop.PersonID, False)
            End If

        ElseIf lResult = MessageBoxResult.No Then
            mDBServiceHoroskop.DeleteAllPersonID(SynastrieHoroskop.PersonID, False)
            mDBServiceHoroskop.DeleteAllPersonID(CombinHoroskop.PersonID, False)
            mDBServiceHoroskop.DeleteAllPersonID(KompositHoroskop.PersonID, False)
        Else
            Me.Cursor = System.Windows.Input.Cursors.Arrow
            Return False
        End If

        Me.Cursor = System.Windows.Input.Cursors.Arrow
        Return True

    End Function

    ''' <summary>
    ''' Both radio buttons share one handler, which reads RadioButtonInnenHor1's state to decide the
    ''' ordering.
    ''' </summary>
    Private Sub RadioButtonInnenHor1_Click(sender As Object, e As RoutedEventArgs) Handles RadioButtonInnenHor1.Click
        RadioButtonInnenHor2_Click(sender, e)
    End Sub

    Private Sub RadioButtonInnenHor2_Click(sender As Object, e As RoutedEventArgs) Handles RadioButtonInnenHor2.Click

        'Im Synastriehoroskop die Anordnung anpassen
        If RadioButtonInnenHor1.IsChecked Then
            ' Hor1 checked gives the constructor's pairing, with base horoskop 0 marked True;
            ' otherwise base horoskop 1 gets True and 0 gets False.
            SynastrieHoroskop.AddSubHoroskop(BasisHoroskopList(0), True)
            SynastrieHoroskop.AddSubHoroskop(BasisHoroskopList(1), False)
        Else
            SynastrieHoroskop.AddSubHoroskop(BasisHoroskopList(1), True)
            SynastrieHoroskop.AddSubHoroskop(BasisHoroskopList(0), False)
        End If

        ' The Synastrie is recalculated and stored under its existing record, and a new graphic
        ' replaces the old one.
        SynastrieHoroskop.Calculate(False)
        SynastrieHoroskop.StoreToDB(True)

        'Grafik neu aufbauen
        Dim x As Single = ScrollViewerSelection.ActualWidth
        Dim y As Single = x

        StackPanelSelection.Children.Remove(SynastrieGrafik)
        SynastrieGrafik = New UCHoroskopGrafik(SynastrieHoroskop, UCHoroskopGrafik.eHorMode.Full, mGrafikConf.eDevices.Screen, mGrafikConf.ePresentations.Minigrafik, x, y, mGrafikConf.ColorMainBackground, False)

        AddHandler SynastrieGrafik.ReloadHoroskop, AddressOf ClickAufMinigrafik
        ' The rebuilt graphic is placed back in the fixed order, and only while the Synastrie
        ' checkbox is checked.
        ShowHidePartnerhoroskop()

        ' Keeps the inner-chart group enabled and makes the host show the changed Synastrie.
        ClickAufMinigrafik(SynastrieHoroskop.PersonID)

    End Sub

    Private Sub ComboBoxWiederholung_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBoxWiederholung.SelectionChanged
        Me.UpdateAspektwiederholung()
    End Sub
    Private Sub ComboBoxWiederholungAspekte_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboBoxWiederholungAspekte.SelectionChanged
        Me.UpdateAspektwiederholung()
    End Sub
    ''' <summary>
    ''' Index 0 maps to disabled, 1 to Alle, 2 to Hauptaspekte and 3 to Exakt, matching the item
    ''' order added in InitLanguage; any other index leaves the shared mAspekte setting unchanged.
    ''' </summary>
    Private Sub UpdateAspektwiederholung()
        If Initialisiert Then

            If Me.ComboBoxWiederholungAspekte.SelectedIndex = 0 Then
                mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.disabled
            ElseIf Me.ComboBoxWiederholungAspekte.SelectedIndex = 1 Then
                mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.Alle
            ElseIf Me.ComboBoxWiederholungAspekte.SelectedIndex = 2 Then
                mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.Hauptaspekte
            ElseIf Me.ComboBoxWiederholungAspekte.SelectedIndex = 3 Then
                mAspekte.AspektWiederholungRefhoroskop = mAspekte.eAspektWiederholung.Exakt
            End If

            ' The selected item's Tag is the PersonID of a base horoskop, set in the constructor.
            _hor.SetReferenzHoroskopForAspektwiederholung(Me.ComboBoxWiederholung.SelectedItem.tag)

            ' Raises a click for the opened horoskop, whose ID differs from the temporary
            ' Synastrie's, so the inner-chart group is disabled.
            ClickAufMinigrafik(_hor.PersonID)
        End If

    End Sub

    ''' <summary>
    ''' Makes a temporary derived horoskop permanent. For example, "A Combin#" is stored as "A
    ''' Combin" with PersonID reset to 0, and only then are the records under the remembered
    ''' temporary ID deleted.
    ''' </summary>
    Private Sub StoreHoroskope(pHoroskop As clHoroskop)

        'Horoskop aktualisieren
        Dim lID As Integer = pHoroskop.PersonID
        pHoroskop.PersonID = 0
        pHoroskop.LastName = pHoroskop.LastName.Replace("#", "")

        pHoroskop.StoreToDB(True)
        mDBServiceHoroskop.DeleteAllPersonID(lID, False)

    End Sub

    Friend Sub InitLanguage()
        Me.LabHoroskopType.Content = mTexts.Txt(mTexts.eTxt.PartnerAssistent)

        Me.CheckBoxSynastrie.Content = mTexts.Txt(mTexts.eTxt.DiaSynastrie)
        Me.CheckBoxCombin.Content = mTexts.Txt(mTexts.eTxt.DiaCombinShort)
        Me.CheckBoxKomposit.Content = mTexts.Txt(mTexts.eTxt.DiaKomposit)

        Me.labHoroscopes.Content = mTexts.Txt(mTexts.eTxt.DiaHoroscopes)
        Me.GroupInnenhoroskop.Header = mTexts.Txt(mTexts.eTxt.DiaInnerChart)
        Me.GroupWiederholung.Header = mTexts.Txt(mTexts.eTxt.DiaAspectRecurrence)

        ' The order of these four items defines the index mapping in UpdateAspektwiederholung.
        Me.ComboBoxWiederholungAspekte.Items.Clear()
        Me.ComboBoxWiederholungAspekte.Items.Add(mTexts.Txt(mTexts.eTxt.DiaSwitchedOff))
        Me.ComboBoxWiederholungAspekte.Items.Add(mTexts.Txt(mTexts.eTxt.AspAny))
        Me.ComboBoxWiederholungAspekte.Items.Add(mTexts.Txt(mTexts.eTxt.AspMainaspects))
        Me.ComboBoxWiederholungAspekte.Items.Add(mTexts.Txt(mTexts.eTxt.AspSame))
    End Sub


End Class
