' Builds the printed text pages for charts that combine two charts: transits, where one chart's
' planets are placed against a natal chart, and synastries, which compare two people's charts.
' Each report method loops over the objects and calls NewPage before drawing anything. It pulls
' RTF texts from mDBTexte by category and keys, fills in the people's names with ReplaceChartName,
' and stacks each text as a RichTextBox on _PageHoroskop. The shared cursor _ActY sets each text's
' vertical position. A page that ends up with no text is cleared, set to Nothing and taken off the
' _Seite count.
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class DiaPrintTexte
    Inherits System.Windows.Window

#Region "Report All"
    ''' <summary>
    ''' Expects exactly one reference chart, which supplies the natal houses and names. Each object
    ''' gets its own page with these texts in order: general text, sign text, sign references, house
    ''' text, house references and aspect texts. A last page then collects the chart-wide reference
    ''' texts. The positions used for sign and house come from the chart being printed.
    ''' </summary>
    Private Sub DrawAllOuterChart()

        ' Height the filled box needs. Only a value above zero causes the box to be placed and the
        ' cursor to move.
        Dim txtHeightNeeded As Single
        Dim TxtHeightMax As Single

        Dim doc As String
        ' Starts empty and is passed to every CheckReferenz call. It is also the fifth argument of
        ' the last ReplaceChartName on the final page.
        Dim RefText As String = ""
        Dim isEncrypted As Boolean = False
        Dim PlanetHoroskopList As List(Of mDBTexte.textRefItem)
        Dim aspekt As Integer
        Dim aspektOrbis As Integer
        Dim bezugAspekt As Integer
        Dim somethingFound As Boolean = False
        Dim HoroskopGebHor As clHoroskop
        Dim HoroskopTransitHor As clHoroskop
        Dim Pers1 As String
        Dim Pers2 As String

        mDebug.Logfile("DiaPrintTexte\DrawAllOuterChart", "-------- Start", eLogType.Full)

        ' With zero or several reference charts the report is skipped, and only a warning is
        ' logged.
        If _Horoskop.RefHoroskopList.Count <> 1 Then
            mDebug.Logfile("DiaPrintTexte\DrawAllOuterChart", "Transite has not 1 base charts: " & _Horoskop.PersonID.ToString & ": " & _Horoskop.FirstName & " " & _Horoskop.LastName, eLogType.Warnings)
            Exit Sub
        End If

        ' The natal chart is the first reference. The positions being interpreted come from the
        ' printed chart itself, unless its type is Synastrie.
        HoroskopGebHor = _Horoskop.RefHoroskopList(0).refHoroskop
        HoroskopTransitHor = _Horoskop
        If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            HoroskopTransitHor = _Horoskop.RefHoroskopList(1).refHoroskop
        End If
        ' Pers1 is the natal person and Pers2 is the transit chart's name. Both are trimmed
        ' separately before they are joined.
        Pers1 = (HoroskopGebHor.FirstName.Trim & " " & HoroskopGebHor.LastName.Trim)
        Pers2 = (HoroskopTransitHor.FirstName.Trim & " " & HoroskopTransitHor.LastName.Trim)

        ' _ActY is the vertical cursor on the current page. Each placed text moves it down by its
        ' height plus a 20-unit gap.
        _ActY += 10

        ' ----------- Transite and Synastrie
        Dim maxObjects As Integer = mObjects.maxObjectExtendedPlanetsArabic
        ' The lite edition stops the object loop at objID_Sonne.
        If (_LiteVersion) Then
            maxObjects = mObjects.objID_Sonne
        End If
        For kp = 1 To maxObjects
            somethingFound = False

            ' The four angles only exist when houses are computed, so they are skipped when the
            ' transit chart's HouseSystem is negative.
            If (kp = objID_AC Or kp = objID_MC Or kp = objID_DC Or kp = objID_IC) _
            And (HoroskopTransitHor.HouseSystem < 0) Then
                Continue For
            End If
            ' These checks run before NewPage, so an inactive object or one with a negative
            ' longitude opens no page at all.
            If (HoroskopTransitHor.HoroskopPlanetActive(kp) = False) _
            Or (HoroskopTransitHor.Planets(kp).Length < 0) Then
                Continue For
            End If
            ' One A4 portrait page per object, with a 10-unit top offset before the planet title
            ' is drawn.
            NewPage(ePageFormat.A4Portrait, False, False) : _ActY += 10
            DrawPlanetTitle(kp)

            ' ----------- Planets

            ProgressBarTexte.Value = kp
            ' Lets the WinForms message loop run so the progress bar repaints during this long
            ' loop.
            System.Windows.Forms.Application.DoEvents()

            ' General text for the object alone, so the two extra keys are 0.
            doc = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAllgemein, kp, 0, 0, isEncrypted)
            ' An empty string means no text is stored. In the same pattern used in every block
            ' below, the RTF is measured in a box limited to the remaining page height and placed
            ' at the scaled left border.
            If (doc.Length > 0) Then
                doc = ReplaceChartName(doc, Pers2, Pers2,
                                       Pers1, "")
                Dim txtbox As New RichTextBox
                ' Remaining room on the page, for example a printable height of 1000 with _ActY at
                ' 300 leaves 700.
                TxtHeightMax = _PrintableHeight - _ActY
                txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)
                If (txtHeightNeeded > 0) Then
                    txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                    _PageHoroskop.Children.Add(txtbox)
                    _ActY += txtHeightNeeded + 20
                    somethingFound = True
                End If
            End If

            ' ----------- Sings
            doc = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, kp, mTierkreis.GradToTKZeichenNumber(HoroskopTransitHor.Planets(kp).Length), 0, isEncrypted)
            ' The sign key comes from the transit longitude through GradToTKZeichenNumber, so the
            ' sign text follows where the transit object stands.
            If (doc.Length > 0) Then
                doc = ReplaceChartName(doc, Pers2, Pers2,
                                       Pers1, "")
                Dim txtbox As New RichTextBox
                ' The extra 20 keeps room for the gap added after the box. With a height of 1000
                ' and _ActY at 300, the limit is 680.
                TxtHeightMax = _PrintableHeight - _ActY - 20
                txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)
                If (txtHeightNeeded > 0) Then
                    txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                    _PageHoroskop.Children.Add(txtbox)
                    _ActY += (txtHeightNeeded + 20)
                    somethingFound = True
                End If
            End If

            ' Reference texts tied to the same object and sign. Each one is printed only if
            ' CheckReferenz accepts it for the full chart, and a Nothing list is skipped.
            PlanetHoroskopList = mDBTexte.textRefReadReference(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, kp, mTierkreis.GradToTKZeichenNumber(HoroskopTransitHor.Planets(kp).Length), 0)
            If (PlanetHoroskopList IsNot Nothing) Then
                For Each refItem As mDBTexte.textRefItem In PlanetHoroskopList
                    If (mDBTexte.CheckReferenz(_Horoskop, refItem, RefText)) Then

                        Dim txtbox As New RichTextBox
                        TxtHeightMax = _PrintableHeight - _ActY - 20
                        doc = mDBTexte.textGetDocument(refItem, isEncrypted)
                        If (doc.Length > 0) Then
                            doc = ReplaceChartName(doc, Pers2, Pers2,
                                                   Pers1, "")

                            txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)

                            If (txtHeightNeeded > 0) Then
                                txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                                _PageHoroskop.Children.Add(txtbox)
                                _ActY += (txtHeightNeeded + 20)
                                somethingFound = True
                            End If
                        End If
                    End If
                Next
            End If

            ' ----------- House
            If (HoroskopGebHor.HouseSystem >= 0) Then
                ' House texts place the transit planet's longitude in the natal chart's houses,
                ' which is why the natal chart's house system is tested.
                Dim ahouse As Integer = mHouse.InHouse(HoroskopGebHor, kp, HoroskopTransitHor.Planets(kp).Length, False)

                ' House text keyed by the natal house number found above.
                doc = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinHaus, kp, ahouse, 0, isEncrypted)
                If (doc.Length > 0) Then
                    doc = ReplaceChartName(doc, Pers2, Pers2,
                                           Pers1, "")
                    Dim txtbox As New RichTextBox
                    TxtHeightMax = _PrintableHeight - _ActY
                    txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)
                    If (txtHeightNeeded > 0) Then
                        txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(txtbox)
                        _ActY += (txtHeightNeeded + 20)
                        somethingFound = True
                    End If
                End If

                ' Reference texts for the same object and house, filtered the same way as the sign
                ' references.
                PlanetHoroskopList = mDBTexte.textRefReadReference(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinHaus, kp, ahouse, 0)
                If (PlanetHoroskopList IsNot Nothing) Then
                    For Each refItem As mDBTexte.textRefItem In PlanetHoroskopList
                        If (mDBTexte.CheckReferenz(_Horoskop, refItem, RefText)) Then

                            Dim txtbox As New RichTextBox
                            TxtHeightMax = _PrintableHeight - _ActY - 20
                            doc = mDBTexte.textGetDocument(refItem, isEncrypted)
                            If (doc.Length > 0) Then
                                doc = ReplaceChartName(doc, Pers2, Pers2,
                                                       Pers1, "")

                                txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)

                                If (txtHeightNeeded > 0) Then
                                    txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                                    _PageHoroskop.Children.Add(txtbox)
                                    _ActY += (txtHeightNeeded + 20)
                                    somethingFound = True
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' ----------------------- Aspekte
            For bez = 1 To maxObjectExtendedPlanetsArabic

                ' Aspect between object bez and the current object in the Normal category. Zero
                ' means there is no aspect.
                aspekt = _Horoskop.Aspects(bez, kp, clHoroskop.eAspKat.Normal).AspectType
                ' The allowed orb is the mean of the two objects' orbs scaled by the aspect type's
                ' percentage. Orbs of 8 and 6 with 50 percent give (8+6)/2*0.5 = 3.5, so an actual
                ' orb of 4 drops the aspect.
                If aspekt <> 0 Then
                    ' --------- Check for Orbis
                    If CSng((mPlaneten.GetPlanetOrbis(bez) + mPlaneten.GetPlanetOrbis(kp)) / 2.0F * (mAspekte.AspekteHoroskoptypOrbisPercent(aspekt) / 100.0)) < _Horoskop.Aspects(bez, kp, clHoroskop.eAspKat.Normal).Orbis Then
                        aspekt = 0
                    End If
                End If
                ' An aspect is also dropped when either object or the aspect type is switched off.
                If aspekt <> 0 Then
                    ' --------- Check for Planet on/off
                    If mPlaneten.IsActive(bez) = False Or mPlaneten.IsActive(kp) = False Or mAspekte.AspekteHoroskoptypActive(aspekt) = False Then
                        aspekt = 0
                    End If
                End If
                If (aspekt <> 0) Then
                    ' Repetition check: the same pair is looked up in the reference chart chosen
                    ' by RefHoroskopIndexForAspektwiederholung. That reference aspect is filtered
                    ' the same way, and CheckAspektWiederholung then decides whether the current
                    ' aspect is still printed.
                    If (_Horoskop.RefHoroskopList.Count > 0) Then
                        Dim refHor As clHoroskop.sRefHoroskopItem
                        refHor = _Horoskop.RefHoroskopList(_Horoskop.RefHoroskopIndexForAspektwiederholung)
                        aspektOrbis = refHor.RefHoroskop.Aspects(bez, kp, clHoroskop.eAspKat.Normal).Orbis
                        bezugAspekt = refHor.RefHoroskop.Aspects(bez, kp, clHoroskop.eAspKat.Normal).AspectType

                        ' The orb limit is computed exactly as above, with the current aspect's
                        ' percentage, and compared with the reference chart's orb.
                        If CSng((mPlaneten.GetPlanetOrbis(bez) + mPlaneten.GetPlanetOrbis(kp)) / 2.0F * (mAspekte.AspekteHoroskoptypOrbisPercent(aspekt) / 100.0)) < aspektOrbis Then
                            bezugAspekt = 0
                        End If

                        ' --------- Check for Planet on/off
                        If mPlaneten.IsActive(bez) = False Or mPlaneten.IsActive(kp) = False Or mAspekte.AspekteHoroskoptypActive(bezugAspekt) = False Then
                            bezugAspekt = 0
                        End If

                        If (mAspekte.CheckAspektWiederholung(aspekt, bezugAspekt, True) = False) Then
                            aspekt = 0
                        End If
                    End If
                End If
                If aspekt <> 0 Then
                    Dim txtbox As New RichTextBox
                    TxtHeightMax = _PrintableHeight - _ActY
                    ' The text is looked up with the current object first. The fifth argument
                    ' supplies a label made of the aspect name and both object names.
                    doc = GetAspektText(kp, bez, aspekt)
                    doc = ReplaceChartName(doc, Pers1, Pers2,
                                           Pers1,
                                           mAspekte.AspektName(aspekt) & " " & mObjects.getName(bez) & " - " & mObjects.getName(kp))
                    txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)
                    If (Not txtbox Is Nothing And txtHeightNeeded > 0) Then
                        txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(txtbox)
                        _ActY += txtHeightNeeded + 20
                        somethingFound = True
                    End If
                End If
            Next

            ' Nothing was placed for this object, so the page is dropped and the page counter is
            ' stepped back. The next page then takes this page's number.
            If (somethingFound = False) Then
                _PageHoroskop.Children.Clear()
                _PageHoroskop = Nothing
                _Seite -= 1
            End If
        Next

        ' A last page for the chart-wide reference texts, which are read with category non and all
        ' keys 0.
        somethingFound = False
        NewPage(ePageFormat.A4Portrait, False, False) : _ActY += 10
        Dim doc2 As String
        Dim DocAlle As String
        Dim DocMessage As String
        doc2 = ""
        DocMessage = ""
        DocAlle = ""
        PlanetHoroskopList = mDBTexte.textRefReadReference(_Horoskop.HoroskopType, mDBTexte.eTextCategory.non, 0, 0, 0)
        If (PlanetHoroskopList IsNot Nothing) Then
            For Each refItem As mDBTexte.textRefItem In PlanetHoroskopList
                ' The item of category AspektwiederholungAllgemein supplies the lead-in text. If
                ' it is missing, the user sees a notice and the loop goes on. All other accepted
                ' items are joined into one RTF document in list order.
                If (refItem.Category = mDBTexte.eTextCategory.AspektwiederholungAllgemein) Then
                    DocMessage = mDBTexte.textGetDocument(refItem, isEncrypted)
                    If (DocMessage.Length < 1) Then
                        MessageBox.Show("Text Notification: general text for aspect repetition not found", "DiaPrintTexte\DrawAll")
                    End If
                ElseIf (mDBTexte.CheckReferenz(_Horoskop, refItem, RefText)) Then
                    doc = mDBTexte.textGetDocument(refItem, isEncrypted)
                    If (doc.Length > 0) Then
                        doc2 = mRTFManipulate.concatenateRTFDocuments(doc2, doc, False)
                    End If
                End If
            Next
        End If
        ' The lead-in is prepended only when at least one reference text was gathered, so the
        ' lead-in alone never produces a page.
        If (doc2.Length > 0) Then

            doc2 = ReplaceChartName(doc2, Pers2, Pers2,
                                    Pers1, RefText)
            DocAlle = mRTFManipulate.concatenateRTFDocuments(DocMessage, doc2, False)
            Dim txtbox As New RichTextBox
            TxtHeightMax = _PrintableHeight - _ActY
            txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, DocAlle, _PrintableWidth, TxtHeightMax, False)
            If (Not txtbox Is Nothing And txtHeightNeeded > 0) Then
                txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                _PageHoroskop.Children.Add(txtbox)
                _ActY += txtHeightNeeded + 20
                somethingFound = True
            End If
        End If
        ' The final page is dropped in the same way when nothing fitted.
        If (somethingFound = False) Then
            _PageHoroskop.Children.Clear()
            _PageHoroskop = Nothing
            _Seite -= 1
        End If

        mDebug.Logfile("DiaPrintTexte\DrawAllOuterChart", "-------- Exit", eLogType.Full)

    End Sub

    ''' <summary>
    ''' Synastry report for exactly two base charts, one page per object. Both sign and house texts
    ''' are printed in both directions through DrawSynastrieOnePlanet, followed by the aspects
    ''' between the charts. HoroskopGebHor2 and Pers2 are typed as Object, so their members are
    ''' resolved at run time, where VB matches member names without regard to case.
    ''' </summary>
    Private Sub DrawAllSynastrie()

        Dim txtHeightNeeded As Single
        Dim TxtHeightMax As Single

        Dim isEncrypted As Boolean = False
        Dim doc As String = ""
        Dim aspekt As Integer
        Dim somethingFound As Boolean = False
        Dim HoroskopGebHor1 As clHoroskop
        Dim HoroskopGebHor2 As Object
        Dim Pers1 As String
        Dim Pers2 As Object

        mDebug.Logfile("DiaPrintTexte\DrawAllSynastrie", "-------- Start", eLogType.Full)

        ' With any other number of base charts only a warning is logged.
        If _Horoskop.RefHoroskopList.Count <> 2 Then
            mDebug.Logfile("DiaPrintTexte\DrawAllSynastrie", "Synastry Horoskop has not 2 base charts: " & _Horoskop.PersonID.ToString & ": " & _Horoskop.FirstName & " " & _Horoskop.LastName, eLogType.Warnings)
            Exit Sub
        End If

        HoroskopGebHor1 = _Horoskop.RefHoroskopList(0).refHoroskop
        HoroskopGebHor2 = _Horoskop.RefHoroskopList(1).refHoroskop

        Pers1 = (HoroskopGebHor1.FirstName.Trim & " " & HoroskopGebHor1.LastName.Trim)
        ' The operands of + are Object here, so they are joined at run time. With string values
        ' this gives the same result as &.
        Pers2 = (HoroskopGebHor2.FirstName.Trim + " " + HoroskopGebHor2.LastName.Trim)

        _ActY += 10

        ' ----------- Synastrie
        Dim maxObjects As Integer = mObjects.maxObjectExtendedPlanetsArabic
        If (_LiteVersion) Then
            maxObjects = mObjects.objID_Sonne
        End If
        ' The progress bar moves before the skip check, so skipped objects still advance it.
        For kp = 1 To maxObjects
            somethingFound = False

            ' ----------- Planeten
            ProgressBarTexte.Value = kp
            System.Windows.Forms.Application.DoEvents()

            ' Only the second chart's object is checked for being active and having a longitude of
            ' zero or more.
            If (Not HoroskopGebHor2.HoroskopPlanetActive(kp)) _
            Or (HoroskopGebHor2.Planets(kp).Length < 0) Then
                Continue For
            End If

            NewPage(ePageFormat.A4Portrait, False, False)
            _ActY += 10
            DrawPlanetTitle(kp)
            ' Angles depend on houses. The general text appears when either chart has a house
            ' system, and each direction runs only when the chart whose angle is described has
            ' one.
            If (kp = objID_AC Or kp = objID_MC Or kp = objID_DC Or kp = objID_IC) Then

                If (HoroskopGebHor2.housesystem >= 0 Or HoroskopGebHor1.HouseSystem >= 0) Then
                    doc = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAllgemein, kp, 0, 0, isEncrypted)
                    If (doc.Length > 0) Then
                        doc = ReplaceChartName(doc, Pers2, Pers2,
                                               Pers1, "")
                        Dim txtbox As New RichTextBox
                        TxtHeightMax = _PrintableHeight - _ActY
                        txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)

                        If (txtHeightNeeded > 0) Then
                            txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                            _PageHoroskop.Children.Add(txtbox)
                            _ActY += txtHeightNeeded + 20
                            somethingFound = True
                        End If
                    End If
                End If
                If (HoroskopGebHor2.housesystem >= 0) Then
                    DrawSynastrieOnePlanet(HoroskopGebHor2, HoroskopGebHor1, kp, somethingFound)
                End If
                If (HoroskopGebHor1.HouseSystem >= 0) Then
                    DrawSynastrieOnePlanet(HoroskopGebHor1, HoroskopGebHor2, kp, somethingFound)
                End If

            Else

                doc = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAllgemein, kp, 0, 0, isEncrypted)
                If (doc.Length > 0) Then
                    doc = ReplaceChartName(doc, Pers2, Pers2,
                                           Pers1, "")
                    Dim txtbox As New RichTextBox
                    TxtHeightMax = _PrintableHeight - _ActY
                    txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)

                    If (txtHeightNeeded > 0) Then
                        txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(txtbox)
                        _ActY += txtHeightNeeded + 20
                        somethingFound = True
                    End If
                End If
                ' Other objects print both directions: chart 2's object in chart 1's houses, then
                ' chart 1's object in chart 2's houses.
                DrawSynastrieOnePlanet(HoroskopGebHor2, HoroskopGebHor1, kp, somethingFound)
                DrawSynastrieOnePlanet(HoroskopGebHor1, HoroskopGebHor2, kp, somethingFound)

            End If

            ' --------- Aspekte
            For bez = 1 To maxObjectExtendedPlanetsArabic
                ' The aspects come from the combined chart and use the same orb and on/off filters
                ' as the transit report, but there is no repetition check.
                aspekt = _Horoskop.Aspects(bez, kp, clHoroskop.eAspKat.Normal).AspectType
                If (aspekt <> 0) Then
                    ' --------- Check for Orbis
                    If CSng((mPlaneten.GetPlanetOrbis(bez) + mPlaneten.GetPlanetOrbis(kp)) / 2.0F * (mAspekte.AspekteHoroskoptypOrbisPercent(aspekt) / 100.0)) < _Horoskop.Aspects(bez, kp, clHoroskop.eAspKat.Normal).Orbis Then
                        aspekt = 0
                    End If
                End If
                If (aspekt <> 0) Then
                    ' --------- Check for Planet on/off
                    If mPlaneten.IsActive(bez) = False Or mPlaneten.IsActive(kp) = False Or mAspekte.AspekteHoroskoptypActive(aspekt) = False Then
                        aspekt = 0
                    End If
                End If
                If aspekt <> 0 Then
                    Dim txtbox As New RichTextBox
                    TxtHeightMax = _PrintableHeight - _ActY
                    ' The first lookup uses the current object first, with Pers1 in the first and
                    ' third name slots.
                    doc = GetAspektText(kp, bez, aspekt)
                    If (doc.Length > 0) Then
                        doc = ReplaceChartName(doc, Pers1, Pers2,
                                               Pers1,
                                               mAspekte.AspektName(aspekt) & " " & mObjects.getName(bez) & " - " & mObjects.getName(kp))
                        txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)
                        If (Not txtbox Is Nothing And txtHeightNeeded > 0) Then
                            txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                            _PageHoroskop.Children.Add(txtbox)
                            _ActY += txtHeightNeeded + 20
                            somethingFound = True
                        End If
                    End If
                End If
                ' If the first lookup returned no text, the pair is tried in the reverse order
                ' with the names swapped. doc was set just above whenever aspekt is nonzero, so
                ' this branch fires only when that lookup came back empty.
                If (doc.Length = 0 And aspekt <> 0) Then
                    Dim txtbox As New RichTextBox
                    TxtHeightMax = _PrintableHeight - _ActY
                    doc = GetAspektText(bez, kp, aspekt)
                    If (doc.Length > 0) Then
                        doc = ReplaceChartName(doc, Pers2, Pers1,
                                               Pers2,
                                               mAspekte.AspektName(aspekt) & " " & mObjects.getName(bez) & " - " & mObjects.getName(kp))
                        txtHeightNeeded = FillRTFDocumentInTextbox(txtbox, doc, _PrintableWidth, TxtHeightMax, False)
                        If (Not txtbox Is Nothing And txtHeightNeeded > 0) Then
                            txtbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                            _PageHoroskop.Children.Add(txtbox)
                            _ActY += txtHeightNeeded + 20
                            somethingFound = True
                        End If
                    End If
                End If
            Next

            ' Pages without any placed text are dropped, as in the transit report.
            If (somethingFound = False) Then
                _PageHoroskop.Children.Clear()
                _PageHoroskop = Nothing
                _Seite -= 1
            End If
        Next

        mDebug.Logfile("DiaPrintTexte\DrawAllSynastrie", "-------- Exit", eLogType.Full)

    End Sub

    ''' <summary>
    ''' Prints the sign text for pHor1's object. If pHor2 has a house system, it also prints the
    ''' house text for pHor1's longitude in pHor2's houses. somethingfound is only ever set to True,
    ''' never reset, so the caller's flag keeps any earlier result. Boxes are added to the shared
    ''' _PageHoroskop at _ActY.
    ''' </summary>
    Private Sub DrawSynastrieOnePlanet(ByVal pHor1 As clHoroskop, ByVal pHor2 As clHoroskop, _
                                       ByVal pPlanet As Integer, ByRef somethingfound As Boolean)

        Dim doc As String
        Dim isEncrypted As Boolean = False
        Dim txtHeightNeeded As Single
        Dim TxtHeightMax As Single
        Dim Pers1 As String
        Dim Pers2 As String
        Dim ahouse As Integer


        ' The joined name is trimmed as a whole, so an empty last name leaves no trailing space.
        Pers1 = (pHor1.FirstName & " " & pHor1.LastName).Trim
        Pers2 = (pHor2.FirstName & " " & pHor2.LastName).Trim

        ' ----------- Zeichen
        doc = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, pPlanet, mTierkreis.GradToTKZeichenNumber(pHor1.Planets(pPlanet).Length), 0, isEncrypted)
        If (doc.Length > 0) Then
            ' Sign texts concern one person only, so the later name slots are passed empty.
            doc = ReplaceChartName(doc, Pers1, Pers1,
                                   "", "")
            Dim txtbox2 As New RichTextBox
            TxtHeightMax = _PrintableHeight - _ActY - 20
            txtHeightNeeded = FillRTFDocumentInTextbox(txtbox2, doc, _PrintableWidth, TxtHeightMax, False)

            If (txtHeightNeeded > 0) Then
                txtbox2.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                _PageHoroskop.Children.Add(txtbox2)
                _ActY += txtHeightNeeded + 20
                somethingfound = True
            End If
        End If

        If (pHor2.HouseSystem >= 0) Then
            ' The house number comes from pHor2's cusps applied to pHor1's longitude for this
            ' object.
            ahouse = mHouse.InHouse(pHor2, pPlanet, pHor1.Planets(pPlanet).Length, False)

            doc = mDBTexte.textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinHaus, pPlanet, ahouse, 0, isEncrypted)

            ' --------- Haus
            If (doc.Length > 0) Then
                ' House texts name the object's owner first and the house owner in the third slot.
                doc = ReplaceChartName(doc, Pers1, Pers1,
                                       Pers2,
                                       "")
                Dim txtbox2 As New RichTextBox
                TxtHeightMax = _PrintableHeight - _ActY
                txtHeightNeeded = FillRTFDocumentInTextbox(txtbox2, doc, _PrintableWidth, TxtHeightMax, False)

                If (txtHeightNeeded > 0) Then
                    txtbox2.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                    _PageHoroskop.Children.Add(txtbox2)
                    _ActY += txtHeightNeeded + 20
                    somethingfound = True
                End If
            End If
        End If

    End Sub

#End Region


End Class
