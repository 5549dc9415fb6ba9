' Builds a WPF user control that draws one symbol, chosen by its index into a table of compact
' text path definitions and scaled so the definition's 0–100 units fit the shorter side of the
' control. The constructor stores size, brushes and texts, may swap three indices for values held
' in mGrafikConf, and then calls DrawSymbol. DrawSymbol stacks a background ellipse, any
' font-glyph labels, the stroked symbol path and a transparent hit ellipse on top. Entering or
' leaving that top layer raises HighlightSymbol with the control itself, and a listener can call
' Highlight to tint or restore the background ellipse. Nothing is drawn, and Highlight does
' nothing, when width or height is below 1 or the resolved index is 0.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' All drawing happens once, in the constructor. After that, the only visual change any shown
''' member makes is the background fill set by Highlight, so a different brush, size or text needs a
''' new control.
''' </summary>
Public Class UCSymbol
    Public SubInt1 As Int32 'zum speichern einer Subinfo1 
    Public SubInt2 As Int32 'zum speichern einer Subinfo2
    Public IDStr As String
    ''' <summary>
    ''' Raised with True when the mouse enters the transparent hit ellipse and False when it leaves.
    ''' The control does not tint itself; the handler decides whether to call Highlight.
    ''' </summary>
    Public Event HighlightSymbol(pSymbol As UCSymbol, pOn As Boolean)

    ''' <summary>
    ''' Row index into _SymbolConf after the constructor's substitution. Values outside 0 to
    ''' symbolID_max make the array access in DrawSymbol throw.
    ''' </summary>
    Private _symbol As Int32
    ''' <summary>
    ''' Pixels per definition unit: the smaller of width and height, divided by 100.
    ''' </summary>
    Private _Scale As Single
    ''' <summary>
    ''' Set to 1 in the constructor and multiplied into every coordinate through sc.
    ''' </summary>
    Private _ScaleInternal As Single
    Private _InputText As String
    Private _ToolTip As String
    Private _Opacity As Single
    ''' <summary>
    ''' Kept so that Highlight(False) can put the original fill back.
    ''' </summary>
    Private _Background As Brush
    Private _Stroke As Brush
    ''' <summary>
    ''' Stays Nothing when the constructor exits before DrawSymbol; Highlight checks for that.
    ''' </summary>
    Private _BottomCircle As Ellipse
    Private _StrokeThickness As Single

    ''' <summary>
    ''' Each entry's array index is its symbol number, so "Widder131" sits at index 131. The leading
    ''' name is skipped, because outside a figure the parser only reacts to '&lt;'. A figure is
    ''' '&lt;', then a fill flag 'F' or '.', a closed flag 'C' or '.', and a start point 'xxx,yyy',
    ''' followed by '|'-separated segments and a closing '&gt;'. Segments are 'Lxxx,yyy' for a line,
    ''' 'Axxx,yyy,www,hhh,rrr,s,d' for an arc, or 'Cfont,nnn' for a glyph, where nnn is a character
    ''' code or '***'. Every number must have exactly three digits, because the parser reads fixed
    ''' offsets.
    ''' </summary>
    Private _SymbolConf As String() = {
        "Testeintrag0: <.020,020|L080,080> <080,020|L020,080>",
        "Sonne1:   <.C050,006|A050,096,043,043,000,L,0|A050,006,043,043,000,L,0> <FC050,043|A050,057,007,007,000,L,0|A050,043,007,007,000,L,0>",
        "Mond2:    <.C080,025|A080,075,040,040,000,L,0|A080,025,028,028,000,L,1>",
        "Merkur3:  <..028,006|A072,006,025,025,000,.,0> <.C050,020|A050,060,020,020,000,.,1|A050,020,020,020,000,.,1> <..050,060|L050,096> <..033,080|L067,080>",
        "Venus4:   <.C050,010|A050,054,022,022,000,L,1|A050,010,022,022,000,L,1> <..050,055|L050,096> <..028,080|L072,080>",
        "Mars5:    <.C035,044|A035,084,020,020,000,.,1|A035,044,020,020,000,.,1> <..050,050|L079,021> <..082,019|L052,025> <..081,018|L075,048>",
        "Jupiter6: <..025,014|A025,065,020,020,000,L,1> <..025,065|L075,065> <..060,035|L060,095>",
        "Saturn7:  <..040,040|A065,072,020,020,000,L,1|A040,096,080,080,000,.,0> <..040,005|L040,050> <..022,020|L058,020>",
        "Uranus8:  <.C050,048|A050,094,023,023,000,L,1|A050,048,023,023,000,L,1> <F.050,066|A050,076,005,005,000,L,1|A050,066,005,005,000,L,1> <..050,007|L050,048> <..051,004|L030,030> <..049,004|L070,030>",
        "Neptun9:  <..050,004|L050,096> <..025,050|L075,050> <..025,010|A025,050,010,017,000,.,1> <..075,010|A075,050,010,017,000,.,0> <..030,070|L070,070>",
        "Pluto10:  <..005,045|A095,045,120,120,000,.,0> <.C050,025|A050,075,025,025,000,.,0|A050,025,025,025,000,.,0>",
        "MK11:     <.C025,067|A025,089,011,011,000,.,0|A025,067,011,011,000,.,0> <.C075,067|A075,089,011,011,000,.,0|A075,067,011,011,000,.,0> <..031,069|A069,069,034,032,000,L,1>",
        "Chiron12: <.C050,054|A050,094,028,020,000,.,0|A050,054,028,020,000,.,0> <..050,004|L050,054> <..078,010|L051,028|L078,046>",
        "Lilith13: <..040,022|A060,022,011,011,000,L,1> <..040,022|A040,080,065,065,000,.,1|A040,073,008,008,000,L,1|A080,073,025,025,000,.,0>",
        "absteigenderMK14: <.C025,011|A025,033,011,011,000,.,0|A025,011,011,011,000,.,0> <.C075,011|A075,033,011,011,000,.,0|A075,011,011,011,000,.,0> <..031,031|A069,031,034,032,000,L,0>",
        "AC15:     <..010,080|L030,020|L050,080> <..017,060|L043,060> <..085,020|A085,080,030,030,000,.,0>",
        "MC16:     <..012,080|L012,020|L030,050> <..030,050|L048,020|L048,080> <..085,020|A085,080,030,030,000,.,0>",
        "Eklipse17:  <.C050,006|A050,096,043,043,000,L,0|A050,006,043,043,000,L,0> <FC050,043|A050,057,007,007,000,L,0|A050,043,007,007,000,L,0> <.C080,025|A080,075,040,040,000,L,0|A080,025,028,028,000,L,1>",
        "Vollmond18: <FC050,020|A050,080,030,030,000,L,0|A050,020,030,030,000,L,0>",
        "Neumond19:  <.C050,020|A050,080,030,030,000,L,0|A050,020,030,030,000,L,0>",
        "Entfernung20: <..050,015|L050,095> <..030,035|L050,015|L070,035> <..020,095|L080,095>",
        "Pholus21: <.C050,054|A050,094,028,020,000,.,0|A050,054,028,020,000,.,0> <..050,004|L050,054> <..050,004|A050,040,035,020,000,.,1>",
        "Nessus22: <.C050,054|A050,094,028,020,000,.,0|A050,054,028,020,000,.,0> <..050,054|L050,005|L070,030|L070,005>",
        "Ceres23:  <..020,025|A050,070,032,030,000,L,1|L050,090> <..038,080|L062,080>",
        "Pallas24: <.C050,020|L070,040|L050,060|L030,040> <..050,060|L050,090> <..038,080|L062,080>",
        "Juno25: <..050,010|L050,090> <..038,080|L062,080> <..020,040|L080,040> <..030,020|L070,060> <..030,060|L070,020>",
        "Vesta26: <..010,060|L030,060|L050,090|L070,060|L090,060> <..035,050|L050,070|L065,050> <..050,015|A050,030,020,015,000,.,0> <..050,030|A050,045,020,015,000,.,1>",
        "Chariklo27:  <.C050,054|A050,094,028,020,000,.,0|A050,054,028,020,000,.,0> <..050,004|L050,054> <..070,006|A070,035,025,010,000,.,0>",
        "Eris28: <..050,010|L050,090> <..030,030|A030,070,043,024,000,.,1> <..070,030|A070,070,043,024,000,.,0>",
        "Makemake29: <..050,010|L050,090> <..035,010|L065,010> <..035,010|A035,050,015,015,000,.,0> <..065,010|A065,050,015,015,000,.,1> <.C035,023|A035,037,005,005,000,.,0|A035,023,005,005,000,.,0> <.C065,023|A065,037,005,005,000,.,0|A065,023,005,005,000,.,0>",
        "Haumea30:  <..010,040|L090,040> <..030,040|A010,090,020,050,000,.,1> <..070,040|A090,090,020,050,000,.,0> <.C050,010|A050,032,010,010,000,.,0|A050,010,010,010,000,.,0> <.C050,058|A050,080,010,010,000,.,0|A050,058,010,010,000,.,0>",
        "Sedna31: <..050,010|L050,040> <..032,028|L050,028> <.C030,010|A030,028,005,005,000,.,0|A030,010,005,005,000,.,0> <..050,040|A090,090,040,050,000,.,1>",
        "Quaoar32: <..050,055|L050,090> <..035,070|L050,090|L065,070> <..020,025|A080,025,010,010,000,.,0> <.C050,010|A050,040,010,010,000,.,0|A050,010,010,010,000,.,0>",
        "DC33:  <..010,080|L010,020> <..010,020|A010,080,030,030,000,.,1> <..085,020|A085,080,030,030,000,.,0>",
        "IC34:  <..030,080|L030,020> <..085,020|A085,080,030,030,000,.,0>",
        "dummy35:  <..000,000|>",
        "dummy36:  <..000,000|>",
        "dummy37:  <..000,000|>",
        "dummy38:  <..000,000|>",
        "dummy39:  <..000,000|>",
        "dummy40:  <..000,000|>",
        "dummy41:  <..000,000|>",
        "dummy42:  <..000,000|>",
        "dummy43:  <..000,000|>",
        "dummy44:  <..000,000|>",
        "Text von Inputstring 45: <..000,000|CArial,***",
        "dummy46:  <..000,000|>",
        "dummy47:  <..000,000|>",
        "dummy48:  <..000,000|>",
        "dummy49:  <..000,000|>",
        "dummy50:  <..000,000|>",
        "Konjunktion51: <.C025,053|A025,087,017,017,000,.,0|A025,053,017,017,000,.,0> <..035,057|L065,020>",
        "Opposition52:  <.C025,053|A025,087,017,017,000,.,0|A025,053,017,017,000,.,0> <..067,005|A067,039,017,017,000,.,0|A067,005,017,017,000,.,0> <..036,057|L055,034>",
        "Trigon53: <.C045,005|L005,075|L085,075|L045,005>",
        "Quadrat54: <.C010,005|L010,075|L080,075|L080,005|L010,005>",
        "Sextil55: <..045,005|L045,075> <..015,023|L075,057> <..015,057|L075,023>",
        "Halbquadrat56: <..085,075|L005,075|L060,015>",
        "Anderthalbquadrat57: <..010,005|L010,065|L070,065|L070,005|L010,005> <..035,050|L035,075|L060,075>",
        "Quinkunx58: <..005,030|L085,030> <..015,060|L045,030|L075,060>",
        "Quintil59: <..050,010|A050,080,022,035,000,1,1|A050,010,022,035,000,1,1> <..050,060|L070,085>",
        "Biquintil60: <..065,010|A065,080,020,035,000,1,1|A065,010,020,035,000,1,1> <..065,065|L080,085> <..010,010|L010,080|A020,045,025,017,000,1,0|A010,010,025,017,000,1,0> ",
        "Nonagon61: <..020,075|L020,008|L065,072|L065,005>",
        "Halbsextil62: <..005,060|L085,060> <..015,030|L045,060|L075,030> ",
        "Spiegelpkt0/90-63: <.C000,000|L000,020|L020,020|L020,000|L000,000>",
        "Spiegelpkt45/135-64: <.C000,000|L000,020|L020,020|L020,000|L000,000>",
        "dummy65:   <..000,000|>",
        "dummy66:   <..000,000|>",
        "dummy67:   <..000,000|>",
        "dummy68:   <..000,000|>",
        "dummy69:   <..000,000|>",
        "dummy70:   <..000,000|>",
        "dummy71:   <..000,000|>",
        "dummy72:   <..000,000|>",
        "dummy73:   <..000,000|>",
        "dummy74:   <..000,000|>",
        "dummy75:   <..000,000|>",
        "dummy76:   <..000,000|>",
        "dummy77:   <..000,000|>",
        "dummy78:   <..000,000|>",
        "dummy79:   <..000,000|>",
        "PfeilLinks80: <..004,050|L096,050> <..020,030|L004,050|L020,070>",
        "PfeilRechts81: <..004,050|L096,050> <..080,030|L096,050|L080,070>",
        "dummy82:   <..000,000|>",
        "dummy83:   <..000,000|>",
        "dummy84:   <..000,000|>",
        "dummy85:   <..000,000|>",
        "dummy86:   <..000,000|>",
        "dummy87:   <..000,000|>",
        "dummy88:   <..000,000|>",
        "dummy89:   <..000,000|>",
        "dummy90:   <..000,000|>",
        "Part of Fortune91: <.C050,020|A050,080,030,030,000,L,0|A050,020,030,030,000,L,0> <..050,020|L050,080> <..020,050|L080,050>",
        "Part of Occupation92: <.C010,005|L010,075|L080,075|L080,005|L010,005>",
        "Part of Love93:   <.C010,005|L020,060|L060,060|L060,020|L020,020>",
        "Part of Father94: <.C010,005|L020,060|L060,060|L060,020|L020,020> ",
        "Part of Mother95: <.C010,005|L020,060|L060,060|L060,020|L020,020>",
        "Part of Death96:  <.C010,005|L020,060|L060,060|L060,020|L020,020>",
        "Calactic Center97:<.C010,005|L020,060|L060,060|L060,020|L020,020>",
        "dummy98:   <..000,000|>",
        "dummy99:   <..000,000|>",
        "PlutoAlternative100:  <..020,010|L020,090|L070,090> <..020,010|A020,060,035,020,180,1,1>",
        "PlutoAlternative101:  <..030,070|L070,070> <..050,050|L050,090> <..020,020|A080,020,033,050,000,0,0> <.C037,025|A063,025,013,013,000,1,0|A037,025,013,013,000,1,0>",
        "UranusAlternative102: <.C050,065|A050,095,015,015,000,.,1|A050,065,015,015,000,.,1> <..050,025|L050,065> <..040,035|L060,035> <..030,010|A030,060,019,028,000,.,1> <..070,010|A070,060,019,028,000,.,2>",
        "Spiegelpkt0/90-Alternative103:   <..050,010|L050,090> <..010,050|L090,050> <..050,015|A050,050,008,010,000,.,0> <..050,085|A050,050,008,010,000,.,0>",
        "Spiegelpkt45/135-Alternative104: <..018,018|L082,082> <..018,082|L082,018> <..050,015|A050,050,008,010,000,.,0> <..050,085|A050,050,008,010,000,.,0>",
        "NeptunAlternative105:   <..050,015|L050,096> <..030,070|L070,070> <..022,010|A078,010,025,040,000,0,0> ",
        "dummy106:   <..000,000|>",
        "dummy107:   <..000,000|>",
        "dummy108:   <..000,000|>",
        "dummy109:   <..000,000|>",
        "dummy110:   <..000,000|>",
        "dummy111:   <..000,000|>",
        "dummy112:   <..000,000|>",
        "dummy113:   <..000,000|>",
        "dummy114:   <..000,000|>",
        "dummy115:   <..000,000|>",
        "dummy116:   <..000,000|>",
        "dummy117:   <..000,000|>",
        "dummy118:   <..000,000|>",
        "dummy119:   <..000,000|>",
        "dummy120:   <..000,000|>",
        "dummy121:   <..000,000|>",
        "dummy122:   <..000,000|>",
        "dummy123:   <..000,000|>",
        "dummy124:   <..000,000|>",
        "dummy125:   <..000,000|>",
        "dummy126:   <..000,000|>",
        "dummy127:   <..000,000|>",
        "dummy128:   <..000,000|>",
        "dummy129:   <..000,000|>",
        "dummy130:  <..000,000|>",
        "Widder131: <..010,030|A050,090,025,100,000,.,1> <..050,090|A090,030,025,100,000,.,1>",
        "Stier132:  <.C015,065|A085,065,035,028,000,L,1|A015,065,035,028,000,L,1> <..015,010|A085,010,045,070,000,.,0>",
        "Zwillinge133: <..015,010|A085,010,045,010,000,.,0> <..015,090|A085,090,045,010,000,.,1> <..035,013|L035,087> <..065,013|L065,087> ",
        "Krebs134:  <.C005,043|A035,043,015,015,000,L,1|A005,043,015,015,000,L,1> <.C065,055|A095,055,015,015,000,L,1|A065,055,015,015,000,L.1> <..011,031|A085,031,045,020,000,.,1> <..011,069|A085,069,045,020,000,.,0>",
        "Löwe135:   <.C009,065|A045,065,018,018,000,L,1|A009,065,018,018,000,L,1> <..045,065|A040,038,075,075,000,.,0|A078,030,020,022,000,L,1|A065,085,200,200,000,.,1|A080,090,008,008,000,L,0>",
        "Jungfrau136: <..005,025|A020,020,005,007,030,L,1|L020,080> <..020,025|A045,020,008,010,045,L,1|L045,080> <..045,025|A070,020,008,010,045,L,1|L070,080> <..070,025|A090,035,008,009,000,L,1|L055,090> <..070,080|A075,090,020,020,000,.,0>",
        "Waage137: <..005,075|L095,075> <..005,060|L040,060|A060,060,022,022,000,L,1|L095,060> ",
        "Skorpion138: <..005,025|A020,020,005,007,030,L,1|L020,080> <..020,025|A045,020,008,010,045,L,1|L045,080> <..045,025|A070,020,008,010,045,L,1|L070,075|A092,070,010,015,045,.,0> <..080,070|L092,070|L090,083> ",
        "Schütze139 <..020,010|A090,080,100,100,000,.,1> <..085,015|L020,080> <..060,015|L085,015|L085,040> ",
        "Steinbock140: <..015,015|A080,015,200,200,000,.,0|L025,085> <.C049,060|A079,060,015,015,000,L,1|A049,060,015,015,000,L,1> ",
        "Wassermann141: <..010,042|A030,042,016,016,000,.,1|A050,042,016,016,000,.,0|A070,042,016,016,000,.,1|A090,042,016,016,000,.,0> <..010,058|A030,058,016,016,000,.,1|A050,058,016,016,000,.,0|A070,058,016,016,000,.,1|A090,058,016,016,000,.,0> ",
        "Fische142: <..030,010|A030,090,070,070,000,.,1> <..070,010|A070,090,070,070,000,.,0> <..025,050|L075,050> ",
        "dummy143:  <..000,000|>"}

    ''' <summary>
    ''' Index of the Widder131 entry, the first of the twelve entries from 131 to 142.
    ''' </summary>
    Public Const symbolID_TKWidder As Integer = 131
    ''' <summary>
    ''' The table holds 144 entries, at indices 0 to 143.
    ''' </summary>
    Public Const symbolID_max As Integer = 143 'Symbole mit grösserem ID gibt es nicht 
    ''' <summary>
    ''' Index of the Vollmond18 entry, a single filled, closed circle.
    ''' </summary>
    Public Const symbolID_Vollmond As Integer = 18

    ''' <summary>
    ''' Sizes the control and its canvas to pWidth by pHeight and draws at once. pStroke both
    ''' outlines and fills the symbol, while pBackground and pOpacity go to the background ellipse.
    ''' pInputText serves as the text for '***' glyph entries and also as a switch that blocks
    ''' substitution.
    ''' </summary>
    Sub New(pSymbol As Int32, pWidth As Single, pHeight As Single, pStrokeThickness As Single, pInputText As String, pTooltip As String, pOpacity As Single, pBackground As Brush, pStroke As Brush)
        InitializeComponent()
        ' If either side is below 1 pixel, the control stays empty: fields, size and drawing are
        ' all skipped, and Highlight later does nothing.
        If pWidth < 1.0F Or pHeight < 1.0F Then Exit Sub
        _symbol = pSymbol
        _ScaleInternal = 1
        _ToolTip = pTooltip
        _InputText = pInputText
        _StrokeThickness = pStrokeThickness
        _Opacity = pOpacity
        _Background = pBackground
        _Stroke = pStroke
        ' Uses the shorter side so the 100-unit square fits. Width 40 and height 30 give _Scale
        ' 0.3, so point 050,020 lands at (15, 6); the symbol fills the top-left 30 by 30 area and
        ' is not centred.
        If pHeight > pWidth Then
            _Scale = pWidth / 100.0F
        Else
            _Scale = pHeight / 100.0F
        End If
        Me.Width = pWidth
        Me.Height = pHeight
        ' Labels and the hit ellipse are sized from these values, so the canvas must match the
        ' control before drawing.
        Me.Canvas.Height = Me.Height
        Me.Canvas.Width = Me.Width
        ' Indices 10, 8 and 9 are replaced by the index stored in mGrafikConf, unless pInputText
        ' is exactly the matching "do not translate" string, which forces the table's own entry.
        If pSymbol = 10 And pInputText <> "do not translate pluto" Then _symbol = mGrafikConf.SymbolPluto
        If pSymbol = 8 And pInputText <> "do not translate uranus" Then _symbol = mGrafikConf.SymbolUranus
        If pSymbol = 9 And pInputText <> "do not translate neptun" Then _symbol = mGrafikConf.SymbolNeptun
        ' Index 0, whether passed in or produced by substitution, leaves an empty canvas with no
        ' bottom circle.
        If _symbol = 0 Then Exit Sub
        DrawSymbol()
    End Sub

    ''' <summary>
    ''' Converts definition units to pixels. Every point and radius goes through it; arc rotation
    ''' angles do not.
    ''' </summary>
    Private Function sc() As Single
        sc = _Scale * _ScaleInternal
    End Function


    ''' <summary>
    ''' Walks the table entry one character at a time with index i. Each branch leaves i on the last
    ''' character it consumed, so the i += 1 at the loop end lands on the next token. Children are
    ''' added in stacking order: bottom circle, glyph labels as they are met, symbol path, then the
    ''' transparent hit ellipse on top.
    ''' </summary>
    Private Sub DrawSymbol()
        Dim mGeometry As New Path
        Dim mSegment As New PathSegmentCollection
        Dim mFigure As New PathFigureCollection
        Dim mPathFigure As New PathFigure
        Dim mPathGeometry As New PathGeometry
        Dim mLineSegment As New LineSegment
        Dim mCircle As New Ellipse
        Dim mBackground As New Ellipse
        Dim l As String
        Dim i As Int32
        Dim mInSegment As Boolean
        Dim mIsFilled As Boolean
        Dim mIsClosed As Boolean
        ' Gets a second copy of every figure for the hit-test path, so parts of the symbol lying
        ' outside the inscribed ellipse also trigger the mouse events.
        Dim mPathFigureCollection As New PathFigureCollection

        ' Covers the whole control rectangle and is the only element Highlight changes.
        _BottomCircle = New Ellipse
        _BottomCircle.Margin = New Thickness(0, 0, 0, 0)
        _BottomCircle.Width = Me.Width
        _BottomCircle.Height = Me.Height
        _BottomCircle.StrokeThickness = 0
        _BottomCircle.Fill = _Background
        _BottomCircle.Opacity = _Opacity
        _BottomCircle.Name = "Basiskreis"
        Canvas.Children.Add(_BottomCircle)

        l = _SymbolConf(_symbol)
        i = 0
        mInSegment = False 'Innerhalb eines Segments?
        ' Mid is 1-based, so Mid(l, i + 1, 1) is l(i), and Mid(l, i + 2, 3) reads the three
        ' characters after l(i). Calls whose result is discarded change nothing.
        Do While i < l.Length
            Call Mid(l, i + 1, 1)
            If mInSegment Then
                ' '>' closes the figure. Clone copies the figure together with its segments, so
                ' clearing and refilling the shared mSegment for the next figure leaves the stored
                ' figures intact.
                If l(i) = ">" Then
                    mInSegment = False
                    mPathFigure.IsFilled = mIsFilled
                    mPathFigure.IsClosed = mIsClosed
                    mPathFigure.Segments = mSegment
                    mFigure.Add(mPathFigure.Clone)
                    mPathFigureCollection.Add(mPathFigure.Clone)
                Else
                    Select Case l(i)
                        Case " "c 'ignorieren
                        ' Spaces, 'E' and '|' are separators and advance i by one character only.
                        Case "E"c 'end of SymbolDef
                        Case "|"c
                        ' For 'L080,080' with l(i) = 'L', x is read from l(i+1) to l(i+3) and y
                        ' from l(i+5) to l(i+7), giving (80·sc, 80·sc). Then i += 7 stops on the
                        ' last digit.
                        Case "L"c 'LineSegment
                            Dim mLine As New LineSegment
                            Call Mid(l, i + 2, 3)
                            mLine.Point = New Point(Val(Mid(l, i + 2, 3)) * sc, Val(Mid(l, i + 6, 3)) * sc)
                            mSegment.Add(mLine)
                            i += 7
                        ' The layout is end point, radii, rotation in degrees (not scaled), then s
                        ' at l(i+21), where only 'L' gives a large arc. Next comes d at l(i+23),
                        ' where only '1' gives clockwise; any other character, such as '0' or '2',
                        ' gives counterclockwise.
                        Case "A"c 'Arcsegment
                            Dim mArcSegment As New ArcSegment
                            Call Mid(l, i + 2, 3)
                            mArcSegment.Point = New Point(Val(Mid(l, i + 2, 3)) * sc, Val(Mid(l, i + 6, 3)) * sc)
                            mArcSegment.Size = New Size(Val(CDbl(Mid(l, i + 10, 3)) * sc), Val(Mid(l, i + 14, 3)) * sc)
                            mArcSegment.RotationAngle = Val(Mid(l, i + 18, 3))
                            mArcSegment.IsLargeArc = Mid(l, i + 22, 1) = "L" 'Nur falls gross gezeichnet werden soll
                            mArcSegment.IsStroked = True 'Default
                            If Mid(l, i + 24, 1) = "1" Then
                                mArcSegment.SweepDirection = SweepDirection.Clockwise
                            Else
                                mArcSegment.SweepDirection = SweepDirection.Counterclockwise
                            End If
                            mSegment.Add(mArcSegment)
                            ' Leaves i on the direction character, 23 places after 'A'.
                            i += 23
                            Call Mid(l, i + 2, 3)
                        ' Draws a Label over the whole canvas. The font name runs from after 'C'
                        ' up to the next comma, and the three characters after that comma are a
                        ' character code or '***'.
                        Case "C"c 'Zeichensatz für Viewerge wählen
                            Dim mChr As String
                            Dim sep As Int32
                            sep = l.IndexOf(",", i + 1)
                            If sep = 0 Then
                                MessageBox.Show("Fehler in Segment 'C'; " & l)
                                Continue Do
                            End If
                            Dim mLabel As New Label
                            mLabel.Height = Canvas.Height
                            mLabel.Width = Canvas.Width
                            mLabel.FontFamily = New FontFamily(Mid(l, i + 2, sep - i - 1))
                            mChr = Mid(l, sep + 2, 3)
                            If mChr = "***" Then
                                mLabel.Content = _InputText
                                ' For '***', the canvas width is shared out over the text length:
                                ' width 60 and text "ABC" give size 20. Math.Max keeps an empty
                                ' text from dividing by zero.
                                mLabel.FontSize = (1 * Canvas.Width / Math.Max(1, Len(_InputText)))
                            Else
                                mLabel.Content = Chr(CInt(Val(mChr)))
                                ' Glyph size steps down with canvas height: height 40 gives 0.7·40
                                ' = 28, height 30 gives 18, height 20 gives 9, and heights of 15
                                ' or less use 0.2 of the height.
                                If Canvas.Height > 35 Then
                                    mLabel.FontSize = (0.7 * Canvas.Height)
                                ElseIf Canvas.Height > 33 Then
                                    mLabel.FontSize = (0.65 * Canvas.Height)
                                ElseIf Canvas.Height > 28 Then
                                    mLabel.FontSize = (0.6 * Canvas.Height)
                                ElseIf Canvas.Height > 25 Then
                                    mLabel.FontSize = (0.5 * Canvas.Height)
                                ElseIf Canvas.Height > 19 Then
                                    mLabel.FontSize = (0.45 * Canvas.Height)
                                ElseIf Canvas.Height > 15 Then
                                    mLabel.FontSize = (0.3 * Canvas.Height)
                                Else
                                    mLabel.FontSize = (0.2 * Canvas.Height)
                                End If
                            End If
                            If _symbol = 42 Then 'Sonnenaufgangspfeil
                                mLabel.Margin = New Thickness(Canvas.Height * 0.1, 0, 0, 0)
                            End If
                            Canvas.Children.Add(mLabel)
                            ' Leaves i on the last of the three code characters. For entry 45 this
                            ' already runs past the end of the string, which ends the loop, so
                            ' that entry, having no '>', yields only the label and no figure.
                            i = sep + 4
                        Case Else
                            ' Any other character inside a figure shows a message and moves on by
                            ' one position, so offsets thrown out of step by a malformed entry
                            ' produce one message per stray character.
                            MessageBox.Show("Unknown Grafiktype " & l(i))
                    End Select
                End If
            Else
                ' Outside a figure only '<' is acted on; names, digits and spaces between figures
                ' pass by unread.
                If l(i) = "<" Then
                    mInSegment = True
                    mPathFigure = New PathFigure
                    Call Mid(l, i + 2, 3)
                    ' For '<.C050,006|', the figure is unfilled, closed and starts at (50·sc,
                    ' 6·sc). i ends on the '|' after the start point, so the next pass reads the
                    ' first segment letter. The dummy entries '<..000,000|>' therefore give a
                    ' figure with only a start point, which draws nothing.
                    If Mid(l, i + 2, 1) = "F" Then mIsFilled = True Else mIsFilled = False
                    i += 1
                    If Mid(l, i + 2, 1) = "C" Then mIsClosed = True Else mIsClosed = False
                    i += 1
                    mPathFigure.StartPoint = New Point(Val(Mid(l, i + 2, 3)) * sc, Val(Mid(l, i + 6, 3)) * sc)
                    i += 8
                    ' Reused for every figure; since finished figures were stored as clones,
                    ' clearing here starts the next figure empty without altering them.
                    mSegment.Clear()
                End If

            End If
            i += 1
        Loop

        mPathGeometry.Figures = mFigure
        mGeometry.Stroke = _Stroke
        mGeometry.StrokeThickness = _StrokeThickness
        mGeometry.Data = mPathGeometry
        ' Fill uses the stroke brush, so figures marked 'F' are solid in the line colour. Figures
        ' without 'F' have IsFilled False and stay hollow.
        mGeometry.Fill = _Stroke
        Canvas.Children.Add(mGeometry)

        'Teil mit grossem Tooltipwirkungsbereich
        Dim mGeometry2 As New Path
        ' An ellipse inscribed in the control, drawn as two clockwise half arcs from top centre to
        ' bottom centre and back, joined with the copied symbol figures. Transparent brushes are
        ' still non-null, so WPF hit-tests the whole area and the mouse events fire across it.
        Dim mPathFigure2 As New PathFigure
        Dim mSegment2 As New PathSegmentCollection
        Dim mPathGeometry2 As New PathGeometry
        Dim mArcSegment2 As ArcSegment

        mPathFigure2.StartPoint = New Point(Me.Width / 2, 0)
        mArcSegment2 = New ArcSegment
        mArcSegment2.Point = New Point(Me.Width / 2, Me.Height)
        mArcSegment2.Size = New Size(Me.Width / 2, Me.Height / 2)
        mArcSegment2.RotationAngle = 0
        mArcSegment2.IsLargeArc = False
        mArcSegment2.IsStroked = False
        mArcSegment2.SweepDirection = SweepDirection.Clockwise
        ' Added as a clone because mArcSegment2 is then changed and added again as the second
        ' half.
        mSegment2.Add(mArcSegment2.Clone)

        mArcSegment2.Point = New Point(Me.Width / 2, 0)
        mArcSegment2.Size = New Size(Me.Width / 2, Me.Height / 2)
        mArcSegment2.RotationAngle = 0
        mArcSegment2.IsLargeArc = False
        mArcSegment2.IsStroked = False
        mArcSegment2.SweepDirection = SweepDirection.Clockwise
        mSegment2.Add(mArcSegment2)

        mPathFigure2.Segments = mSegment2
        mPathFigure2.IsClosed = True
        mPathFigure2.IsFilled = True
        mPathFigureCollection.Add(mPathFigure2)
        mPathGeometry2.Figures = mPathFigureCollection
        mGeometry2.Data = mPathGeometry2
        ' Doubling the invisible stroke widens the hit band around the outlines of the copied
        ' figures.
        mGeometry2.StrokeThickness = _StrokeThickness * 2
        mGeometry2.Stroke = Brushes.Transparent
        mGeometry2.Fill = Brushes.Transparent
        ' The tooltip sits on the whole control, not only on the hit ellipse.
        Me.ToolTip = _ToolTip
        Canvas.Children.Add(mGeometry2)
        ' Enter and leave are bound to the top layer only; the layers beneath it are covered by
        ' it.
        AddHandler mGeometry2.MouseEnter, AddressOf _HighlightOn
        AddHandler mGeometry2.MouseLeave, AddressOf _HighlightOff
    End Sub

    Private Sub _HighlightOn(sender As Object, e As RoutedEventArgs)
        RaiseEvent HighlightSymbol(Me, True)
    End Sub

    Private Sub _HighlightOff(sender As Object, e As RoutedEventArgs)
        RaiseEvent HighlightSymbol(Me, False)
    End Sub

    ''' <summary>
    ''' Sets yellow when pOn is True and otherwise restores the constructor's background brush. Does
    ''' nothing when no bottom circle was created, that is, when a side was below 1 or the index was
    ''' 0.
    ''' </summary>
    Public Sub Highlight(pOn As Boolean)
        If _BottomCircle Is Nothing Then Exit Sub
        If pOn Then
            _BottomCircle.Fill = Brushes.Yellow
        Else
            _BottomCircle.Fill = _Background
        End If
    End Sub


End Class
