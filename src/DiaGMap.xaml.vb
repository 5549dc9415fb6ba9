' A WPF dialog that shows a local map page in a browser control and waits for the page to hand
' over an address line through the clipboard, as text that starts with "AQ3Loc:". The constructor
' clears the clipboard and starts a timer that polls it. Loaded checks the internet connection and
' loads the page, and Unloaded stops the timer. Each message is parsed into coordinates, country
' and place, matched against the country and place lookups, and completed through follow-up
' dialogs where needed. On success the place details are shown, and Changes, SelectedCountryCode
' and SelectedOrtID are set for the caller to read after closing.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Net
Imports System.Windows

Public Class DiaGMap

  Public SelectedCountryCode As String                'kann nach dem Aufruf ausgewertet werden.
  Public SelectedOrtID As Integer                     'kann nach dem Aufruf ausgewertet werden.
  ''' <summary>
  ''' Becomes True only at the end of a fully successful ProcessAddress. Cancel sets it back to
  ''' False, while OK leaves it as it is.
  ''' </summary>
  Public Changes As Boolean

  Private clTimer As New System.Windows.Threading.DispatcherTimer
  ''' <summary>
  ''' The current culture's decimal separator. ParseAddressLine swaps "." for it because CDbl parses
  ''' using the current culture.
  ''' </summary>
  Private Dezimalkomma As String

  Friend Sub New()
    InitializeComponent()
    ' Runs right after InitializeComponent, because the labels and buttons it captions exist only
    ' from then on.
    InitLanguage()
    Dezimalkomma = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    Changes = False
    ' Clearing first means text already on the clipboard before the dialog opened is never taken
    ' as a message.
    Clipboard.Clear()
    ' A zero interval makes the timer tick again as soon as the dispatcher gets to it, so the
    ' clipboard is polled continuously until Unloaded stops the timer.
    clTimer.Interval = New TimeSpan(0, 0, 0)
    AddHandler clTimer.Tick, AddressOf clTimer_Tick
    clTimer.Start()
  End Sub

  Private Sub DiaGMap_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    ' The check runs synchronously, so the window waits for the test request to finish. Return
    ' keeps a closed window from navigating.
    If Not IsConnectionAvailable() Then
      MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgNoInternet), mTexts.Txt(mTexts.eTxt.MsgInternetConnection))
      Me.Close()
      Return
    End If
    Dim NaviPath As String = My.Application.Info.DirectoryPath & "\Aq3GMap.html"
    Try
      myBrowser.Navigate(New Uri(NaviPath))
    Catch ex As Exception
      MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgNoInternet), mTexts.Txt(mTexts.eTxt.MsgInternetConnection))
    End Try

  End Sub

  ''' <summary>
  ''' Reading of the clipboard message format; the "|" and "," splitting is done by
  ''' ParseAddressLine.
  ''' </summary>
  Private Sub clTimer_Tick(sender As Object, e As System.EventArgs)
    'Prozediert Nachrichten die über den clipboard übergeben werden.
    'Das Format muss sein: "AQ3Loc:Adressezeile<cr><lf>
    '" Frankreich, Var, 43.0833, 6.75, FR, France, Ste Maxime, 83120"
    'République Dominicana, 19.05, -70.3833, DO, Dominikanische Republik, Cond. Gazcue, 10002)
    Dim ClipData As String
    Try
      ' Reading can throw while another process holds the clipboard. The tick then just gives up
      ' and tries again on the next one.
      ClipData = CStr(Clipboard.GetData(DataFormats.Text))
    Catch
      Exit Sub
    End Try
    ' Anything shorter than the seven-character prefix can't be a message, and this also keeps
    ' Substring(0, 7) in range.
    If ClipData Is Nothing OrElse ClipData.Length < 7 Then Exit Sub
    ' Without the feature licence, any clipboard text of seven or more characters brings up the
    ' message. It is then cleared so the next tick doesn't show it again.
    If Not mLicense.LicenseIsAllowed(mLicense.eFeature.GMap) Then
      Dim mdlg As New DiaLiteMsg(False)
      mdlg.ShowDialog()
      Clipboard.Clear()
      Exit Sub
    End If
    If ClipData.Substring(0, 7) = "AQ3Loc:" Then
      ' Cleared before processing because the modal dialogs and DoEvents inside ProcessAddress
      ' keep messages pumping, so the timer can tick again while the same text would still be
      ' there.
      Clipboard.Clear()
      ProcessAddress(ClipData.Substring(7))
    End If
  End Sub

  Private Sub DiaGMap_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
    clTimer.Stop()
  End Sub

  Private Sub ProcessAddress(ByVal pAdrString As String)
    Dim Land As String = ""
    Dim CountryCode As String = ""
    Dim Ort As String = ""
    Dim OrtID As Integer
    Dim PLZ As String = ""
    Dim Breite As Single = 0
    Dim Laenge As Single = 0
    Dim myLandItem As mCountry.LandItem
    Dim CreateNewCountry As Boolean

    mDebug.Logfile("DiaGMap\ProcessAddress", "--------- Start", 2)
    ClearFields()
    TextBoxAdresszeile.Text = pAdrString
    ' Pumps pending messages so the new address line is drawn before the lookups and dialogs
    ' start.
    System.Windows.Forms.Application.DoEvents()

    If Not ParseAddressLine(pAdrString, Land, CountryCode, Ort, PLZ, Laenge, Breite) Then
      MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgGmapAddressNotFound))
      Exit Sub
    End If
    myLandItem = New mCountry.LandItem
    ' Lookup by code first, then by name. A name hit replaces the parsed code with the stored one.
    CreateNewCountry = Not mCountry.CountryGetCode(CountryCode, myLandItem)
    If CreateNewCountry Then
      CreateNewCountry = Not mCountry.CountryGetName(Land, myLandItem)
      If Not CreateNewCountry Then CountryCode = myLandItem.CountryCode
    End If
    Dim myColl As New Collections.ObjectModel.Collection(Of mLocation.OrtItem)

    If CreateNewCountry Then myLandItem.Name = "%"
    ' A known country limits the search to its places; with no known country the search runs over
    ' all countries. The first hit then supplies the place and its country code.
    OrtID = mLocation.locationFindName(Ort, myColl, Not CreateNewCountry, myLandItem.CountryCode)
    ' The first hit wins and overrides both the place ID and the country code, even when the
    ' country itself was unknown.
    If myColl.Count > 0 Then
      OrtID = CInt(myColl(0).OrtID)
      CountryCode = myColl(0).CountryCode
    End If
    ' Only when no country was found does the user pick one. If that dialog closes without a
    ' change, CountryCode keeps its earlier value.
    If CreateNewCountry Then
      Dim dlg As New DiaGMapLand
      dlg.ShowDialog()
      If dlg.Changes Then CountryCode = dlg.SelectedCountryCode
    End If
    ' An empty code ends processing silently, with only a log entry and no message.
    If CountryCode.Length = 0 Then
      mDebug.Logfile("DiaGMap\ProcessAddress", "No country selected: " & Land & ", " & Ort, 2)
      Exit Sub
    End If

    ' Reloads the country for the final code so the shown name and code match it. The return value
    ' is not used.
    mCountry.CountryGetCode(CountryCode, myLandItem)
    TextBoxLand.Text = myLandItem.Name
    TextBoxLandKZ.Text = myLandItem.CountryCode

    ' A found place is offered for reuse only when it belongs to the chosen country. Yes keeps it,
    ' No forces a new place, Cancel abandons the address.
    If OrtID > 0 Then                                        'dann ist ein Ort gefunden worden
      If CountryCode = myColl(0).CountryCode Then
        Dim myResult As MessageBoxResult
        myResult = MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgGmapReplaceOrt1) & myColl(0).Name & vbCrLf _
                                   + mTexts.Txt(mTexts.eTxt.MsgGmapReplaceOrt2) & vbCrLf & vbCrLf _
                                   + mTexts.Txt(mTexts.eTxt.MsgGmapReplaceOrt3),
                                   mTexts.Txt(mTexts.eTxt.MsgOrtAnlegen), MessageBoxButton.YesNoCancel)
        If myResult = MessageBoxResult.No Then
          OrtID = 0
        ElseIf myResult = MessageBoxResult.Cancel Then
          Exit Sub
        End If
      Else
        OrtID = 0
      End If
    End If

    ' Opens the place editor prefilled with the parsed name (as both name and alternative name),
    ' the coordinates and country code. It also gets the country's default time zone, which stays
    ' 0 when no country item exists.
    If OrtID = 0 Then
      Dim minTimezone As Single
      If Not myLandItem Is Nothing Then
        minTimezone = myLandItem.DefaultTimezone
      End If
      Dim myNewLand As New mCountry.LandItem
      Dim dlg As New DiaOrteDatenbankOrt(Ort, Ort, "", Laenge, Breite, CountryCode, minTimezone)
      dlg.ShowDialog()
      If dlg.Changed Then OrtID = dlg.SelectedOrtID
    End If
    If OrtID = 0 Then
      mDebug.Logfile("DiaGMap\ProcessAddress", "No location selected: " & Land & ", " & Ort, 2)
      Exit Sub
    End If

    Dim myOrt As New mLocation.OrtItem
    ' OrtGetID returns 0 when the ID can't be loaded.
    If mOrte.OrtGetID(OrtID, myOrt) = 0 Then
      mDebug.Logfile("DiaGMap\ProcessAddress", _
                     "Strange! The Location was created, but cant be found now. LocationID = " & OrtID, 1)
      Exit Sub
    End If
    TextBoxOrtName.Text = myOrt.Name
    TextBoxOrtNameAlt.Text = myOrt.AltName
    ' Only the magnitude is shown as text; the sign goes into the hemisphere radio buttons below.
    TextBoxOrtBreite.Text = mOrte.GradMinuteString(Math.Abs(myOrt.Breite))
    TextBoxOrtLaenge.Text = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
    If myOrt.Breite >= 0 Then                    'nördliche Breite
      RadioButtonNord.IsChecked = True
    Else
      RadioButtonSouth.IsChecked = True
    End If
    TextBoxOrtLaenge.Text = mOrte.GradMinuteString(Math.Abs(myOrt.Laenge))
    ' Longitude is treated as negative for east, the same sign that ParseAddressLine produces by
    ' negating the parsed longitude.
    If myOrt.Laenge <= 0 Then                 'östliche Länge
      RadioButtonEast.IsChecked = True
    Else
      RadioButtonWest.IsChecked = True
    End If
    mTimezone.TimezoneFillCombo(ComboTimezone, myOrt.TimezoneOffset)
    TextBoxOrtRegion.Text = myOrt.Region
    ' The only point where the results are published, after a place has been loaded.
    Changes = True
    SelectedCountryCode = CountryCode
    SelectedOrtID = OrtID
    mDebug.Logfile("DiaGMap\ProcessAddress", "--------- Exit", 2)
  End Sub

  ''' <summary>
  ''' Splits the line into numbered fields, converts the two coordinates, and rewrites country and
  ''' place for US, Canadian and Australian lines. It returns False only when the coordinates can't
  ''' be converted.
  ''' </summary>
  Private Function ParseAddressLine(ByVal pAdrString As String, ByRef pLand As String, ByRef pCountryCode As String, _
                           ByRef pOrt As String, ByRef pPLZ As String, ByRef pLen As Single, ByRef pBreite As Single) _
                           As Boolean
    'Parsed und liefert zurück
    'Quelle muss sein: "35.6895, 139.6917, Japan, Tokyo, 103-0023")
    'Quelle muss sein: "47.0667, 8.3, Switzerland, Unterwalden nid dem Wald, Kantone Obwalden und Nidwalden"
    'Parameter: kompletter Adressstring, das Ergebnis als String zurück
    Dim TeilString(20) As String
    Dim i As Integer
    Dim myline As String
    Dim sep As String
    Dim LastSepPos As Integer                 'letzter Separator
    Dim Gefunden As Boolean
    Dim ende As Boolean
    Dim Region As String
    Dim PostBezirk As String

    pLand = ""
    pCountryCode = ""
    pOrt = ""
    pPLZ = ""
    pLen = 0
    pBreite = 0

    For i = 0 To TeilString.Length - 1
      TeilString(i) = ""
    Next
    ' The leading comma makes the first field end in a separator too. Fields are taken from the
    ' right end, so TeilString(1) is the last field. For example, "A, B, C" gives (1)="C",
    ' (2)="B", (3)="A".
    myline = "," & pAdrString
    sep = "|"                                 'Separator
    LastSepPos = 0
    While Not ende
      i = Len(myline) - 1
      Gefunden = False
      While Not Gefunden And i >= 0
        ' "|" separators are used up first, then the rest of the line is split at ",". A hit at
        ' index 0, which is the added comma, stores the first field and ends that pass.
        If myline.Substring(i, 1) = sep Then
          Gefunden = True
          LastSepPos += 1
          TeilString(LastSepPos) = myline.Substring(i + 1).Trim
          myline = myline.Substring(0, i)
        Else
          i -= 1
        End If
      End While
      If i <= 0 Then                     'Zeile ist definitiv am Ende, keinen Separator mehr gefunden.
        If sep = "|" Then
          sep = ","
        Else
          ende = True
        End If
      End If
    End While

    ' Region and PostBezirk keep the unsplit fields for the country-specific rules below.
    Region = TeilString(5)
    PostBezirk = TeilString(6)
    ' Field 5 is split at its first space into postal code and place. For example, "83120 Ste
    ' Maxime" gives (6)="83120" and (5)="Ste Maxime".
    i = TeilString(5).IndexOf(" ")
    If i >= 0 Then
      TeilString(6) = TeilString(5).Substring(0, i)
      TeilString(5) = TeilString(5).Substring(i + 1)
    End If
    Try
      TeilString(1) = TeilString(1).Replace(".", Dezimalkomma)
      TeilString(2) = TeilString(2).Replace(".", Dezimalkomma)
      ' Rounds to four decimals and negates the longitude. For example, 6.75 becomes 67500 and
      ' then -6.75. Empty text, non-numbers and values too large for CInt all end in the Catch and
      ' return False.
      pLen = -CInt(CDbl(TeilString(1)) * 10000.0) / 10000.0F
      pBreite = CInt(CDbl(TeilString(2)) * 10000.0) / 10000.0F
    Catch ex As Exception
      Return False
    End Try
    pCountryCode = TeilString(3)
    pLand = TeilString(4)
    pOrt = TeilString(5)
    pPLZ = TeilString(6)
    ' Sets the result to True. The country rules below only rewrite fields and can no longer make
    ' it fail.
    ParseAddressLine = True

    If pCountryCode = "US" Then
      pCountryCode = "USA-dontfind"
      ' Each digit found while walking leftwards cuts the region at that point, so it ends before
      ' its leftmost digit. For example, "NY 10001" becomes "NY ", giving "USA - NY".
      For i = Region.Length - 1 To 0 Step -1
        If "0123456789".IndexOf(Region.Substring(i, 1)) >= 0 Then
          Region = Region.Substring(0, i)
        End If
      Next
      pLand = "USA - " & Region.Trim
      pOrt = PostBezirk
    End If

    If pCountryCode = "CA" Then
      pCountryCode = "CA-dontfind"
      ' Every matching test overwrites pLand, so the last match wins. With no match, pLand keeps
      ' the parsed country name.
      If Region.IndexOf("Yukon") >= 0 Then pLand = "Kanada - Yukon"
      If Region.IndexOf("Nordwest-Territorien") >= 0 Then pLand = "Kanada - NW-Territorium"
      If Region.IndexOf("Nunavut") >= 0 Then pLand = "Kanada - Nunavut Territorium"
      If Region.IndexOf("Britisch-Kolumbien") >= 0 Then pLand = "Kanada - British Columbia"
      If Region.IndexOf("Alberta") >= 0 Then pLand = "Kanada - Alberta"
      If Region.IndexOf("Saskatchewan") >= 0 Then pLand = "Kanada - Sasketchewan"
      If Region.IndexOf("Manitoba") >= 0 Then pLand = "Kanada - Manitoba"
      If Region.IndexOf("Ontario") >= 0 Then pLand = "Kanada - Ontario"
      If Region.IndexOf("Québec") >= 0 Then pLand = "Kanada - Quebec"
      If Region.IndexOf("Neufundland und Labrador") >= 0 Then pLand = "Kanada - Neufunland"
      If Region.IndexOf("Prinz-Edward-Insel") >= 0 Then pLand = "Kanada - Pr. Edward Inseln"
      If Region.IndexOf("Neuschottland") >= 0 Then pLand = "Kanada - Neuschottland"
      pOrt = PostBezirk
    End If

    ' Tests run in a fixed order and the first match wins. tmp keeps that match's position, or -1.
    If pCountryCode = "AU" Then
      Dim tmp As Integer = -1
      pCountryCode = "AU-dontfind"
      tmp = Region.IndexOf("Western Australia")
      If tmp >= 0 Then
        pLand = "Australien - Western Australia"
      Else
        tmp = Region.IndexOf("Northern Territory")
        If tmp >= 0 Then
          pLand = "Australien - Northern Territory"
        Else
          tmp = Region.IndexOf("QLD")
          If tmp >= 0 Then
            pLand = "Australien - Queensland"
          Else
            tmp = Region.IndexOf("NSW")
            If tmp >= 0 Then
              pLand = "Australien - N.S. Wales"
            Else
              tmp = Region.IndexOf("South Australia")
              If tmp >= 0 Then
                pLand = "Australien - South Australia"
              Else
                tmp = Region.IndexOf("Tasmanien")
                If tmp >= 0 Then
                  pLand = "Australien - Tasmanien"
                Else
                  tmp = Region.IndexOf("VIC")
                  If tmp >= 0 Then
                    pLand = "Australien - Victoria"
                  End If
                End If
              End If
            End If
          End If
        End If
      End If
      ' The place becomes the text before the matched state name, including any trailing space.
      ' For example, "Sydney NSW 2000" gives "Sydney ". A match at position 0 or no match leaves
      ' pOrt from the split above.
      If tmp > 0 Then
        pOrt = Region.Substring(0, tmp)
      End If
    End If

  End Function

  Private Sub ClearFields()

    TextBoxLand.Text = ""
    TextBoxLandKZ.Text = ""
    TextBoxAdresszeile.Text = ""
    ' Coordinates are reset to the zero-degree text rather than left empty.
    TextBoxOrtBreite.Text = "0°0'"
    TextBoxOrtLaenge.Text = "0°0'"
    TextBoxOrtName.Text = ""
    TextBoxOrtNameAlt.Text = ""
    TextBoxOrtRegion.Text = ""

  End Sub

  Private Sub comCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
      Handles comCancel.Click
    ' Resets Changes so the caller ignores SelectedCountryCode and SelectedOrtID, even if an
    ' address was already processed.
    Changes = False
    Me.Close()
  End Sub

  Private Sub comOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
      Handles comOK.Click
    Me.Close()
  End Sub

  Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) _
  Handles Me.KeyDown
    If e.Key = System.Windows.Input.Key.F1 Then
      ' F1 opens the help topic for this dialog.
      mHelpProvider.HelpCall("40400")
    End If
  End Sub

  Private Function IsConnectionAvailable() As Boolean
    ' Any completed response counts as connected. Any exception, such as a name lookup failure, a
    ' timeout or an HTTP error status raised by GetResponse, counts as offline.
    Dim objWebReq As WebRequest = WebRequest.Create(New System.Uri("http://www.google.com/"))

    Try
      objWebReq.GetResponse().Close()
      objWebReq = Nothing
      Return True
    Catch ex As Exception
      objWebReq = Nothing
      Return False
    End Try
  End Function

  Private Sub InitLanguage()
    ' All captions come from the text table, so they follow the selected program language.
    Me.Title = mTexts.Txt(mTexts.eTxt.Head_Gmap)
    labLandHead.Content = mTexts.Txt(mTexts.eTxt.DiaCountry)
    labCountryName.Content = mTexts.Txt(mTexts.eTxt.DiaName)
    labCountryCode.Content = mTexts.Txt(mTexts.eTxt.DiaCountryCode)
    labOrtDetailHead.Content = mTexts.Txt(mTexts.eTxt.DiaOrtDetail)
    LabOrtName.Content = mTexts.Txt(mTexts.eTxt.DiaName)
    LabOrtNameAlt.Content = mTexts.Txt(mTexts.eTxt.DiaNameAlt)
    LabOrtBreite.Content = mTexts.Txt(mTexts.eTxt.DiaBreite)
    LabOrtLaenge.Content = mTexts.Txt(mTexts.eTxt.DiaLaenge)
    RadioButtonNord.Content = mTexts.Txt(mTexts.eTxt.DiaNorth)
    RadioButtonSouth.Content = mTexts.Txt(mTexts.eTxt.DiaSouth)
    RadioButtonEast.Content = mTexts.Txt(mTexts.eTxt.DiaOst)
    RadioButtonWest.Content = mTexts.Txt(mTexts.eTxt.DiaWest)
    LabOrtZeitzone.Content = mTexts.Txt(mTexts.eTxt.DiaTimezone)
    LabOrtRegion.Content = mTexts.Txt(mTexts.eTxt.DiaRegion)
    comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
    comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
  End Sub

End Class
