' Builds pieces of a printed horoscope text page and handles the print dialog's settings controls.
' GetAspektText looks up aspect texts in the text database through a chain of fallbacks and fills
' their [TITEL] placeholder. Other helpers fill name placeholders and turn font placeholders into
' FontSize attributes in FlowDocument markup. The drawing routines add positioned children to
' _PageHoroskop, using the shared vertical cursor _ActY. Settings events write controls to the
' parameter store and set _Changes, then call SettingsChanged. It checks the print borders, saves
' them to the graphic configuration and, only when it returns True, lets the caller run DrawAll.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class DiaPrintTexte
    Inherits Window

#Region "Variablen"

    ' Verfügbare Seitenbreite auf Papier

#End Region

#Region "Controls"

#End Region

#Region "Sub-Funktionen"

    ''' <summary>
    ''' AspektText ersetzen
    ''' </summary>
    ''' <param name="pPlanetID1"></param>
    ''' <param name="pPlanetID2"></param>
    ''' <param name="pAspectType"></param>
    ''' <returns></returns>
    Private Function GetAspektText(pPlanetID1 As Integer, pPlanetID2 As Integer, pAspectType As Integer) As String
        ' Stays empty if every lookup below finds nothing, so callers get an empty string rather
        ' than Nothing when no text exists.
        Dim ret As String = ""
        ' Passed along to every textGetDocument call but not read afterwards in this function.
        Dim isEncrypted As Boolean = False
        '
        ' ------- Aspekt -------
        ' Zuerst versuchen, passenden Aspekttext direkt zu lesen
        ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID1, pPlanetID2, pAspectType, isEncrypted)
        ' Reversed order is tried only for chart types other than Transit, Direktion, Progression
        ' and Synastrie. For those four types, a text stored as planet2-planet1 is never used in
        ' place of planet1-planet2.
        If ret.Length = 0 And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Transit And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Direktion And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Progression And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Synastrie Then
            ' Dieser Textteil fehlt -> umgekehrten Text suchen
            ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID2, pPlanetID1, pAspectType, isEncrypted)
        End If
        ' The first stage found a text for the exact aspect type, so the generic fallbacks below
        ' are skipped.
        If ret.Length > 0 Then
            ' Aktuellen Aspekt mit Planeten aus 'pAspectText' in Textdokumenten (Planet-Aspekt-Planet) ersetzen
            ret = ReplaceAspektTitel(ret, pPlanetID1, pPlanetID2, pAspectType)
            '
            ' Text übertragen
            GetAspektText = ret
            ' Each successful stage returns at once, so a more specific text always wins over a
            ' more general one.
            Exit Function
        Else
            ' Keinen Text gefunden ...
            Dim Subid2 As Integer
            ' Harmonischer / disharmonischer Textbausten
            If mAspekte.AspektIsHarmonisch(pAspectType, 0, 0) Then
                ' Second stage: look for a text stored under the harmonic or tension category
                ' instead of the exact aspect type. Only the aspect type matters here, because
                ' both extra arguments to AspektIsHarmonisch are 0.
                Subid2 = AspektTypHarmonisch
            Else
                Subid2 = AspektTypSpannung
            End If
            ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID1, pPlanetID2, Subid2, isEncrypted)
            ' The same reversed-order rule as in the first stage applies to the category lookup.
            If ret.Length = 0 And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Transit And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Direktion And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Progression And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Synastrie Then
                ' Dieser Textteil fehlt -> umgekehrten Text suchen
                ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID2, pPlanetID1, Subid2, isEncrypted)
            End If
            If ret.Length > 0 Then
                ' The real pAspectType is passed, not Subid2, so the [TITEL] names the actual
                ' aspect even though the text came from a category.
                ret = ReplaceAspektTitel(ret, pPlanetID1, pPlanetID2, pAspectType)
                GetAspektText = ret
                Exit Function
            Else
                ' Haupt- oder Nebenaspekt ?
                If mAspekte.IsHauptaspekt(pAspectType) Then
                    Subid2 = AspektTypHauptaspekt
                    ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID1, pPlanetID2, Subid2, isEncrypted)
                    If ret.Length = 0 And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Transit And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Direktion And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Progression And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Synastrie Then
                        ' Dieser Textteil fehlt -> umgekehrten Text suchen
                        ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID2, pPlanetID1, Subid2, isEncrypted)
                    End If
                    ' If the main-aspect lookup also fails, control falls through to the general
                    ' category below rather than returning.
                    If ret.Length > 0 Then
                        ret = ReplaceAspektTitel(ret, pPlanetID1, pPlanetID2, pAspectType)
                        GetAspektText = ret
                        Exit Function
                    End If
                End If
                ' Automatische Aspekttexte
                Subid2 = AspektTypAllgemein
                ' Last stage, tried for every aspect type: the general aspect text for this planet
                ' pair.
                ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID1, pPlanetID2, Subid2, isEncrypted)
                If ret.Length = 0 And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Transit And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Direktion And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Progression And _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Synastrie Then
                    ' Dieser Textteil fehlt -> umgekehrten Text suchen
                    ret = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanetID2, pPlanetID1, Subid2, isEncrypted)
                End If
                ' If even this lookup fails, ret is empty and is returned unchanged.
                If ret.Length > 0 Then
                    ret = ReplaceAspektTitel(ret, pPlanetID1, pPlanetID2, pAspectType)
                    GetAspektText = ret
                    Exit Function
                Else
                    ' Aspekt-Text nicht gefunden ...
                    GetAspektText = ret
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Drawing/Print-Routine: Header mit Planeteninfo
    ''' </summary>
    ''' <param name="pPlanetID"></param>
    Private Sub DrawPlanetTitle(pPlanetID As Integer)
        ' Draws a planet symbol with its name in bold to the right, then moves _ActY down by a
        ' fixed 50 units.
        Dim que As UCSymbol
        ' Guard
        If CheckBoxPlanetHeader.IsChecked = False Then
            ' With the header option switched off, nothing is drawn and _ActY is not advanced.
            Return
        End If

        ' A fixed 40 by 40 symbol with a transparent background and a black stroke.
        que = New UCSymbol(mObjects.Ext2GraphicID(pPlanetID), 40, 40, 3.0F, "", "", 0F, Brushes.Transparent, Brushes.Black)
        ' _actY wird für oberen Rand mit addiert ...
        que.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
        ' Margins on children of _PageHoroskop act as absolute positions, so the left print border
        ' scaled by sc() and the current _ActY place the symbol.
        _PageHoroskop.Children.Add(que)
        '
        Dim txPlanet As RichTextBox = New RichTextBox
        ' [FontPLANETHEAD] is a placeholder that SetStyles turns into FontSize="25"; the planet
        ' name goes between the Bold tags.
        Dim txt As String = "<FlowDocument><Paragraph[FontPLANETHEAD]><Bold>" & mObjects.getName(pPlanetID) & "</Bold></Paragraph></FlowDocument>"
        ' The text box is added only when FillDocumentInTextbox returns a positive value. The text
        ' sits 50 units right of the symbol and 3 units lower.
        If FillDocumentInTextbox(txPlanet, txt, _PrintableWidth, 50, False) > 0 Then
            txPlanet.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc() + 50, _ActY + 3, 0, 0)
            _PageHoroskop.Children.Add(txPlanet)
        End If
        ' The 50-unit step is taken whether or not the text box was added, so headers always keep
        ' the same spacing.
        _ActY += 50
    End Sub

    ''' <summary>
    ''' Ersetzen der [TITEL]-Variable im Aspekttext
    ''' </summary>
    ''' <param name="pTx"></param>
    ''' <param name="pPlanetID1"></param>
    ''' <param name="pPlanetID2"></param>
    ''' <param name="pAspType"></param>
    ''' <returns></returns>
    Private Function ReplaceAspektTitel(pTx As String, pPlanetID1 As Integer, pPlanetID2 As Integer, pAspType As Integer) As String
        ' Builds the title from aspect name, first planet and second planet. For example, aspect
        ' name "A" with planets "P1" and "P2" gives "A P1 - P2".
        Dim titel As String = mAspekte.AspektName(pAspType) & " " & mObjects.getName(pPlanetID1) & " - " & mObjects.getName(pPlanetID2)
        ' Every occurrence of [TITEL] is replaced; a text without the placeholder comes back
        ' unchanged.
        ReplaceAspektTitel = pTx.Replace("[TITEL]", titel)
    End Function

#End Region


#Region "Functions/Methods"

    ''' <summary>
    ''' Text-Ersetzung (workaround) für doppelten Namen (transit.planet in progress usw.)
    ''' </summary>
    ''' <param name="pTx"></param>
    ''' <param name="pPlanet"></param>
    ''' <param name="pPlanetTransit"></param>
    ''' <param name="pHaus"></param>
    ''' <param name="pAspTitel"></param>
    ''' <returns></returns>
    Private Function ReplaceChartName(pTx As String, pPlanet As String, pPlanetTransit As String, pHaus As String, pAspTitel As String) As String
        ' [NAMEPLANET] and [NAMEPLANET1] both receive the first name, [NAMEPLANETTRANSIT] and
        ' [NAMEPLANET2] the second. String.Replace is ordinal and case-sensitive, so only exact
        ' placeholders match.
        pTx = pTx.Replace("[NAMEPLANET]", pPlanet)
        pTx = pTx.Replace("[NAMEPLANET1]", pPlanet)
        pTx = pTx.Replace("[NAMEPLANETTRANSIT]", pPlanetTransit)
        pTx = pTx.Replace("[NAMEPLANET2]", pPlanetTransit)
        pTx = pTx.Replace("[NAMEHAUS]", pHaus)
        ' Same [TITEL] placeholder that ReplaceAspektTitel fills, here with a title the caller
        ' supplies.
        pTx = pTx.Replace("[TITEL]", pAspTitel)
        Return pTx
    End Function

    ''' <summary>
    ''' Variable Styles einsetzen
    ''' </summary>
    ''' <param name="pTx"></param>
    Private Function SetStyles(pTx As String) As String

        ' Each placeholder sits inside an opening tag, as in "<Paragraph[FontHEAD]>". The leading
        ' space in the replacement yields "<Paragraph FontSize="18">", which is valid markup.
        pTx = pTx.Replace("[FontHEAD]", " FontSize=""18""")    ' liteversion
        pTx = pTx.Replace("[HEAD]", " FontSize=""18""")

        ' The closing bracket keeps [FontTYPE_BIG] from matching [FontTYPE], so the order of these
        ' replacements does not matter.
        pTx = pTx.Replace("[FontTYPE_BIG]", " FontSize=""32""")
        pTx = pTx.Replace("[FontVNAME1]", " FontSize=""16""")       ' Gross + klein sowie Strasse + PLZ/Wohnort
        pTx = pTx.Replace("[FontVNAME2]", " FontSize=""14""")
        pTx = pTx.Replace("[FontVADDRESS]", " FontSize=""12""")
        pTx = pTx.Replace("[FontTYPE]", " FontSize=""18""")
        pTx = pTx.Replace("[FontNAME]", " FontSize=""20""")
        pTx = pTx.Replace("[FontNAME_BIG]", " FontSize=""26""")
        pTx = pTx.Replace("[FontDATA]", " FontSize=""16""")
        pTx = pTx.Replace("[FontDATA_BIG]", " FontSize=""22""")
        pTx = pTx.Replace("[FontDATASmall]", " FontSize=""14""")
        pTx = pTx.Replace("[FontHEADERLINE]", " FontSize=""16""")

        ' Placeholder used by DrawPlanetTitle for the planet header.
        pTx = pTx.Replace("[FontPLANETHEAD]", " FontSize=""25""")

        ' Any placeholder not listed here stays in the text unchanged.
        Return pTx
    End Function

    ''' <summary>
    ''' Werte übertragen und Zeichnung aller anzeigen neu anstossen
    ''' </summary>
    ''' <returns></returns>
    Private Function SettingsChanged() As Boolean

        ' Nothing is checked or saved before the window has finished loading.
        If Not _IsLoaded Then
            SettingsChanged = False
            Exit Function
        End If
        ' _Changes is set by SetChanged, by comUpdate_Click and by the Zusatztext checkbox.
        ' Without it the call does nothing and returns False.
        If Not _Changes Then
            SettingsChanged = False
            Exit Function
        End If

        ' Variables
        Dim borderleft As Single
        ' The border values are collected first and copied into mGrafikConf only after all four
        ' pass the 0 to 100 check.
        Dim bordertop As Single
        Dim borderright As Single
        Dim borderbottom As Single

        ' Zur Sicherheit Felder überprüfen
        mGrafikConf.ZoAspectThroughInnerCircle = False

        ' Checked in the order bottom, left, right, top. The first invalid field gets focus, and
        ' the function leaves with its default result False.
        If CheckNumberField(TextBoxPrnBorderBottom, borderbottom, 0, 100) = False Then
            TextBoxPrnBorderBottom.Focus()
            ' Clearing _Changes on failure means another call does nothing until an event sets the
            ' flag again.
            _Changes = False
            Exit Function

        ElseIf CheckNumberField(TextBoxPrnBorderLeft, borderleft, 0, 100) = False Then
            TextBoxPrnBorderLeft.Focus()
            _Changes = False
            Exit Function

        ElseIf CheckNumberField(TextBoxPrnBorderRight, borderright, 0, 100) = False Then
            TextBoxPrnBorderRight.Focus()
            _Changes = False
            Exit Function

        ElseIf CheckNumberField(TextBoxPrnBorderTop, bordertop, 0, 100) = False Then
            TextBoxPrnBorderTop.Focus()
            _Changes = False
            Exit Function
        End If

        ' Werte weiterleiten
        mGrafikConf.ZoPrintBorderLeft = borderleft
        ' Reached only when all four fields are valid. An empty field counts as valid and stores
        ' 0.
        mGrafikConf.ZoPrintBorderRight = borderright
        mGrafikConf.ZoPrintBorderTop = bordertop
        mGrafikConf.ZoPrintBorderBottom = borderbottom

        ' Schon mal allgemeine Einstellungen vorgeben: Immer normale Aspekte ohne Aspektpunkte zeichnen
        mGrafikConf.ZoAspectThroughInnerCircle = False
        ' These drawing options are forced off each time settings are saved, whatever they held
        ' before.
        mGrafikConf.VerteilungPlanetImHaus = False
        mGrafikConf.GradeEinzeichnen = False
        ' Änderungen Grafik speichern
        Dim htype As clHoroskop.eHoroskopType = _Horoskop.HoroskopType
        ' A Relokation chart saves its settings under the Radix type, so both share one stored
        ' configuration.
        If htype = clHoroskop.eHoroskopType.Relokation Then htype = clHoroskop.eHoroskopType.Radix
        mGrafikConf.ConfigWrite(0, htype)

        ' Resetting the flag means a second call without new changes does nothing and returns
        ' False.
        _Changes = False
        SettingsChanged = True
    End Function

    ''' <summary>
    ''' Nummern-Feld checken
    ''' </summary>
    ''' <param name="TxtBox">Textfeld</param>
    ''' <param name="pResult">Wert zurückgegeben</param>
    ''' <returns></returns>
    Private Function CheckNumberField(TxtBox As TextBox, ByRef pResult As Double, Optional ByVal minValue As Single = -999999, Optional maxValue As Single = 9999999) As Boolean
        ' An empty text box counts as valid and yields 0, since par keeps its default value.
        Dim ok As Boolean = True
        Dim par As Double

        If TxtBox.Text.Length > 0 Then
            ' Parsen
            Try
                ' The string is converted to Double implicitly. Text that cannot be converted
                ' throws, which sets ok to False and leaves par at 0.
                par = TxtBox.Text
            Catch ex As Exception
                ok = False
            End Try
            ' Minmax check
            If par < minValue Or par > maxValue Then ok = False
            If Not ok Then
                ' The message names the allowed range, for example "0 ... 100" for the print
                ' borders.
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidNumberField) & minValue & " ... " & maxValue, mTexts.Txt(mTexts.eTxt.DiaHeadGrafikConf))
            End If
        End If

        ' pResult is assigned even when ok is False, so callers must check the return value before
        ' using it.
        pResult = par
        Return ok
    End Function

    ''' <summary>
    ''' Setzen einer Grafikkonfiguration-Änderung
    ''' </summary>
    Private Sub SetChanged()
        ' Marks settings as changed so the next SettingsChanged call checks and saves them instead
        ' of returning early.
        _Changes = True
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' sender is used late-bound, so this handler works for any control that has SelectionStart,
    ''' SelectionLength and Text.
    ''' </summary>
    Private Sub TextBoxGotFocus(sender As Object, e As RoutedEventArgs)
        ' Selecting the whole text on focus lets typing replace the old value instead of adding to
        ' it.
        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length
    End Sub

    ' EINSTELLUNGEN UPDATEN
    Private Sub comUpdate_Click(sender As Object, e As RoutedEventArgs) Handles comUpdate.Click

        ' Fourteen values are written to the parameter store. The Zusatztext options share one
        ' parameter ID and are told apart by the third argument (0, 1 and 2).
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_ZusatztextZentriert, CheckBoxZusatztextCentered.IsChecked.Value, False)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIDTexte_Zusatztext, ComboZusatztextFontsize.SelectedIndex, False)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIDTexte_Zusatztext, TextBoxZusatztextInput.Text, False)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Zusatztext, CheckBoxZusatztext.IsChecked.Value, False)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Fontsize, ComboFontsize.SelectedIndex, False)

        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Titelseite, CheckBoxFrontpage.IsChecked.Value, False)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Titelseite_Grafik, CheckBoxFrontpageGrafik.IsChecked.Value, False)

        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Blocksatz, CheckBoxBlocksatz.IsChecked.Value, False)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_JahresvorschauRadixdaten, CheckBoxRadixseite.IsChecked.Value, False)

        ' The last three writes pass True as the final argument, while the writes above pass
        ' False.
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_PlanetHeader, CheckBoxPlanetHeader.IsChecked.Value, True)

        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Coverpage, CheckBoxCoverpage.IsChecked.Value, True)
        mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Finalpage, CheckBoxFinalpage.IsChecked.Value, True)

        ' Forcing _Changes makes SettingsChanged check and save the borders even when no border
        ' field changed. The page is redrawn only if that succeeds.
        _Changes = True
        If SettingsChanged() Then
            DrawAll()
        End If
    End Sub

    Private Sub CheckBoxZusatztext_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxZusatztext.Click
        ' In the lite version a dialog is shown and the box is set back to checked, so the text
        ' input state stays as it was.
        If _LiteVersion Then
            Dim mydia As DiaLiteMsg = New DiaLiteMsg(True)
            mydia.ShowDialog()
            CheckBoxZusatztext.IsChecked = True
        Else
            ' The centering checkbox and the input box follow the checkbox state, so they can be
            ' used only while extra text is enabled.
            CheckBoxZusatztextCentered.IsEnabled = CheckBoxZusatztext.IsChecked
            TextBoxZusatztextInput.IsEnabled = CheckBoxZusatztext.IsChecked
            _Changes = True
        End If
    End Sub

    ''' <summary>
    ''' Prints whatever the document viewer currently shows; DocumentViewer.Print opens the standard
    ''' print dialog.
    ''' </summary>
    Private Sub comPrint_Click(sender As Object, e As RoutedEventArgs) Handles comPrint.Click

        '
        ' Drucken
        '
        ' Printen via DocumentViewer
        DocumentViewerPrint.Print()
        Exit Sub

    End Sub


    ''' <summary>
    ''' Benutzereingabe prüfen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TextBoxJahresvorschauJahr_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxJahresvorschauJahr.LostFocus
        ' A negative year such as "-2020" is stored as 2020. Math.Abs of Integer.MinValue throws
        ' an OverflowException, which the Catch below also handles.
        Try
            _JahresvorschauJahrStart = Math.Abs(Integer.Parse(TextBoxJahresvorschauJahr.Text))
        Catch ex As Exception
            ' Restore
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgInvalidYearJahresvorschau), mTexts.Txt(mTexts.eTxt.Err_InvalidDateFormat))
            ' Invalid input is replaced by the last accepted start year, so the field never keeps
            ' a value the field does not hold.
            TextBoxJahresvorschauJahr.Text = _JahresvorschauJahrStart.ToString
        End Try
    End Sub

#End Region

#Region "Drawing"

    ''' <summary>
    ''' Alle Planeten in einem Rechteck anzeigen
    ''' </summary>
    ''' <param name="pLeft"></param>
    ''' <param name="pWidth"></param>
    ''' <param name="pHeight"></param>
    ''' <param name="pHoroskop"></param>
    Private Sub DrawPlanetenDaten(pLeft As Single, pWidth As Single, pHeight As Single, pHoroskop As clHoroskop)
        '
        ' --------------------------------------------------------------------------------------
        '
        mDebug.Logfile("DiaPrintTexte/DrawPlanetenDaten", "----- Start", 2)
        '
        ' --------------------------------------------------------------------------------------
        '
        Dim rec As Grid
        ' A grid of height pHeight is split into 21 rows. With pHeight 420 this gives RowHeight
        ' 20, symbols 16 units high and a first row at 10.
        Dim planetSize As Single
        Dim id As Integer
        Dim formname As String
        Dim que As UCSymbol
        '
        ' --------------------------------------------------------------------------------------
        '
        Dim textBoxHAusgesamtWidth As Single = 60
        Dim textBoxSignWidth As Single = 40
        '
        ' --------------------------------------------------------------------------------------
        '
        ' Schriftgrösse
        Dim RowHeight As Single = pHeight / 21
        planetSize = CSng(RowHeight * 0.8)
        Dim rowmargin As Single = RowHeight / 2
        rec = New Grid()
        ' Math.Max keeps the width at least 1, even for a zero or negative pWidth.
        rec.Width = Math.Max(pWidth, 1)
        rec.Height = pHeight

        rowmargin = RowHeight / 2

        ' The rectangle takes the grid's default Stretch alignment, so it draws a frame around the
        ' whole grid.
        Dim recRec As New Rectangle
        recRec.StrokeThickness = 1
        recRec.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        rec.Children.Add(recRec)

        ' -----------------------------------
        '
        ' header
        '
        ' -----------------------------------
        For id = 1 To mObjects.objID_Chiron

            Dim planetid As Integer = id

            ' Only active planets are listed. The AC, DC, IC and MC and the descending node are
            ' left out even when active; the angles appear in the cusp section below.
            If pHoroskop.HoroskopPlanetActive(planetid) And planetid <> mObjects.objID_AC And planetid <> mObjects.objID_DC And planetid <> mObjects.objID_DescendingMoonnode And planetid <> mObjects.objID_IC And planetid <> mObjects.objID_MC Then
                ' leerZEILE
                formname = mObjects.getName(planetid)

                ' Symbol
                planetSize = CSng(RowHeight * 0.8)
                Dim x As Single = 0
                ' The symbol and the name label share the same left margin of 5 + x, which starts
                ' each row.
                que = New UCSymbol(mObjects.Ext2GraphicID(planetid), planetSize, planetSize, 1, "", formname, 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))
                que.Margin = New Thickness(5 + x, rowmargin, 0, 0)
                que.VerticalAlignment = VerticalAlignment.Top
                que.HorizontalAlignment = HorizontalAlignment.Left
                rec.Children.Add(que)

                Dim zeile As Label = New Label
                ' PLANET_n
                zeile.Content = formname
                zeile.Height = RowHeight
                zeile.FontSize = Int(11 * _FontSizeFactor)
                zeile.Padding = New Thickness(1, 0, 1, 0)
                zeile.HorizontalAlignment = HorizontalAlignment.Left
                zeile.VerticalAlignment = VerticalAlignment.Top
                zeile.Margin = New Thickness(5 + x, rowmargin, 0, 0)
                rec.Children.Add(zeile)

                ' GRAD
                zeile = New Label
                ' Degrees, minutes and seconds for the planet's position in the chart.
                zeile.Content = mTierkreis.GradToGMS(pHoroskop.Planets(id).Length, False, True, True)
                zeile.Height = RowHeight
                zeile.FontSize = Int(11 * _FontSizeFactor)
                zeile.Padding = New Thickness(1, 0, 1, 0)
                zeile.HorizontalAlignment = HorizontalAlignment.Left
                zeile.VerticalAlignment = VerticalAlignment.Top
                zeile.Margin = New Thickness((5 + x + textBoxHAusgesamtWidth + 10) * _FontSizeFactor, rowmargin, 0, 0)
                rec.Children.Add(zeile)

                ' SIGN
                zeile = New Label
                zeile.Content = mTierkreis.GradToTKZeichen(pHoroskop.Planets(id).Length)
                zeile.Height = RowHeight
                zeile.FontSize = Int(11 * _FontSizeFactor)
                zeile.Padding = New Thickness(1, 0, 1, 0)
                zeile.HorizontalAlignment = HorizontalAlignment.Left
                zeile.VerticalAlignment = VerticalAlignment.Top
                zeile.Margin = New Thickness((5 + x + textBoxHAusgesamtWidth + textBoxSignWidth + 10) * _FontSizeFactor, rowmargin, 0, 0)

                ' ----- Zeichen
                Dim myHausSize As Single = 40
                ' Turns the sign number into a symbol ID: number 1 gives symbolID_TKWidder itself,
                ' and each higher number gives the next ID.
                que = New UCSymbol(mTierkreis.GradToTKZeichenNumber(pHoroskop.Planets(id).Length) + UCSymbol.symbolID_TKWidder - 1, planetSize, planetSize, mGrafikConf.AspektariumStrokeThickness, "", formname, 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))
                ' Shifted down by a tenth of the symbol size, which places it a little lower than
                ' the text in the same row.
                que.Margin = New Thickness((5 + x + textBoxHAusgesamtWidth + textBoxSignWidth + 10) * _FontSizeFactor, rowmargin + planetSize / 10, 0, 0)
                que.VerticalAlignment = VerticalAlignment.Top
                que.HorizontalAlignment = HorizontalAlignment.Left
                rec.Children.Add(que)
                ' ----- Zeichen

                myHausSize = CSng(planetSize * 1.5)

                ' Retrograd
                zeile = New Label
                ' A negative speed marks the planet as retrograde. Otherwise the label is added
                ' with empty content, so the row layout stays the same.
                If pHoroskop.Planets(id).Speed < 0 Then
                    zeile.Content = mTexts.Txt(mTexts.eTxt.TxRetrograd)
                Else
                    zeile.Content = ""
                End If
                zeile.Height = RowHeight
                zeile.Padding = New Thickness(1, 0, 1, 0)
                zeile.FontSize = Int(9 * _FontSizeFactor)
                zeile.HorizontalAlignment = HorizontalAlignment.Left
                zeile.VerticalAlignment = VerticalAlignment.Top
                ' The retrograde column lies past the sign column by 1.5 times the symbol size.
                ' With symbol size 16 that is (115 + 24) * factor.
                zeile.Margin = New Thickness((5 + x + textBoxHAusgesamtWidth + textBoxSignWidth + myHausSize + 10) * _FontSizeFactor, rowmargin + 2, 0, 0)
                rec.Children.Add(zeile)

                ' Only rows that were drawn move the cursor, so skipped objects leave no gaps.
                rowmargin += RowHeight
            End If
        Next

        ' -----------------------------------
        '
        ' Spitzen
        '
        ' -----------------------------------
        rowmargin = CSng(RowHeight * 14.5)
        ' A negative HouseSystem means no house data, so the cusp block is left out entirely.
        If pHoroskop.HouseSystem >= 0 Then

            For zz = 1 To 6

                ' Six cusps are shown: house 1 as AC, house 10 as MC, then houses 2, 3, 5 and 6.
                If zz = 1 Then
                    id = 1
                    formname = "AC"
                ElseIf zz = 2 Then
                    id = 10
                    formname = "MC"

                ElseIf zz = 3 Or zz = 4 Then
                    id = zz - 1
                    formname = mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & id
                Else
                    id = zz
                    formname = mTexts.Txt(mTexts.eTxt.DiaHouse) & " " & id
                End If

                ' leerZEILE
                Dim zeile As Label = New Label
                zeile.Height = RowHeight
                zeile.FontSize = Int(11 * _FontSizeFactor)
                zeile.Padding = New Thickness(1, 0, 1, 0)
                zeile.HorizontalAlignment = HorizontalAlignment.Left
                zeile.VerticalAlignment = VerticalAlignment.Top
                zeile.Margin = New Thickness(5, rowmargin, 0, 0)
                zeile.Content = formname
                rec.Children.Add(zeile)

                ' ----- GRAD i
                zeile = New Label
                ' Houses is indexed by house number, so id must be the cusp number chosen above.
                zeile.Content = mTierkreis.GradToGMS(pHoroskop.Houses(id), False, True, True)
                zeile.Height = RowHeight
                zeile.FontSize = Int(11 * _FontSizeFactor)
                zeile.Padding = New Thickness(1, 0, 1, 0)
                zeile.HorizontalAlignment = HorizontalAlignment.Left
                zeile.VerticalAlignment = VerticalAlignment.Top
                zeile.Margin = New Thickness((5 + textBoxHAusgesamtWidth + 10) * _FontSizeFactor, rowmargin, 0, 0)
                rec.Children.Add(zeile)


                ' ----- Zeichen
                que = New UCSymbol(mTierkreis.GradToTKZeichenNumber(pHoroskop.Houses(id)) + UCSymbol.symbolID_TKWidder - 1, planetSize, planetSize, mGrafikConf.AspektariumStrokeThickness, "", "", 1, Brushes.Transparent, New SolidColorBrush(mGrafikConf.AspektariumStroke))
                que.Margin = New Thickness((5 + textBoxHAusgesamtWidth + textBoxSignWidth + 10) * _FontSizeFactor, rowmargin, 0, 0)
                que.VerticalAlignment = VerticalAlignment.Top
                que.HorizontalAlignment = HorizontalAlignment.Left
                rec.Children.Add(que)
                ' ----- Zeichen

                rowmargin += RowHeight
            Next

        End If
        ' The grid is placed at the current _ActY, but _ActY is not advanced here; the caller has
        ' to move it past pHeight.
        rec.Margin = New Thickness(pLeft, _ActY, 0, 0)
        _PageHoroskop.Children.Add(rec)
        mDebug.Logfile("DiaPrintTexte/DrawPlanetenDaten", "------ Exit", 2)
    End Sub

    ''' <summary>
    ''' Draws a framed box of the given size at the absolute position X, Y, showing two name lines
    ''' and three address lines from the parameter store.
    ''' </summary>
    Private Sub DrawVisitenkarte(pWidth As Single, pHeight As Single, X As Single, Y As Single)
        mDebug.Logfile("DiaPrintTexte/DrawVisitenkarte", "----- Start", 2)

        Dim rec As Grid
        ' With pHeight 96, lineHeight is 20. The lines start at 3, 23, 43, 58 and 73, and the last
        ' one ends at 93, inside the box.
        Dim lineHeight As Single = CSng(pHeight / 4.8)
        Dim zeile As Label

        rec = New Grid()
        rec.Width = Math.Max(pWidth, 1)
        rec.Height = pHeight

        Dim recRec As New Rectangle
        recRec.StrokeThickness = 1
        recRec.Stroke = New SolidColorBrush(mGrafikConf.AspektariumStroke)
        rec.Children.Add(recRec)

        ' Namen
        zeile = New Label
        zeile.Padding = New Thickness(0)
        zeile.Height = lineHeight
        zeile.FontSize = Int(12 * _FontSizeFactor)
        zeile.VerticalAlignment = VerticalAlignment.Top
        zeile.HorizontalAlignment = HorizontalAlignment.Left
        ' The first name line is bold. Both name lines use Int(12 * factor), so at factor 1.5 the
        ' size is 18.
        zeile.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIDSet_Name, "")
        zeile.FontWeight = FontWeights.Bold
        zeile.Margin = New Thickness(5, 3, 0, 0)
        rec.Children.Add(zeile)


        zeile = New Label
        zeile.Padding = New Thickness(0)
        zeile.Height = lineHeight
        zeile.FontSize = Int(12 * _FontSizeFactor)
        zeile.VerticalAlignment = VerticalAlignment.Top
        zeile.HorizontalAlignment = HorizontalAlignment.Left
        zeile.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIDSet_Name, "")
        zeile.Margin = New Thickness(5, lineHeight + 3, 0, 0)
        rec.Children.Add(zeile)

        ' Strasse & PLZ & Ort & Land
        Dim addressFontSize As Double = Int(12 * 0.9 * _FontSizeFactor)
        zeile = New Label
        zeile.Padding = New Thickness(0)
        zeile.Height = lineHeight
        ' This size is the unscaled name size 12 times 0.9, multiplied by _FontSizeFactor once.
        ' At factor 1 it is Int(12 * 0.9) = 10, with the 10.8 truncated.
        zeile.FontSize = addressFontSize
        zeile.VerticalAlignment = VerticalAlignment.Top
        zeile.HorizontalAlignment = HorizontalAlignment.Left
        zeile.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIdSet_Address, "")
        ' The address lines are 0.75 line heights apart, closer than the name lines, to match
        ' their smaller font.
        zeile.Margin = New Thickness(5, (lineHeight * 2) + 3, 0, 0)
        rec.Children.Add(zeile)

        zeile = New Label
        zeile.Padding = New Thickness(0)
        zeile.Height = lineHeight
        zeile.FontSize = addressFontSize
        zeile.VerticalAlignment = VerticalAlignment.Top
        zeile.HorizontalAlignment = HorizontalAlignment.Left
        zeile.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIdSet_Address, "")
        zeile.Margin = New Thickness(5, (lineHeight * 2.75) + 3, 0, 0)
        rec.Children.Add(zeile)


        zeile = New Label
        zeile.Padding = New Thickness(0)
        zeile.Height = lineHeight
        zeile.FontSize = addressFontSize
        zeile.VerticalAlignment = VerticalAlignment.Top
        zeile.HorizontalAlignment = HorizontalAlignment.Left
        zeile.Content = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 3, mParameter.eParameterID.ParIdSet_Address, "")
        zeile.Margin = New Thickness(5, (lineHeight * 3.5) + 3, 0, 0)
        rec.Children.Add(zeile)

        ' Unlike the other drawing routines, this box uses the X and Y passed in rather than
        ' _ActY, and it does not change _ActY.
        rec.Margin = New Thickness(X, Y, 0, 0)
        _PageHoroskop.Children.Add(rec)
        mDebug.Logfile("DiaPrintTexte/DrawVisitenkarte", "------ Exit", 2)

    End Sub

#End Region

End Class
