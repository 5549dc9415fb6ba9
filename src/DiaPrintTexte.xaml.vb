' Builds the printable horoscope-text document and shows it in a DocumentViewer for preview and
' printing. The constructor loads the saved print options into the window's controls, and Lite
' licensing then overrides some of them. Loaded defers the first build through a zero-interval
' DispatcherTimer, whose tick runs DrawAll once and only then sets _IsLoaded. DrawAll rebuilds a
' FixedDocument from scratch in this order: optional cover, title page, radix data page, general
' type text, a body chosen by horoscope type or Jahresvorschau, and optional final page. NewPage,
' the drawing routines and AddPage2Document share the current page in _PageHoroskop, the
' y-position _ActY, the page counter _Seite and the printable width and height.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents


'*******************************************************************************************
'*********** DiaPrintTexte : Printing horoscope texts

Partial Public Class DiaPrintTexte
    Inherits System.Windows.Window


#Region "Private Property"
    ' Horoscope to be printed
    Private _UCGrafikConf As UCGrafikConf

    ' Printable document
    Private _Document As FixedDocument
    ''' <summary>
    ''' Printer configuration ID for the horoscope type with the Standard presentation; relocation
    ''' charts use the radix ID. ConfigFillCombo uses it to preselect the settings combo.
    ''' </summary>
    Private _ActualConfigID As Integer
    ''' <summary>
    ''' Cleared to Nothing at the start of every DrawAll, so nothing from a previous build is
    ''' reused.
    ''' </summary>
    Private _HG As UCHoroskopGrafik
    ''' <summary>
    ''' Created in the constructor only when the additional text is switched on, either by the saved
    ''' parameter or by the Lite setup; otherwise it stays Nothing.
    ''' </summary>
    Private _ZusatzTextBox As RichTextBox

    ' ACTual_Y_pointer: actual y-position depending on content

    ' Set at end of _LOADED, to suppress usr_CHANGED execution during _LOADED
    Private _IsLoaded As Boolean

    ' Page counter

    ' Indicates that a value has changed
    Private _Changes As Boolean

    ' Lite version

    ' Jahresvorschau
    Private _Jahresvorschau As Boolean
    ''' <summary>
    ''' The start year is set once in the constructor. Start month, end month and end year are
    ''' recomputed in each DrawAll from the combos, and the month values are 1-based.
    ''' </summary>
    Private _JahresvorschauJahrStart As Integer
    Private _JahresvorschauMonatStart As Integer
    Private _JahresvorschauJahrEnde As Integer
    Private _JahresvorschauMonatEnde As Integer

    ''' <summary>
    ''' Scaling factor for font sizes, starting at 1.
    ''' </summary>
    Private _FontSizeFactor As Single = 1
#End Region

#Region "Initialization"
    ''' <summary>
    ''' InitializeComponent must run first because every following step writes to controls it
    ''' creates. The saved parameters are read before the Lite check, so the Lite overrides below
    ''' win over stored values.
    ''' </summary>
    Friend Sub New(ByVal pHoroskop As clHoroskop, ByVal pJahresvorschau As Boolean)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Hinzufügen von Initialisierungen nach dem InitializeComponent()-Aufruf.
        InitLanguage()
        _Horoskop = pHoroskop
        _Jahresvorschau = pJahresvorschau

        ' The year preview defaults to the current year, and that value is mirrored into its text
        ' box.
        _JahresvorschauJahrStart = Date.Now.Year
        TextBoxJahresvorschauJahr.Text = _JahresvorschauJahrStart.ToString
        ' Hidden rather than Collapsed, so the group keeps its layout space. The font-size label
        ' then gets the generic caption instead of the year-preview one.
        If _Jahresvorschau = False Then
            GrpJahresvorschau.Visibility = Windows.Visibility.Hidden
            LabSchriftgrad.Content = mTexts.txt(mTexts.eTxt.Fontsize)
        End If

        DocumentViewerPrint.FitToHeight()

        ' Find out, which ConfigID actually was for printing or REPORTING.
        ' We need to fill Combo with corresponding Presentation, 
        ' which only has to be done once, as we only switch betweeen different devices

        ' Actual ID ...
        Dim pHorType = _Horoskop.HoroskopType
        ' Relocation charts share the radix printer configuration, so the type is mapped before
        ' the lookup.
        If pHorType = clHoroskop.eHoroskopType.Relokation Then pHorType = clHoroskop.eHoroskopType.Radix
        _ActualConfigID = mGrafikConf.getDeviceConfigID(pHorType, mGrafikConf.eDevices.Printer, mGrafikConf.ePresentations.Standard)

        ' FillCombo
        mGrafikConf.ConfigFillCombo(ComboBoxSetting, mGrafikConf.eDevices.Printer, mGrafikConf.ePresentations.TextanalyseTitelSeite, _ActualConfigID)

        ' Init Progressbar
        ProgressBarTexte.Value = 0
        ProgressBarTexte.Minimum = 0
        ' The bar's range runs from 0 to the object ID objID_Chiron; DrawAll sets Value back to 0
        ' after every build.
        ProgressBarTexte.Maximum = mObjects.objID_Chiron

        ' Init Monatsnamen
        clDateTime.KalenderMonthnameFillCombo(ComboMonat, 0)

        ' Combo sbrp Dauer
        Dim pLabel As Label
        ' Each period entry carries its length in months in Tag (6, 12, 18). DrawAll reads the
        ' selected Tag to compute the end month of the year preview.
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.DiaPrnTxtDuration6Months)
        pLabel.Tag = 6
        ComboPeriode.Items.Add(pLabel)
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.DiaPrnTxtDuration1Year)
        pLabel.Tag = 12
        ComboPeriode.Items.Add(pLabel)
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.DiaPrnTxtDuration1Year5)
        pLabel.Tag = 18
        ComboPeriode.Items.Add(pLabel)

        ' Index 1 preselects the 12-month period.
        ComboPeriode.SelectedIndex = 1

        ' Fill Combo for Schriftgrad
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.SizeVerySmall)
        pLabel.Tag = -2
        ComboFontsize.Items.Add(pLabel)
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.SizeSmall)
        pLabel.Tag = -1
        ComboFontsize.Items.Add(pLabel)
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.SizeNormal)
        pLabel.Tag = 0
        ComboFontsize.Items.Add(pLabel)
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.SizeBig)
        pLabel.Tag = 2
        ComboFontsize.Items.Add(pLabel)
        pLabel = New Label
        pLabel.Padding = New Thickness(0)
        pLabel.Content = mTexts.txt(mTexts.eTxt.SizeVeryBig)
        pLabel.Tag = 5
        ComboFontsize.Items.Add(pLabel)

        ' Math.Min caps the saved index at 4, the last entry, so a larger stored value still
        ' selects the biggest size. A negative value is not capped.
        ComboFontsize.SelectedIndex = Math.Min(mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Fontsize, 0), ComboFontsize.Items.Count - 1)

        ' Blocksatz 
        CheckBoxFrontpage.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Titelseite, True)
        CheckBoxFrontpageGrafik.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Titelseite_Grafik, True)
        CheckBoxBlocksatz.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Blocksatz, False)
        CheckBoxRadixseite.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_JahresvorschauRadixdaten, True)
        CheckBoxPlanetHeader.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_PlanetHeader, True)
        CheckBoxCoverpage.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Coverpage, False)
        CheckBoxFinalpage.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Finalpage, False)
        ' Never print Cover and Finalpage in LiteVersion
        If mLicense.LicenseIsAllowed(mLicense.eFeature.Text) = False Then
            CheckBoxCoverpage.IsChecked = False
            CheckBoxFinalpage.IsChecked = False
            CheckBoxCoverpage.IsEnabled = False
            CheckBoxFinalpage.IsEnabled = False
        End If


        ' Zusatztext
        ' Combo Fontsizes
        For pSize = 10 To 26 Step 2
            pLabel = New Label
            pLabel.Padding = New Thickness(0)
            pLabel.Content = CStr(pSize)
            pLabel.Tag = pSize
            ComboZusatztextFontsize.Items.Add(pLabel)
        Next

        CheckBoxZusatztextCentered.IsChecked = mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_ZusatztextZentriert, False)
        ' The same parameter ID holds three values under different sub-indices: 0 for on/off, 1
        ' for the text and 2 for the font-size index.
        TextBoxZusatztextInput.Text = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 1, mParameter.eParameterID.ParIDTexte_Zusatztext, "")
        ComboZusatztextFontsize.SelectedIndex = mParameter.ParameterHorGetInteger(mParameter.eParameterType.Unspecified, 0, 2, mParameter.eParameterID.ParIDTexte_Zusatztext, 0)
        ' When the option is on, the RichTextBox is prepared; when it is off, the input box is
        ' disabled so the stored text cannot be edited.
        If mParameter.ParameterHorGetBoolean(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.ParIDTexte_Zusatztext, False) = True Then
            ' Check Usage of additional text
            CheckBoxZusatztext.IsChecked = True
            _ZusatzTextBox = New RichTextBox
        Else
            CheckBoxZusatztext.IsChecked = False
            TextBoxZusatztextInput.IsEnabled = False
        End If

        ' The Lite setup replaces the stored additional text with fixed messages, forces the
        ' option on and locks both the input box and the settings combo.
        If mLicense.LicenseIsAllowed(mLicense.eFeature.Text) = False Then
            ' Lite Version: Setup for Lite Test
            _LiteVersion = True
            TextBoxZusatztextInput.Text = mTexts.txt(mTexts.eTxt.MsgPrnTxtAdditionalLite1) & vbCrLf & vbCrLf &
                mTexts.txt(mTexts.eTxt.MsgPrnTxtAdditionalLite2)
            CheckBoxZusatztext.IsChecked = True
            _ZusatzTextBox = New RichTextBox
            TextBoxZusatztextInput.IsEnabled = False
            ComboBoxSetting.IsEnabled = False
        End If

        ' Active text type
        labTexttype.Content = mDBTexte.textGetParameterStr(mDBTexte.eTextParameter.textSetName, mDBTexte.activeText, 0, "")

        '*************************************
        '*****  Define event handlers    *****
        '*************************************
        AddHandler TextBoxPrnBorderBottom.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderLeft.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderRight.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderTop.GotFocus, AddressOf TextBoxGotFocus

        AddHandler TextBoxPrnBorderBottom.LostFocus, AddressOf SettingsChanged
        AddHandler TextBoxPrnBorderLeft.LostFocus, AddressOf SettingsChanged
        AddHandler TextBoxPrnBorderRight.LostFocus, AddressOf SettingsChanged
        AddHandler TextBoxPrnBorderTop.LostFocus, AddressOf SettingsChanged

        AddHandler TextBoxPrnBorderBottom.TextChanged, AddressOf SetChanged
        AddHandler TextBoxPrnBorderLeft.TextChanged, AddressOf SetChanged
        AddHandler TextBoxPrnBorderRight.TextChanged, AddressOf SetChanged
        AddHandler TextBoxPrnBorderTop.TextChanged, AddressOf SetChanged

    End Sub

    Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click
        ' Close form
        Me.Close()
    End Sub

    ''' <summary>
    ''' The timer is local to this handler and is never restarted. A zero interval only means
    ''' DrawAll runs on a later dispatcher pass, after Loaded has finished.
    ''' </summary>
    Private Sub DiaPrintTexte_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Start real _LOADED delayed to ensure complete _LOADED form when switching from PREVIEW to this contextual menu
        ' Set up Timer for delayed action
        Dim mDispatcherTimer As New System.Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0)}
        AddHandler mDispatcherTimer.Tick, AddressOf StartTimer_Tick
        mDispatcherTimer.Start()
    End Sub

    ''' <summary>
    ''' sender is the DispatcherTimer, stopped through a late-bound call so that it ticks only once.
    ''' _IsLoaded turns True only after DrawAll, so change handlers that check it stay inert during
    ''' the first build.
    ''' </summary>
    Private Sub StartTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        sender.stop()
        DrawAll()
        _IsLoaded = True
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Each call discards the previous document and builds every page again from the current
    ''' control values. It ends by handing the finished document to DocumentViewerPrint.
    ''' </summary>
    Private Sub DrawAll()

        ' *********************************************************
        ' *****     Printing: create document in memory       *****
        ' *********************************************************

        ' This routine draws the page(s) to be printed when START is done.
        ' Resulting document can be displayed or printed
        ' Full page-length data are defined by following router variables::
        ' - _Document
        ' - _PageHoroskop
        ' - _ActY
        ' - _PrintableHeight Printable part of Height page
        ' - _PrintableWidth Printable part of Width page

        Dim isEncrypted As Boolean = False
        ' pEmpty turns True only when the general type text actually produced content. While it is
        ' False, that page is thrown away afterwards.
        Dim pEmpty As Boolean = False

        Logfile("DiaPrintTexte\DrawAll", "--------+ Start", 2)

        ' The old document is dropped and the current page reference cleared before building, so
        ' no page from the last run can be appended.
        If _Document IsNot Nothing Then _Document = Nothing

        ' FixedDocument and first FixedPage( mandatory ) shall be available
        _Document = New FixedDocument
        _HG = Nothing

        _PageHoroskop = Nothing

        ' *********************************************
        ' Printing the real version
        ' *********************************************
        Dim pText As String
        Dim pHeight As Single
        Dim pTextHeight As Single

        ' Cover if required by checkbox
        If CheckBoxCoverpage.IsChecked Then

            ' Add content for molding
            pText = textGetDocument(_Horoskop.HoroskopType, eTextCategory.FirstPage, 0, 0, 0, isEncrypted)
            ' The cover page is created only when a cover text exists; otherwise only a message is
            ' shown. _ActY moves down 10 first, and the space left below it is the height limit
            ' for the text. After placing the box at the left border, _ActY advances by the
            ' returned height plus a 20-unit gap.
            If pText.Length > 0 Then
                Dim pZTB As New RichTextBox
                NewPage(ePageFormat.A4Portrait, True, True)
                _ActY += 10
                pTextHeight = _PrintableHeight - _ActY
                pHeight = FillRTFDocumentInTextbox(pZTB, pText, _PrintableWidth, pTextHeight, False)
                If pHeight > 0 Then
                    pZTB.Margin = New Thickness(ZoPrintBorderLeft * sc, _ActY, 0, 0)
                    _PageHoroskop.Children.Add(pZTB)
                    _ActY += (pHeight + 20)
                End If

            Else
                MessageBox.Show(mTexts.txt(mTexts.eTxt.MsgNoCoverpage))
            End If
        End If

        '  Size and end of JahresvorschauPeriod
        If _Jahresvorschau = True Then
            ' Example: month index 10 gives start month 11, and an 18-month period gives 11+18-1 =
            ' 28. The loop subtracts 12 twice (28→16→4) and adds a year each time, so the preview
            ' ends in April of start year + 2.
            _JahresvorschauMonatStart = ComboMonat.SelectedIndex + 1
            _JahresvorschauMonatEnde = _JahresvorschauMonatStart + ComboPeriode.SelectedItem.tag - 1
            _JahresvorschauJahrEnde = _JahresvorschauJahrStart

            Do While _JahresvorschauMonatEnde > 12
                _JahresvorschauJahrEnde += 1
                _JahresvorschauMonatEnde -= 12
            Loop
        End If

        ' Reset after the cover, so the page count in _Seite starts with the pages that follow the
        ' cover.
        _Seite = 0

        ' Titelseite
        If CheckBoxFrontpage.IsChecked Then
            NewPage(ePageFormat.A4Portrait, True, False)
            DrawTitlePage()
        End If

        ' Radix data hr after Cover
        If CheckBoxRadixseite.IsChecked Then
            NewPage(ePageFormat.A4Portrait, False, False)
            DrawRadixdatenPage()
        End If

        ' Horoskop or Astrocartography Type Text
        NewPage(ePageFormat.A4Portrait, False, False)
        pText = textGetDocument(_Horoskop.HoroskopType, eTextCategory.HoroskopTypAllgemein, 0, 0, 0, isEncrypted)

        If pText.Length > 0 Then
            Dim pZTB As New RichTextBox
            pTextHeight = _PrintableHeight
            pHeight = FillRTFDocumentInTextbox(pZTB, pText, _PrintableWidth, pTextHeight, False)
            If pHeight > 0 Then

                pZTB.Margin = New Thickness(ZoPrintBorderLeft * sc, _ActY, 0, 0)
                _PageHoroskop.Children.Add(pZTB)
                _ActY += (pHeight + 20)
                pEmpty = True
            End If
        End If

        'No content was added --> delete FixedPage 
        If pEmpty = False Then
            _PageHoroskop.Children.Clear()
            _PageHoroskop = Nothing
            _Seite -= 1
        End If

        ' draw ist now different depending on graphic type
        If _Jahresvorschau = True Then
            ' Jahresvorschau
            DrawAllJahresvorschau()
        Else
            If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Transit _
            Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Direktion _
            Or _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Progression Then
                ' Transit etc. : outer planets
                DrawAllOuterChart()
            Else
                If _Horoskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
                    ' Synastrie
                    DrawAllSynastrie()
                Else
                    ' Any other type
                    DrawAllSingleChart()
                End If
            End If
        End If

        ' Finalpage if required by checkbox
        If CheckBoxFinalpage.IsChecked Then
            ' Add content for finalpage
            pText = textGetDocument(_Horoskop.HoroskopType, eTextCategory.LastPage, 0, 0, 0, isEncrypted)
            ' Same placement as the cover: a new page only when the text exists, a 10-unit offset,
            ' the remaining height as the limit and a 20-unit gap afterwards.
            If pText.Length > 0 Then
                Dim pZTB As New RichTextBox
                NewPage(ePageFormat.A4Portrait, True, True)
                _ActY += 10
                pTextHeight = _PrintableHeight - _ActY
                pHeight = FillRTFDocumentInTextbox(pZTB, pText, _PrintableWidth, pTextHeight, False)
                If pHeight > 0 Then
                    pZTB.Margin = New Thickness(ZoPrintBorderLeft * sc, _ActY, 0, 0)
                    _PageHoroskop.Children.Add(pZTB)
                    _ActY += (pHeight + 20)
                End If
            Else
                MessageBox.Show(mTexts.txt(mTexts.eTxt.MsgNoFinalpage))
            End If

        End If

        ' Adds the page still being built in _PageHoroskop to _Document before the document is
        ' shown.
        AddPage2Document()

        ' Give document to Docviewer
        Logfile("DiaPrintTexte\DrawAll", "About to provide Document")
        ' Giving the viewer the new document replaces the preview of any earlier build.
        DocumentViewerPrint.Document = _Document

        ' Print progress
        ProgressBarTexte.Value = 0


        Logfile("DiaPrintTexte\DrawAll", "-------- Exit", 2)
    End Sub

#End Region

End Class
