Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Code-behind of the settings panel; the host listens to RedrawAll and ReloadDBPanel, and the
''' device, horoscope type and presentation given to the constructor stay fixed for the panel's
''' whole life because only the constructor assigns them.
''' </summary>
Public Class UCGrafikConf

    ''' <summary>
    ''' Ereignis wird ausgelöst, wenn die Ansicht aktualisiert werden muss
    ''' </summary>
    ''' <remarks></remarks>
    Public Event RedrawAll()
    Public Event ReloadDBPanel()        'Wird ausgelöst, wenn die Liste der Konfigurationen erneut gelesen werden muss (weil z.B. die Namen der Konfigurationen geändert wurden)


    ''' <summary>
    ''' Rectangle that the next palette click colours; it is Nothing until a target is picked, and
    ''' while it is Nothing EleClick ignores palette clicks. UpdateTKColor sets it for the nine
    ''' fixed targets, LabAspekt_MouseDown and LabType_MouseDown for the generated aspect and
    ''' horoscope-type rows.
    ''' </summary>
    Private _ColorTarget As Rectangle
    ''' <summary>
    ''' Label paired with _ColorTarget, shown bold while its rectangle is the current target.
    ''' </summary>
    Private _ColorTargetLab As Label
    ''' <summary>
    ''' Set by text edits, colour writes, restore and many of the toggles; cleared after a
    ''' configuration is loaded in ComboBoxConfig_SelectionChanged and after a successful save in
    ''' ComSave_Click.
    ''' </summary>
    Private _IsChanged As Boolean
    ''' <summary>
    ''' Device, presentation and horoscope type from the constructor; together they key the
    ''' configuration id through getDeviceConfigID and setDeviceConfigID, and _HoroskopType also
    ''' goes to ConfigWrite, SetDefault and the zodiac-aspect list.
    ''' </summary>
    Private _Device As eDevices
    Private _Presentation As ePresentations
    Private _HoroskopType As clHoroskop.eHoroskopType

    ''' <summary>
    ''' Holder pairing an aspect number with the checkbox shown for it in the zodiac-aspect list;
    ''' only its CheckBox enters the visual tree, the item itself rides in the row grid's Tag.
    ''' </summary>
    Private Class AspektItem
        Inherits UIElement

        Friend AspektID As Integer
        ''' <summary>
        ''' Created with each item, so every row gets its own checkbox instance.
        ''' </summary>
        Friend isActive As CheckBox = New CheckBox

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Links a colour rectangle with its caption label; as a Structure, each assignment to a Tag
    ''' stores its own boxed copy, but all copies point at the same Label and Rectangle, so a click
    ''' on either control reaches the pair. Type 0 with an index marks an aspect row and Type 1 a
    ''' horoscope-type row; the nine fixed targets keep Type 0 and index 0, which is harmless
    ''' because EleClick matches them by reference before Type is read.
    ''' </summary>
    Private Structure ColSelItem
        Dim Type As Integer
        Dim Rectangle As Rectangle
        Dim Label As Label
        Dim index As Integer
    End Structure

#Region "Initialisation"
    ''' <summary>
    ''' pCloseButton decides whether the close button shows; the other arguments are stored for
    ''' configuration lookup. Order matters: InitializeComponent must run before any named control
    ''' is touched, and the three fields are set before ConfigFillCombo because
    ''' ComboBoxConfig_SelectionChanged reads them whenever the combo's selection changes.
    ''' </summary>
    Friend Sub New(ByVal pDevice As eDevices, ByVal pCloseButton As Boolean, ByVal pHoroskopType As clHoroskop.eHoroskopType, ByVal pPresentation As ePresentations)

        ' Dieser Aufruf ist für den Designer erforderlich.
        MyBase.New()
        Call Me.InitializeComponent()
        Call Me.InitLanguage()

        mDebug.Logfile("UCGrafikConf\New", "----- Start; Device=" & pDevice.ToString & "; HorType=" & pHoroskopType.ToString, 2)

        If pCloseButton = False Then ComClose.Visibility = Visibility.Hidden            ' Dieser Button ist nur bei Aufruf aus der Optionenmaske sichtbar

        ' Palette shown top to bottom in exactly this order; the list is only used to build the
        ' swatches, after which each swatch's Background brush is the colour source for EleClick.
        Dim ColorList As LinkedList(Of Color) = New LinkedList(Of Color)
        ColorList.AddLast(Color.FromRgb(151, 32, 45))
        ColorList.AddLast(Color.FromRgb(10, 113, 153))
        ColorList.AddLast(Color.FromRgb(250, 186, 0))
        ColorList.AddLast(Color.FromRgb(176, 134, 74))
        ColorList.AddLast(Colors.White)
        ColorList.AddLast(Colors.GhostWhite)
        ColorList.AddLast(Colors.WhiteSmoke)
        ColorList.AddLast(Colors.Snow)
        ColorList.AddLast(Colors.LightGray)
        ColorList.AddLast(Colors.Gainsboro)
        ColorList.AddLast(Colors.Silver)
        ColorList.AddLast(Colors.DarkGray)
        ColorList.AddLast(Colors.LightSlateGray)
        ColorList.AddLast(Colors.SlateGray)
        ColorList.AddLast(Colors.Gray)
        ColorList.AddLast(Colors.DimGray)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.MintCream)
        ColorList.AddLast(Colors.AliceBlue)
        ColorList.AddLast(Colors.Azure)
        ColorList.AddLast(Colors.LightCyan)
        ColorList.AddLast(Colors.PaleTurquoise)
        ColorList.AddLast(Colors.PowderBlue)
        ColorList.AddLast(Colors.MediumTurquoise)
        ColorList.AddLast(Colors.Turquoise)
        ColorList.AddLast(Colors.DarkTurquoise)
        ColorList.AddLast(Colors.CadetBlue)
        ColorList.AddLast(Colors.Aquamarine)
        ColorList.AddLast(Colors.Aqua)
        ColorList.AddLast(Colors.Cyan)
        ColorList.AddLast(Colors.MediumAquamarine)
        ColorList.AddLast(Colors.LightSeaGreen)
        ColorList.AddLast(Colors.DarkCyan)
        ColorList.AddLast(Colors.Teal)
        ColorList.AddLast(Colors.DarkSlateGray)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.LightSteelBlue)
        ColorList.AddLast(Colors.LightBlue)
        ColorList.AddLast(Colors.SkyBlue)
        ColorList.AddLast(Colors.LightSkyBlue)
        ColorList.AddLast(Colors.DeepSkyBlue)
        ColorList.AddLast(Colors.DodgerBlue)
        ColorList.AddLast(Colors.SteelBlue)
        ColorList.AddLast(Colors.CornflowerBlue)
        ColorList.AddLast(Colors.RoyalBlue)
        ColorList.AddLast(Colors.Blue)
        ColorList.AddLast(Colors.MediumBlue)
        ColorList.AddLast(Colors.DarkBlue)
        ColorList.AddLast(Colors.DarkSlateBlue)
        ColorList.AddLast(Colors.Navy)
        ColorList.AddLast(Colors.MidnightBlue)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.Lavender)
        ColorList.AddLast(Colors.MistyRose)
        ColorList.AddLast(Colors.LavenderBlush)
        ColorList.AddLast(Colors.Pink)
        ColorList.AddLast(Colors.LightPink)
        ColorList.AddLast(Colors.Thistle)
        ColorList.AddLast(Colors.Violet)
        ColorList.AddLast(Colors.Plum)
        ColorList.AddLast(Colors.PaleVioletRed)
        ColorList.AddLast(Colors.HotPink)
        ColorList.AddLast(Colors.Orchid)
        ColorList.AddLast(Colors.Magenta)
        ColorList.AddLast(Colors.Fuchsia)
        ColorList.AddLast(Colors.MediumOrchid)
        ColorList.AddLast(Colors.MediumPurple)
        ColorList.AddLast(Colors.MediumSlateBlue)
        ColorList.AddLast(Colors.DeepPink)
        ColorList.AddLast(Colors.SlateBlue)
        ColorList.AddLast(Colors.MediumVioletRed)
        ColorList.AddLast(Colors.Purple)
        ColorList.AddLast(Colors.DarkMagenta)
        ColorList.AddLast(Colors.DarkOrchid)
        ColorList.AddLast(Colors.BlueViolet)
        ColorList.AddLast(Colors.DarkViolet)
        ColorList.AddLast(Colors.Indigo)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.Ivory)
        ColorList.AddLast(Colors.Cornsilk)
        ColorList.AddLast(Colors.Beige)
        ColorList.AddLast(Colors.LightYellow)
        ColorList.AddLast(Colors.LightGoldenrodYellow)
        ColorList.AddLast(Colors.LemonChiffon)
        ColorList.AddLast(Colors.PaleGoldenrod)
        ColorList.AddLast(Colors.Khaki)
        ColorList.AddLast(Colors.Yellow)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.SeaShell)
        ColorList.AddLast(Colors.FloralWhite)
        ColorList.AddLast(Colors.Linen)
        ColorList.AddLast(Colors.OldLace)
        ColorList.AddLast(Colors.PapayaWhip)
        ColorList.AddLast(Colors.PeachPuff)
        ColorList.AddLast(Colors.BlanchedAlmond)
        ColorList.AddLast(Colors.AntiqueWhite)
        ColorList.AddLast(Colors.Moccasin)
        ColorList.AddLast(Colors.Wheat)
        ColorList.AddLast(Colors.NavajoWhite)
        ColorList.AddLast(Colors.Gold)
        ColorList.AddLast(Colors.Orange)
        ColorList.AddLast(Colors.LightCoral)
        ColorList.AddLast(Colors.Salmon)
        ColorList.AddLast(Colors.DarkSalmon)
        ColorList.AddLast(Colors.Coral)
        ColorList.AddLast(Colors.Tomato)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.OrangeRed)
        ColorList.AddLast(Colors.Red)
        ColorList.AddLast(Colors.Crimson)
        ColorList.AddLast(Colors.Firebrick)
        ColorList.AddLast(Colors.DarkRed)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.Bisque)
        ColorList.AddLast(Colors.Tan)
        ColorList.AddLast(Colors.RosyBrown)
        ColorList.AddLast(Colors.BurlyWood)
        ColorList.AddLast(Colors.SandyBrown)
        ColorList.AddLast(Colors.Goldenrod)
        ColorList.AddLast(Colors.DarkGoldenrod)
        ColorList.AddLast(Colors.LightSalmon)
        ColorList.AddLast(Colors.Peru)
        ColorList.AddLast(Colors.IndianRed)
        ColorList.AddLast(Colors.Chocolate)
        ColorList.AddLast(Colors.Sienna)
        ColorList.AddLast(Colors.SaddleBrown)
        ColorList.AddLast(Colors.Brown)
        ColorList.AddLast(Colors.Maroon)
        ColorList.AddLast(Colors.Black)
        ColorList.AddLast(Colors.Honeydew)
        ColorList.AddLast(Colors.YellowGreen)
        ColorList.AddLast(Colors.GreenYellow)
        ColorList.AddLast(Colors.PaleGreen)
        ColorList.AddLast(Colors.LightGreen)
        ColorList.AddLast(Colors.SpringGreen)
        ColorList.AddLast(Colors.MediumSpringGreen)
        ColorList.AddLast(Colors.LawnGreen)
        ColorList.AddLast(Colors.Lime)
        ColorList.AddLast(Colors.Chartreuse)
        ColorList.AddLast(Colors.LimeGreen)
        ColorList.AddLast(Colors.DarkSeaGreen)
        ColorList.AddLast(Colors.MediumSeaGreen)
        ColorList.AddLast(Colors.SeaGreen)
        ColorList.AddLast(Colors.ForestGreen)
        ColorList.AddLast(Colors.Green)
        ColorList.AddLast(Colors.DarkGreen)
        ColorList.AddLast(Colors.DarkKhaki)
        ColorList.AddLast(Colors.Olive)
        ColorList.AddLast(Colors.OliveDrab)
        ColorList.AddLast(Colors.DarkOliveGreen)
        ColorList.AddLast(Colors.Black)

        ' Each swatch is a 15-unit Label; its 1-unit border is always present and only its brush
        ' switches between transparent and black on hover, so highlighting never shifts the
        ' layout.
        For i As Integer = 0 To ColorList.Count - 1
            Dim ThisCol As Color = ColorList(i)
            Dim alpha As Integer = ThisCol.A
            Dim blue As Integer = ThisCol.B
            Dim red As Integer = ThisCol.R
            Dim green As Integer = ThisCol.G
            Dim nLab As New Label
            nLab.Height = 15
            nLab.Background = New SolidColorBrush(ThisCol)
            nLab.BorderThickness = New Thickness(1)
            nLab.BorderBrush = Brushes.Transparent
            StackPanelColor.Children.Add(nLab)

            ' Hover only changes the border; the colour is applied on MouseDown through EleClick.
            AddHandler nLab.MouseEnter, AddressOf EleHighlightOn
            AddHandler nLab.MouseLeave, AddressOf EleHighlightOff
            AddHandler nLab.MouseDown, AddressOf EleClick
        Next

        ' Wires the nine fixed colour targets: each rectangle and its label get the same pair in
        ' Tag so UpdateTKColor can read the pair from whichever of the two was clicked. Type and
        ' index are left at 0 because EleClick identifies these rectangles by reference.
        Dim Item As ColSelItem


        Item = New ColSelItem
        Item.Label = LabColFeuer
        Item.Rectangle = RectangleFeuer
        RectangleFeuer.Tag = Item
        LabColFeuer.Tag = Item

        Item = New ColSelItem
        Item.Label = LabColErde
        Item.Rectangle = RectangleErde
        RectangleErde.Tag = Item
        LabColErde.Tag = Item

        Item = New ColSelItem
        Item.Label = LabColLuft
        Item.Rectangle = RectangleLuft
        RectangleLuft.Tag = Item
        LabColLuft.Tag = Item

        Item = New ColSelItem
        Item.Label = LabColWasser
        Item.Rectangle = RectangleWasser
        RectangleWasser.Tag = Item
        LabColWasser.Tag = Item

        Item = New ColSelItem
        Item.Label = LabColZeichen
        Item.Rectangle = RectangleZeichen
        RectangleZeichen.Tag = Item
        LabColZeichen.Tag = Item

        Item = New ColSelItem
        Item.Label = LabPlaneten
        Item.Rectangle = RectanglePlaneten
        RectanglePlaneten.Tag = Item
        LabPlaneten.Tag = Item

        Item = New ColSelItem
        Item.Label = LabPlanetenZus
        Item.Rectangle = RectanglePlanetenZus
        RectanglePlanetenZus.Tag = Item
        LabPlanetenZus.Tag = Item

        Item = New ColSelItem
        Item.Label = LabGeoWater
        Item.Rectangle = RectangleGeoWater
        RectangleGeoWater.Tag = Item
        LabGeoWater.Tag = Item

        Item = New ColSelItem
        Item.Label = LabGeoLand
        Item.Rectangle = RectangleGeoLand
        RectangleGeoLand.Tag = Item
        LabGeoLand.Tag = Item


        ' The outer radix-planets option appears only for solar, lunar and harmonic charts; Hidden
        ' rather than Collapsed keeps its space in the layout.
        If pHoroskopType = clHoroskop.eHoroskopType.Solar Or pHoroskopType = clHoroskop.eHoroskopType.Lunar Or pHoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            CheckBoxRadixplanetenAußen.Visibility = Visibility.Visible
        Else
            CheckBoxRadixplanetenAußen.Visibility = Visibility.Hidden
        End If

        ' The compact aspectarium option is offered only for the eight types listed; every other
        ' type hides it.
        If (pHoroskopType = clHoroskop.eHoroskopType.Radix Or
                pHoroskopType = clHoroskop.eHoroskopType.Solar Or
                pHoroskopType = clHoroskop.eHoroskopType.Lunar Or
                pHoroskopType = clHoroskop.eHoroskopType.Combin Or
                pHoroskopType = clHoroskop.eHoroskopType.Komposit Or
                pHoroskopType = clHoroskop.eHoroskopType.SternenUhr Or
                pHoroskopType = clHoroskop.eHoroskopType.Harmonic Or
                pHoroskopType = clHoroskop.eHoroskopType.Relokation
            ) Then
            CheckBoxAspektariumKlein.Visibility = Visibility.Visible
        Else
            CheckBoxAspektariumKlein.Visibility = Visibility.Hidden
        End If

        ' Screen configurations get no print tab; its text boxes still exist as controls, so
        ' CheckNumberField still parses and writes their values.
        If pDevice = eDevices.Screen Then
            TabControl1.Items.Remove(TabItemDruckLayout)
        End If

        ' Harmonic charts drop the house element distribution: the box is cleared and hidden and
        ' the setting forced off, and UpdateGrafikSettings ANDs the loaded value with the same
        ' type test so a later reload cannot tick it again.
        If pHoroskopType = clHoroskop.eHoroskopType.Harmonic Then
            CheckBoxElementeHaus.IsChecked = False
            CheckBoxElementeHaus.Visibility = Visibility.Hidden
            VerteilungPlanetImHaus = False
        End If

        ' Preview symbols for the symbol tab; the first argument is the same id that the matching
        ' rbPluto, rbUranus or rbNeptun handler stores, and the top margins 10, 40 and 70 stack
        ' the previews 30 units apart.
        Dim uc1 As New UCSymbol(10, 30, 30, 2, "do not translate pluto", "", 0, Brushes.Transparent, Brushes.Black)
        uc1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        uc1.VerticalAlignment = Windows.VerticalAlignment.Top
        uc1.Margin = New Thickness(40, 10, 0, 0)
        GrdSymbolPluto.Children.Add(uc1)

        uc1 = New UCSymbol(100, 30, 30, 2, "do not translate pluto", "", 0, Brushes.Transparent, Brushes.Black)
        uc1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        uc1.VerticalAlignment = Windows.VerticalAlignment.Top
        uc1.Margin = New Thickness(40, 40, 0, 0)
        GrdSymbolPluto.Children.Add(uc1)

        uc1 = New UCSymbol(101, 30, 30, 2, "do not translate pluto", "", 0, Brushes.Transparent, Brushes.Black)
        uc1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        uc1.VerticalAlignment = Windows.VerticalAlignment.Top
        uc1.Margin = New Thickness(40, 70, 0, 0)
        GrdSymbolPluto.Children.Add(uc1)

        uc1 = New UCSymbol(8, 30, 30, 2, "do not translate uranus", "", 0, Brushes.Transparent, Brushes.Black)
        uc1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        uc1.VerticalAlignment = Windows.VerticalAlignment.Top
        uc1.Margin = New Thickness(40, 10, 0, 0)
        GrdSymbolUranus.Children.Add(uc1)

        uc1 = New UCSymbol(102, 30, 30, 2, "do not translate uranus", "", 0, Brushes.Transparent, Brushes.Black)
        uc1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        uc1.VerticalAlignment = Windows.VerticalAlignment.Top
        uc1.Margin = New Thickness(40, 40, 0, 0)
        GrdSymbolUranus.Children.Add(uc1)

        uc1 = New UCSymbol(9, 30, 30, 2, "do not translate neptun", "", 0, Brushes.Transparent, Brushes.Black)
        uc1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        uc1.VerticalAlignment = Windows.VerticalAlignment.Top
        uc1.Margin = New Thickness(40, 10, 0, 0)
        GrdSymbolNeptun.Children.Add(uc1)

        uc1 = New UCSymbol(105, 30, 30, 2, "do not translate neptun", "", 0, Brushes.Transparent, Brushes.Black)
        uc1.HorizontalAlignment = Windows.HorizontalAlignment.Left
        uc1.VerticalAlignment = Windows.VerticalAlignment.Top
        uc1.Margin = New Thickness(40, 40, 0, 0)
        GrdSymbolNeptun.Children.Add(uc1)

        ' The zodiac-sign ring controls are filled before their TextChanged handlers are attached
        ' further down, so these assignments do not set _IsChanged.
        CheckBoxSternzeichenkreis.IsChecked = Sternzeichenkreis
        TextBoxSternzeichenkreisInnen.Text = Format(SternzeichenkreisInnen, "##0.#")
        TextBoxSternzeichenkreisAussen.Text = Format(SternzeichenkreisAussen, "##0.#")
        TextBoxSternzeichenkreisOffset.Text = Format(SternzeichenkreisOffset, "##0.#")
        CheckBoxSternzeichenkreisFill.IsChecked = SternzeichenkreisFill
        CheckBoxSternzeichenkreisGrade.IsChecked = SternzeichenkreisGrade

        _Device = pDevice
        _HoroskopType = pHoroskopType
        _Presentation = pPresentation

        ' ----- Einlesen der verschieden Konfigurationen
        Dim thisConfigID As Integer = getDeviceConfigID(_HoroskopType, _Device, _Presentation)
        ' The configuration id stored for this type, device and presentation goes to
        ' ConfigFillCombo; a later choice in the combo is written back under the same three keys
        ' by ComboBoxConfig_SelectionChanged.
        ConfigFillCombo(ComboBoxConfig, _Device, _Presentation, thisConfigID)
        ComboBoxConfig.Focus()

        ' Every numeric box selects its whole text on focus, so typing replaces the old value
        ' instead of inserting into it.
        AddHandler TextBoxPlaStrokeThickness.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPlaSymbolSize.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderBottom.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderLeft.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderRight.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnBorderTop.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnMainY.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxPrnAspY.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxTKZStrokeThickness.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZOAxis.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZOCircle1.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZOCircle2.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZOCircleAspects.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZOCircleInner.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZOCircleInnerHouse.GotFocus, AddressOf TextBoxGotFocus
        AddHandler TextBoxZOStrokeThicknessMain.GotFocus, AddressOf TextBoxGotFocus

        ' Typing marks the panel changed, but the value reaches mGrafikConf only when
        ' CheckNumberField runs on focus loss or save. These handlers are attached after the
        ' initial fill, yet later refills through UpdateGrafikSettings do fire them, which is why
        ' the selection handler clears _IsChanged afterwards.
        AddHandler TextBoxPlaStrokeThickness.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxPlaSymbolSize.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxPrnBorderBottom.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxPrnBorderLeft.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxPrnBorderRight.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxPrnBorderTop.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxPrnMainY.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxPrnAspY.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxTKZStrokeThickness.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxZOAxis.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxZOCircle1.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxZOCircle2.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxZOCircleAspects.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxZOCircleInner.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxZOCircleInnerHouse.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxZOStrokeThicknessMain.TextChanged, Sub(a0, a1) SetChanged()
        ' A click on a fixed rectangle or its label only makes it the colour target; the colour
        ' itself is set by the next palette click in EleClick.
        AddHandler RectangleFeuer.MouseDown, AddressOf UpdateColor
        AddHandler RectangleErde.MouseDown, AddressOf UpdateColor
        AddHandler RectangleLuft.MouseDown, AddressOf UpdateColor
        AddHandler RectangleWasser.MouseDown, AddressOf UpdateColor
        AddHandler RectangleZeichen.MouseDown, AddressOf UpdateColor
        AddHandler RectanglePlaneten.MouseDown, AddressOf UpdateColor
        AddHandler RectanglePlanetenZus.MouseDown, AddressOf UpdateColor
        AddHandler RectangleGeoWater.MouseDown, AddressOf UpdateColor
        AddHandler RectangleGeoLand.MouseDown, AddressOf UpdateColor
        AddHandler LabColFeuer.MouseDown, AddressOf UpdateColor
        AddHandler LabColErde.MouseDown, AddressOf UpdateColor
        AddHandler LabColLuft.MouseDown, AddressOf UpdateColor
        AddHandler LabColWasser.MouseDown, AddressOf UpdateColor
        AddHandler LabColZeichen.MouseDown, AddressOf UpdateColor
        AddHandler LabPlaneten.MouseDown, AddressOf UpdateColor
        AddHandler LabPlanetenZus.MouseDown, AddressOf UpdateColor
        AddHandler LabGeoWater.MouseDown, AddressOf UpdateColor
        AddHandler LabGeoLand.MouseDown, AddressOf UpdateColor

        AddHandler TextBoxSternzeichenkreisInnen.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxSternzeichenkreisAussen.TextChanged, Sub(a0, a1) SetChanged()
        AddHandler TextBoxSternzeichenkreisOffset.TextChanged, Sub(a0, a1) SetChanged()

        mDebug.Logfile("UCGrafikConf\New", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' Hover feedback for palette swatches: black border on enter, transparent on leave, same
    ''' border width in both states.
    ''' </summary>
    Private Sub EleHighlightOn(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, Label).BorderBrush = Brushes.Black
    End Sub

    Private Sub EleHighlightOff(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, Label).BorderBrush = Brushes.Transparent
    End Sub

    ''' <summary>
    ''' Applies the clicked swatch's colour to the current target: the rectangle is refilled at
    ''' once, and the setting to update is found by comparing the target with each fixed rectangle
    ''' in turn, falling back to the ColSelItem in its Tag for generated rows. Example: after
    ''' clicking the third aspect row, Tag holds Type 0 and index 3, so ColorAspekt(3) receives the
    ''' colour. The brush is turned back into a Color by mGrafikConf.ConvertBrushToColor.
    ''' </summary>
    Private Sub EleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        mDebug.Logfile("UCGrafikConf\EleClick", "----- Start", 2)

        Dim SenderLabel As Label = CType(sender, Label)
        ' With no target chosen yet the click does nothing: no setting written, no redraw, no
        ' change flag.
        If _ColorTarget IsNot Nothing Then
            _ColorTarget.Fill = SenderLabel.Background          'Farbe dem Rechteck zuweisen
            If _ColorTarget Is RectangleFeuer Then
                ColorZOFillFeuer = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectangleErde Then
                ColorZOFillErde = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectangleLuft Then
                ColorZOFillLuft = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectangleWasser Then
                ColorZOFillWasser = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectangleZeichen Then
                ColorZOZeichen = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectanglePlaneten Then
                ColorPlanets = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectanglePlanetenZus Then
                ColorPlanetsTransit = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectangleGeoWater Then
                ColorGeoWater = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            ElseIf _ColorTarget Is RectangleGeoLand Then
                ColorGeoLand = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
            Else
                ' Only aspect rows (Type 0) and horoscope-type rows (Type 1) reach this branch,
                ' since the nine fixed rectangles are matched above.
                Dim item As ColSelItem = _ColorTarget.Tag
                If item.Type = 0 Then
                    ColorAspekt(item.index) = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
                Else
                    ColorHoroskoptypeText(item.index) = mGrafikConf.ConvertBrushToColor(SenderLabel.Background)
                    ' A horoscope-type colour also raises ReloadDBPanel, which the aspect branch
                    ' does not.
                    RaiseEvent ReloadDBPanel()
                End If

            End If

            ' Raised for every applied colour, before the change flag is set.
            RaiseEvent RedrawAll()
            _IsChanged = True
        End If

        mDebug.Logfile("UCGrafikConf\EleClick", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' Close runs the same validate-and-save path as the save button and passes its own event args
    ''' through, so a failed check marks this Close click as handled.
    ''' </summary>
    Private Sub ComClose_Click(sender As Object, e As RoutedEventArgs) Handles ComClose.Click
        Call ComSave_Click(sender, e)
    End Sub

#End Region

#Region "Aspekte"
    ''' <summary>
    ''' Rebuilds the aspect colour list from scratch: one grid per aspect 1 to MaxAspektID holding
    ''' an 18-unit swatch and an indented name label, both tagged with a Type 0 pair.
    ''' AspekteSetHoroskoptyp(1) runs before names and colours are read; ReadTKAspekts, which
    ''' UpdateGrafikSettings calls afterwards, sets it again to the panel's own type.
    ''' </summary>
    Private Sub ReadAspekts()
        mDebug.Logfile("UCGrafikConf\ReadAspekts", "------ Start", 2)

        Dim nLab As Label
        Dim nRect As Rectangle
        Dim nGrid As Grid

        ' Cleared first so each reload replaces the rows instead of appending a second set.
        StackPanelAspekte.Children.Clear()
        AspekteSetHoroskoptyp(1)
        For i As Integer = 1 To MaxAspektID
            nLab = New Label
            nRect = New Rectangle
            nGrid = New Grid
            Dim Item As New ColSelItem
            Item.index = i
            Item.Label = nLab
            Item.Rectangle = nRect
            Item.Type = 0
            nLab.Content = AspektName(i)
            nLab.Height = 18
            nLab.Padding = New Thickness(2)
            nLab.Tag = Item
            ' The 20-unit left margin keeps the label clear of the 18-unit rectangle that sits at
            ' the left of the same grid cell.
            nLab.Margin = New Thickness(20, 1, 1, 1)
            nLab.HorizontalAlignment = Windows.HorizontalAlignment.Left
            nGrid.Children.Add(nLab)

            nRect.Width = 18
            nRect.Height = 16
            nRect.Margin = New Thickness(1, 1, 1, 1)
            nRect.Fill = New SolidColorBrush(ColorAspekt(i))
            nRect.Tag = Item
            nRect.HorizontalAlignment = Windows.HorizontalAlignment.Left
            nGrid.Children.Add(nRect)
            nGrid.Tag = Item
            StackPanelAspekte.Children.Add(nGrid)

            AddHandler nLab.MouseDown, AddressOf LabAspekt_MouseDown
            AddHandler nRect.MouseDown, AddressOf LabAspekt_MouseDown
        Next
        mDebug.Logfile("UCGrafikConf\ReadAspekts", "----- Exit", 2)
    End Sub


    ''' <summary>
    ''' Same row layout as ReadAspekts, for horoscope-type text colours: of indices 1 to 21 only 1
    ''' to 9 and 20 get a row, ten rows in all, each tagged Type 1 so EleClick writes
    ''' ColorHoroskoptypeText(i) and raises ReloadDBPanel.
    ''' </summary>
    Private Sub ReadHoroskopTypes()
        mDebug.Logfile("UCGrafikConf\ReadHoroskopTypes", "------ Start", 2)

        Dim nLab As Label
        Dim nRect As Rectangle
        Dim nGrid As Grid

        StackPanelType.Children.Clear()

        For i As Integer = 1 To 21

            If i <= 9 Or i = 20 Then ' progressions halten wir für das deutsche handbuch.
                nLab = New Label
                nRect = New Rectangle
                nGrid = New Grid
                Dim Item As New ColSelItem
                Item.index = i
                Item.Label = nLab
                Item.Rectangle = nRect
                Item.Type = 1
                nLab.Content = mTexts.STxt(eTxt.HoroskopType, i)
                nLab.Height = 18
                nLab.Padding = New Thickness(2)
                nLab.Tag = Item
                nLab.Margin = New Thickness(20, 1, 1, 1)
                nLab.HorizontalAlignment = Windows.HorizontalAlignment.Left
                nGrid.Children.Add(nLab)

                nRect.Width = 18
                nRect.Height = 16
                nRect.Margin = New Thickness(1, 1, 1, 1)
                nRect.Fill = New SolidColorBrush(ColorHoroskoptypeText(i))
                nRect.Tag = Item
                nRect.HorizontalAlignment = Windows.HorizontalAlignment.Left
                nGrid.Children.Add(nRect)
                nGrid.Tag = Item
                StackPanelType.Children.Add(nGrid)

                AddHandler nLab.MouseDown, AddressOf LabType_MouseDown
                AddHandler nRect.MouseDown, AddressOf LabType_MouseDown
            End If
        Next
        mDebug.Logfile("UCGrafikConf\ReadHoroskopTypes", "----- Exit", 2)
    End Sub


    ''' <summary>
    ''' Makes an aspect row the colour target: every aspect row is reset to normal weight and stroke
    ''' 1, then the clicked row's pair, read from the sender's Tag, becomes bold with stroke 2.
    ''' Label and rectangle both carry the same pair, so either may be clicked.
    ''' </summary>
    Private Sub LabAspekt_MouseDown(ByVal sender As System.Object, e As RoutedEventArgs)
        Dim Item As ColSelItem
        mDebug.Logfile("UCGrafikConf\LabAspekt_MouseDown", "----- Start", 2)

        For i As Integer = 0 To StackPanelAspekte.Children.Count - 1
            ' Each row grid's Tag holds the same pair as its two children, so the reset reaches
            ' label and rectangle without searching the grid.
            Item = CType(CType(StackPanelAspekte.Children.Item(i), Grid).Tag, ColSelItem)
            Item.Label.FontWeight = FontWeights.Normal
            Item.Rectangle.StrokeThickness = 1
        Next

        ' sender.tag is late-bound, which needs Option Strict off and a sender whose Tag is a
        ' ColSelItem, as every control wired to this handler has.
        Item = CType(sender.tag, ColSelItem)
        _ColorTarget = Item.Rectangle
        Item.Label.FontWeight = FontWeights.Bold
        _ColorTargetLab = Item.Label
        Item.Rectangle.StrokeThickness = 2
    End Sub

    ''' <summary>
    ''' Same selection logic as LabAspekt_MouseDown, applied to the horoscope-type list.
    ''' </summary>
    Private Sub LabType_MouseDown(ByVal sender As System.Object, e As RoutedEventArgs)
        Dim Item As ColSelItem
        mDebug.Logfile("UCGrafikConf\LabType_MouseDown", "----- Start", 2)

        For i As Integer = 0 To StackPanelType.Children.Count - 1
            Item = CType(CType(StackPanelType.Children.Item(i), Grid).Tag, ColSelItem)
            Item.Label.FontWeight = FontWeights.Normal
            Item.Rectangle.StrokeThickness = 1
        Next

        Item = CType(sender.tag, ColSelItem)
        _ColorTarget = Item.Rectangle
        Item.Label.FontWeight = FontWeights.Bold
        _ColorTargetLab = Item.Label
        Item.Rectangle.StrokeThickness = 2
    End Sub


#End Region

#Region "Color"
    ''' <summary>
    ''' Makes one of the nine fixed targets current: the pair comes from the sender's Tag, all nine
    ''' rectangles and labels are reset by name, then the chosen pair is emphasised. A new fixed
    ''' target therefore has to be added here as well as in the constructor and in EleClick.
    ''' </summary>
    Private Sub UpdateTKColor(ByVal sender As Object)
        Dim Item As ColSelItem = CType(sender.tag, ColSelItem)
        _ColorTarget = Item.Rectangle
        _ColorTargetLab = Item.Label
        RectangleFeuer.StrokeThickness = 1
        RectangleErde.StrokeThickness = 1
        RectangleLuft.StrokeThickness = 1
        RectangleWasser.StrokeThickness = 1
        RectangleZeichen.StrokeThickness = 1
        RectanglePlaneten.StrokeThickness = 1
        RectanglePlanetenZus.StrokeThickness = 1
        RectangleGeoWater.StrokeThickness = 1
        RectangleGeoLand.StrokeThickness = 1
        LabColFeuer.FontWeight = FontWeights.Normal
        LabColErde.FontWeight = FontWeights.Normal
        LabColLuft.FontWeight = FontWeights.Normal
        LabColWasser.FontWeight = FontWeights.Normal
        LabColZeichen.FontWeight = FontWeights.Normal
        LabPlaneten.FontWeight = FontWeights.Normal
        LabPlanetenZus.FontWeight = FontWeights.Normal
        LabGeoWater.FontWeight = FontWeights.Normal
        LabGeoLand.FontWeight = FontWeights.Normal

        ' Set after the reset so the chosen pair is not cleared again by it.
        _ColorTarget.StrokeThickness = 2
        _ColorTargetLab.FontWeight = FontWeights.Bold
    End Sub
#End Region

#Region "Re-/loading settings"
    ''' <summary>
    ''' Loads the chosen configuration: each combo item is a Label whose Tag is passed to
    ''' ConfigLoad, then the controls are refreshed. _IsChanged is cleared only after
    ''' UpdateGrafikSettings because refilling the text boxes fires their TextChanged handlers. The
    ''' choice is then stored for this type, device and presentation and the view redraws.
    ''' </summary>
    Private Sub ComboBoxConfig_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ComboBoxConfig.SelectionChanged
        mDebug.Logfile("UCGrafikConf\ComboBoxConfig_SelectionChanged", "----- Start", 2)

        Dim item As Label = ComboBoxConfig.SelectedItem
        ' A null selection, as with an empty list, is ignored: nothing loads and nothing redraws.
        If item IsNot Nothing Then
            ConfigLoad(item.Tag)
            Call UpdateGrafikSettings()
            _IsChanged = False

            setDeviceConfigID(_HoroskopType, _Device, _Presentation, item.Tag)
            RaiseEvent RedrawAll()
            mDebug.Logfile("UCGrafikConf\ComboBoxConfig_SelectionChanged", "----- Exit", 2)
        End If


    End Sub

    ''' <summary>
    ''' Copies every setting from mGrafikConf into the controls and rebuilds the three generated
    ''' lists; it writes nothing back and raises no event, and setting IsChecked does not raise
    ''' Click, so no checkbox or radio handler runs during the refill. Callers redraw and set or
    ''' clear _IsChanged themselves. Numbers use the ##0.# pattern, at most one decimal in the
    ''' current culture: 37.46 shows as 37.5 and 40 as 40.
    ''' </summary>
    Private Sub UpdateGrafikSettings()
        mDebug.Logfile("UCGrafikConf\UpdateGrafikSettings", "----- Start", 2)

        RectangleFeuer.Fill = New SolidColorBrush(mGrafikConf.ColorZOFillFeuer)
        RectangleErde.Fill = New SolidColorBrush(mGrafikConf.ColorZOFillErde)
        RectangleLuft.Fill = New SolidColorBrush(mGrafikConf.ColorZOFillLuft)
        RectangleWasser.Fill = New SolidColorBrush(mGrafikConf.ColorZOFillWasser)
        RectangleZeichen.Fill = New SolidColorBrush(mGrafikConf.ColorZOZeichen)
        RectanglePlaneten.Fill = New SolidColorBrush(mGrafikConf.ColorPlanets)
        RectanglePlanetenZus.Fill = New SolidColorBrush(mGrafikConf.ColorPlanetsTransit)
        RectangleGeoWater.Fill = New SolidColorBrush(mGrafikConf.ColorGeoWater)
        RectangleGeoLand.Fill = New SolidColorBrush(mGrafikConf.ColorGeoLand)
        ReadAspekts()
        ReadHoroskopTypes()

        ' Runs last of the three list builders, so the final AspekteSetHoroskoptyp call made here
        ' uses the panel's own horoscope type.
        ReadTKAspekts()

        TextBoxZOCircle1.Text = Format(mGrafikConf.ZoCircle1, "##0.#")
        TextBoxZOCircle2.Text = Format(mGrafikConf.ZoCircle2, "##0.#")
        TextBoxZOCircleAspects.Text = Format(mGrafikConf.ZoCircleAspects, "##0.#")
        TextBoxZOCircleInner.Text = Format(mGrafikConf.ZoCircleInner, "##0.#")
        TextBoxZOCircleInnerHouse.Text = Format(mGrafikConf.ZoCircleInnerHouse, "##0.#")
        TextBoxZOAxis.Text = Format(mGrafikConf.ZoCircleAxis, "##0.#")
        TextBoxZOStrokeThicknessMain.Text = Format(mGrafikConf.ZoStrokeThicknessMain, "##0.#")
        TextBoxPlaStrokeThickness.Text = Format(mGrafikConf.PlaSymbolStroke, "##0.#")
        TextBoxPlaSymbolSize.Text = Format(mGrafikConf.PlaSymbolSize, "##0.#")
        TextBoxTKZStrokeThickness.Text = Format(mGrafikConf.ZoStrokeThicknessTKZeichen, "##0.#")

        TextBoxPrnBorderLeft.Text = Format(mGrafikConf.ZoPrintBorderLeft, "##0.#")
        TextBoxPrnBorderTop.Text = Format(mGrafikConf.ZoPrintBorderTop, "##0.#")
        TextBoxPrnBorderRight.Text = Format(mGrafikConf.ZoPrintBorderRight, "##0.#")
        TextBoxPrnBorderBottom.Text = Format(mGrafikConf.ZoPrintBorderBottom, "##0.#")
        TextBoxPrnMainY.Text = Format(mGrafikConf.ZoPrintMainY, "##0.#")
        TextBoxPrnAspY.Text = Format(mGrafikConf.ZoPrintAspY, "##0.#")

        CheckBoxElementeHaus.IsChecked = mGrafikConf.VerteilungPlanetImHaus And (_HoroskopType <> clHoroskop.eHoroskopType.Harmonic)
        CheckBoxGrade.IsChecked = mGrafikConf.GradeEinzeichnen
        CheckBoxAspektarium.IsChecked = mGrafikConf.PrnAspektarium
        CheckBoxPlanetendaten.IsChecked = mGrafikConf.PrnPlanetendaten
        CheckBoxElementverteilung.IsChecked = mGrafikConf.PrnElementverteilung
        CheckBoxVisitenkarte.IsChecked = mGrafikConf.PrnVisitenkarte

        CheckBoxAspectsThroughInnerCircle.IsChecked = mGrafikConf.ZoAspectThroughInnerCircle
        CheckBoxRadixplanetenAußen.IsChecked = mGrafikConf.RadixPlanetenAußen
        CheckBoxAspektariumKlein.IsChecked = mGrafikConf.AspektariumKompakt
        CheckBoxDateWeekday.IsChecked = mGrafikConf.DateWeekday

        ' Maps stored symbol ids back to the radios using the same ids the rbPluto, rbUranus and
        ' rbNeptun handlers store; any id other than the listed ones falls to the last radio of
        ' its group.
        If mGrafikConf.SymbolPluto = 10 Then
            rbPluto1.IsChecked = True
        ElseIf mGrafikConf.SymbolPluto = 100 Then
            rbPluto2.IsChecked = True
        Else
            rbPluto3.IsChecked = True
        End If
        If mGrafikConf.SymbolUranus = 8 Then
            rbUranus1.IsChecked = True
        Else
            rbUranus2.IsChecked = True
        End If
        If mGrafikConf.SymbolNeptun = 9 Then
            rbNeptun1.IsChecked = True
        Else
            rbNeptun2.IsChecked = True
        End If

        CheckBoxSternzeichenkreis.IsChecked = mGrafikConf.Sternzeichenkreis
        TextBoxSternzeichenkreisInnen.Text = Format(SternzeichenkreisInnen, "##0.#")
        TextBoxSternzeichenkreisAussen.Text = Format(SternzeichenkreisAussen, "##0.#")
        TextBoxSternzeichenkreisOffset.Text = Format(SternzeichenkreisOffset, "##0.#")
        CheckBoxSternzeichenkreisFill.IsChecked = mGrafikConf.SternzeichenkreisFill
        CheckBoxSternzeichenkreisGrade.IsChecked = mGrafikConf.SternzeichenkreisGrade
        mDebug.Logfile("UCGrafikConf\UpdateGrafikSettings", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' All numeric fields are validated first; CheckNumberField also writes them to mGrafikConf and
    ''' redraws. The wide range given for TextBoxZOCircle1 only guards its parse here, its 10 to 50
    ''' range is checked on focus loss. The DoEvents calls let the wait and arrow cursors paint
    ''' around the blocking ConfigWrite.
    ''' </summary>
    Private Sub ComSave_Click(sender As Object, e As RoutedEventArgs) Handles comSave.Click
        If Not CheckNumberField(TextBoxZOCircle1, -999999, 9999999) Then     'Checks all fields and updates if necessary
            ' Called from Close too: Handled keeps the host's close handler from removing the panel.
            e.Handled = True
            Exit Sub
        End If
        Me.Cursor = Cursors.Wait
        System.Windows.Forms.Application.DoEvents()

        ConfigWrite(0, _HoroskopType)
        Me.Cursor = Cursors.Arrow
        System.Windows.Forms.Application.DoEvents()
        ' Cleared only after ConfigWrite returns; a failed validation above leaves the flag as it
        ' was.
        _IsChanged = False
    End Sub

    ''' <summary>
    ''' Validates and commits the numeric settings in three stages: TxtBox is parsed and
    ''' range-checked against minValue to maxValue, then every numeric box (plus the three ring
    ''' boxes while the ring is on) must parse as Double, then the radii are made consistent and all
    ''' values are written to mGrafikConf. Any failure shows a message and returns False before
    ''' anything is written. Because the range-checking LostFocus handlers call it, leaving one box
    ''' commits and redraws all fields, not just that one.
    ''' </summary>
    Private Function CheckNumberField(TxtBox As TextBox, Optional minValue As Single = -999999, Optional maxValue As Single = 9999999) As Boolean  'Returns true if data is ok
        Dim dValue As Double        'Helper for the value of a field.
        Dim ok As Boolean = True

        Try
            ' Text that is not a number makes CType throw; the Catch turns that into a failed
            ' check instead of an error.
            dValue = CType(TxtBox.Text, Double)
        Catch ex As Exception
            ok = False
        End Try
        If dValue < minValue Or dValue > maxValue Then ok = False
        If Not ok Then
            ' The message ends with the allowed range, for example 10 ... 50 for the outer ring
            ' box.
            MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidNumberField) & minValue & " ... " & maxValue, mTexts.Txt(eTxt.DiaHeadGrafikConf))
            Return False
        End If

        Dim numberBoxes As TextBox() = {TextBoxZOCircle1, TextBoxZOCircle2, TextBoxZOCircleAspects, TextBoxZOCircleInner, TextBoxZOCircleInnerHouse, TextBoxZOAxis, TextBoxZOStrokeThicknessMain, TextBoxPlaStrokeThickness, TextBoxPlaSymbolSize, TextBoxTKZStrokeThickness, TextBoxPrnBorderLeft, TextBoxPrnBorderTop, TextBoxPrnBorderRight, TextBoxPrnBorderBottom, TextBoxPrnMainY, TextBoxPrnAspY}
        ' The zodiac ring's boxes are read below only while the ring is on.
        If CheckBoxSternzeichenkreis.IsChecked Then numberBoxes = numberBoxes.Concat({TextBoxSternzeichenkreisInnen, TextBoxSternzeichenkreisAussen, TextBoxSternzeichenkreisOffset}).ToArray()
        ' This second pass checks only that each box parses, which is why its message gives no
        ' range.
        For Each tb As TextBox In numberBoxes
            If Not Double.TryParse(tb.Text, dValue) Then
                MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidNumberField), mTexts.Txt(eTxt.DiaHeadGrafikConf))
                Return False
            End If
        Next

        Dim vCircle1 As Double = CType(TextBoxZOCircle1.Text, Double)
        Dim vCircle2 As Double = CType(TextBoxZOCircle2.Text, Double)
        Dim vCircleAspects As Double = CType(TextBoxZOCircleAspects.Text, Double)
        Dim vCircleInner As Double = CType(TextBoxZOCircleInner.Text, Double)
        Dim vCircleInnerHouse As Double = CType(TextBoxZOCircleInnerHouse.Text, Double)
        Dim vZodiacAxis As Double = CType(TextBoxZOAxis.Text, Double)
        Dim vStrokeThicknessMain As Double = CType(TextBoxZOStrokeThicknessMain.Text, Double)
        Dim vPlaStrokeThickness As Double = CType(TextBoxPlaStrokeThickness.Text, Double)
        Dim vPlaSymbolSize As Double = CType(TextBoxPlaSymbolSize.Text, Double)
        Dim vTKZStrokeThickness As Double = CType(TextBoxTKZStrokeThickness.Text, Double)

        Dim vZoPrintBorderLeft As Double = CType(TextBoxPrnBorderLeft.Text, Double)
        Dim vZoPrintBorderTop As Double = CType(TextBoxPrnBorderTop.Text, Double)
        Dim vZoPrintBorderRight As Double = CType(TextBoxPrnBorderRight.Text, Double)
        Dim vZoPrintBorderBottom As Double = CType(TextBoxPrnBorderBottom.Text, Double)
        Dim vZoPrintMainY As Double = CType(TextBoxPrnMainY.Text, Double)
        Dim vZoPrintAspY As Double = CType(TextBoxPrnAspY.Text, Double)

        ' The outer ring is kept at least 3 units beyond the inner one by lowering the inner
        ' value: Circle1 40 with Circle2 39 gives 39 + 3 = 42 > 40, so Circle2 becomes 37 and its
        ' box shows 37.
        If vCircle1 < vCircle2 + 3 Then
            vCircle2 = vCircle1 - 3
            TextBoxZOCircle2.Text = Format(vCircle2, "##0.#")
        End If

        ' The inner circle must stay below Circle2 and is compared with the possibly lowered
        ' Circle2, so these checks must keep this order: Circle2 37 with Inner 37 gives Inner 36.
        If vCircleInner >= vCircle2 Then
            vCircleInner = vCircle2 - 1
            TextBoxZOCircleInner.Text = Format(vCircleInner, "##0.#")
        End If

        ' The aspect circle may equal Circle2 but never exceed it; a larger value is set to
        ' Circle2.
        If vCircleAspects > vCircle2 Then
            vCircleAspects = vCircle2
            TextBoxZOCircleAspects.Text = Format(vCircleAspects, "##0.#")
        End If

        ' Ring constraints apply only while the ring is shown: inner radius at least Circle1,
        ' outer at least 8 more. Example: Circle1 40, Innen 30, Aussen 45 gives Innen 40 and
        ' Aussen 48, both written back to their boxes. With the ring off its stored values stay
        ' untouched.
        If CheckBoxSternzeichenkreis.IsChecked Then
            Dim vInnen As Double
            Dim vAussen As Double = CType(TextBoxSternzeichenkreisAussen.Text, Double)

            vInnen = CType(TextBoxSternzeichenkreisInnen.Text, Double)

            If vInnen < vCircle1 Then
                vInnen = vCircle1
                TextBoxSternzeichenkreisInnen.Text = Format(vInnen, "##0.#")
            End If
            If vAussen < vInnen + 8 Then
                vAussen = vInnen + 8
                TextBoxSternzeichenkreisAussen.Text = Format(vAussen, "##0.#")
            End If
            mGrafikConf.SternzeichenkreisInnen = vInnen
            mGrafikConf.SternzeichenkreisAussen = vAussen

            Dim vOffset As Double = CType(TextBoxSternzeichenkreisOffset.Text, Double)
            ' An offset beyond plus or minus 360 is reset to 0 here, so 400 becomes 0, and the box
            ' is rewritten in either case so its text takes the ##0.# form.
            If vOffset > 360 Or vOffset < -360 Then
                vOffset = 0
            End If
            TextBoxSternzeichenkreisOffset.Text = Format(vOffset, "##0.#")
            mGrafikConf.SternzeichenkreisOffset = vOffset

        End If

        mGrafikConf.ZoCircle1 = vCircle1
        mGrafikConf.ZoCircle2 = vCircle2
        mGrafikConf.ZoCircleAspects = vCircleAspects
        ' The two unit circles follow Circle2 instead of having boxes of their own: Circle2 37
        ' gives ZoCircleUnit 38 and ZoCircleUnit10 39.
        mGrafikConf.ZoCircleUnit = mGrafikConf.ZoCircle2 + 1
        mGrafikConf.ZoCircleUnit10 = mGrafikConf.ZoCircle2 + 2
        mGrafikConf.ZoCircleInner = vCircleInner
        mGrafikConf.ZoCircleInnerHouse = vCircleInnerHouse
        mGrafikConf.ZoCircleAxis = vZodiacAxis
        mGrafikConf.ZoStrokeThicknessMain = vStrokeThicknessMain
        mGrafikConf.ZoStrokeThicknessTKZeichen = vTKZStrokeThickness

        mGrafikConf.PlaSymbolSize = vPlaSymbolSize
        mGrafikConf.PlaSymbolStroke = vPlaStrokeThickness

        mGrafikConf.ZoPrintBorderLeft = vZoPrintBorderLeft
        mGrafikConf.ZoPrintBorderRight = vZoPrintBorderRight
        mGrafikConf.ZoPrintBorderTop = vZoPrintBorderTop
        mGrafikConf.ZoPrintBorderBottom = vZoPrintBorderBottom
        mGrafikConf.ZoPrintMainY = vZoPrintMainY
        mGrafikConf.ZoPrintAspY = vZoPrintAspY

        ' Every failing path has already returned, so ok is True here and each successful check
        ' ends with a redraw.
        If ok Then RaiseEvent RedrawAll()

        Return ok
    End Function

    ''' <summary>
    ''' Opens the restore dialog on the current configuration id; on OK SetDefault receives this
    ''' panel's device, horoscope type and the basis chosen in the dialog, the controls are
    ''' refreshed and redrawn, and the panel is marked changed.
    ''' </summary>
    Private Sub comRestore_Click(sender As Object, e As RoutedEventArgs) Handles comRestore.Click
        Dim dia As diaGrapfikConfRestore = New diaGrapfikConfRestore(mGrafikConf.ActualConfigID)
        dia.ShowDialog()
        If dia.ResultOK Then
            SetDefault(_Device, _HoroskopType, dia.BasisConfig)
            UpdateGrafikSettings()
            _IsChanged = True
            RaiseEvent RedrawAll()
        End If
    End Sub




    ''' <summary>
    ''' Selects the whole text on focus; the constructor also attaches TextBoxGotFocus to this box,
    ''' so both run with the same effect.
    ''' </summary>
    Private Sub TextBoxZOCircle1_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOCircle1.GotFocus
        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length
    End Sub

    ''' <summary>
    ''' Each numeric box has its own allowed range, checked when it loses focus; a failure only
    ''' shows the message and focus is not forced back. A pass also commits all numeric fields and
    ''' redraws.
    ''' </summary>
    Private Sub TextBoxZOCircle1_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOCircle1.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 10, 50)
    End Sub

    Private Sub TextBoxZOCircle2_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOCircle2.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 10, 50)
    End Sub

    Private Sub TextBoxZOCircleAspects_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOCircleAspects.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 10, 50)
    End Sub

    ''' <summary>
    ''' The inner circle may go down to 0, while the three ring radii above start at 10.
    ''' </summary>
    Private Sub TextBoxZOCircleInner_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOCircleInner.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 30)
    End Sub

    Private Sub TextBoxZOCircleInnerHouse_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOCircleInnerHouse.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 5, 40)
    End Sub

    Private Sub TextBoxZOAxis_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOAxis.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 50)
    End Sub

    ''' <summary>
    ''' Main line width, planet symbol size and both stroke widths share the range 1 to 10.
    ''' </summary>
    Private Sub TextBoxZOStrokeThicknessMain_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxZOStrokeThicknessMain.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 1, 10)
    End Sub

    Private Sub TextBoxPlaSymbolSize_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPlaSymbolSize.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 1, 10)
    End Sub

    Private Sub TextBoxPlaStrokeThickness_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPlaStrokeThickness.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 1, 10)
    End Sub

    Private Sub TextBoxTKZStrokeThickness_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxTKZStrokeThickness.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 1, 10)
    End Sub

    ''' <summary>
    ''' Print margins accept 0 to 100; the vertical positions of main graphic and aspectarium below
    ''' accept 0 to 500.
    ''' </summary>
    Private Sub TextBoxPrnBorderBottom_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPrnBorderBottom.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 100)
    End Sub

    Private Sub TextBoxPrnBorderLeft_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPrnBorderLeft.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 100)
    End Sub

    Private Sub TextBoxPrnBorderRight_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPrnBorderRight.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 100)
    End Sub

    Private Sub TextBoxPrnBorderTop_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPrnBorderTop.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 100)
    End Sub

    Private Sub TextBoxPrnMainY_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPrnMainY.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 500)
    End Sub

    Private Sub TextBoxPrnAspY_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxPrnAspY.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 0, 500)
    End Sub

    ''' <summary>
    ''' Both ring radii accept 20 to 50 here; their relation to Circle1 and to each other is
    ''' enforced only inside CheckNumberField while the ring is on.
    ''' </summary>
    Private Sub TextBoxSternzeichenkreisInnen_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxSternzeichenkreisInnen.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 20, 50)
    End Sub

    Private Sub TextBoxSternzeichenkreisAussen_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxSternzeichenkreisAussen.LostFocus
        Call CheckNumberField(CType(sender, TextBox), 20, 50)
    End Sub

    ''' <summary>
    ''' Unlike the other boxes this one does not go through CheckNumberField: unparsable text shows
    ''' the range message and stops with no redraw, a parsed value is clamped to -360 to 360 (400
    ''' becomes 360) and passed straight to initSternzeichenkreis before the redraw. The clamped
    ''' value is not written back into the box.
    ''' </summary>
    Private Sub TextBoxSternzeichenkreisOffset_LostFocus(sender As Object, e As RoutedEventArgs) Handles TextBoxSternzeichenkreisOffset.LostFocus

        Dim OffsetDegree As Double
        If Not Double.TryParse(CType(sender, TextBox).Text, OffsetDegree) Then
            MessageBox.Show(mTexts.Txt(eTxt.Err_InvalidNumberField) & "-360 ... 360", mTexts.Txt(eTxt.DiaHeadGrafikConf))
            Exit Sub
        End If
        'Check Offset for valid range (-360° to 360°)
        If OffsetDegree < -360 Then OffsetDegree = -360
        If OffsetDegree > 360 Then OffsetDegree = 360

        initSternzeichenkreis(OffsetDegree)

        RaiseEvent RedrawAll()
    End Sub

    ''' <summary>
    ''' Late-bound on sender, so it relies on being attached only to TextBox controls, as the
    ''' constructor does.
    ''' </summary>
    Private Sub TextBoxGotFocus(sender As Object, e As RoutedEventArgs)
        sender.SelectionStart = 0
        sender.SelectionLength = sender.Text.Length
    End Sub

    Private Sub SetChanged()
        _IsChanged = True
    End Sub

    ''' <summary>
    ''' MouseDown adapter that lets the nine fixed targets share UpdateTKColor.
    ''' </summary>
    Private Sub UpdateColor(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Call UpdateTKColor(sender)
    End Sub


    ''' <summary>
    ''' These six toggles write their setting and redraw at once; unlike the toggles further down
    ''' they leave _IsChanged as it is.
    ''' </summary>
    Private Sub CheckBoxElementeHaus_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxElementeHaus.Click
        VerteilungPlanetImHaus = CheckBoxElementeHaus.IsChecked
        RaiseEvent RedrawAll()
    End Sub

    Private Sub CheckBoxGrade_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxGrade.Click
        GradeEinzeichnen = CheckBoxGrade.IsChecked
        RaiseEvent RedrawAll()
    End Sub

    Private Sub CheckBoxAspektarium_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxAspektarium.Click
        PrnAspektarium = CheckBoxAspektarium.IsChecked
        RaiseEvent RedrawAll()
    End Sub

    Private Sub CheckBoxElementverteilung_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxElementverteilung.Click
        PrnElementverteilung = CheckBoxElementverteilung.IsChecked
        RaiseEvent RedrawAll()
    End Sub

    Private Sub CheckBoxPlanetendaten_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxPlanetendaten.Click
        PrnPlanetendaten = CheckBoxPlanetendaten.IsChecked
        RaiseEvent RedrawAll()
    End Sub

    Private Sub CheckBoxVisitenkarte_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxVisitenkarte.Click
        PrnVisitenkarte = CheckBoxVisitenkarte.IsChecked
        RaiseEvent RedrawAll()
    End Sub

    ''' <summary>
    ''' Asks for confirmation with the selected item's label text appended; on Yes DeleteConfig runs
    ''' and the combo is refilled around ActualConfigID.
    ''' </summary>
    Private Sub comDelete_Click(sender As Object, e As RoutedEventArgs) Handles comDelete.Click
        mDebug.Logfile("UCGrafikConf\comDelete_Click", "----- Start", 2)

        Dim item As Label = ComboBoxConfig.SelectedItem

        ' Answering No leaves the configuration list and the settings unchanged.
        If MessageBox.Show(mTexts.Txt(eTxt.DiaGrafikConfDelete) + item.Content, mTexts.Txt(eTxt.DiaHeadGrafikConf), MessageBoxButton.YesNo) = MessageBoxResult.No Then Exit Sub
        mGrafikConf.DeleteConfig()
        ConfigFillCombo(ComboBoxConfig, _Device, _Presentation, ActualConfigID)

        mDebug.Logfile("UCGrafikConf\comDelete_Click", "----- Exit", 2)
    End Sub

    ''' <summary>
    ''' Asks for a name; on OK CreateNew receives it with two empty strings and the combo is
    ''' refilled around ActualConfigID. Cancelling changes nothing.
    ''' </summary>
    Private Sub comNew_Click(sender As Object, e As RoutedEventArgs) Handles comNew.Click
        Dim dia As DiaCommonNewText = New DiaCommonNewText(2, mTexts.Txt(eTxt.CreatNewConf), mTexts.Txt(eTxt.ConfigName), "", False)
        dia.ShowDialog()

        If dia.ResultOK Then
            dia.Cursor = Cursors.Wait
            mDebug.Logfile("UCGrafikConf\comNew_Click", "Write new grafik configuration", 1)
            CreateNew(dia.ResultString, "", "")
            ConfigFillCombo(ComboBoxConfig, _Device, _Presentation, ActualConfigID)
        End If
    End Sub

    ''' <summary>
    ''' These toggles write straight to mGrafikConf, redraw and mark the panel changed.
    ''' </summary>
    Private Sub CheckBoxAspectsThroughInnerCircle_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CheckBoxAspectsThroughInnerCircle.Click
        mGrafikConf.ZoAspectThroughInnerCircle = CheckBoxAspectsThroughInnerCircle.IsChecked
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub CheckBoxRadixplanetenAußen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CheckBoxRadixplanetenAußen.Click
        mGrafikConf.RadixPlanetenAußen = CheckBoxRadixplanetenAußen.IsChecked
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub CheckBoxAspektariumKlein_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CheckBoxAspektariumKlein.Click
        mGrafikConf.AspektariumKompakt = CheckBoxAspektariumKlein.IsChecked
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub CheckBoxDateWeekday_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CheckBoxDateWeekday.Click
        mGrafikConf.DateWeekday = CheckBoxDateWeekday.IsChecked
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    ''' <summary>
    ''' Switching the ring on or off also changes which boxes CheckNumberField parses and writes.
    ''' </summary>
    Private Sub CheckBoxSternzeichenkreis_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxSternzeichenkreis.Click
        mGrafikConf.Sternzeichenkreis = CheckBoxSternzeichenkreis.IsChecked
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub CheckBoxSternzeichenkreisFill_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxSternzeichenkreisFill.Click
        mGrafikConf.SternzeichenkreisFill = CheckBoxSternzeichenkreisFill.IsChecked
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub CheckBoxSternzeichenkreisGrade_Click(sender As Object, e As RoutedEventArgs) Handles CheckBoxSternzeichenkreisGrade.Click
        mGrafikConf.SternzeichenkreisGrade = CheckBoxSternzeichenkreisGrade.IsChecked
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub


#End Region

#Region "zODIAC Aspekts"

    ''' <summary>
    ''' List all avalilable aspects which can be shown in the zodiac 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadTKAspekts()
        ' The list is built for this panel's horoscope type: AspekteSetHoroskoptyp(_HoroskopType)
        ' runs first, then each aspect 1 to MaxAspektID gets a checkbox preset from
        ' AspekteHoroskoptypActiveZo(i).
        Dim nGrid As Grid
        Dim Asp As AspektItem

        ' Cleared first so each call from UpdateGrafikSettings replaces the rows.
        StackPanelTKAspekte.Children.Clear()
        AspekteSetHoroskoptyp(_HoroskopType)
        For i As Integer = 1 To MaxAspektID
            Asp = New AspektItem
            nGrid = New Grid
            Asp.AspektID = i
            Asp.isActive.IsChecked = AspekteHoroskoptypActiveZo(i)
            Asp.isActive.Margin = New Thickness(5, 0, 0, 0)
            Asp.isActive.VerticalAlignment = VerticalAlignment.Center
            Asp.isActive.ToolTip = mTexts.Txt(eTxt.ShowAspectInZodiac_Tooltip)
            Asp.isActive.Content = AspektName(i)
            ' The aspect number kept in Tag is what TKAspektsChanged passes on.
            Asp.isActive.Tag = i
            AddHandler Asp.isActive.Click, AddressOf TKAspektsChanged      'Dim Aspects in zodiac acording to selection in aspekt conf screen

            nGrid.Children.Add(Asp.isActive)
            nGrid.Background = Brushes.White
            nGrid.Margin = New Thickness(2, 2, 0, 0)
            nGrid.Tag = Asp
            StackPanelTKAspekte.Children.Add(nGrid)
        Next
    End Sub

    ''' <summary>
    ''' Hands the aspect number from the checkbox Tag and its new state to
    ''' UpdateAspekteHoroskoptypzO, then redraws; it does not set _IsChanged.
    ''' </summary>
    Private Sub TKAspektsChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        'Called when user makes changes in which aspects can be shown in zodiac
        UpdateAspekteHoroskoptypzO(sender.tag, sender.ischecked, True)
        RaiseEvent RedrawAll()
    End Sub

#End Region

    ''' <summary>
    ''' Enter moves focus to the configuration combo, so a numeric box being edited loses focus and
    ''' runs its range check and commit without a mouse click.
    ''' </summary>
    Private Sub UCGrafikConf_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Enter Then
            ComboBoxConfig.Focus()
        End If
    End Sub

#Region "Symbols"
    ''' <summary>
    ''' Each radio stores the symbol id shown by the matching preview built in the constructor,
    ''' redraws and marks the panel changed; UpdateGrafikSettings maps the ids back to the radios on
    ''' reload.
    ''' </summary>
    Private Sub rbPluto1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbPluto1.Click
        mGrafikConf.SymbolPluto = 10
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub rbPluto2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbPluto2.Click
        mGrafikConf.SymbolPluto = 100
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub rbPluto3_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbPluto3.Click
        mGrafikConf.SymbolPluto = 101
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub rbUranus1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbUranus1.Click
        mGrafikConf.SymbolUranus = 8
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

    Private Sub rbUranus2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbUranus2.Click
        mGrafikConf.SymbolUranus = 102
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub


    Private Sub rbNeptun1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbNeptun1.Click
        mGrafikConf.SymbolNeptun = 9
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub


    Private Sub rbNeptun2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles rbNeptun2.Click
        mGrafikConf.SymbolNeptun = 105
        RaiseEvent RedrawAll()
        _IsChanged = True
    End Sub

#End Region

    ''' <summary>
    ''' Show instead of ShowDialog, so the info box opens non-modally and the panel stays usable.
    ''' </summary>
    Private Sub comInfoOffset_Click(sender As Object, e As RoutedEventArgs) Handles comInfoOffset.Click
        Dim dia As New diaInfoBox(1)
        dia.Show()

    End Sub

    ''' <summary>
    ''' Sets every caption, header and tooltip from mTexts; the constructor calls it right after
    ''' InitializeComponent. Several captions join two texts with no separator between them, so any
    ''' spacing there must come from the texts themselves.
    ''' </summary>
    Friend Sub InitLanguage()
        comNew.ToolTip = mTexts.Txt(eTxt.CreatNewConf)
        comDelete.ToolTip = mTexts.Txt(eTxt.DeleteConf)
        comRestore.ToolTip = mTexts.Txt(eTxt.ResetSettings)
        ComClose.ToolTip = mTexts.Txt(eTxt.DiaClose)
        comSave.ToolTip = mTexts.Txt(eTxt.SaveSettings)
        TabItemLayout.Header = mTexts.Txt(eTxt.Layout)
        LabZOCircle1.Content = mTexts.Txt(eTxt.ZodiacOut)
        LabZOCircle2.Content = mTexts.Txt(eTxt.ZodiacIn)
        LabZOCircleAspects.Content = mTexts.Txt(eTxt.AspectCircle)
        LabZOCircleInner.Content = mTexts.Txt(eTxt.InnerCircle)
        LabZOCircleInnerHouse.Content = mTexts.Txt(eTxt.HouseLabel)
        LabZOAxis.Content = mTexts.Txt(eTxt.Achsen)
        LabZOStrokeThicknessMain.Content = mTexts.Txt(eTxt.DiaZodiac) & mTexts.Txt(eTxt.LineThickness)
        LabPlaSymbolSize.Content = mTexts.Txt(eTxt.PlanetSymbol) & mTexts.Txt(eTxt.Size)
        LabPlaSymbolStrokeThickness.Content = mTexts.Txt(eTxt.PlanetSymbol) & mTexts.Txt(eTxt.LineThickness)
        LabTKZStrokeThickness.Content = mTexts.Txt(eTxt.ZodiacSign) & mTexts.Txt(eTxt.LineThickness)
        CheckBoxAspectsThroughInnerCircle.Content = mTexts.Txt(eTxt.DiaGraphicAspectsInnerCircle)
        CheckBoxRadixplanetenAußen.Content = mTexts.Txt(eTxt.RadixPlanetsOut)
        TabItemDruckLayout.Header = mTexts.Txt(eTxt.Printing)
        LabPrnBorder.Content = mTexts.Txt(eTxt.DiaPageBorders)
        LabPrnMainY.Content = mTexts.Txt(eTxt.DiaMaingraphic) & " " & mTexts.Txt(eTxt.Vertikal)
        LabPrnAspY.Content = mTexts.Txt(eTxt.Aspectarium) & " " & mTexts.Txt(eTxt.Vertikal)
        CheckBoxElementeHaus.Content = mTexts.Txt(eTxt.DiaGraphicElementdistributionHouse)
        CheckBoxPlanetendaten.Content = mTexts.Txt(eTxt.PlanetData)
        CheckBoxAspektarium.Content = mTexts.Txt(eTxt.Aspectarium)
        CheckBoxElementverteilung.Content = mTexts.Txt(eTxt.ElementDistribution)
        CheckBoxVisitenkarte.Content = mTexts.Txt(eTxt.Visitenkarte)
        CheckBoxGrade.Content = mTexts.Txt(eTxt.DiaGraphicGradeBeschriften)
        TabItemAspekte.Header = mTexts.Txt(eTxt.DiaAspects)
        labShowInZodiac.Content = mTexts.Txt(eTxt.ShowInZodiac)
        TabItemColor.Header = mTexts.Txt(eTxt.Colors)
        GroupBoxTK.Header = mTexts.Txt(eTxt.DiaZodiac)
        ' The four element labels take entries 1 to 4 of the Elemente texts, in the same order as
        ' the Feuer, Erde, Luft and Wasser targets.
        LabColFeuer.Content = mTexts.Txt(eTxt.Element) & mTexts.STxt(eTxt.Elemente, 1)
        LabColErde.Content = mTexts.Txt(eTxt.Element) & mTexts.STxt(eTxt.Elemente, 2)
        LabColLuft.Content = mTexts.Txt(eTxt.Element) & mTexts.STxt(eTxt.Elemente, 3)
        LabColWasser.Content = mTexts.Txt(eTxt.Element) & mTexts.STxt(eTxt.Elemente, 4)
        LabColZeichen.Content = mTexts.Txt(eTxt.ZodiacSign)
        LabPlaneten.Content = mTexts.Txt(eTxt.Planets)
        LabPlanetenZus.Content = mTexts.Txt(eTxt.OuterPlanets)
        LabGeoWater.Content = mTexts.Txt(eTxt.Globe) & mTexts.Txt(eTxt.Ocean)
        LabGeoLand.Content = mTexts.Txt(eTxt.Globe) & mTexts.Txt(eTxt.Land)
        GroupBoxAsp.Header = mTexts.Txt(eTxt.DiaAspects)
        GroupBoxFont.Header = mTexts.Txt(eTxt.DiaHoroskopType)
        TabItemSymbole.Header = mTexts.Txt(eTxt.Symbols)
        GroupBoxSymbPluto.Header = mTexts.Txt(eTxt.SymbolPluto)
        GroupBoxSymbUranus.Header = mTexts.Txt(eTxt.SymbolUranus)
        GroupBoxSymbNeptun.Header = mTexts.Txt(eTxt.SymbolNeptun)
        CheckBoxAspektariumKlein.Content = mTexts.Txt(eTxt.DiaAspektariumKompakt)
        LabPrnBorderTop.Content = mTexts.Txt(eTxt.DiaTop)
        LabPrnBorderBottom.Content = mTexts.Txt(eTxt.DiaBottom)
        LabPrnBorderLeft.Content = mTexts.Txt(eTxt.DiaLeft)
        LabPrnBorderRight.Content = mTexts.Txt(eTxt.DiaRight)
        CheckBoxDateWeekday.Content = mTexts.Txt(eTxt.DiaDatumMitWochentag)
        TabItemSternzeichen.Header = mTexts.Txt(eTxt.DiaConstellationCircle)
        CheckBoxSternzeichenkreis.Content = mTexts.Txt(eTxt.DiaConstellationCircle)
        labSternzeichenkreisInnen.Content = mTexts.Txt(eTxt.DiaConstellationCircleInner)
        labSternzeichenkreisAussen.Content = mTexts.Txt(eTxt.DiaConstellationCircleOuter)
        labSternzeichenkreisOffset.Content = mTexts.Txt(eTxt.DiaConstellationCircleOffset)
        CheckBoxSternzeichenkreisFill.Content = mTexts.Txt(eTxt.DiaConstellationFill)
        labSternzeichenkreisOffset.ToolTip = mTexts.Txt(eTxt.DiaConstellationCircleOffsetTooltip)
        CheckBoxSternzeichenkreisGrade.Content = mTexts.Txt(eTxt.DiaConstellationCircleDegree)
        GroupBoxPrintSeite.Header = mTexts.Txt(eTxt.Page)
        GroupBoxPrintInhalt.Header = mTexts.Txt(eTxt.Content)
    End Sub
End Class
