' Converts a semicolon-delimited ephemeris file into a second file that adds a Julian day and
' decimal degrees, and offers two test buttons that call getAsteroid. The import handler reads
' each row with TextFieldParser and turns the date into a Julian day through clDateTime. It
' converts each of six position fields with parsePosition and writes one output line per dated
' row. Output is appended to the input path plus "_output".
Imports System.Windows
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports System.IO


'''<summary>
''' Interaction logic for diaToolDBIntern.xaml
'''</summary>
Partial Public Class diaToolDBIntern

    '''<summary>
    ''' Set up member defaults.
    '''</summary>
    Friend Sub New()
        ' This call is required to support WPF Designer.
        Me.InitializeComponent()


    End Sub


    Dim CountryCountName(400) As String
    Dim CountryCountCnt(400) As Integer 'Die Anzahl in der Contry-Liste
    Private _ImportRunning As Boolean




    Private Sub comChironPerformance_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comChironPerformance.Click
        Dim cnt As Integer = 0
        TextBoxOuput.Text &= "Performance Start New" & vbCrLf
        For nn = 0 To 10000

            Dim rand As Double
            ' Rnd() lies in [0,1), so rand falls in [2305447, 2515447).
            rand = Rnd() * 210000 + 2305447
            Dim laenge, breite, distanz As Double

            Call getAsteroid(objID_Chiron, rand, laenge, breite, distanz)

            cnt += 1
        Next
        ' The loop runs from 0 to 10000 inclusive, so cnt ends at 10001.
        TextBoxOuput.Text &= "Performance End New " & cnt.ToString
    End Sub

    Private Sub comAsteroidenTest_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comAsteroidenTest.Click

        Dim d, m, y As Integer
        ' The text must be laid out as dd.mm.yyyy, e.g. "05.03.2020" gives d=5, m=3, y=2020
        ' through implicit string-to-Integer conversion.
        d = TextBoxDate.Text.Substring(0, 2)
        m = TextBoxDate.Text.Substring(3, 2)
        y = TextBoxDate.Text.Substring(6, 4)
        Dim zeit As New clDateTime
        zeit.Day = d
        zeit.Month = m
        zeit.Year = y
        ' CalcJD must run after Day, Month and Year are set, because zeit.JD is read from it
        ' below.
        zeit.CalcJD()
        Dim asteroidID As Integer
        asteroidID = TextBoxAsteroidNo.Text.Trim

        Dim laenge, breite, dist As Single

        Call getAsteroid(asteroidID, zeit.JD, dist, laenge, breite)
        TextBoxOuput.Text = breite.ToString
    End Sub

    Private Sub comImportEph_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comImportEph.Click
        Dim zaehler As Integer = 0
        Dim line() As String
        Dim datum As Date
        Dim mStr As String
        Dim direkt As Boolean
        Dim zt As New clDateTime
        TextBoxOuput.Clear()

        ' The writer opens in append mode, so each import adds another header line and its rows to
        ' any existing output file.
        Using ausgabe As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(TextBoxEphDateiname.Text & "_output", True)
        ausgabe.WriteLine("date;JD;meanapogee;oscapogee;interapogee;interperigee;truenode;meannode")
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(TextBoxEphDateiname.Text, System.Text.Encoding.Default)
            MyReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            MyReader.SetDelimiters(";")
            While Not MyReader.EndOfData
                Try
                    line = MyReader.ReadFields
                    ' A row needs exactly seven fields: the date plus the six positions named in
                    ' the header after JD.
                    If line.Length <> 7 Then
                        MessageBox.Show("ungültige Anzahl von Elementen " & line.Length.ToString & " in Zeile " & (zaehler + 1).ToString)
                        Exit Sub
                    End If
                    ' Only the first row is forced to be the header; a later row whose first field
                    ' is "date" is skipped but still counted.
                    If zaehler = 0 AndAlso line(0) <> "date" Then
                        MessageBox.Show("In der ersten Zeile muss eine Überschrift sein")
                        Exit Sub
                    End If
                    If line(0) <> "date" Then
                        Dim posi As Double
                        Dim giveback As Boolean = True
                        Try
                            datum = DateTime.Parse(line(0).Trim)

                        Catch ex As Exception
                            ' A row whose date does not parse is skipped without a message.
                            giveback = False
                        End Try
                        If giveback Then
                            zt.Day = datum.Day
                            zt.Month = datum.Month
                            zt.Year = datum.Year
                            ' The time is fixed at 12:00 with no daylight-saving flag and no
                            ' offset, so every JD refers to noon of that date.
                            zt.Hour = 12
                            zt.Minute = 0
                            zt.Second = 0
                            zt.Sommerzeit = 0
                            zt.OffsetTotal = 0
                            zt.CalcJD()

                            mStr = datum.Day.ToString & "." & datum.Month.ToString & "." & datum.Year.ToString & "; "
                            mStr &= zt.JD.ToString & ";"
                            For i = 1 To 6
                                posi = parsePosition(line(i), direkt)
                                ' After the message, the -1 is still written and the row
                                ' continues.
                                If posi < 0 Then
                                    MessageBox.Show("Fehler in Zeile " & (zaehler + 1).ToString)
                                End If
                                ' This format keeps at least one decimal and at most five.
                                mStr &= posi.ToString("0.0####")
                                If direkt = False Then
                                    mStr &= "r"
                                End If
                                mStr &= "; "
                            Next

                            ausgabe.WriteLine(mStr)

                            ' Progress is shown once per year, on the row for 1 January.
                            If datum.Month = 1 And datum.Day = 1 Then
                                TextBoxOuput.Text &= datum.Year.ToString & vbCrLf
                            End If
                            ' DoEvents lets the window repaint the progress text during a long
                            ' import.
                            Windows.Forms.Application.DoEvents()
                        End If
                    End If
                    zaehler += 1
                Catch ex As MalformedLineException
                    ' A malformed line stops the import, and the Using blocks close both files.
                    MsgBox("Error in Line " & ex.Message)
                    Exit Sub
                End Try
            End While
            MyReader.Close()
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Expects tokens separated by single spaces, in the order degrees, sign, minutes, seconds. For
    ''' example, "12 TA 30' 36''" gives 12 + 30/60 + 36/3600 = 12.51, plus 30 for TA, which is
    ''' 42.51. A fifth token sets pDirectionDirect to False. Errors return -1 after a message.
    ''' </summary>
    Private Function parsePosition(ByVal pStr As String, ByRef pDirectionDirect As Boolean) As Double
        pDirectionDirect = True
        Dim dez, deg, min, sec As Double

        Dim line() As String = pStr.Trim.Split(" "c)
        If line.Length < 4 Then
            MessageBox.Show("Fehler zu wenige Element in " & pStr)
            Return -1
        End If
        If line.Length = 5 Then
            pDirectionDirect = False
        End If

        dez = Double.Parse(line(0))
        min = Double.Parse(line(2).Replace("'", ""))
        ' Removing every apostrophe strips both the single and the doubled seconds mark.
        sec = Double.Parse(line(3).Replace("'", ""))

        deg = dez + min / 60.0 + sec / 3600


        ' Each sign adds 30 degrees times its place in the list, so in-range minutes and seconds
        ' give a longitude from 0 up to 360.
        Select Case line(1)
            Case "AR"
                deg += 0
            Case "TA"
                deg += 30
            Case "GE"
                deg += 60
            Case "CA"
                deg += 90
            Case "LE"
                deg += 120
            Case "VI"
                deg += 150
            Case "LI"
                deg += 180
            Case "SC"
                deg += 210
            Case "SG"
                deg += 240
            Case "CP"
                deg += 270
            Case "AQ"
                deg += 300
            Case "PI"
                deg += 330
            Case Else
                MessageBox.Show("Fehler, unbekanntes Tierkreiszeichen: " & line(1))
                Return -1
        End Select
        Return deg

    End Function




End Class
