' A WPF user control that builds interpretation text for one chart from RTF fragments held in the
' text database, fills in person-name placeholders and shows the result in a rich text box. The
' constructor and updateHoroskop store the chart and its type and show an info text. ShowText then
' gathers the general, sign, house, reference and aspect sections for one planet. ShowTextAspekt
' shows a single aspect pair through TextAspekt, which falls back through several aspect
' categories. Every path ends in RenderText, which strips leftover placeholders and loads the RTF.
' The Close and Maximize events leave closing and resizing to the hosting window.
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.io

Public Class UCTexte
    Public Event Close()
    ''' <summary>
    ''' Carries the state after the toggle in comExpand_Click: True means the panel should now be
    ''' maximized.
    ''' </summary>
    Public Event Maximize(ByVal pMaximized As Boolean)
    ''' <summary>
    ''' Set only by updateHoroskop. While it is Nothing, ShowText and the aspect lookups fail when
    ''' they read chart members.
    ''' </summary>
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' Cached chart type. It selects the database text tables and decides which person's name fills
    ''' each placeholder.
    ''' </summary>
    Private _HoroskopType As clHoroskop.eHoroskopType
    Private _Maximized As Boolean

    ''' <summary>
    ''' Sizes the control and paints the sidebar background. If pHoroskop is Nothing it logs and
    ''' returns early, which leaves the chart unset and the text box empty; _Maximized is then still
    ''' False by default.
    ''' </summary>
    Friend Sub New(ByVal pHoroskop As clHoroskop, ByVal pWidth As Single, ByVal pHeight As Single)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        InitLanguage()
        Width = pWidth
        Height = pHeight
        Me.Background = New System.Windows.Media.SolidColorBrush(mGrafikConf.ColorBackgroundSidebar)
        If pHoroskop Is Nothing Then
            mDebug.Logfile("UCTexte\New", "pHoroskop is not defined", 1)
            Exit Sub
        End If
        updateHoroskop(pHoroskop)
        _Maximized = False
    End Sub

    ''' <summary>
    ''' Replaces the chart and resets the display to the general info text instead of re-rendering
    ''' the last planet that was shown.
    ''' </summary>
    Public Sub updateHoroskop(ByVal pHoroskop As clHoroskop)
        _Horoskop = pHoroskop
        _HoroskopType = pHoroskop.HoroskopType
        RenderText(mTexts.Txt(mTexts.eTxt.TextInterpretationInfo))
    End Sub
    Private Sub comClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comClose.Click
        RaiseEvent Close()
    End Sub
    ''' <summary>
    ''' Builds the full text for one planet. Title1 is the general planet text. Title2 is the text
    ''' for the sign, whose number comes from the planet's longitude via GradToTKZeichenNumber.
    ''' </summary>
    Friend Sub ShowText(ByVal pPlanetId As Integer)
        Dim aRefTitle As String = ""
        Dim isEncrypted As Boolean = False
        Dim Title1 As String = mDBTexte.textGetDocument(_HoroskopType, mDBTexte.eTextCategory.PlanetAllgemein, pPlanetId, 0, CStr(0), isEncrypted)
        Dim aZeichenNumber As Integer = mTierkreis.GradToTKZeichenNumber(_Horoskop.Planets(pPlanetId).Length)
        Dim Title2 As String = mDBTexte.textGetDocument(_HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, pPlanetId, aZeichenNumber, CStr(0), isEncrypted)
        Dim Title2Ref As String = ""
        Dim Hausnummer As Integer
        Dim aName2 As String
        Dim Text3 As String
        Dim aName4 As String = ""
        Dim TextAsp As String

        ' Non-radix charts can carry extra reference texts. Each matching reference overwrites
        ' Title2Ref, so only the last match is kept.
        If _HoroskopType <> clHoroskop.eHoroskopType.Radix Then
            For Each textRef As mDBTexte.textRefItem In mDBTexte.textRefReadReference(_HoroskopType, mDBTexte.eTextCategory.PlanetinZeichen, pPlanetId, aZeichenNumber, 0)
                If mDBTexte.CheckReferenz(_Horoskop, textRef, aRefTitle) Then
                    Title2Ref = mDBTexte.textGetDocument(textRef, isEncrypted)
                End If
            Next
        End If

        ' In the sign texts both planet placeholders take the chart's own full name.
        aName2 = _Horoskop.FirstName & " " & _Horoskop.LastName
        Title2 = Title2.Replace("[NAMEPLANET]", aName2.Trim.ToString)
        Title2 = Title2.Replace("[NAMEPLANET1]", aName2.Trim.ToString) 'Transit-Text
        Title2Ref = Title2Ref.Replace("[NAMEPLANET]", aName2.Trim.ToString)
        Title2Ref = Title2Ref.Replace("[NAMEPLANET1]", aName2.Trim.ToString)

        ' Transit, direction and progression place the planet's own longitude in the houses of the
        ' first reference chart, and [NAMEHAUS] becomes that person's name. Synastry takes the
        ' planet from the second reference chart and places it in the first chart's houses, so it
        ' needs two entries in RefHoroskopList. Any other type uses its own houses and one name
        ' for both placeholders.
        If _HoroskopType = clHoroskop.eHoroskopType.Transit Or _HoroskopType = clHoroskop.eHoroskopType.Direktion Or _HoroskopType = clHoroskop.eHoroskopType.Progression Then
            Hausnummer = mHouse.InHouse(_Horoskop.RefHoroskopList(0).RefHoroskop, pPlanetId, _Horoskop.Planets(pPlanetId).Length, False)
            aName2 = _Horoskop.FirstName & " " & _Horoskop.LastName
            aName4 = _Horoskop.RefHoroskopList(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(0).RefHoroskop.LastName
        ElseIf _HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
            Hausnummer = mHouse.InHouse(_Horoskop.RefHoroskopList(0).RefHoroskop, pPlanetId, _Horoskop.RefHoroskopList(1).RefHoroskop.Planets(pPlanetId).Length, False)
            aName2 = _Horoskop.RefHoroskopList(1).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(1).RefHoroskop.LastName
            aName4 = _Horoskop.RefHoroskopList(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(0).RefHoroskop.LastName
        Else
            Hausnummer = mHouse.InHouse(_Horoskop, pPlanetId, _Horoskop.Planets(pPlanetId).Length, False)
            aName2 = _Horoskop.FirstName & " " & _Horoskop.LastName
            aName4 = aName2
        End If
        Text3 = mDBTexte.textGetDocument(_HoroskopType, mDBTexte.eTextCategory.PlanetinHaus, pPlanetId, Hausnummer, CStr(0), isEncrypted)
        Text3 = Text3.Replace("[NAMEPLANET]", aName2.Trim.ToString)
        Text3 = Text3.Replace("[NAMEPLANET1]", aName2.Trim.ToString) 'Transit-Text
        Text3 = Text3.Replace("[NAMEHAUS]", aName4.Trim.ToString)

        Dim Text3Ref As String = ""
        If _HoroskopType <> clHoroskop.eHoroskopType.Radix Then
            For Each textRef As mDBTexte.textRefItem In mDBTexte.textRefReadReference(_HoroskopType, mDBTexte.eTextCategory.PlanetinHaus, pPlanetId, Hausnummer, 0)
                If mDBTexte.CheckReferenz(_Horoskop, textRef, aRefTitle) Then
                    Text3Ref = mDBTexte.textGetDocument(textRef, isEncrypted)
                End If
            Next
        End If
        ' The names are cleared here, so placeholders in the house reference text are replaced
        ' with nothing.
        aName2 = ""
        aName4 = ""
        Text3Ref = Text3Ref.Replace("[NAMEPLANET]", aName2.Trim.ToString)
        Text3Ref = Text3Ref.Replace("[NAMEPLANET1]", aName2.Trim.ToString)
        Text3Ref = Text3Ref.Replace("[NAMEHAUS]", aName4.Trim.ToString)

        Dim AspText As String = ""
        Dim plid As Integer
        ' Runs only with a text license. It collects the aspect text between this planet and every
        ' object id from 1 to maxObjectExtendedPlanets. Ids with no aspect return an empty string
        ' and are skipped.
        If mLicense.LicenseIsAllowed(mLicense.eFeature.Text) Then
            'Alle Aspekte
            For plid = 1 To mObjects.maxObjectExtendedPlanets
                TextAsp = TextAspekt(pPlanetId, plid)
                If TextAsp.Length > 0 Then
                    AspText = mRTFManipulate.concatenateRTFDocuments(AspText, TextAsp, False)
                End If
            Next

        End If

        ' aName2 and aName1 stay empty, so the placeholder replacements after the loop simply
        ' remove those tags.
        Dim Aspekte As String = ""
        aName2 = ""
        Dim aName1 As String = ""
        If _HoroskopType <> clHoroskop.eHoroskopType.Radix Then
            Dim title4 As String = ""
            ' Scans all reference entries of this chart type. An AspektwiederholungAllgemein entry
            ' supplies the heading, and any other entry that passes CheckReferenz replaces
            ' Aspekte, with [TITEL] filled from aRefTitle. The heading is prepended only when some
            ' aspect text was found.
            For Each textRef As mDBTexte.textRefItem In mDBTexte.textRefReadReference(_HoroskopType, mDBTexte.eTextCategory.non, 0, 0, 0)
                If textRef.Category = mDBTexte.eTextCategory.AspektwiederholungAllgemein Then
                    title4 = mDBTexte.textGetDocument(textRef, isEncrypted)
                Else
                    If mDBTexte.CheckReferenz(_Horoskop, textRef, aRefTitle) Then
                        Aspekte = mDBTexte.textGetDocument(textRef, isEncrypted)
                        Aspekte = Aspekte.Replace("[TITEL]", aRefTitle)
                    End If
                End If
            Next
            If Aspekte.Length > 0 Then
                Aspekte = mRTFManipulate.concatenateRTFDocuments(title4, Aspekte, False)
            End If
        End If
        Aspekte = Aspekte.Replace("[NAMEPLANET]", aName2.Trim.ToString)
        Aspekte = Aspekte.Replace("[NAMEPLANET1]", aName2.Trim.ToString)
        Aspekte = Aspekte.Replace("[NAMEPLANETTRANSIT]", aName1.Trim.ToString)
        Aspekte = Aspekte.Replace("[NAMEPLANET2]", aName1.Trim.ToString)

        ' Without a text license only the Sun gets the full text; every other planet shows the
        ' lite notice. The lookups above still run before this check.
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.Text) Then
            If pPlanetId <> mObjects.objID_Sonne Then
                RenderText(mTexts.Txt(mTexts.eTxt.TextInterpretationLite))
                Exit Sub
            End If
        End If

        ' The section order here is the display order: general, sign, house, sign reference,
        ' house reference, aspects, chart-type notes.
        TextAsp = mRTFManipulate.concatenateRTFDocuments(Title1, Title2, True)
        ' Title1 and Title2 are always joined, even when empty. The later sections are appended
        ' only when non-empty. The True flag here differs from the False used when joining aspect
        ' texts to each other.
        If Text3.Length > 0 Then
            TextAsp = mRTFManipulate.concatenateRTFDocuments(TextAsp, Text3, True)
        End If
        If Title2Ref.Length > 0 Then
            TextAsp = mRTFManipulate.concatenateRTFDocuments(TextAsp, Title2Ref, True)
        End If
        If Text3Ref.Length > 0 Then
            TextAsp = mRTFManipulate.concatenateRTFDocuments(TextAsp, Text3Ref, True)
        End If
        If AspText.Length > 0 Then
            TextAsp = mRTFManipulate.concatenateRTFDocuments(TextAsp, AspText, True)
        End If
        If Aspekte.Length > 0 Then
            TextAsp = mRTFManipulate.concatenateRTFDocuments(TextAsp, Aspekte, True)
        End If

        RenderText(TextAsp)
    End Sub
    ''' <summary>
    ''' The arguments are passed in swapped order: pPlanet2 becomes TextAspekt's first planet.
    ''' </summary>
    Friend Sub ShowTextAspekt(ByVal pPlanet1 As Integer, ByVal pPlanet2 As Integer)
        Dim aText As String = TextAspekt(pPlanet2, pPlanet1)
        RenderText(aText)
    End Sub
    ''' <summary>
    ''' Returns the first non-empty text from a fallback chain, with [TITEL] replaced by a title
    ''' line. The chain tries the exact aspect type, then 16 for harmonious or 17 for disharmonious,
    ''' then 18 for a main aspect, then 15. Example: a non-main harmonious aspect with no specific
    ''' text tries Aspect, 16, 16 again, then 15. Without a text license the lite notice comes back
    ''' at once.
    ''' </summary>
    Private Function TextAspekt(ByVal pPlanet1 As Integer, ByVal pPlanet2 As Integer) As String
        Dim Tx As String = ""
        Dim aTitle As String

        'Not licensed?
        If Not mLicense.LicenseIsAllowed(mLicense.eFeature.Text) Then
            Return mTexts.Txt(mTexts.eTxt.TextInterpretationLite)
        End If


        'Aspekt vorhanden?
        Dim Aspect As Integer = mDBTexte.CheckAspekt(_Horoskop, pPlanet2, pPlanet1, 0)
        ' A result of zero or less means the pair has no aspect, and the empty string lets
        ' ShowText skip the pair.
        If Aspect <= 0 Then Return ""

        'Titelzeile erzeugen
        aTitle = mAspekte.AspektName(Aspect) & " " & mObjects.getName(pPlanet1) & " - " & mObjects.getName(pPlanet2)

        'Haupttext anzeigen
        Tx = getTextAspect(pPlanet1, pPlanet2, Aspect)


        If Tx.Length > 0 Then
            Tx = Tx.Replace("[TITEL]", aTitle)
            Return Tx
        End If

        'Harmonisch / Disharmonisch
        Dim at As Integer
        If CBool(mAspekte.AspektIsHarmonisch(Aspect, 0, 0)) Then
            at = 16
        Else
            at = 17
        End If
        Tx = getTextAspect(pPlanet1, pPlanet2, at)

        If Tx.Length > 0 Then
            Tx = Tx.Replace("[TITEL]", aTitle)
            Return Tx
        End If

        'Hauptaspekt
        If mAspekte.IsHauptaspekt(Aspect) Then
            at = 18
        End If
        Tx = getTextAspect(pPlanet1, pPlanet2, at)

        If Tx.Length > 0 Then
            Tx = Tx.Replace("[TITEL]", aTitle)
            Return Tx
        End If

        'Allgemein
        Tx = getTextAspect(pPlanet1, pPlanet2, 15)

        If Tx.Length > 0 Then
            Tx = Tx.Replace("[TITEL]", aTitle)
            Return Tx
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Looks up the text for the pair in the given order and picks names by chart type.
    ''' [NAMEPLANET] and [NAMEPLANET1] take aName2, while [NAMEPLANETTRANSIT] and [NAMEPLANET2] take
    ''' aName1. If nothing is found, all results are empty.
    ''' </summary>
    Private Function getTextAspect(ByVal pPlanet1 As Integer, ByVal pPlanet2 As Integer, ByVal AspType As Integer) As String
        Dim aText As String = ""
        Dim isEncrypted As Boolean = False
        Dim aName1 As String = ""
        Dim aName2 As String = ""

        'Aspekt Planet1-Planet2
        aText = mDBTexte.textGetDocument(_HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanet1, pPlanet2, CStr(AspType), isEncrypted)

        If aText.Length > 0 Then
            If _HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                aName2 = _Horoskop.RefHoroskopList(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(0).RefHoroskop.LastName
                aName1 = _Horoskop.RefHoroskopList(1).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(1).RefHoroskop.LastName
            ElseIf _HoroskopType = clHoroskop.eHoroskopType.Direktion Or _HoroskopType = clHoroskop.eHoroskopType.Progression Or _HoroskopType = clHoroskop.eHoroskopType.Transit Then
                aName1 = _Horoskop.FirstName & " " & _Horoskop.LastName
                aName2 = _Horoskop.RefHoroskopList(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(0).RefHoroskop.LastName
            Else
                aName2 = _Horoskop.FirstName & " " & _Horoskop.LastName
                aName1 = aName2
            End If
        ElseIf Not _HoroskopType = clHoroskop.eHoroskopType.Direktion And Not _HoroskopType = clHoroskop.eHoroskopType.Progression And Not _HoroskopType = clHoroskop.eHoroskopType.Transit Then 'ACHTUNG FUNKTIONIERT NUR FÜR RADIX
            aText = mDBTexte.textGetDocument(_HoroskopType, mDBTexte.eTextCategory.PlanetAspektPlanet, pPlanet2, pPlanet1, CStr(AspType), isEncrypted)
            If aText.Length > 0 Then
                If _HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                    aName1 = _Horoskop.RefHoroskopList(0).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(0).RefHoroskop.LastName
                    aName2 = _Horoskop.RefHoroskopList(1).RefHoroskop.FirstName + " " + _Horoskop.RefHoroskopList(1).RefHoroskop.LastName
                Else
                    aName2 = _Horoskop.FirstName & " " & _Horoskop.LastName
                    aName1 = aName2
                End If
            End If
        End If
        aText = aText.Replace("[NAMEPLANET]", aName2.Trim.ToString)
        aText = aText.Replace("[NAMEPLANET1]", aName2.Trim.ToString)
        aText = aText.Replace("[NAMEPLANETTRANSIT]", aName1.Trim.ToString)
        aText = aText.Replace("[NAMEPLANET2]", aName1.Trim.ToString)

        Return aText
    End Function
    ''' <summary>
    ''' An empty input becomes the not-found message. Every known placeholder still left is removed
    ''' so raw tags never show. The string is encoded as UTF-8 and loaded as RTF over the whole
    ''' document, replacing what was there.
    ''' </summary>
    Private Sub RenderText(ByVal Tx As String)
        If Tx.Length <= 0 Then Tx = mTexts.Txt(mTexts.eTxt.MsgTextNotFound)

        Tx = Tx.Replace("[TITEL]", "")
        Tx = Tx.Replace("[NAMEPLANET]", "")
        Tx = Tx.Replace("[NAMEPLANET1]", "")
        Tx = Tx.Replace("[NAMEHAUS]", "")
        Tx = Tx.Replace("[NAMEPLANETTRANSIT]", "")
        Tx = Tx.Replace("[NAMEPLANET2]", "")

        Dim bytes As Byte() = New System.Text.UTF8Encoding().GetBytes(Tx)
        Dim m As MemoryStream = New MemoryStream(bytes)
        Try
            Dim aTextRange As New TextRange(TextBoxMain.Document.ContentStart, TextBoxMain.Document.ContentEnd)
            aTextRange.Load(m, System.Windows.DataFormats.Rtf)
        Catch ex As System.Exception
            ' A load failure, such as malformed RTF, is shown in a message box and not thrown, so
            ' the earlier content may stay visible.
            System.Windows.MessageBox.Show(ex.Message, "UCTexte\RenderText")
        End Try
    End Sub
    ''' <summary>
    ''' Flips the state, then shows a down arrow when maximized and an up arrow otherwise. The host
    ''' does the resizing when it handles Maximize.
    ''' </summary>
    Private Sub comExpand_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comExpand.Click
        Dim myImage As New Image
        Dim myBitmapImage As New System.Windows.Media.Imaging.BitmapImage()
        myBitmapImage.BeginInit()
        _Maximized = Not _Maximized
        If _Maximized Then
            myBitmapImage.UriSource = New Uri("Images\ArrowDown.gif", UriKind.Relative)
        Else
            myBitmapImage.UriSource = New Uri("Images\ArrowUp.gif", UriKind.Relative)
        End If
        myBitmapImage.EndInit()
        myImage.Source = myBitmapImage
        comExpand.Content = myImage
        RaiseEvent Maximize(_Maximized)
    End Sub
    ''' <summary>
    ''' Reads the aspect type from layer 0 of the chart's aspect matrix and tries the reversed pair
    ''' if the first lookup gives zero or less. It then builds a title such as aspect name, planet
    ''' one, dash, planet two.
    ''' </summary>
    Private Function ReplaceAspektTitel(ByVal pTx As String, ByVal pPlanetID1 As Integer, ByVal pPlanetID2 As Integer) As String
        Dim aAspect As Integer = _Horoskop.Aspects(pPlanetID1, pPlanetID2, 0).AspectType
        If aAspect <= 0 Then aAspect = _Horoskop.Aspects(pPlanetID2, pPlanetID1, 0).AspectType
        Dim aTitel As String = mAspekte.AspektName(aAspect) & " " & mObjects.getName(pPlanetID1) & " - " & mObjects.getName(pPlanetID2)
        Return pTx.Replace("[TITEL]", aTitel)
    End Function

    ''' <summary>
    ''' Sets the button tooltips from the text table. The constructor calls it, and it can be called
    ''' again to apply a new language.
    ''' </summary>
    Friend Sub InitLanguage()
        Me.comClose.ToolTip = mTexts.Txt(mTexts.eTxt.DiaClose)
        Me.comExpand.ToolTip = mTexts.Txt(mTexts.eTxt.WindowExpand)
    End Sub

End Class
