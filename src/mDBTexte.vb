Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Module mDBTexte

#Region "class"

    ''' <summary>
    ''' One row of the reference table. The Main fields identify the text that holds the reference,
    ''' and the other fields describe the condition in the source chart that CheckReferenz tests;
    ''' TextID is never filled by the reference reader.
    ''' </summary>
    Public Class textRefItem
        Public MainHoroskopType As clHoroskop.eHoroskopType
        Public MainCategory As eTextCategory
        Public MainFrom As Integer
        Public MainTo As Integer
        Public MainIndex As Integer

        Public HoroskopType As clHoroskop.eHoroskopType
        Public Category As eTextCategory
        Public From As Integer
        Public _To As Integer    'To
        Public Index As Integer

        Public TextID As Integer
    End Class

    ''' <summary>
    ''' Pair of numbers taken from a file name by getKeyFromFN and passed to EncryptDBText.
    ''' </summary>
    Public Class clKey
        Public Key1 As Integer
        Public Key2 As Integer
    End Class

#End Region

#Region "enum"

#Region "Text Category"

    ''' <summary>
    ''' textGetFilename indexes this array directly with an eTextCategory value, so position n must
    ''' hold the name token for category n, and inserting an entry shifts every file name after it.
    ''' </summary>
    Private ReadOnly TextCategoryString() As String = {
        "ASTGEN",     '1 Astrologie allgemein
        "CTGEN", '"Tierkreiszeichen allgemein" 2
        "PLGEN", ' "Planet allgemein",
        "PLSIGN", '"Planet in Zeichen", 
        "PLHOUSE", ' "Planet in Haus", 
        "PLRETRO", ' "Planet rückläufg", 
        "ASP", ' "Aspekt Planet Planet", 
        "REFGEN", '"Aspektwiederholung allgemein", 
        "REFASP", ' "Aspektwiederholung", 
        "REFPLSIGN", '"Aspektwiederholung Planet in Zeichen", 
        "REGPLHOUSE", ' "Aspektwiederholung Planet in Haus", 
        "max",
        "COVER",
        "LAST"
    }

    Friend Enum eTextCategory
        non = 0
        HoroskopTypAllgemein = 1
        PlanetAllgemein = 2
        PlanetinZeichen = 3
        PlanetinHaus = 4
        PlanetRuecklaefig = 5
        PlanetAspektPlanet = 6
        AspektwiederholungAllgemein = 7
        Aspektwiederholung = 8
        AspektwiederholungPlanetInZeichen = 9
        AspektwiederholungPlanetInHaus = 10
        ''' <summary>
        ''' Categories below max get the chart type in their file name; FirstPage and LastPage, at
        ''' 12 and 13, are built without it.
        ''' </summary>
        max = 11
        FirstPage = 12
        LastPage = 13
    End Enum

#End Region
#End Region

#Region "Parameter Texte"
    ''' <summary>
    ''' These numbers are stored in the ParameterID column of textPar.csv, so renumbering an entry
    ''' breaks existing files.
    ''' </summary>
    Friend Enum eTextParameter
        version = 0
        textSetName = 1
        selectedTexts = 2
        isEncrypted = 3
        textSetPath = 4
        textCopyright = 5
        RTFHeader = 6
    End Enum

#End Region

#Region "Variables and Constants"
    ''' <summary>
    ''' Rows keyed by ParameterID, ForID and ForIndex; ForID 0 holds global settings, other ForIDs
    ''' hold per-set values such as textSetName and textSetPath.
    ''' </summary>
    Private _textParDT As DataTable
    ''' <summary>
    ''' Reference rows of the active set only, read from that set's folder.
    ''' </summary>
    Private _textRefDT As DataTable

    Private _active As Object

    Friend textZipPsych As String = "textPsych.zip"
    Friend textZipClassic As String = "textClassic.zip"

    Friend textParFileName As String = "textPar.csv"
    ''' <summary>
    ''' True once textParReadFile has filled _textParDT; every parameter accessor reads the file
    ''' first while this is False.
    ''' </summary>
    Private _textParInit As Boolean = False
    Private _textParVersion As Integer = 0

    Friend textRefFileName As String = "textRef.csv"
    ''' <summary>
    ''' Cleared by setActiveTextSet so the next reference lookup reloads from the new set's folder.
    ''' </summary>
    Private _textRefInit As Boolean = False
    ''' <summary>
    ''' Highest Version column seen while reading; textRefWriteFile writes this value on every row,
    ''' and it is not reset when another set is read.
    ''' </summary>
    Private _textRefVersion As Integer = 0


#End Region

#Region "Document"

    ''' <summary>
    ''' Builds the document name as &lt;set path&gt;_&lt;chart type short&gt;_&lt;category
    ''' token&gt;_&lt;details&gt;, optionally prefixed with the set folder and always without
    ''' extension. For example, PlanetinZeichen (3) with planet p in sign 5 gives
    ''' "&lt;set&gt;_&lt;type&gt;_PLSIGN_&lt;Ext2GraphicID(p)&gt;_5". Planets are converted with
    ''' Ext2GraphicID, while sign and house numbers are used as given.
    ''' </summary>
    Public Function textGetFilename(pChartType As clHoroskop.eHoroskopType, pTextType As eTextCategory,
                                    pPlanet1 As Integer, pPlanet2 As Integer, pSubtype As String, pIncludingPath As Boolean) As String

        Dim myFilename As String
        Dim Active As Integer = activeText()

        myFilename = textGetParameterStr(eTextParameter.textSetPath, Active, 0, "default") & "_"

        ' Only categories below max carry the chart type, so FirstPage (12) yields "<set>_COVER"
        ' and LastPage (13) yields "<set>_LAST".
        If pTextType < 11 Then myFilename &= STxt(eTxt.HoroskopTypeShort, pChartType) & "_"
        myFilename &= TextCategoryString(pTextType)
        ' For set 2, transit aspect texts are stored with the planets in the opposite order, so
        ' they are swapped before building the name; the parameters are ByVal, so the caller's
        ' values stay unchanged.
        If Active = 2 And pTextType = eTextCategory.PlanetAspektPlanet And pChartType = clHoroskop.eHoroskopType.Transit Then
            Dim Buf As Integer = pPlanet2
            pPlanet2 = pPlanet1
            pPlanet1 = Buf
        End If

        With pTextType
            ' Comparing enum names here is the same as comparing the enum values; categories
            ' without a case get no suffix beyond the category token.
            Select Case .ToString
                Case eTextCategory.PlanetAllgemein.ToString
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString

                Case eTextCategory.PlanetinZeichen.ToString
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString & "_" & pPlanet2.ToString

                Case eTextCategory.PlanetinHaus.ToString
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString & "_" & pPlanet2.ToString

                Case eTextCategory.PlanetRuecklaefig.ToString
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString

                Case eTextCategory.PlanetAspektPlanet.ToString
                    ' Aspect texts convert both planets and append the subtype, which is the last
                    ' token and therefore the number getKeyFromFN picks up when it is a nonzero
                    ' integer.
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString & "_" & Ext2GraphicID(pPlanet2).ToString & "_" & pSubtype

                Case eTextCategory.Aspektwiederholung.ToString
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString & "_" & Ext2GraphicID(pPlanet2).ToString & "_" & pSubtype

                Case eTextCategory.AspektwiederholungPlanetInHaus.ToString
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString & "_" & pPlanet2.ToString

                Case eTextCategory.AspektwiederholungPlanetInZeichen.ToString
                    myFilename &= "_" & Ext2GraphicID(pPlanet1).ToString & "_" & pPlanet2.ToString

            End Select
        End With

        ' The set path appears twice, once as the folder and once as the name prefix.
        If pIncludingPath Then myFilename = DatabaseDir & "\text\" & textGetParameterStr(eTextParameter.textSetPath, Active, 0, "default") & "\" & myFilename

        Return myFilename

    End Function

    ''' <summary>
    ''' Variant for names whose body is already built, such as reference texts; the chart type short
    ''' is always included here.
    ''' </summary>
    Public Function textGetFilename(pChartType As clHoroskop.eHoroskopType, pFilenameBody As String, pIncludingPath As Boolean) As String

        Dim myFilename As String
        Dim Active As Integer = activeText()

        myFilename = textGetParameterStr(eTextParameter.textSetPath, Active, 0, "default") & "_"

        myFilename &= STxt(eTxt.HoroskopTypeShort, pChartType) & "_" & pFilenameBody

        If pIncludingPath Then myFilename = DatabaseDir & "\text\" & textGetParameterStr(eTextParameter.textSetPath, Active, 0, "default") & "\" & myFilename

        Return myFilename

    End Function

    ''' <summary>
    ''' Reads the selectedTexts parameter (ForID 0, ForIndex 0) and falls back to set 1 when it is
    ''' missing.
    ''' </summary>
    Friend Function activeText() As Integer

        Return textGetParameterInteger(eTextParameter.selectedTexts, 0, 0, 1)

    End Function

    Friend Sub setActiveTextSet(pActive As Integer)

        ' textSetParameter rewrites textPar.csv at once, so the choice persists.
        textSetParameter(eTextParameter.selectedTexts, 0, 0, pActive, "")
        ' The reference file belongs to the set; the next lookup reads the one of the new set.
        _textRefInit = False

    End Sub

    ''' <summary>
    ''' Fills the combo with categories 1 to 6 and then FirstPage and LastPage, storing the category
    ''' number in each Label's Tag. pSelectedCat is a position in the combo rather than a category:
    ''' position 6 is FirstPage. The return value is always 10 (max minus 1), whatever was added.
    ''' </summary>
    Public Function fillComboTextCategory(pCombo As ComboBox, Optional pSelectedCat As Integer = 0) As Integer

        For istart As Integer = 1 To 6
            Dim L1 As New Label
            L1.Padding = New Thickness(1)
            L1.Content = STxt(eTxt.TextCategory, istart)
            L1.Tag = istart
            pCombo.Items.Add(L1)
        Next

        For istart As eTextCategory = eTextCategory.FirstPage To eTextCategory.LastPage
            Dim L1 As New Label
            L1.Padding = New Thickness(1)
            L1.Content = STxt(eTxt.TextCategory, istart)
            L1.Tag = istart
            pCombo.Items.Add(L1)
        Next

        pCombo.SelectedIndex = pSelectedCat

        Return eTextCategory.max - 1

    End Function

#Region "get/write/delete"

    ''' <summary>
    ''' Reads the document for a category and planet combination, reporting through retIsEncrypted
    ''' whether the .enc file was used; it returns an empty string when no file is found.
    ''' </summary>
    Public Function textGetDocument(pChartType As clHoroskop.eHoroskopType, pTextType As eTextCategory,
                                    pPlanet1 As Integer, pPlanet2 As Integer, pSubtype As String,
                                    ByRef retIsEncrypted As Boolean) As String

        Dim myFilename As String = textGetFilename(pChartType, pTextType, pPlanet1, pPlanet2, pSubtype, True)

        Return _textGetDocument(myFilename, retIsEncrypted)

    End Function

    ''' <summary>
    ''' Builds the name body of a reference text from the enum names and numbers of the item. For
    ''' example, Main PlanetinHaus 3/5/0 with source PlanetAspektPlanet 1/4/2 gives
    ''' "ref_PlanetinHaus_3_5_0_Source_PlanetAspektPlanet_1_4_2". AspektwiederholungAllgemein always
    ''' maps to the single "ref_common" text.
    ''' </summary>
    Public Function textGetDocument(pRefItem As textRefItem, ByRef retIsEncrypted As Boolean) As String

        Dim Text As String

        If pRefItem.Category = eTextCategory.AspektwiederholungAllgemein Then
            Text = "ref_common"
        Else
            ' Aspektwiederholung texts omit the Main part, so one text serves every main entry
            ' with the same source aspect.
            If pRefItem.Category = eTextCategory.Aspektwiederholung Then
                Text = "ref_" &
               "Source_" & pRefItem.Category.ToString & "_" & pRefItem.From.ToString & "_" & pRefItem._To.ToString & "_" & pRefItem.Index.ToString
            Else
                Text = "ref_" & pRefItem.MainCategory.ToString & "_" & pRefItem.MainFrom.ToString & "_" & pRefItem.MainTo.ToString & "_" & pRefItem.MainIndex.ToString &
               "_Source_" & pRefItem.Category.ToString & "_" & pRefItem.From.ToString & "_" & pRefItem._To.ToString & "_" & pRefItem.Index.ToString

            End If

        End If

        ' The chart type in the name comes from MainHoroskopType; the source HoroskopType is not
        ' part of the name.
        Dim myFilename As String = textGetFilename(pRefItem.MainHoroskopType, Text, True)

        Return _textGetDocument(myFilename, retIsEncrypted)

    End Function

    ''' <summary>
    ''' Checks .enc before .rtf, so when both exist the encrypted file is reported, which matches
    ''' what _textGetDocument would read.
    ''' </summary>
    Public Function textFileExisting(pChartType As clHoroskop.eHoroskopType, pTextType As eTextCategory, pPlanet1 As Integer, pPlanet2 As Integer,
                                     pSubtype As String,
                                     ByRef retIsEncrypted As Boolean) As Boolean

        Dim myFilename As String = textGetFilename(pChartType, pTextType, pPlanet1, pPlanet2, pSubtype, True)

        If IO.File.Exists(myFilename & ".enc") Then
            retIsEncrypted = True
            Return True
        End If

        If IO.File.Exists(myFilename & ".rtf") Then
            retIsEncrypted = False
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Appends .enc when that file exists and .rtf otherwise, then reads the whole file. A missing
    ''' file returns an empty string silently, and other read errors are shown only in development
    ''' builds. The key comes from the name including its extension, which is the same form
    ''' textWriteDocument uses, so both derive the same key.
    ''' </summary>
    Private Function _textGetDocument(pFilename As String, ByRef retIsEncrypted As Boolean) As String

        If IO.File.Exists(pFilename & ".enc") Then
            retIsEncrypted = True
            pFilename &= ".enc"
        Else
            retIsEncrypted = False
            pFilename &= ".rtf"
        End If
        Dim myMS As IO.MemoryStream = Nothing

        Try
            myMS = New IO.MemoryStream(IO.File.ReadAllBytes(pFilename))
        Catch Ex As IO.FileNotFoundException
            Return ""
        Catch ex As Exception
            If isDevelopmentVersion Then MessageBox.Show(ex.Message & "; file: " & pFilename, "mDBTexte\textGetDocument")
            Return ""
        End Try
        myMS.Position = 0
        ' StreamReader detects the encoding from a byte order mark and otherwise reads UTF-8,
        ' which is the encoding the writers use.
        Dim mySR As New IO.StreamReader(myMS)
        Dim myText As String = mySR.ReadToEnd

        If retIsEncrypted Then
            Dim myKey As clKey = getKeyFromFN(pFilename)
            myText = EncryptDBText(myText, myKey.Key1, myKey.Key2, True)
        End If

        Return myText

    End Function

    ''' <summary>
    ''' Saves an editor document as RTF. It takes only the plain text of each FlowDocument, so its
    ''' formatting is lost. It then trims line breaks, makes the first line bold and optionally
    ''' appends a second document under an underlined heading before wrapping everything in
    ''' minRTFHeader and a closing brace. With pEncrypt, the finished RTF text, not the plain text,
    ''' is encoded.
    ''' </summary>
    Friend Function textWriteDocument(pDocument As FlowDocument, pFilename As String, pEncrypt As Boolean,
                                      Optional pDocument2 As FlowDocument = Nothing,
                                      Optional pNoHeader As Boolean = False,
                                      Optional pAdditionalFormat1 As String = "", Optional pAdditionalFormat2 As String = "") As Boolean

        If pEncrypt Then
            pFilename &= ".enc"
        Else
            pFilename &= ".rtf"
        End If
        Dim myRT As New TextRange(pDocument.ContentStart, pDocument.ContentEnd)
        Dim myText As String = myRT.Text
        Dim myText2 As String = ""
        If pDocument2 IsNot Nothing Then
            myRT = New TextRange(pDocument2.ContentStart, pDocument2.ContentEnd)
            myText2 = myRT.Text.Trim
        End If

        'remove blanks and return at beginning
        While myText.Length >= 2 AndAlso myText.Substring(0, 2) = ControlChars.CrLf
            myText = myText.Substring(2)
        End While

        'remove blanks and return at end
        While myText.Length > 0 AndAlso (myText.Substring(myText.Length - 1) = vbCr Or myText.Substring(myText.Length - 1) = vbLf)
            myText = myText.Substring(0, myText.Length - 1)
        End While

        'format headline at beginning
        Dim HeaderEnd As Integer
        If Not pNoHeader Then
            ' Only a first line ending before position 0 is skipped: for "Title\r\nBody" this
            ' gives "\b Title \b0\r\nBody", and text without a CRLF gets no bold line.
            HeaderEnd = myText.IndexOf(ControlChars.CrLf)
            If HeaderEnd > 0 Then myText = "\b " & myText.Substring(0, HeaderEnd) & " \b0" & myText.Substring(HeaderEnd)
        End If

        'format Überschrift "Mögliche Auslebensformen" etc.
        If myText2.Length > 1 Then
            While myText2.Substring(0, 2) = ControlChars.CrLf
                myText2 = myText2.Substring(2)
            End While
            myText2 = "\ul Mögliche Auslebensformen \ulnone" & ControlChars.CrLf & ControlChars.CrLf & myText2
            myText2 = myText2.Replace("Entwickelt:", "\b Entwickelt: \b0")
            myText2 = myText2.Replace("Kompensation:", "\b Kompensation: \b0")
            myText2 = myText2.Replace("Hemmung:", "\b Hemmung: \b0")
            ' The additional format strings go in raw, while the body texts pass through
            ' encodeRTFSpecialChar; the closing brace ends the group opened by the header.
            myText = minRTFHeader() & pAdditionalFormat1 & encodeRTFSpecialChar(myText) & "\par" & encodeRTFSpecialChar(myText2) & pAdditionalFormat2 & "}             "
        Else
            myText = minRTFHeader() & pAdditionalFormat1 & encodeRTFSpecialChar(myText) & pAdditionalFormat2 & "}          "
        End If

        If pEncrypt Then
            ' The key is taken from the name with ".enc" already appended, the same string
            ' _textGetDocument later uses, so renaming an encrypted file changes the key it is
            ' read with.
            Dim myKey As clKey = getKeyFromFN(pFilename)
            myText = EncryptDBText(myText, myKey.Key1, myKey.Key2, False)
        End If

        ' Create a byte array for of the Unicode string
        Dim ByteArray() As Byte = New UTF8Encoding().GetBytes(myText)

        'Write byte array to a MemoryStream object
        Dim memoryStream = New System.IO.MemoryStream(ByteArray)

        ' FileMode.Create replaces an existing file of the same name, so no copy of the previous
        ' version is kept.
        Dim FileStream As New IO.FileStream(pFilename, IO.FileMode.Create)
        'Copy the contents of the MemoryStream object to the FileStream
        memoryStream.WriteTo(FileStream)
        FileStream.Close()
        memoryStream.Close()

        Return True

    End Function

    ''' <summary>
    ''' Writes an already complete text without any formatting, encoding it first when pEncrypt is
    ''' set; textEncryptDecryptAllFiles uses this to convert files between .rtf and .enc.
    ''' </summary>
    Friend Function textWriteDocument(pDocument As String, pFilename As String, pEncrypt As Boolean) As Boolean

        If pEncrypt Then
            pFilename &= ".enc"
        Else
            pFilename &= ".rtf"
        End If
        Dim retText As String

        If pEncrypt Then
            Dim myKey As clKey = getKeyFromFN(pFilename)
            retText = EncryptDBText(pDocument, myKey.Key1, myKey.Key2, False)
        Else
            retText = pDocument
        End If

        ' Create a byte array for of the Unicode string
        Dim ByteArray() As Byte = New UTF8Encoding().GetBytes(retText)

        'Write byte array to a MemoryStream object
        Dim memoryStream = New System.IO.MemoryStream(ByteArray)

        Dim FileStream As New IO.FileStream(pFilename, IO.FileMode.Create)
        'Copy the contents of the MemoryStream object to the FileStream
        memoryStream.WriteTo(FileStream)
        FileStream.Close()
        memoryStream.Close()

        Return True

    End Function

    ''' <summary>
    ''' Does nothing if neither variant exists, and otherwise asks once and removes both the .enc
    ''' and the .rtf file. Delete errors are swallowed so one failure does not stop the other
    ''' deletion.
    ''' </summary>
    Friend Sub textDeleteDocument(pChartType As clHoroskop.eHoroskopType, pTextType As eTextCategory, pPlanet1 As Integer, pPlanet2 As Integer, pSubtype As String)

        Dim myFilename As String = textGetFilename(pChartType, pTextType, pPlanet1, pPlanet2, pSubtype, True)

        If Not IO.File.Exists(myFilename & ".enc") And Not IO.File.Exists(myFilename & ".rtf") Then Exit Sub

        If Not MessageBoxResult.Yes = MessageBox.Show(Txt(eTxt.MsgDeleteTextfile) & vbCrLf & myFilename, Txt(eTxt.DiaDeleteText), MessageBoxButton.YesNo) Then Exit Sub

        Try
            IO.File.Delete(myFilename & ".enc")
        Catch
        End Try
        Try
            IO.File.Delete(myFilename & ".rtf")
        Catch
        End Try

    End Sub

#End Region

#End Region

#Region "textPar"


    ''' <summary>
    ''' Rebuilds _textParDT from the tab-separated textPar.csv, skipping the header row whose first
    ''' field is "ParameterID". Any conversion or parse error shows a message and returns False,
    ''' leaving _textParInit False so the next access tries again.
    ''' </summary>
    Private Function textParReadFile() As Boolean

        Dim LineCount As Integer = 0
        Dim maxTextSet As Integer = 0
        Dim existsExampleSet As Boolean = False
        _textParDT = New DataTable("textPar")
        _textParDT.Columns.Add("textParParameterID", GetType(System.Int32))
        _textParDT.Columns.Add("textParForID", GetType(System.Int32))
        _textParDT.Columns.Add("textParForIndex", GetType(System.Int32))
        _textParDT.Columns.Add("textParValueInteger", GetType(System.Int32))
        _textParDT.Columns.Add("textParValueString", GetType(System.String))
        _textParDT.Columns.Add("textParRemark", GetType(System.String))

        ' The primary key is ParameterID, ForID and ForIndex, so each combination can hold only
        ' one row, which is why textSetParameter deletes before adding.
        Dim theColumns(3) As DataColumn
        theColumns(0) = _textParDT.Columns("textParParameterID")
        theColumns(1) = _textParDT.Columns("textParForID")
        theColumns(2) = _textParDT.Columns("textParForIndex")
        _textParDT.PrimaryKey = theColumns

        Dim myFilename As String = DatabaseDir & "\text\" & textParFileName

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(myFilename, System.Text.Encoding.Default)

            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(ControlChars.Tab)
            Dim currentRow As String()
            While Not MyReader.EndOfData
                Try
                    currentRow = MyReader.ReadFields

                    If currentRow(0) = "ParameterID" Then Continue While

                    LineCount += 1

                    Dim PidX As Integer = CType(currentRow(0), Integer)
                    Dim ForIdx As Integer = CType(currentRow(1), Integer)
                    Dim ForIdxIndexx As Integer = CType(currentRow(2), Integer)
                    Dim valueInt As Integer = CType(currentRow(3), Integer)

                    _textParDT.Rows.Add(PidX, ForIdx, ForIdxIndexx, valueInt, currentRow(4), currentRow(5))

                    If PidX = eTextParameter.textSetPath And currentRow(4) = "examples" Then existsExampleSet = True

                    ' Tracks the highest set number that has a name, so a missing examples set
                    ' gets the next free number: with names for sets 1 and 2, examples becomes set
                    ' 3.
                    If PidX = eTextParameter.textSetName And ForIdx > maxTextSet Then maxTextSet = ForIdx

                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Error in file " & myFilename & " in line " & LineCount.ToString & ": " & ex.Message)
                    Return False

                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False

                End Try
            End While
            MyReader.Close()

        End Using

        ' Set before the textSetParameter calls below, because those calls would otherwise read
        ' the file again and recurse.
        _textParInit = True

        ' When no set points to the "examples" folder, that folder is copied and registered under
        ' a new set number; each textSetParameter call rewrites the file.
        If Not existsExampleSet Then
            copyTextSet("examples")
            textSetParameter(eTextParameter.textSetName, maxTextSet + 1, 0, 0, "Beispiele für Texte")
            textSetParameter(eTextParameter.textSetPath, maxTextSet + 1, 0, 0, "examples")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the string value for the key triple, pDefault when no row matches, and the string
    ''' "0" when the file cannot be read.
    ''' </summary>
    Friend Function textGetParameterStr(pParameterID As eTextParameter, pForID As Integer, pForIndex As Integer, pDefault As String) As String

        If Not _textParInit Then
            If Not textParReadFile() Then
                Return CStr(0)
            End If
        End If
        Dim dataFilter As String = "textParParameterID=" & CInt(pParameterID).ToString & " AND textParForID=" & pForID.ToString & " AND textParForIndex=" & pForIndex.ToString
        Dim queryResult As DataRow() = _textParDT.Select(dataFilter, "")
        If Not queryResult.Count > 0 Then
            Return pDefault
        End If

        ' Takes the first match; the primary key allows only one anyway.
        Return queryResult(0).Item("textParValueString")

    End Function

    ''' <summary>
    ''' Returns the integer value for the key triple, or pDefault when no row matches. A read
    ''' failure returns False, which converts to 0 and differs from pDefault.
    ''' </summary>
    Friend Function textGetParameterInteger(pParameterID As eTextParameter, pForID As Integer, pForIndex As Integer,
                                            pDefault As Integer) As Integer

        If Not _textParInit Then
            If Not textParReadFile() Then
                Return False
            End If
        End If
        Dim dataFilter As String = "textParParameterID=" & CInt(pParameterID).ToString & " AND textParForID=" & pForID.ToString & " AND textParForIndex=" & pForIndex.ToString
        Dim queryResult As DataRow() = _textParDT.Select(dataFilter, "")
        If Not queryResult.Count > 0 Then
            Return pDefault
        End If

        Return queryResult(0).Item("textParValueInteger")

    End Function

    ''' <summary>
    ''' Replaces the row for the key triple, with Remark set to "progSet", and rewrites textPar.csv
    ''' at once. Rows are never accepted, so Delete removes the old row outright instead of only
    ''' marking it.
    ''' </summary>
    Friend Sub textSetParameter(pParameterID As eTextParameter, pForID As Integer, pForIndex As Integer, pValueInteger As Integer,
                                pString As String)

        If Not _textParInit Then
            If Not textParReadFile() Then
                Exit Sub
            End If
        End If
        Dim dataFilter As String = "textParParameterID=" & CInt(pParameterID).ToString & " AND textParForID=" & pForID.ToString & " AND textParForIndex=" & pForIndex.ToString
        Dim queryResult As DataRow() = _textParDT.Select(dataFilter, "")
        If queryResult.Count > 0 Then
            queryResult(0).Delete()
        End If
        _textParDT.Rows.Add(pParameterID, pForID, pForIndex, pValueInteger, pString, "progSet")
        textParWriteFile()

    End Sub

    ''' <summary>
    ''' Removes the row for the key triple if there is one and rewrites the file; pValueInteger is
    ''' not used for the lookup.
    ''' </summary>
    Friend Sub textDeleteParameter(pParameterID As eTextParameter, pForID As Integer, pForIndex As Integer, pValueInteger As Integer)

        If Not _textParInit Then
            If Not textParReadFile() Then
                Exit Sub
            End If
        End If
        Dim dataFilter As String = "textParParameterID=" & CInt(pParameterID).ToString & " AND textParForID=" & pForID.ToString & " AND textParForIndex=" & pForIndex.ToString
        Dim queryResult As DataRow() = _textParDT.Select(dataFilter, "")
        If queryResult.Count > 0 Then
            queryResult(0).Delete()
        End If
        textParWriteFile()

    End Sub

    ''' <summary>
    ''' Keeps one backup. It deletes the old _bck, renames the current file to _bck and writes the
    ''' table afresh, so if writing fails the previous content survives in the backup. The file is
    ''' written as UTF-8, while the reader uses the system default encoding.
    ''' </summary>
    Private Sub textParWriteFile()

        Dim myFilenameBck As String
        Dim myFilename As String = DatabaseDir & "\text\" & textParFileName
        myFilenameBck = myFilename & "_bck"

        'secure File, delete old backup file
        Try
            My.Computer.FileSystem.DeleteFile(myFilenameBck, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                                                Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        Catch e As IO.FileNotFoundException
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim NameBck As String = IO.Path.GetFileName(myFilenameBck)

        Try
            ' RenameFile takes only the new name, without a folder, which is why the backup name
            ' was stripped by GetFileName.
            My.Computer.FileSystem.RenameFile(myFilename, NameBck)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim myText As String = ""
        Dim mySeparator As String = vbTab

        Try

            Using Writer As New IO.StreamWriter(myFilename, False, System.Text.Encoding.UTF8)
            Writer.WriteLine("ParameterID" & mySeparator & "ForID" & mySeparator & "ForIndex" & mySeparator & "ValueInt" & mySeparator & "ValueString" & mySeparator & "Remark")

            ' Rows are written in table order with the six columns in header order; the header is
            ' required because the reader recognizes and skips it.
            For i As Integer = 0 To _textParDT.Rows.Count - 1

                Dim R As DataRow = _textParDT.Rows(i)

                myText = R("textParParameterID").ToString & mySeparator
                myText &= R("textParForID").ToString & mySeparator
                myText &= R("textParForIndex").ToString & mySeparator
                myText &= R("textParValueInteger").ToString & mySeparator
                myText += R("textParValueString") + mySeparator
                myText += R("textParRemark")

                Writer.WriteLine(myText)

            Next


            End Using

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub


#End Region

#Region "textRef"

    ''' <summary>
    ''' Loads the reference file of the active set. Columns 0 to 4 are the main entry, column 5 is a
    ''' remark that is skipped, 6 to 10 are the source condition and 11 is a version number. A row
    ''' with fewer than twelve fields raises an exception, and the read returns False.
    ''' </summary>
    Private Function textRefReadFile() As Boolean

        Dim LineCount As Integer = 0

        _textRefDT = New DataTable("textRef")
        _textRefDT.Columns.Add("textRefMainHoroskopTyp", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainCategory", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainFrom", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainTo", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainIndex", GetType(System.Int32))

        _textRefDT.Columns.Add("textRefHoroskopTyp", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefCategory", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefFrom", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefTo", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefIndex", GetType(System.Int32))

        Dim Active As Integer = activeText()
        ' The path depends on the active set, which is why setActiveTextSet clears _textRefInit.
        Dim myFilename As String = DatabaseDir & "\text\" & textGetParameterStr(eTextParameter.textSetPath, Active, 0, "default") & "\" & textRefFileName

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(myFilename, System.Text.Encoding.Default)

            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(ControlChars.Tab)
            Dim currentRow As String()
            While Not MyReader.EndOfData
                Try
                    currentRow = MyReader.ReadFields

                    If currentRow(0) = "MainHoroskopTyp" Then Continue While

                    LineCount += 1

                    Dim MainHoroskopType As Integer = CType(currentRow(0), Integer)
                    Dim MainCategory As Integer = CType(currentRow(1), Integer)
                    Dim MainFrom As Integer = CType(currentRow(2), Integer)
                    Dim MainTo As Integer = CType(currentRow(3), Integer)
                    Dim MainMainIndex As Integer = CType(currentRow(4), Integer)

                    Dim HoroskopType As Integer = CType(currentRow(6), Integer)
                    Dim Category As Integer = CType(currentRow(7), Integer)
                    Dim From As Integer = CType(currentRow(8), Integer)
                    Dim RefTo As Integer = CType(currentRow(9), Integer)
                    Dim Index As Integer = CType(currentRow(10), Integer)

                    _textRefDT.Rows.Add(MainHoroskopType, MainCategory, MainFrom, MainTo, MainMainIndex, HoroskopType, Category, From, RefTo, Index)

                    ' An empty Version field is allowed; otherwise the largest value seen is kept
                    ' in _textRefVersion.
                    If currentRow(11).Length > 0 AndAlso CType(currentRow(11), Integer) > _textRefVersion Then
                        _textRefVersion = currentRow(11)
                    End If

                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox("Error in file " & myFilename & " in line " & LineCount.ToString & ": " & ex.Message)
                    Return False

                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return False

                End Try
            End While
            MyReader.Close()

        End Using

        _textRefInit = True

        Return True

    End Function

    ''' <summary>
    ''' Uses the same backup scheme as textParWriteFile, but a failed rename is ignored silently.
    ''' Each row gets an empty Remark column and the current _textRefVersion; the trailing separator
    ''' leaves the TextID column empty.
    ''' </summary>
    Private Sub textRefWriteFile()

        Dim Active As Integer = activeText()
        Dim myFilename As String = DatabaseDir & "\text\" & textGetParameterStr(eTextParameter.textSetPath, Active, 0, "default") & "\" & textRefFileName
        Dim myFilenameBck As String
        myFilenameBck = myFilename & "_bck"

        'secure File, delete old backup file
        Try
            My.Computer.FileSystem.DeleteFile(myFilenameBck, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                                                Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        Catch e As IO.FileNotFoundException

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Dim NameBck As String = IO.Path.GetFileName(myFilenameBck)

        Try
            My.Computer.FileSystem.RenameFile(myFilename, NameBck)
        Catch ex As Exception
        End Try

        Dim myText As String = ""
        Dim mySeparator As String = vbTab

        Try

            Using Writer As New IO.StreamWriter(myFilename, False, System.Text.Encoding.UTF8)
            Writer.WriteLine("MainHoroskopTyp" & mySeparator & "MainCategory" & mySeparator & "MainFrom" & mySeparator & "MainTo" & mySeparator & "MainIndex" &
                             mySeparator & "Remark" & mySeparator &
                             "HoroskopTyp" & mySeparator & "Category" & mySeparator & "From" & mySeparator & "To" & mySeparator & "Index" &
                             mySeparator & "Version" & mySeparator & "TextID"
                             )

            For i As Integer = 0 To _textRefDT.Rows.Count - 1

                Dim R As DataRow = _textRefDT.Rows(i)

                myText = R("textRefMainHoroskopTyp").ToString & mySeparator
                myText &= R("textRefMainCategory").ToString & mySeparator
                myText &= R("textRefMainFrom").ToString & mySeparator
                myText &= R("textRefMainTo").ToString & mySeparator

                myText &= R("textRefMainIndex").ToString & mySeparator

                myText &= mySeparator

                myText &= R("textRefHoroskopTyp").ToString & mySeparator
                myText &= R("textRefCategory").ToString & mySeparator
                myText &= R("textRefFrom").ToString & mySeparator
                myText &= R("textRefTo").ToString & mySeparator

                myText &= R("textRefIndex").ToString & mySeparator
                myText &= _textRefVersion.ToString & mySeparator

                Writer.WriteLine(myText)

            Next


            End Using

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the in-memory reference table with an empty one and writes a file holding only the
    ''' header, after backing up any existing file. _textRefInit is left unchanged, so a later
    ''' lookup may still read the file again.
    ''' </summary>
    Friend Sub textRefCreateFile()

        _textRefDT = New DataTable("textRef")
        _textRefDT.Columns.Add("textRefMainHoroskopTyp", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainCategory", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainFrom", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainTo", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefMainIndex", GetType(System.Int32))

        _textRefDT.Columns.Add("textRefHoroskopTyp", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefCategory", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefFrom", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefTo", GetType(System.Int32))
        _textRefDT.Columns.Add("textRefIndex", GetType(System.Int32))

        textRefWriteFile()

    End Sub

    ''' <summary>
    ''' Finds all reference rows for one main text. Returns Nothing if the reference file cannot be
    ''' read and an empty list if nothing matches.
    ''' </summary>
    Friend Function textRefReadReference(pMainHoroskopTyp As clHoroskop.eHoroskopType, pMainCategory As eTextCategory,
                                                pMainFrom As Integer, pMainTo As Integer, pMainIndex As Integer) As List(Of textRefItem)

        Dim List As New List(Of textRefItem)

        If Not _textRefInit Then
            If Not textRefReadFile() Then
                Return Nothing
            End If
        End If

        ' The table stores planets as Ext2GraphicID values, like the file names; MainTo is
        ' converted only for aspects because for other categories it holds a sign or house number.
        Dim p1 As Integer = Ext2GraphicID(pMainFrom)
        Dim p2 As Integer = pMainTo
        If pMainCategory = eTextCategory.PlanetAspektPlanet Then p2 = Ext2GraphicID(pMainTo)

        Dim mySrch As String = "textRefMainHoroskopTyp=" & CType(pMainHoroskopTyp, Int32).ToString & " AND textRefMainCategory=" & CType(pMainCategory, Int32).ToString & " AND " &
                               "textRefMainFrom=" & p1.ToString & " AND " &
                               "textRefMainTo=" & p2.ToString & " AND " &
                               "textRefMainIndex=" & pMainIndex.ToString

        Dim result As DataRow() = _textRefDT.Select(mySrch, "")
        If result.Count <= 0 Then Return List

        For Each R As DataRow In result

            Dim ListElement As New textRefItem

            ListElement.MainHoroskopType = R.Item("textRefMainHoroskopTyp")
            ListElement.MainCategory = R.Item("textRefMainCategory")
            ListElement.MainFrom = R.Item("textRefMainFrom")
            ListElement.MainTo = R.Item("textRefMainTo")
            ListElement.MainIndex = R.Item("textRefMainIndex")

            ListElement.HoroskopType = R.Item("textRefHoroskopTyp")
            ListElement.Category = R.Item("textRefCategory")
            ListElement.From = R.Item("textRefFrom")
            ListElement._To = R.Item("textRefTo")
            ListElement.Index = R.Item("textRefIndex")

            List.Add(ListElement)

        Next

        Return List

    End Function

    ''' <summary>
    ''' Tests a reference condition against the first reference chart of pHoroskop, which is treated
    ''' as the main chart. Aspect, house and sign conditions read From, _To and Index as planets, a
    ''' target number and an aspect filter. Only Aspektwiederholung also fills pReturnText, with the
    ''' aspect and planet names as they occur in pHoroskop itself.
    ''' </summary>
    Friend Function CheckReferenz(pHoroskop As clHoroskop, pAssignmentReferenz As textRefItem, ByRef pReturnText As String) As Boolean

        pReturnText = ""

        If pHoroskop Is Nothing Then Return False

        If pHoroskop.RefHoroskopList.Count < 1 Then Return False

        Dim MainHoroskop As clHoroskop = pHoroskop.RefHoroskopList(0).RefHoroskop

        If pAssignmentReferenz.Category = eTextCategory.PlanetAspektPlanet Then

            If Not CheckAspekt(MainHoroskop, pAssignmentReferenz.From, pAssignmentReferenz._To, pAssignmentReferenz.Index) = 0 Then Return True
            Return False

        ElseIf pAssignmentReferenz.Category = eTextCategory.PlanetinHaus Then

            ' The house of From is computed from its longitude in the main chart and compared with
            ' the house number stored in _To.
            If Not InHouse(MainHoroskop, pAssignmentReferenz.From, MainHoroskop.Planets(pAssignmentReferenz.From).Length, False) = pAssignmentReferenz._To Then Return False
            Return True

        ElseIf pAssignmentReferenz.Category = eTextCategory.PlanetinZeichen Then

            ' The longitude of From is converted to a sign number and compared with the number
            ' stored in _To.
            If Not GradToTKZeichenNumber(MainHoroskop.Planets(pAssignmentReferenz.From).Length) = pAssignmentReferenz._To Then Return False
            Return True

        ElseIf pAssignmentReferenz.Category = eTextCategory.Aspektwiederholung Then

            ' The aspect must exist in the main chart under the stored filter and, in addition, as
            ' a main aspect of any kind between the same planets in pHoroskop.
            If CheckAspekt(MainHoroskop, pAssignmentReferenz.From, pAssignmentReferenz._To, pAssignmentReferenz.Index) = 0 Then Return False

            Dim AspektTyp As Integer = CheckAspekt(pHoroskop, pAssignmentReferenz.From, pAssignmentReferenz._To)
            If AspektTyp = 0 Or Not IsHauptaspekt(AspektTyp) Then Return False

            pReturnText = AspektName(AspektTyp) & " " & getName(pAssignmentReferenz.From) & " " & getName(pAssignmentReferenz._To)
            Return True

        Else
            ' Any other category is logged and reported to the user, and the condition counts as
            ' not met.
            Logfile("mDBTexte/CheckReferenz", "Reference category not handled: " & pAssignmentReferenz.Category.ToString, 1)
            ShowMessage("mDBTexte/CheckReferenz", "Reference category not handled: " & pAssignmentReferenz.Category.ToString, MessageBoxButton.OK)

            Return False

        End If

    End Function

    ''' <summary>
    ''' Returns the aspect type between two planets, or 0 when there is none, when its orb is too
    ''' wide, when a planet or the aspect type is inactive, or when it does not match pAspektType.
    ''' pAspektType 0 and AspektTypAllgemein accept any aspect; AspektTypHarmonisch and
    ''' AspektTypSpannung accept only that group.
    ''' </summary>
    Friend Function CheckAspekt(pHor As clHoroskop, pPlanet1 As Integer, pPlanet2 As Integer, Optional pAspektType As Integer = 0) As Integer

        Dim Aspect As Integer = 0

        Aspect = pHor.Aspects(pPlanet1, pPlanet2, 0).AspectType
        If Aspect = 0 Then
            ' In these four chart types the planet order selects which chart each planet belongs
            ' to, so the reverse order is tried only for other types.
            If pHor.HoroskopType <> clHoroskop.eHoroskopType.Direktion And
               pHor.HoroskopType <> clHoroskop.eHoroskopType.Progression And
               pHor.HoroskopType <> clHoroskop.eHoroskopType.Transit And
               pHor.HoroskopType <> clHoroskop.eHoroskopType.Synastrie Then

                Aspect = pHor.Aspects(pPlanet2, pPlanet1, 0).AspectType
            End If
            If Aspect = 0 Then Return 0

        End If

        If Aspect <> 0 Then
            ' The allowed orb is the mean of both planet orbs scaled by the percentage for the
            ' aspect type. For orbs 10 and 6 at 50 percent the limit is 4, so an actual orb of 5
            ' drops the aspect. The actual orb comes from whichever order held the aspect.
            If CSng((GetPlanetOrbis(pPlanet1) + GetPlanetOrbis(pPlanet2)) / 2 * (AspekteHoroskoptypOrbisPercent(Aspect) / 100)) < If(pHor.Aspects(pPlanet1, pPlanet2, 0).AspectType <> 0, pHor.Aspects(pPlanet1, pPlanet2, 0).Orbis, pHor.Aspects(pPlanet2, pPlanet1, 0).Orbis) Then Aspect = 0
        End If

        If Aspect <> 0 Then
            If Not IsActive(pPlanet1) Or Not IsActive(pPlanet2) Or Not AspekteHoroskoptypActive(Aspect) Then Aspect = 0
        End If

        If pAspektType = 0 Then
            Return Aspect
        End If

        If Aspect = pAspektType Then
            Return Aspect
        End If

        If pAspektType = AspektTypAllgemein Then
            Return Aspect
        End If

        ' This group check is reached only when a filter was given and did not match exactly, so
        ' an aspect type passed as the filter that is neither harmonic nor tension returns 0 here.
        If AspektIsHarmonisch(Aspect, 0, 0) Then
            If pAspektType = AspektTypHarmonisch Then Return Aspect
        Else
            If pAspektType = AspektTypSpannung Then Return Aspect
        End If

        Return 0

    End Function

#End Region

    ''' <summary>
    ''' Substitutes characters between two alphabets of equal size. The source alphabet is built as
    ''' "zZyY…aA" followed by twelve digits and signs, 64 characters in all; the target alphabet is
    ''' the fixed string rotated left by the key difference. Characters not in the source alphabet,
    ''' such as RTF backslashes and braces, pass through unchanged. Decrypting swaps the two
    ''' alphabets, so a round trip works only while neither alphabet repeats a character.
    ''' </summary>
    Friend Function EncryptDBText(pText As String, pK1 As Integer, pK2 As Integer, ByRef pDecrypt As Boolean) As String

        ' Keys of -99 on both sides leave the text unchanged.
        If pK1 = -99 And pK2 = -99 Then Return pText

        Dim allowedChars As String = "CgDtE4B5s0VXxe2QfAjT9HaihF6 JKkGLpcmNb-RU7IdlqZOuyPzSYvrMw1W83no"
        Dim AlphaCodeChars As String = ""
        Dim i As Integer

        For ialphaIndex As Integer = AscW("Z") To AscW("A") Step -1
            AlphaCodeChars &= Chr(ialphaIndex - AscW("A") + AscW("a"))
            AlphaCodeChars &= Chr(ialphaIndex)
        Next
        AlphaCodeChars &= "01 83749265-"
        ' Only the difference of the two keys matters, so keys (3,10) and (10,3) produce the same
        ' rotation.
        Dim ShiftLen As Integer = Math.Abs(pK1 - pK2) Mod allowedChars.Length
        allowedChars = allowedChars.Substring(ShiftLen) & allowedChars.Substring(0, ShiftLen)

        If pDecrypt Then
            Dim BufStr As String = AlphaCodeChars
            AlphaCodeChars = allowedChars
            allowedChars = BufStr
        End If
        Dim retText As String = ""

        For X As Integer = 0 To pText.Length - 1
            ' Looks characters up one at a time with a linear search and builds the result by
            ' string concatenation, so the cost grows with the length of the text.
            i = AlphaCodeChars.IndexOf(pText.Substring(X, 1))
            If Not i < 0 Then
                retText &= allowedChars.Substring(i, 1)
            Else
                retText &= pText.Substring(X, 1)
            End If
        Next X

        Return retText

    End Function

    ''' <summary>
    ''' Converts every file in the active set folder between .rtf and .enc by reading each one
    ''' through _textGetDocument and writing it back with the other extension. The source file is
    ''' not deleted, so both variants exist afterwards. The extension is taken as the last three
    ''' characters, and other files such as textRef.csv are skipped.
    ''' </summary>
    Friend Sub textEncryptDecryptAllFiles(pEncrypt As Boolean)

        Dim Active As Integer = activeText()
        Dim dirName As String = DatabaseDir & "\text\" & textGetParameterStr(eTextParameter.textSetPath, Active, 0, "default")

        If Not System.IO.Directory.Exists(dirName) Then
            MessageBox.Show("Path not found: " & dirName, "Encrypt Files")
            Exit Sub
        End If

        Dim aryFiles As String() = System.IO.Directory.GetFiles(dirName)
        Dim name1 As String
        Dim Extension As String
        Dim QualifiedFileName As String
        Dim isEncrypted As Boolean = False
        For Each name1 In aryFiles
            Dim myKey As clKey = getKeyFromFN(name1)
            Extension = name1.Substring(name1.Length - 3, 3)
            QualifiedFileName = name1.Substring(0, name1.Length - 4)
            If pEncrypt And Extension = "rtf" Then
                ' _textGetDocument prefers .enc, so if an .enc file already exists next to an
                ' .rtf, that content is what gets written back.
                textWriteDocument(_textGetDocument(QualifiedFileName, isEncrypted), QualifiedFileName, True)
            ElseIf Not pEncrypt And Extension = "enc" Then
                textWriteDocument(_textGetDocument(QualifiedFileName, isEncrypted), QualifiedFileName, False)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Drops everything from the first dot on, splits the rest at underscores and walks the parts
    ''' from the end. Because the loop runs only while both keys are 0, it stops at the first
    ''' nonzero integer part, which goes into Key2, and Key1 stays 0. For "P_T_ASP_3_7_90" this
    ''' gives Key1 0 and Key2 90; a name without any nonzero number gives 0 and 0.
    ''' </summary>
    Private Function getKeyFromFN(pFN As String) As clKey

        Dim myKeys As New clKey

        myKeys.Key1 = 0 : myKeys.Key2 = 0

        Dim idx As Integer = pFN.IndexOf(".")

        If idx >= 0 Then pFN = pFN.Substring(0, idx)

        Dim e() As String = pFN.Split("_".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

        Dim i As Integer = e.Length - 1
        While i >= 0 And myKeys.Key1 = 0 And myKeys.Key2 = 0

            Dim Number As Integer
            If Integer.TryParse(e(i), Number) Then
                If myKeys.Key2 = 0 Then
                    myKeys.Key2 = Number
                Else
                    myKeys.Key1 = Number
                End If
                If myKeys.Key1 <> 0 And myKeys.Key2 <> 0 Then i = -1
            End If
            i -= 1
        End While

        Return myKeys

    End Function

#Region "group Texts"

    ''' <summary>
    ''' Lists every set number from 1 to 100 that has a non-empty name, keeping the set number in
    ''' the Tag. It then selects the active set, or the first entry when the active set is not
    ''' listed.
    ''' </summary>
    Friend Sub fillTextSetCombo(pCombo As ComboBox, Optional pSetActive As Boolean = False)

        Dim Name As String
        Dim iActive As Integer = -1
        pCombo.Items.Clear()

        For i As Integer = 1 To 100
            Name = textGetParameterStr(eTextParameter.textSetName, i, 0, "")
            If Name.Length > 0 Then
                Dim item As New Label
                item.Padding = New Thickness(4)
                item.Content = Name
                item.Tag = i
                pCombo.Items.Add(item)
                ' activeText is looked up again for each listed set; the result stays the same
                ' throughout the loop.
                If CInt(item.Tag) = activeText() Then iActive = pCombo.Items.IndexOf(item)
            End If
        Next

        If iActive >= 0 Then
            pCombo.SelectedIndex = iActive
        Else
            pCombo.SelectedIndex = 0
        End If

    End Sub

    Friend Function textMainPath() As String

        Return DatabaseDir & "\text\"

    End Function

    ''' <summary>
    ''' Reads the same selectedTexts parameter as activeText and treats set 1, which is also the
    ''' default, as the psychological set.
    ''' </summary>
    Friend Function isPsychologicalTextSet() As Boolean

        If textGetParameterInteger(eTextParameter.selectedTexts, 0, 0, 1) = 1 Then Return True

        Return False

    End Function

#End Region

End Module
