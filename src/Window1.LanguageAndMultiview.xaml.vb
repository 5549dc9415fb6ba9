' Switches the window's user-interface language and manages the chart views inside MiddleGrid. A
' language change first sets the new language in mTexts. It then re-reads the window's captions
' and tooltips and asks each child panel that currently exists to refresh its own texts. The other
' handlers toggle the extended aspect panel, switch between one, three and four chart views, load
' a chart from a drag-and-drop of a numeric ID, and clear or swap the charts held in the multiview
' slots. They share myHoroskop, _MainTKGrafik, _AspekteExt, _Multiview and the _TKGrafik slot
' array, whose indexes 1 to maxTKGrafik are the ones used here.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data


Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Annotations
Imports System.Windows.Threading
Imports System.Windows.Controls

Partial Public Class Window1
    Inherits System.Windows.Window


#Region "menu multiview"
    ''' <summary>
    ''' Each caption is read from mTexts when it is assigned, so this must run again after
    ''' mTexts.setLanguage. A control not listed here keeps whatever text it already had, so a new
    ''' menu item or label needs its own line added.
    ''' </summary>
    Private Sub InitLanguage()
        Title = mTexts.Txt(eTxt.Head_Info)

        MenDatei.Header = mTexts.Txt(eTxt.MenDateiHeader)

        MenDateiExportImport.Header = mTexts.Txt(eTxt.MenDateiExportImportHeader)
        MenDateiUpdateHoroskopDB.Header = mTexts.Txt(eTxt.MenDateiUpdateHoroskopDBHeader)
        MenDateiDBBackup.Header = mTexts.Txt(eTxt.MenDateiDBBackupHeader)
        MenDateiDBReset.Header = mTexts.Txt(eTxt.MenDateiDBResetHeader)
        MenDateiSync.Header = mTexts.Txt(eTxt.MenDateiSyncHeader)

        MenAnsicht.Header = mTexts.Txt(eTxt.MenAnsichtHeader)
        MenAnsichtFullscreen.Header = mTexts.Txt(eTxt.MenAnsichtFullscreenHeader)
        MenAnsichtErweiterteSuche.Header = mTexts.Txt(eTxt.MenAnsichtErweiterteSucheHeader)
        MenAnsichtErweitertesAspektarium.Header = mTexts.Txt(eTxt.MenAspektariumExtended)
        ' The three multiview menu entries reuse the same text keys as the comMultiview button
        ' tooltips further down. Editing those texts changes the menu and the toolbar together.
        MenAnsichtMultiview.Header = mTexts.Txt(eTxt.MenMehrfachanzeige)
        MenAnsichtMultiview1.Header = mTexts.Txt(eTxt.TooltipView1)
        MenAnsichtMultiview3.Header = mTexts.Txt(eTxt.TooltipView3)
        MenAnsichtMultiview4.Header = mTexts.Txt(eTxt.TooltipView4)

        MenHoroskope.Header = mTexts.Txt(eTxt.MenHoroskopeHeader)
        MenHoroskopeNeuesRadix.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesRadixHeader)
        MenHoroskopeNeuesSolar.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesSolarHeader)
        MenHoroskopeNeuesLunar.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesLunarHeader)
        MenHoroskopeNeuesTransite.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesTransiteHeader)
        MenHoroskopeNeuesProgression.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesProgressionHeader)
        MenHoroskopeNeuesDirektion.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesDirektionHeader)
        MenHoroskopeNeuesSynastrie.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesSynastrieHeader)
        MenHoroskopeNeuesCombin.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesCombinHeader)
        MenHoroskopeNeuesKomposit.Header = mTexts.Txt(eTxt.MenHoroskopeNeuesKompositHeader)
        MenHoroskopeZeitraum.Header = mTexts.Txt(eTxt.MenHoroskopeZeitraumHeader)
        MenHoroskopeZeitraumTransit.Header = mTexts.Txt(eTxt.MenHoroskopeZeitraumTransitHeader)
        MenHoroskopeZeitraumProgression.Header = mTexts.Txt(eTxt.MenHoroskopeZeitraumProgressionHeader)
        MenHoroskopeZeitraumDirektion.Header = mTexts.Txt(eTxt.MenHoroskopeZeitraumDirektionHeader)
        MenHoroskopNeueRelokation.Header = mTexts.Txt(eTxt.MenHoroskopNeueRelokationHeader)
        MenHoroskopPlanetenuhr.Header = mTexts.Txt(eTxt.MenHoroskopPlanetenuhrHeader)
        MenHoroskopPlanetenuhrZeitraum.Header = mTexts.Txt(eTxt.MenHoroskopPlanetenuhrZeitraumHeader)
        MenHoroskopHarmonic.Header = mTexts.Txt(eTxt.MenHoroskopHarmonic)

        MenSonderberechnungen.Header = mTexts.Txt(eTxt.MenSonderberechnungenHeader)
        MenSonderberechnungenHorizontsystem.Header = mTexts.Txt(eTxt.MenSonderberechnungenHorizontsystemHeader)
        MenSonderberechnungenGeo.Header = mTexts.Txt(eTxt.MenSonderberechnungenGeoHeader)
        MenSonderberechnungenMondkalender.Header = mTexts.Txt(eTxt.MenSonderberechnungenMondkalenderHeader)

        MenDrucken.Header = mTexts.Txt(eTxt.MenDruckenHeader)
        MenDruckenHauptgrafik.Header = mTexts.Txt(eTxt.MenDruckenHauptgrafikHeader)
        MenDruckenSeriendruck.Header = mTexts.Txt(eTxt.MenDruckenSeriendruckHeader)

        MenTexte.Header = mTexts.Txt(eTxt.MenTexteHeader)
        MenTexteScreen.Header = mTexts.Txt(eTxt.MenTexteScreenHeader)
        MenTextePrint.Header = mTexts.Txt(eTxt.MenTextePrintHeader)
        MenTextePrintJahresvorschau.Header = mTexts.Txt(eTxt.MenTextePrintJahresvorschauHeader)
        MenTexteSeriennummer.Header = mTexts.Txt(eTxt.MenTexteSeriennummerHeader)
        MenTexteEdit.Header = mTexts.Txt(eTxt.MenEditTexts)

        MenOrtedatenbank.Header = mTexts.Txt(eTxt.MenOrtedatenbankHeader)
        MenOrteVerwalten.Header = mTexts.Txt(eTxt.MenOrteVerwaltenHeader)

        MenEinstellungen.Header = mTexts.Txt(eTxt.MenEinstellungenHeader)
        MenEinstellungenHoroskopMappen.Header = mTexts.Txt(eTxt.MenEinstellungenHoroskopMappenHeader)
        MenEinstellungenStichworte.Header = mTexts.Txt(eTxt.MenEinstellungenStichworteHeader)
        MenEinstellungenPlanetenAspekte.Header = mTexts.Txt(eTxt.MenEinstellungenPlanetenAspekteHeader)
        MenEinstellungenElementverteilung.Header = mTexts.Txt(eTxt.MenEinstellungenElementverteilungHeader)
        MenEinstellungenGrafikLayout.Header = mTexts.Txt(eTxt.MenEinstellungenGrafikLayoutHeader)
        MenEinstellungenAllgemeine.Header = mTexts.Txt(eTxt.MenEinstellungenAllgemeineHeader)
        MenEinstellungenSprache.Header = mTexts.Txt(eTxt.MenLanguage)

        ' MenHilfe and MenHelp both take the MenHelpHeader text, so the two menu headers always
        ' show the same caption.
        MenHilfe.Header = mTexts.Txt(eTxt.MenHelpHeader)
        MenHelp.Header = mTexts.Txt(eTxt.MenHelpHeader)
        MenHelpInfo.Header = mTexts.Txt(eTxt.MenHelpInfoHeader)
        MenHelpReleaseInfo.Header = mTexts.Txt(eTxt.MenHelpReleaseInfoHeader)
        MenHelpCheckUpdate.Header = mTexts.Txt(eTxt.MenHelpCheckUpdateHeader)

        TBPeriodGraphic.ToolTip = mTexts.Txt(eTxt.BPeriodGraphic_Tooltip)
        TBPeriodTransite.Content = mTexts.Txt(eTxt.TBPeriodTransiteCont)
        TBPeriodProgression.Content = mTexts.Txt(eTxt.TBPeriodProgressionCont)
        TBPeriodDirektion.Content = mTexts.Txt(eTxt.TBPeriodDirektionCont)
        TBDatainput.ToolTip = mTexts.Txt(eTxt.TBDatainput_Tooltip)
        TBDataModify.ToolTip = mTexts.Txt(eTxt.TBDataModify_Tooltip)
        TBPrint.ToolTip = mTexts.Txt(eTxt.TBPrint_Tooltip)

        TBSubHoroskop.ToolTip = mTexts.Txt(eTxt.TBSubHoroskop_Tooltip)
        TBSolar.Content = mTexts.Txt(eTxt.TBSolarCont)
        TBLunar.Content = mTexts.Txt(eTxt.TBLunarCont)
        TBTransit.Content = mTexts.Txt(eTxt.TBTransitCont)
        TBProgression.Content = mTexts.Txt(eTxt.TBProgressionCont)
        TBDirektion.Content = mTexts.Txt(eTxt.TBDirektionCont)
        TBRelokation.Content = mTexts.Txt(eTxt.TBRelokationCont)
        TBHarmonic.Content = mTexts.Txt(eTxt.TBHarmonicCont)
        TBPartner.ToolTip = mTexts.Txt(eTxt.TBPartner_Tooltip)
        TBSynastrie.Content = mTexts.Txt(eTxt.TBSynastrieCont)
        TBKomposit.Content = mTexts.Txt(eTxt.TBKompositCont)
        TBCombin.Content = mTexts.Txt(eTxt.TBCombinCont)

        TBHorizont.ToolTip = mTexts.Txt(eTxt.TBHorizont_Tooltip)
        TBGeo.ToolTip = mTexts.Txt(eTxt.TBGeo_Tooltip)
        TBMondkalender.ToolTip = mTexts.Txt(eTxt.TBMondkalender_Tooltip)
        TBAstroclock.ToolTip = mTexts.Txt(eTxt.TBAstroclock_Tooltip)
        TBTexte.ToolTip = mTexts.Txt(eTxt.TBTexte_Tooltip)
        TBConfPlaneten.ToolTip = mTexts.Txt(eTxt.TBConfPlaneten_Tooltip)
        TBConfigGrafik.ToolTip = mTexts.Txt(eTxt.TBConfigGrafik_Tooltip)
        TBConfigSettings.ToolTip = mTexts.Txt(eTxt.TBConfigSettings_Tooltip)
        TBOrteDB.ToolTip = mTexts.Txt(eTxt.TBOrteDB_Tooltip)
        TBMappe.ToolTip = mTexts.Txt(eTxt.TBMappe_Tooltip)
        TBFullscreen.ToolTip = mTexts.Txt(eTxt.Fullscreen)

        comMultiview1.ToolTip = mTexts.Txt(eTxt.TooltipView1)
        comMultiview3.ToolTip = mTexts.Txt(eTxt.TooltipView3)
        comMultiview4.ToolTip = mTexts.Txt(eTxt.TooltipView4)

        TBAspektExt.ToolTip = mTexts.Txt(eTxt.DiaErweitertesAspektarium_ToolTip)
        ChkAspAspekte.Content = mTexts.Txt(eTxt.DiaAspekte)
        ChkAspMirrorpoints.Content = mTexts.Txt(eTxt.DiaSpiegelpunkte)
        ChkAspMirrorpoints.ToolTip = mTexts.Txt(eTxt.DiaChkMirrorpoints_ToolTip)

        TBToolsIntern.Content = mTexts.Txt(eTxt.TBToolsInternCont)
        TBSymbol.Content = mTexts.Txt(eTxt.TBSymbolCont)
        TBDesigner.Content = mTexts.Txt(eTxt.TBDesignerCont)
        TBGMap.Content = mTexts.Txt(eTxt.TBGMapCont)
        TBTextetool.Content = mTexts.Txt(eTxt.TBTextetoolCont)
        TBDBtool.Content = mTexts.Txt(eTxt.TBDBtoolCont)

        TabCtrlRightAspektarium.ToolTip = mTexts.Txt(eTxt.TabCtrlRightAspektarium_Tooltip)
        TabCtrlRightDaten.ToolTip = mTexts.Txt(eTxt.TabCtrlRightDaten_Tooltip)
        TabCtrlRightElemente.ToolTip = mTexts.Txt(eTxt.TabCtrlRightElemente_Tooltip)
        CheckBoxElShowHaus.Content = mTexts.Txt(eTxt.CheckBoxElShowHaus_Content)
        LabelElTitel1.ToolTip = mTexts.Txt(eTxt.LabelElTitel1_Tooltip)
        LabelElTitel1.Content = mTexts.Txt(eTxt.LabelElTitel1_Content)
        LabelElTitel2.ToolTip = mTexts.Txt(eTxt.LabelElTitel2_Tooltip)
        LabelElTitel2.Content = mTexts.Txt(eTxt.LabelElTitel2_Content)
        LabelElTitel3.ToolTip = mTexts.Txt(eTxt.LabelElTitel3_Tooltip)
        LabelElTitel3.Content = mTexts.Txt(eTxt.LabelElTitel3_Content)
        LabelElFeuer.Content = mTexts.Txt(eTxt.LabelElFeuer_Content)
        LabelElErde.Content = mTexts.Txt(eTxt.LabelElErde_Content)
        LabelElLuft.Content = mTexts.Txt(eTxt.LabelElLuft_Content)
        LabelElWasser.Content = mTexts.Txt(eTxt.LabelElWasser_Content)
        LabelElKardinal.Content = mTexts.Txt(eTxt.LabelElKardinal_Content)
        LabelElFix.Content = mTexts.Txt(eTxt.LabelElFix_Content)
        LabelElVeraenderlich.Content = mTexts.Txt(eTxt.LabelElVeraenderlich_Content)
        LabelElYang.Content = mTexts.Txt(eTxt.LabelElYang_Content)
        LabelElYin.Content = mTexts.Txt(eTxt.LabelElYin_Content)
        LabelElQ1.Content = mTexts.Txt(eTxt.LabelElQ1_Content)
        LabelElQ2.Content = mTexts.Txt(eTxt.LabelElQ2_Content)
        LabelElQ3.Content = mTexts.Txt(eTxt.LabelElQ3_Content)
        LabelElQ4.Content = mTexts.Txt(eTxt.LabelElQ4_Content)

        TabCtrlRightEngergieBez.ToolTip = mTexts.Txt(eTxt.TabCtrlRightEngergieBez_Tooltip)
        Label1.Content = mTexts.Txt(eTxt.Label1_Content)
        comPrintEnergiebeziehung.ToolTip = mTexts.Txt(eTxt.comPrintEnergiebeziehung_Tooltip)
        TabCtrlRightHalbsummen.ToolTip = mTexts.Txt(eTxt.TabCtrlRightHalbsummen_Tooltip)
        labOrbis.Content = mTexts.Txt(eTxt.labOrbis_Content)
        LabelOrbis0.Content = mTexts.Txt(eTxt.LabelOrbis0_Content)
        LabelOrbis200.Content = mTexts.Txt(eTxt.LabelOrbis200_Content)
        CheckBoxHSAlleAsp.Content = mTexts.Txt(eTxt.CheckBoxHSAlleAsp_Content)
        comPrintHalbsummen.ToolTip = mTexts.Txt(eTxt.comPrintHalbsummen_Tooltip)
        TabCtrlRight7Rhythm.ToolTip = mTexts.Txt(eTxt.TabCtrlRight7Rhythm_Tooltip)
        comPrint7er.ToolTip = mTexts.Txt(eTxt.comPrint7er_Tooltip)

        StatusBarTitle.Content = mTexts.Txt(eTxt.StatusBarTitle_Content)
        StatusBarItemGeburtstageTitel.ToolTip = mTexts.Txt(eTxt.StatusBarItemGeburtstageTitel_Tooltip)
        StatusBarItemGeburtstageTitel.Content = mTexts.Txt(eTxt.StatusBarItemGeburtstageTitel_Content)

    End Sub

    ''' <summary>
    ''' The two language menu items differ only in the code they pass, "DE" or "EN". The accepted
    ''' codes are whatever mTexts.setLanguage handles.
    ''' </summary>
    Private Sub MenEinstellungenSpracheDeutsch_Click(sender As Object, e As RoutedEventArgs) Handles MenEinstellungenSpracheDeutsch.Click
        languageChange("DE")
    End Sub

    Private Sub MenEinstellungenSpracheEnglish_Click(sender As Object, e As RoutedEventArgs) Handles MenEinstellungenSpracheEnglish.Click
        languageChange("EN")
    End Sub

    ''' <summary>
    ''' The language is set in mTexts before any InitLanguage call, because every refresh reads from
    ''' mTexts. Child panels are created and discarded while the program runs (AspekteExtCloseEvent
    ''' sets _AspekteExt to Nothing, for example), so each one is checked for Nothing and only live
    ''' panels are refreshed.
    ''' </summary>
    Private Sub languageChange(pLangCode As String)
        mTexts.setLanguage(pLangCode)
        InitLanguage()
        If _LeftDBpanel IsNot Nothing Then _LeftDBpanel.InitLanguage()
        If _MainTKGrafik IsNot Nothing Then _MainTKGrafik.InitLanguage()
        If _MainToolbox IsNot Nothing Then _MainToolbox.InitLanguage()
        If _mainTimePeriode IsNot Nothing Then _mainTimePeriode.InitLanguage()
        If _UCGrafik IsNot Nothing Then _UCGrafik.InitLanguage()
        If _GeoGrafik IsNot Nothing Then _GeoGrafik.InitLanguage()
        If _7Rhythm IsNot Nothing Then _7Rhythm.InitLanguage()
        If _Mappe IsNot Nothing Then _Mappe.InitLanguage()
        If _PartnerHoroskopEingabe IsNot Nothing Then _PartnerHoroskopEingabe.InitLanguage()
        If _PartnerAssistent IsNot Nothing Then _PartnerAssistent.InitLanguage()
        If _MainTexte IsNot Nothing Then _MainTexte.InitLanguage()
        If _AspekteExt IsNot Nothing Then _AspekteExt.InitLanguage()
        If _SeriendruckEingabe IsNot Nothing Then _SeriendruckEingabe.InitLanguage()
        If _AspekteExt IsNot Nothing Then _AspekteExt.InitLanguage()
    End Sub

    ''' <summary>
    ''' This is a licence gate. Without the TextEdit feature, the DiaLiteMsg dialog is shown modally
    ''' and the editor never opens. ShowDialog blocks until the editor closes, so the text-set combo
    ''' is refilled only afterwards and picks up any sets changed in the editor.
    ''' </summary>
    Private Sub MenTexteEdit_Click(sender As Object, e As RoutedEventArgs) Handles MenTexteEdit.Click
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.TextEdit) Then
            Dim _diaLiteMsg As New DiaLiteMsg(False)
            _diaLiteMsg.ShowDialog()
            Exit Sub
        End If
        Dim _MainDBTextEdit As New diaTexteEdit
        _MainDBTextEdit.ShowDialog()
        mDBTexte.fillTextSetCombo(MenTexteSetCombo, False)
    End Sub

    ''' <summary>
    ''' The handler can fire with no selected item, for example while the combo is being refilled
    ''' after editing, so that case returns early. sender is a late-bound Object. The selected
    ''' item's Tag is converted with CInt and passed to setActiveTextSet as the set number.
    ''' </summary>
    Private Sub MenTexteSetCombo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles MenTexteSetCombo.SelectionChanged
        If sender.SelectedItem Is Nothing Then Exit Sub
        mDBTexte.setActiveTextSet(CInt(sender.SelectedItem.tag))
        TexteCloseEvent()
    End Sub

    ''' <summary>
    ''' The toolbar button acts as a toggle: an existing panel is closed, otherwise a new one is
    ''' shown. The menu entry below routes through here as well, so both stay in step.
    ''' </summary>
    Private Sub TBAspektExt_Click(sender As Object, e As RoutedEventArgs) Handles TBAspektExt.Click
        If _AspekteExt IsNot Nothing Then
            AspekteExtCloseEvent()
        Else
            AspekteExtShow()
        End If
    End Sub

    Private Sub AspekteExtShow()
        ' The panel is built from the current chart. Without a loaded chart or a main chart
        ' graphic it returns silently and shows nothing.
        If myHoroskop Is Nothing Or _MainTKGrafik Is Nothing Then Exit Sub

        ' Any earlier instance is taken out of MiddleGrid before a new one is created, so two
        ' aspect panels are never stacked in the grid.
        If _AspekteExt IsNot Nothing Then MiddleGrid.Children.Remove(_AspekteExt)

        ' The panel's size comes from MiddleGrid's current ActualWidth and ActualHeight, less 20
        ' and 10. For a 1000 by 700 grid that gives 980 by 690. The 8-point left and right margins
        ' set below take up 16 of the 20 subtracted.
        _AspekteExt = New UCAspekteExt(myHoroskop, CSng(MiddleGrid.ActualWidth - 20), CSng(MiddleGrid.ActualHeight - 10))
        ' The panel's own Close event leads to the same cleanup as the toolbar toggle, so
        ' _AspekteExt is reset however the panel is closed.
        AddHandler _AspekteExt.Close, AddressOf AspekteExtCloseEvent
        _AspekteExt.Margin = New Thickness(8, 0, 8, 1)
        _AspekteExt.VerticalAlignment = System.Windows.VerticalAlignment.Top
        MiddleGrid.Children.Add(_AspekteExt)
    End Sub

    ''' <summary>
    ''' Calling this again after the panel is gone does nothing. A failure in Remove is only logged,
    ''' and the field is reset to Nothing in both outcomes, so the next toggle always builds a fresh
    ''' panel.
    ''' </summary>
    Private Sub AspekteExtCloseEvent()
        If _AspekteExt Is Nothing Then Exit Sub

        Try
            MiddleGrid.Children.Remove(_AspekteExt)
        Catch ex As Exception
            mDebug.Logfile("Window1\AspekteExtCloseEvent", "Close Exception: " & ex.Message, 1)
        End Try
        _AspekteExt = Nothing
    End Sub

    ''' <summary>
    ''' The handler passes the toolbar button as sender and Nothing for the event arguments.
    ''' TBAspektExt_Click reads neither, so this is equivalent to clicking the button.
    ''' </summary>
    Private Sub MenAnsichtErweitertesAspektarium_Click(sender As Object, e As RoutedEventArgs) Handles MenAnsichtErweitertesAspektarium.Click
        TBAspektExt_Click(TBAspektExt, Nothing)
    End Sub
#End Region

#Region "menu multiview"

    ''' <summary>
    ''' Only the view count changes here before the redraw. Slot controls already held in _TKGrafik
    ''' are left in place, unlike the switch to a single view.
    ''' </summary>
    Private Sub comMultiview3_Click(sender As Object, e As RoutedEventArgs) Handles comMultiview3.Click
        _Multiview = 3
        DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
    End Sub

    Private Sub comMultiview4_Click(sender As Object, e As RoutedEventArgs) Handles comMultiview4.Click
        _Multiview = 4
        DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)
    End Sub

    ''' <summary>
    ''' Going back to a single view removes every slot control from 1 to maxTKGrafik from MiddleGrid
    ''' and clears its array entry. A later switch to three or four views therefore starts with new,
    ''' empty slots.
    ''' </summary>
    Private Sub comMultiview1_Click(sender As Object, e As RoutedEventArgs) Handles comMultiview1.Click
        Dim i As Integer
        _Multiview = 1
        For i = 1 To maxTKGrafik
            If _TKGrafik(i) IsNot Nothing Then MiddleGrid.Children.Remove(_TKGrafik(i))
            _TKGrafik(i) = Nothing
        Next
        DrawMainGrafik(UCHoroskopGrafik.eHorMode.Full)

    End Sub

#End Region

#Region "drag/drop"

    Private Sub MainGrid_DragEnter(sender As Object, e As System.Windows.DragEventArgs) Handles MainGrid.DragEnter

    End Sub

    ''' <summary>
    ''' Only a Text payload is accepted, and it must parse as a whole Int32. For example, "42" loads
    ''' chart 42, while "42a" or an empty string shows a message and loads nothing. The parsed
    ''' number is passed on as the ID to EventLoadNewHoroskop.
    ''' </summary>
    Private Sub MainGrid_Drop(sender As Object, e As DragEventArgs) Handles MainGrid.Drop
        Dim sDropData As String
        Dim iDropData As Int32
        Dim data As DataObject = CType(e.Data, DataObject)

        If data.GetDataPresent(DataFormats.Text) Then
            sDropData = CStr(data.GetData(DataFormats.Text))
            Try
                iDropData = Int32.Parse(sDropData)
            Catch ex As Exception
                MessageBox.Show("MidGrid Drop - unknown data format, integer conversion")
                Exit Sub
            End Try
        Else
            MessageBox.Show("MidGrid Drop - unknown data format")
            Exit Sub
        End If
        EventLoadNewHoroskop(iDropData)
    End Sub

    ''' <summary>
    ''' The button Tag holds the slot index. Only indexes from 1 to maxTKGrafik are acted on; the
    ''' slot's control is emptied and keeps its place to take a dropped chart. Parse errors are
    ''' shown only in the development version and are otherwise silent.
    ''' </summary>
    Private Sub RemoveMultiviewGraphic(sender As Object, e As RoutedEventArgs)
        Dim i As Integer
        Try
            i = CInt(CType(sender, Button).Tag)
        Catch ex As Exception
            If mLicense.isDevelopmentVersion Then MessageBox.Show("Window1.RemoveMultiviewGraphic exception: " & ex.Message)
            Exit Sub
        End Try
        If i > 0 And i <= maxTKGrafik Then
            If _TKGrafik(i) IsNot Nothing Then
                ' Clearing _Horoskop after emptying the slot means ExchangeMultiviewGraphic later
                ' sees this slot as holding no chart and does nothing for it.
                _TKGrafik(i).TKGrafikEmpty()
                _TKGrafik(i)._Horoskop = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' This swaps the main chart with the chart in one multiview slot. The Canvas Tag holds the
    ''' slot index. For example, if the main view shows person 7 and slot 2 shows person 12, then
    ''' slot 2 loads 7 and the main view loads 12.
    ''' </summary>
    Private Sub ExchangeMultiviewGraphic(sender As Object)
        Dim i As Integer
        Dim id As Integer
        Try
            i = CInt(CType(sender, Canvas).Tag)
        Catch ex As Exception
            If mLicense.isDevelopmentVersion Then MessageBox.Show("Window1.RemoveMultiviewGraphic exception: " & ex.Message)
            Exit Sub
        End Try
        ' An empty slot, or a slot whose chart was cleared by RemoveMultiviewGraphic, leaves both
        ' views unchanged.
        If _TKGrafik(i) IsNot Nothing Then
            If _TKGrafik(i)._Horoskop IsNot Nothing Then
                ' The slot's person ID is saved before LoadNewHoroskop replaces the slot's chart
                ' with the main one. Reading it afterwards would return the main chart's own ID,
                ' and the swap would become a copy.
                id = _TKGrafik(i)._Horoskop.PersonID
                _TKGrafik(i).LoadNewHoroskop(myHoroskop.PersonID)
                EventLoadNewHoroskop(id)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The tab's focus state is copied into the seven-rhythm panel's isFocused flag when focus
    ''' arrives. This happens only while that panel exists.
    ''' </summary>
    Private Sub TabCtrlRight7Rhythm_GotFocus(sender As Object, e As RoutedEventArgs) Handles TabCtrlRight7Rhythm.GotFocus
        If _7Rhythm IsNot Nothing Then _7Rhythm.isFocused = True
    End Sub

    ''' <summary>
    ''' This clears the same flag when focus leaves. Together with the handler above, the flag
    ''' follows the tab's focus whenever the panel is live.
    ''' </summary>
    Private Sub TabCtrlRight7Rhythm_LostFocus(sender As Object, e As RoutedEventArgs) Handles TabCtrlRight7Rhythm.LostFocus
        If _7Rhythm IsNot Nothing Then _7Rhythm.isFocused = False
    End Sub


#End Region


End Class
