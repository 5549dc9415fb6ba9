' A WPF dialog that sets the place of a relocation chart. The chart's first referenced horoscope
' is treated as the radix, and its birthplace and coordinates are shown read-only. For a chart
' with no stored record, the constructor copies the radix name, house system, date/time, country
' and place into it; for a stored chart, it shows the chart's own place. comOK writes the name and
' chosen place back into the chart and recomputes its time offset. Cancel reloads a stored chart
' from the database. The caller reads ResultOK after the dialog closes.
Imports Aquarius3.mGrafikConf
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DiaRelokation
   ''' <summary>
   ''' It is False when the constructor finishes and becomes True only in comOK, after the chart has
   ''' been updated.
   ''' </summary>
   Public ResultOK As Boolean
   Private _Horoskop As clHoroskop
   ''' <summary>
   ''' True when PersonID is zero or negative. It decides whether radix values are copied in and
   ''' whether Cancel reloads from the database.
   ''' </summary>
   Private _NewHoroskop As Boolean

   Public Sub New(ByVal pHoroskop As clHoroskop)

      ' This call is required by the designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call.
      Me.InitLanguage()

      'bei Textboxen Inhalt selektieren
      AddHandler TextBoxName.GotFocus, Sub(a, e) TextBoxGotFocus(a, e)

      Me.Window1.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundDialog)

      _Horoskop = pHoroskop
      Me.Title = pHoroskop.ToString
      If pHoroskop.PersonID > 0 Then _NewHoroskop = False Else _NewHoroskop = True
      If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Relokation Then
         MessageBox.Show("A Relocation Chart has to be supplied", "DiaRelokation.New")
         Me.Close()
      End If

      ' With no referenced horoscope there is no radix, so construction stops here, leaving the
      ' combos, coordinates and name empty.
      If pHoroskop.RefHoroskopList.Count <= 0 Then
         MessageBox.Show("No sub horoscope found", "DiaRelokation.New")
         Return
      End If

      ' The radix is always the first list entry; its place feeds the birthplace text below for
      ' both new and stored charts.
      Dim pRadixHoroskop As clHoroskop = pHoroskop.RefHoroskopList(0).RefHoroskop

      'alle Werte aus dem Radix-Horoskop übernehmen
      If _NewHoroskop Then
         _Horoskop.LastName = pRadixHoroskop.LastName
         _Horoskop.FirstName = pRadixHoroskop.FirstName
         _Horoskop.Anrede = pRadixHoroskop.Anrede
         _Horoskop.HouseSystem = pRadixHoroskop.HouseSystem
         ' Fresh date/time, country and place objects are created and filled from the radix
         ' through the clone helpers, so the relocation chart gets its own instances.
         _Horoskop.DateTime = New clDateTime
         pRadixHoroskop.DateTime.CloneItem(_Horoskop.DateTime)
         _Horoskop.LandItem = New mCountry.LandItem
         mCountry.CloneLandItem(_Horoskop.LandItem, pRadixHoroskop.LandItem)
         _Horoskop.OrtItem = New mLocation.OrtItem
         mOrte.CloneOrtItem(_Horoskop.OrtItem, pRadixHoroskop.OrtItem)

         ' A new relocation starts with the radix country and place preselected.
         mCountry.CountryFillCombo(ComboLand, pRadixHoroskop.LandItem.CountryCode)
         mOrte.OrtFillCombo(pRadixHoroskop.LandItem.CountryCode, Me.ComboOrt, pRadixHoroskop.OrtItem.OrtID)
      Else
         Call mCountry.CountryFillCombo(ComboLand, _Horoskop.LandItem.CountryCode)
         Call mOrte.OrtFillCombo(_Horoskop.LandItem.CountryCode, Me.ComboOrt, _Horoskop.OrtItem.OrtID)
      End If

      'Koordinaten anzeigen
      ComboOrt_SelectionChanged(ComboOrt, Nothing)

      TextBoxName.Text = pHoroskop.LastName
      Dim s As String
      ' Negative longitude is labelled east, otherwise west; positive latitude north, otherwise
      ' south, so latitude 0 reads south. For example, Laenge -13.4 gives GradMinuteString(13.4)
      ' followed by the east text.
      s = mOrte.GradMinuteString(Math.Abs(pRadixHoroskop.OrtItem.Laenge))
      If pRadixHoroskop.OrtItem.Laenge < 0 Then s = s & " " & mTexts.Txt(mTexts.eTxt.DiaOst) Else s = s & " " & mTexts.Txt(mTexts.eTxt.DiaWest)
      s = s & "; " & mOrte.GradMinuteString(Math.Abs(pRadixHoroskop.OrtItem.Breite))
      If pRadixHoroskop.OrtItem.Breite > 0 Then s = s & " " & mTexts.Txt(mTexts.eTxt.DiaNorth) Else s = s & " " & mTexts.Txt(mTexts.eTxt.DiaSouth)
      TextBoxRadixOrt.Text = pRadixHoroskop.OrtItem.Name & "; " & pRadixHoroskop.LandItem.Name & vbCrLf & s

      TextBoxName.Focus()
      ResultOK = False
   End Sub

   Private Sub comOK_Click(sender As Object, e As RoutedEventArgs) Handles comOK.Click
      ' An empty name keeps the dialog open and returns focus to the name box.
      If TextBoxName.Text.Length <= 0 Then
         MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_FamiliennameLeer), Txt(mTexts.eTxt.DiaHeadDatainput))
         TextBoxName.Focus()
         Return
      End If

      'Interface-Controls in Horoskop-Items übertragen
      _Horoskop.FirstName = ""
      ' The whole typed name goes into LastName, with FirstName cleared.
      _Horoskop.LastName = TextBoxName.Text

      ' Without a selection the items set in the constructor are kept.
      If ComboLand.SelectedIndex >= 0 Then _Horoskop.LandItem = ComboLand.SelectedItem
      If ComboOrt.SelectedIndex >= 0 Then _Horoskop.OrtItem = ComboOrt.SelectedItem
      ' Same moment (JD), date and time as local time of the new place, which LoadFromDB reads
      ' them as.
      _Horoskop.DateTime.OffsetTotal = If(_Horoskop.OrtItem.UseManualOffset, _Horoskop.OrtItem.ManualOffset, _Horoskop.OrtItem.TimezoneOffset) + _Horoskop.DateTime.Sommerzeit
      _Horoskop.DateTime.CalcCaldat()

      ResultOK = True
      Me.Close()
   End Sub

   Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click
      'zurück zu den Originalwerten
      If _NewHoroskop = False Then
         ' Reloading replaces changes already made to the caller's chart object; a new chart is
         ' left as it is.
         _Horoskop.LoadFromDB(_Horoskop.PersonID, False)
      End If
      Me.Close()
   End Sub

   Private Sub TextBoxGotFocus(sender As TextBox, e As RoutedEventArgs)
      'bei Textboxen Inhalt selektieren
      sender.SelectionStart = 0
      sender.SelectionLength = sender.Text.Length
   End Sub

   Private Sub ComboLand_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ComboLand.SelectionChanged
      Dim mylandItem As mCountry.LandItem = ComboLand.SelectedItem
      If IsNothing(mylandItem) = False Then
         ' The place list is refilled for the new country with 0 as the place id, the same value
         ' used elsewhere when no place is selected.
         mOrte.OrtFillCombo(mylandItem.CountryCode, ComboOrt, 0)
      End If
   End Sub

   ''' <summary>
   ''' Uses the same east/west and north/south rules as the birthplace text in the constructor.
   ''' </summary>
   Private Sub ComboOrt_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ComboOrt.SelectionChanged
      Dim myOrtItem As mLocation.OrtItem = ComboOrt.SelectedItem
      If IsNothing(myOrtItem) = False Then
         Dim s As String
         s = GradMinuteString(Math.Abs(myOrtItem.Laenge))
         If myOrtItem.Laenge < 0 Then s = s & " " & Txt(mTexts.eTxt.DiaOst) Else s = s & " " & Txt(mTexts.eTxt.DiaWest)
         s = s & "; " & mOrte.GradMinuteString(Math.Abs(myOrtItem.Breite))
         If myOrtItem.Breite > 0 Then s = s & " " & Txt(mTexts.eTxt.DiaNorth) Else s = s & " " & Txt(mTexts.eTxt.DiaSouth)

         Me.labKoordinaten.Content = s
      End If
   End Sub

   Private Sub comOrtSuchen_Click(sender As Object, e As RoutedEventArgs) Handles comOrtSuchen.Click
      Dim SelLand As New mCountry.LandItem
      Dim myOrtItem As mLocation.OrtItem

      SelLand = ComboLand.SelectedItem
      Dim akt_cnty_code As String
      ' The place database dialog opens at the current selection, or at an empty code and 0 when
      ' nothing is selected; both combos are refilled only if it reports Changes.
      If SelLand IsNot Nothing Then akt_cnty_code = SelLand.CountryCode Else akt_cnty_code = ""

      myOrtItem = ComboOrt.SelectedItem
      Dim akt_ort_id As Integer
      If myOrtItem IsNot Nothing Then akt_ort_id = myOrtItem.OrtID Else akt_ort_id = 0

      Dim myDia As New DiaOrteDatenbank(akt_cnty_code, akt_ort_id)
      myDia.ShowDialog()
      If myDia.Changes = True Then
         mCountry.CountryFillCombo(ComboLand, myDia.SelectedCountryCode)
         Call mOrte.OrtFillCombo(myDia.SelectedCountryCode, Me.ComboOrt, myDia.SelectedOrtID)
      End If

   End Sub

   Private Sub Me_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
      Dim akt_key As Input.Key = e.Key
   End Sub

   Private Sub InitLanguage()
      ' The constructor later replaces this title with the chart's ToString text.
      Me.Title = Txt(mTexts.eTxt.Head_RelocationLocation)

      labName.Content = Txt(mTexts.eTxt.DiaName)
      labRadixPlace.Content = Txt(mTexts.eTxt.DiaRadixLocation) 'Geburtsort
      labNewRelocationLoc.Content = Txt(mTexts.eTxt.NewRelocationLocation)
      labCountry.Content = Txt(mTexts.eTxt.DiaCountry)
      labLocation.Content = Txt(mTexts.eTxt.DiaPlace)
      comOrtSuchen.ToolTip = Txt(mTexts.eTxt.DiaSearchPlace)
      comOK.Content = Txt(mTexts.eTxt.DiaOK)
      comCancel.Content = Txt(mTexts.eTxt.DiaCancel)
   End Sub
End Class
