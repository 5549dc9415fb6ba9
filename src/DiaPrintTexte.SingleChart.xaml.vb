' Builds the text section of a single-chart printout by stacking rich-text blocks onto fixed
' pages. DrawAllSingleChart covers three passes in order: the four angles (only with a house
' system and outside the lite version), then each active planet up to a limit, then one page of
' general reference texts for chart types other than Radix and Relokation. For each block it
' fetches an RTF document from the text database, fills the chart-name placeholders, lays the
' document into a RichTextBox at the current _ActY, and advances _ActY by the measured height plus
' 20. The fields _PageHoroskop, _ActY and _Seite carry the current page between NewPage and this
' method. A page that ends up with no text is cleared, dropped and removed from the page count.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class DiaPrintTexte
    Inherits System.Windows.Window



#Region "Variables"

    ''' <summary>
    ''' Chart whose planets, houses, aspects and reference charts supply every index used to look up
    ''' texts below.
    ''' </summary>
    Private _Horoskop As clHoroskop         'to print

    ''' <summary>
    ''' Set to Nothing whenever a page opened by NewPage receives no text block, so later code must
    ''' not assume it still holds a page after an empty pass.
    ''' </summary>
    Private _PageHoroskop As FixedPage 'one single page in a docu
    ''' <summary>
    ''' Upper limit for placing text; the height offered to each block is this value minus _ActY,
    ''' sometimes minus a further 20.
    ''' </summary>
    Private _PrintableHeight As Single       'printable height of page
    ''' <summary>
    ''' Passed unchanged as the width to FillRTFDocumentInTextbox for every block, so all texts are
    ''' wrapped to the same column width.
    ''' </summary>
    Private _PrintableWidth As Single        'printable width of page
    ''' <summary>
    ''' Vertical cursor on the current page: each block's top margin is set to this value, then it
    ''' grows by the block height plus a gap of 20.
    ''' </summary>
    Private _ActY As Single                  'actual position
    ''' <summary>
    ''' Lowered by one each time an empty page is discarded, so dropped pages do not stay counted.
    ''' </summary>
    Private _Seite As Integer          'counter 

    ''' <summary>
    ''' When True, the angle pass and the general-text pass are skipped and the planet pass stops at
    ''' the Sun's object ID.
    ''' </summary>
    Private _LiteVersion As Boolean         'is this Aquarius 3 Lite?

#End Region

    ''' <summary>
    ''' Draws every interpretation page for one chart; relies on _Horoskop, the printable size and
    ''' the page fields being set before it runs, and on NewPage to supply _PageHoroskop for each
    ''' new page.
    ''' </summary>
    Private Sub DrawAllSingleChart()
        Dim mText As String
        ' Filled through CheckReferenz and reused as the title that replaces [TITEL] in the
        ' general reference texts.
        Dim mRefTitel As String = ""
        ' Handed to every textGetDocument call and never read here.
        Dim isEncrypted As Boolean = False
        ' Tracks whether the current angle page received at least one text block; reset for each
        ' angle.
        Dim mPageIsPrepared As Boolean = False
        'this function will
        '              add one page with planet overall text
        '              add one page with planet in sign text
        '              add one page with planet in sign reference interpretations
        '              add one page with planet in house text
        Const objRef1 As Integer = 0
        ' Reference items come from textRefReadReference and are each screened by CheckReferenz
        ' before their text is fetched.
        Dim aRefText As mDBTexte.textRefItem
        Dim aRefTextList As List(Of mDBTexte.textRefItem)
        Dim mTextbox As RichTextBox
        Dim mTextboxDocuToAdd As String
        Dim mTextHeightToFill As Single
        Dim mTextHeight As Single
        ' Highest object ID handled by the planet pass.
        Dim mGrenzwert As Integer
        ' Holds the house number that the planet occupies, used as the key for house texts and
        ' house references.
        Dim hsys As Integer
        Dim planet1 As Integer
        Dim planet2 As Integer

        ' Leaves 10 units of space before the first title.
        _ActY += 10

        'PLANET TEXTS FOR ANGLES
        If (_Horoskop.HouseSystem >= 0) And (_LiteVersion = False) Then
            ' Iterates every object ID from AC up to IC, so this pass relies on the angle IDs
            ' lying in that one range; each angle gets its own page.
            For i As Integer = mObjects.objID_AC To mObjects.objID_IC 'for all angles
                mPageIsPrepared = False

                'add one page for planet sign, house and angle text
                NewPage(ePageFormat.A4Portrait, False, False)

                'add title
                DrawPlanetTitle(i)

                'PLANET GENERAL TEXT
                mTextboxDocuToAdd = textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAllgemein, i, 0, objRef1, isEncrypted)
                ' An empty document means no text is stored for this key, and then no textbox is
                ' placed.
                If (mTextboxDocuToAdd.Length > 0) Then
                    mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", "")
                    mTextbox = New RichTextBox
                    ' Worked example: with a printable height of 1000 and _ActY at 110 the block
                    ' may use up to 870 units.
                    mTextHeightToFill = _PrintableHeight - _ActY - 20

                    ' The returned height is the space the text actually took; zero or less means
                    ' nothing was laid out and the block is skipped.
                    mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))

                    If mTextHeight > 0 Then
                        ' Positions the block by margin only: left is the configured print border
                        ' scaled by sc(), top is the cursor.
                        mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(mTextbox)
                        ' The gap of 20 after each block keeps consecutive texts apart; the next
                        ' block's available height shrinks accordingly.
                        _ActY += mTextHeight + 20
                        mPageIsPrepared = True
                    End If
                End If

                'PLANET-SIGN TEXT
                mText = textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, i, mTierkreis.GradToTKZeichenNumber(_Horoskop.Planets(i).Length), objRef1, isEncrypted)
                ' The sign key is derived from the angle's ecliptic length through
                ' GradToTKZeichenNumber.
                If (mText.Length > 0) Then
                    mText = ReplaceChartName(mText, "", "", "", "")
                    mTextbox = New RichTextBox
                    mTextHeightToFill = _PrintableHeight - _ActY - 20
                    mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mText, _PrintableWidth, mTextHeightToFill, False))
                    If mTextHeight > 0 Then
                        mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                        _PageHoroskop.Children.Add(mTextbox)
                        _ActY += mTextHeight + 20
                        mPageIsPrepared = True
                    End If
                End If

                'do reference texts
                If _Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Radix Then
                    'REFERENCE text planet-sign
                    aRefTextList = textRefReadReference(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, i, mTierkreis.GradToTKZeichenNumber(_Horoskop.Planets(i).Length), objRef1)

                    ' A Nothing list means no references exist for this key and the whole
                    ' reference step is skipped.
                    If Not aRefTextList Is Nothing Then
                        For Each aRefText In aRefTextList
                            ' Only references that CheckReferenz accepts for this chart are
                            ' printed; the others are ignored without a message.
                            If CheckReferenz(_Horoskop, aRefText, mRefTitel) Then

                                mTextbox = New RichTextBox
                                mTextHeightToFill = _PrintableHeight - _ActY - 20
                                mTextboxDocuToAdd = textGetDocument(aRefText, isEncrypted)
                                ' Reference texts that come back empty are skipped, so an accepted
                                ' reference can still add nothing to the page.
                                If mTextboxDocuToAdd.Length > 0 Then
                                    mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", "")
                                    mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))
                                    If mTextHeight > 0 Then
                                        mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                                        _PageHoroskop.Children.Add(mTextbox)
                                        _ActY = _ActY + mTextHeight + 20
                                        mPageIsPrepared = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                'planet notification if empty
                If (mPageIsPrepared = False) Then

                    ' Discards the page opened for this angle because no block was added, leaving
                    ' _PageHoroskop as Nothing until the next NewPage.
                    _PageHoroskop.Children.Clear()
                    _PageHoroskop = Nothing
                    ' Keeps the page counter in step with the pages actually kept.
                    _Seite -= 1
                End If
            Next
        End If

        'PLANET TEXTS FOR EACH OBJECT  - Even in relocation text
        'if LiteVersion then only for Sun
        mGrenzwert = mObjects.maxObjectExtendedPlanetsArabic
        ' Lite limit; with the Sun's ID as the bound the loop runs from 1 up to that ID only.
        If _LiteVersion Then mGrenzwert = mObjects.objID_Sonne
        ' Object IDs start at 1 and run to the limit; angle IDs inside that range are skipped
        ' because the angle pass handles them.
        For i As Integer = 1 To mGrenzwert 'for all planets
            'setting mark if there is a Planet with something to print
            Dim PageHasAnythingToPrint As Boolean = False

            ' Excludes the four angles by exact ID, independent of whether the angle pass ran.
            If Not (i = mObjects.objID_AC Or i = mObjects.objID_MC Or i = mObjects.objID_DC Or i = mObjects.objID_IC) Then
                ' Proceeds only when the planet is active in the chart and its length is not
                ' negative; a negative length is treated as no valid position.
                If Not (Not _Horoskop.HoroskopPlanetActive(i) Or _Horoskop.Planets(i).Length < 0) Then

                    'add one page for planet sign, house and angle text
                    NewPage(ePageFormat.A4Portrait, False, False)

                    'space for title
                    _ActY += 10

                    'add title
                    DrawPlanetTitle(i)

                    'series of progressBar
                    ProgressBarTexte.Value = i

                    ' Processes pending window messages so the new progress value can be shown
                    ' while this long loop runs.
                    System.Windows.Forms.Application.DoEvents()

                    'PLANET GENERAL TEXT
                    mTextboxDocuToAdd = textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetAllgemein, i, 0, objRef1, isEncrypted)
                    If (mTextboxDocuToAdd.Length > 0) Then
                        mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", "")

                        mTextbox = New RichTextBox
                        ' This block and the house text are offered the full remaining height,
                        ' without the extra 20 subtracted elsewhere.
                        mTextHeightToFill = _PrintableHeight - _ActY
                        mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))

                        If mTextHeight > 0 Then
                            mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                            _PageHoroskop.Children.Add(mTextbox)
                            _ActY += mTextHeight + 20
                            PageHasAnythingToPrint = True
                        End If
                    End If

                    'PLANET-SIGN TEXT
                    mTextboxDocuToAdd = textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, i, mTierkreis.GradToTKZeichenNumber(_Horoskop.Planets(i).Length), objRef1, isEncrypted)
                    If (mTextboxDocuToAdd.Length > 0) Then
                        mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", "")

                        mTextbox = New RichTextBox
                        mTextHeightToFill = _PrintableHeight - _ActY - 20
                        mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))
                        If mTextHeight > 0 Then
                            mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                            _PageHoroskop.Children.Add(mTextbox)
                            _ActY += mTextHeight + 20
                            PageHasAnythingToPrint = True
                        End If
                    End If

                    'do reference planet-sign
                    aRefTextList = textRefReadReference(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, i, mTierkreis.GradToTKZeichenNumber(_Horoskop.Planets(i).Length), objRef1)

                    If Not aRefTextList Is Nothing Then
                        For Each aRefText In aRefTextList
                            If CheckReferenz(_Horoskop, aRefText, mRefTitel) Then

                                mTextbox = New RichTextBox
                                mTextHeightToFill = _PrintableHeight - _ActY - 20
                                mTextboxDocuToAdd = textGetDocument(aRefText, isEncrypted)
                                If mTextboxDocuToAdd.Length > 0 Then
                                    mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", "")
                                    mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))
                                    If mTextHeight > 0 Then
                                        mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                                        _PageHoroskop.Children.Add(mTextbox)
                                        _ActY = _ActY + mTextHeight + 20
                                        PageHasAnythingToPrint = True
                                    End If
                                End If
                            End If
                        Next
                    End If

                    'PLANET-HOUSE TEXT
                    If _Horoskop.HouseSystem >= 0 Then
                        ' Finds the house holding the planet's length; the result is the second
                        ' key of the house text and its references.
                        hsys = mHouse.InHouse(_Horoskop, i, _Horoskop.Planets(i).Length, False)
                        mTextboxDocuToAdd = textGetDocument(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinHaus, i, hsys, objRef1, isEncrypted)
                        If (mTextboxDocuToAdd.Length > 0) Then
                            mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", "")

                            mTextbox = New RichTextBox
                            mTextHeightToFill = _PrintableHeight - _ActY
                            mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))
                            If mTextHeight > 0 Then
                                mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                                _PageHoroskop.Children.Add(mTextbox)
                                _ActY += mTextHeight + 20
                                PageHasAnythingToPrint = True
                            End If
                        End If

                        'do reference planet-house
                        aRefTextList = textRefReadReference(_Horoskop.HoroskopType, mDBTexte.eTextCategory.PlanetinHaus, i, hsys, objRef1)

                        If Not aRefTextList Is Nothing Then
                            For Each aRefText In aRefTextList
                                If CheckReferenz(_Horoskop, aRefText, mRefTitel) Then

                                    mTextbox = New RichTextBox
                                    mTextHeightToFill = _PrintableHeight - _ActY - 20
                                    mTextboxDocuToAdd = textGetDocument(aRefText, isEncrypted)
                                    If mTextboxDocuToAdd.Length > 0 Then
                                        mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", "")
                                        mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))
                                        If mTextHeight > 0 Then
                                            mTextbox.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                                            _PageHoroskop.Children.Add(mTextbox)
                                            _ActY = _ActY + mTextHeight + 20
                                            PageHasAnythingToPrint = True
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If 'house


                    'planet-planet aspects
                    'do reference aspect planet-planet
                    For otherPlanet As Integer = 1 To mObjects.maxObjectExtendedPlanetsArabic
                        planet1 = i
                        planet2 = otherPlanet
                        ' Aspect type 0 means no aspect between the pair, and every later filter
                        ' sets it to 0 to suppress the text.
                        Dim aspek1 As Integer = _Horoskop.Aspects(planet1, planet2, 0).AspectType
                        'Check orbis
                        If (aspek1 <> 0) Then If CSng((mPlaneten.GetPlanetOrbis(planet1) + mPlaneten.GetPlanetOrbis(planet2)) / 2 * (mAspekte.AspekteHoroskoptypOrbisPercent(aspek1) / 100.0)) < _Horoskop.Aspects(planet1, planet2, 0).Orbis Then aspek1 = 0
                        'Check activity
                        If (aspek1 <> 0) Then If (Not mPlaneten.IsActive(planet1) Or Not mPlaneten.IsActive(planet2) Or Not mAspekte.AspekteHoroskoptypActive(aspek1)) Then aspek1 = 0
                        'check aspectrepetition
                        If (aspek1 <> 0) Then
                            ' The repetition check runs only when the chart has reference charts;
                            ' otherwise the filtered aspect is printed as is.
                            If _Horoskop.RefHoroskopList.Count > 0 Then
                                ' The reference chart used for the comparison is chosen by
                                ' RefHoroskopIndexForAspektwiederholung, so that index must be
                                ' within the list.
                                Dim z_ref As clHoroskop.sRefHoroskopItem = _Horoskop.RefHoroskopList.Item(_Horoskop.RefHoroskopIndexForAspektwiederholung)

                                Dim maxOr As Integer = z_ref.RefHoroskop.Aspects(planet1, planet2, 0).Orbis
                                Dim aspek2 As Integer = z_ref.RefHoroskop.Aspects(planet1, planet2, 0).AspectType
                                ' The same pair is tested in the reference chart with the same orb
                                ' formula; the allowed orb here uses the percentage of aspek1.
                                If (CSng((mPlaneten.GetPlanetOrbis(planet1) + mPlaneten.GetPlanetOrbis(planet2)) / 2 * (mAspekte.AspekteHoroskoptypOrbisPercent(aspek1) / 100.0)) < maxOr) Then aspek2 = 0
                                If (Not mPlaneten.IsActive(planet1) Or Not mPlaneten.IsActive(planet2) Or Not mAspekte.AspekteHoroskoptypActive(aspek2)) Then aspek2 = 0
                                ' CheckAspektWiederholung compares the aspect here with the one in
                                ' the reference chart; when it returns False the aspect text is
                                ' left out.
                                If Not mAspekte.CheckAspektWiederholung(aspek1, aspek2, True) Then aspek1 = 0
                            End If
                        End If

                        If (aspek1 <> 0) Then
                            Dim mTextbox3 As RichTextBox = New RichTextBox
                            mTextHeightToFill = _PrintableHeight - _ActY
                            mTextboxDocuToAdd = GetAspektText(planet1, planet2, aspek1)
                            If (mTextboxDocuToAdd.Length > 0) Then
                                ' The last argument carries a title built from aspect name and
                                ' both object names, for example the aspect name followed by the
                                ' two planet names joined by a dash.
                                mTextboxDocuToAdd = ReplaceChartName(mTextboxDocuToAdd, "", "", "", mAspekte.AspektName(aspek1) & " " & mObjects.getName(planet1) & " - " & mObjects.getName(planet2))

                                mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox3, mTextboxDocuToAdd, _PrintableWidth, mTextHeightToFill, False))
                                If mTextbox3 IsNot Nothing And mTextHeight > 0 Then
                                    mTextbox3.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                                    _PageHoroskop.Children.Add(mTextbox3)
                                    _ActY += mTextHeight + 20
                                    PageHasAnythingToPrint = True
                                End If
                            End If
                        End If
                    Next

                    'planet notification if empty
                    If (PageHasAnythingToPrint = False) Then
                        ' Removes the page of a planet that yielded no text at all, so only
                        ' planets with content produce pages.
                        _PageHoroskop.Children.Clear()
                        _PageHoroskop = Nothing
                        _Seite -= 1
                    End If

                End If 'planetactive
            End If 'not homesystem
        Next

        'GENERAL TEXTS - For relocation and dual chart one page - not in LiteVersion
        If ((_Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Radix) And (_Horoskop.HoroskopType <> clHoroskop.eHoroskopType.Relokation) And (_LiteVersion = False)) Then
            ' Stays False unless the combined general text is actually placed, which decides
            ' whether this page is kept.
            Dim pageprinted As Boolean = False
            NewPage(ePageFormat.A4Portrait, False, False)
            ' Space reserved above the general texts, matching the planet pages.
            _ActY += 10 'space for title

            Dim mTextGeneralAspect As String = ""
            Dim aspektRepetitionGenText As String = ""
            Dim mText0 As String = ""

            Dim aRefTextText As mDBTexte.textRefItem
            Dim aRefTextListText As List(Of mDBTexte.textRefItem)
            'planet planet
            aRefTextListText = textRefReadReference(_Horoskop.HoroskopType, mDBTexte.eTextCategory.non, 0, 0, 0)
            If Not aRefTextListText Is Nothing Then
                For Each aRefTextText In aRefTextListText
                    ' Items of the aspect-repetition category supply the introduction text; all
                    ' other items are screened and collected as general texts.
                    If aRefTextText.Category = mDBTexte.eTextCategory.AspektwiederholungAllgemein Then
                        aspektRepetitionGenText = textGetDocument(aRefTextText, isEncrypted)
                        If (aspektRepetitionGenText.Length < 1) Then
                            ' A missing introduction only raises a message; processing continues
                            ' and the general texts are still printed without it.
                            MessageBox.Show("Text Notification: general text for aspect repetition not found", "DiaPrintTexte\DrawAll")
                        End If
                    Else
                        If CheckReferenz(_Horoskop, aRefTextText, mRefTitel) Then
                            mTextboxDocuToAdd = textGetDocument(aRefTextText, isEncrypted)
                            ' Each accepted text is appended to the running RTF document, with
                            ' [TITEL] replaced by the title CheckReferenz left in mRefTitel.
                            If mTextboxDocuToAdd.Length > 0 Then mTextGeneralAspect = concatenateRTFDocuments(mTextGeneralAspect, mTextboxDocuToAdd.Replace("[TITEL]", mRefTitel), False)
                        End If
                    End If
                Next
            End If
            ' The introduction is printed only together with at least one general text; on its own
            ' it does not fill the page.
            If mTextGeneralAspect.Length > 0 Then
                ' Places the introduction before the collected general texts in one combined
                ' document.
                mText0 = concatenateRTFDocuments(aspektRepetitionGenText, mTextGeneralAspect, False)
                mText0 = ReplaceChartName(mText0, "", "", "", "")

                Dim mTextbox2 As RichTextBox = New RichTextBox
                ' The whole combined document goes into one textbox, so its height is limited to
                ' what remains on this single page.
                mTextHeightToFill = _PrintableHeight - _ActY
                mTextHeight = CSng(FillRTFDocumentInTextbox(mTextbox2, mText0, _PrintableWidth, mTextHeightToFill, False))
                If (mTextbox2 IsNot Nothing And mTextHeight > 0) Then
                    mTextbox2.Margin = New Thickness(mGrafikConf.ZoPrintBorderLeft * sc(), _ActY, 0, 0)
                    _PageHoroskop.Children.Add(mTextbox2)
                    _ActY += mTextHeight + 20
                    pageprinted = True
                End If
            End If

            'planet notification if empty
            If (pageprinted = False) Then
                ' Drops the general page when nothing was placed, mirroring the handling of empty
                ' angle and planet pages.
                _PageHoroskop.Children.Clear()
                _PageHoroskop = Nothing
                _Seite -= 1
            End If
        End If

    End Sub


End Class
