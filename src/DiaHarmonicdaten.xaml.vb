' Edits the name and harmonic factor of a harmonic chart in a modal WPF dialog, and seeds a new
' chart from the first chart in its reference list. The constructor decides between a new and an
' existing chart by PersonID. For a new chart it copies date, country, place and house system from
' the base chart, then fills the text boxes. The OK handler writes the name and factor into the
' caller's chart object, validates them, checks that a new chart's name is unique, and sets
' ResultOK before closing. Cancel reloads an existing chart from the database.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Public Class DiaHarmonicdaten
    ''' <summary>
    ''' Set True only after OK passes every check. It stays False on cancel, when the window is
    ''' closed, and when the constructor leaves early.
    ''' </summary>
    Public ResultOK As Boolean

    ''' <summary>
    ''' The caller's own chart object; the dialog writes name, factor and base data straight into
    ''' it.
    ''' </summary>
    Private _Horoskop As clHoroskop
    ''' <summary>
    ''' True when PersonID is zero or negative, meaning the chart is not stored yet. It controls
    ''' base-data copying, the uniqueness check and the cancel reload.
    ''' </summary>
    Private _NewHoroskop As Boolean

    Public Sub New(ByVal pHoroskop As clHoroskop)
        ' This call is required by the designer.
        Me.InitializeComponent()

        '================================================================================
        ' 1. Sprache einstellen
        Me.InitLanguage()

        ' Register GotFocus event handler, which marks the whole content of a Textbox when entered
        AddHandler Me.TextBoxName.GotFocus, AddressOf Me.TextBoxGotFocus
        AddHandler Me.TextBoxFactor.GotFocus, AddressOf Me.TextBoxGotFocus

        '================================================================================
        Me.Window1.Background = New SolidColorBrush(mGrafikConf.ColorBackgroundDialog)

        _Horoskop = pHoroskop
        ' Replaces the localized title set in InitLanguage with the chart's own text.
        Me.Title = pHoroskop.ToString

        If pHoroskop.PersonID > 0 Then
            _NewHoroskop = False
        Else
            _NewHoroskop = True
        End If

        '================================================================================
        ' 2. Über die BasisKonstellation überprüfen
        If pHoroskop.HoroskopType <> clHoroskop.eHoroskopType.Harmonic Then
            MessageBox.Show("Harmonic-Chart has to be supplied", "DiaHarmonicdaten.New")
            Me.Close()
        End If
        ' With an empty reference list the constructor stops here, so the name box stays empty and
        ' ResultOK keeps False.
        If pHoroskop.RefHoroskopList.Count <= 0 Then
            MessageBox.Show("No base chart found", "DiaHarmonicdaten.New")
            Exit Sub
        Else
            '================================================================================
            ' 3. Wenn neue Horoskop, dann die BasisKonstellation übernehmen
            Dim BaseHoroskop As clHoroskop = pHoroskop.RefHoroskopList(0).RefHoroskop
            If _NewHoroskop Then
                ' The new chart's last name becomes the base last name, a space, then the base
                ' first name; OK later clears the first name.
                pHoroskop.LastName = BaseHoroskop.LastName & " " & BaseHoroskop.FirstName
                _Horoskop.DateTime = New clDateTime
                ' CloneItem copies the base date into the fresh target. The two calls below take
                ' the target first and the source second.
                BaseHoroskop.DateTime.CloneItem(_Horoskop.DateTime)
                _Horoskop.LandItem = New mCountry.LandItem
                mCountry.CloneLandItem(_Horoskop.LandItem, BaseHoroskop.LandItem)
                _Horoskop.OrtItem = New mLocation.OrtItem
                mOrte.CloneOrtItem(_Horoskop.OrtItem, BaseHoroskop.OrtItem)
                pHoroskop.HouseSystem = BaseHoroskop.HouseSystem
            Else
                ' For a new chart the factor box keeps its designer content.
                TextBoxFactor.Text = CStr(_Horoskop.HarmonicsFactor)
            End If

        End If

        TextBoxName.Text = pHoroskop.LastName
        TextBoxName.Focus()

        '================================================================================
        ResultOK = False
    End Sub

    Private Sub comOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles comOK.Click
        If TextBoxName.Text.Length <= 0 Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_FamiliennameLeer), mTexts.Txt(mTexts.eTxt.DiaHeadDatainput))
            TextBoxName.Focus()
            Exit Sub
        End If

        ' Name and factor are written into the shared chart before validation ends, so a rejected
        ' OK can leave them changed; comCancel_Click reloads stored charts for this reason.
        _Horoskop.FirstName = ""
        _Horoskop.LastName = TextBoxName.Text
        Try
            ' Text that is not a number, such as "abc", makes CInt throw and shows the 2 - 999
            ' message.
            _Horoskop.HarmonicsFactor = CInt(TextBoxFactor.Text)
        Catch ex As Exception
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidNumberField) & " 2 - 999", mTexts.Txt(mTexts.eTxt.Head_Datainput))
            Exit Sub
        End Try
        ' A parsed value such as 1 or 1000 gets the same message, but the chart already holds that
        ' value.
        If _Horoskop.HarmonicsFactor < 2 _
        Or _Horoskop.HarmonicsFactor > 999 Then
            MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_InvalidNumberField) & " 2 - 999", mTexts.Txt(mTexts.eTxt.Head_Datainput))
            Exit Sub
        End If

        If _NewHoroskop Then
            Dim pPersonid As Integer
            ' The check uses type, the empty first name and the last name. Only a Duplicate result
            ' blocks; any other result lets OK proceed.
            If mDBServiceHoroskop.PersonCheckUnique(_Horoskop.HoroskopType, _Horoskop.FirstName, _Horoskop.LastName, pPersonid, False) = mDBServiceHoroskop.DBServiceResult.Duplicate Then
                MessageBox.Show(mTexts.Txt(mTexts.eTxt.Err_DuplicateName), mTexts.Txt(mTexts.eTxt.Head_Datainput))
                TextBoxName.Focus()
                Exit Sub
            End If
        End If

        ResultOK = True
        Me.Close()

    End Sub

    Private Sub comCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles comCancel.Click
        If Not _NewHoroskop Then
            ' Discards values a rejected OK wrote into a stored chart by reading it back from the
            ' database.
            _Horoskop.LoadFromDB(_Horoskop.PersonID, False)
        End If
        Me.Close()
    End Sub

    Private Sub TextBoxGotFocus(ByVal sender As TextBox, ByVal e As RoutedEventArgs)
        ' Selecting the whole content lets typing replace the old value.
        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length
    End Sub
    Private Sub Me_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            ' F1 opens help topic "11100".
            mHelpProvider.HelpCall("11100")
        End If
    End Sub

    Private Sub InitLanguage()
        Me.Title = mTexts.Txt(mTexts.eTxt.Head_Harmonicdata)
        labName.Content = mTexts.Txt(mTexts.eTxt.DiaName)
        labFactor.Content = mTexts.Txt(mTexts.eTxt.DiaHarmonicFactor)
        comOK.Content = mTexts.Txt(mTexts.eTxt.DiaOK)
        comCancel.Content = mTexts.Txt(mTexts.eTxt.DiaCancel)
    End Sub

End Class
