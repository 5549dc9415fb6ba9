' Provides the moon's ApoOsc, ApoInter and NodeTrue values, each with a direction flag, from one
' semicolon-separated file in the application directory. getMoonEph creates the table and loads
' the file on its first call only, because Init makes eph non-Nothing before loading starts.
' Loading stores one row per date, keyed by JD. Each query takes the rows between the whole days
' around pJD and then either returns an exact row or interpolates linearly between the first two.
Imports System.Data
Imports System.Globalization
Imports System.Windows

Module mEphemeridenMoon

    Private eph As DataTable

    ''' <summary>
    ''' The current culture's decimal separator. Commas in the file are replaced by it before the
    ''' values are converted.
    ''' </summary>
    Private Dezimalkomma As String

    Private Sub Init()
        eph = New DataTable("Ephemeride")
        eph.Columns.Add("JD", GetType(Double))
        eph.Columns.Add("ApoOsc", GetType(Double))
        eph.Columns.Add("ApoInter", GetType(Double))
        eph.Columns.Add("NodeTrue", GetType(Double))
        eph.Columns.Add("ApoOscSpeed", GetType(Single))
        eph.Columns.Add("ApoInterSpeed", GetType(Single))
        eph.Columns.Add("NodeTrueSpeed", GetType(Single))

        Dezimalkomma = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        ' JD alone is the key, so two lines with the same JD make Rows.Add throw. That exception
        ' is not caught in LoadEphemerides and reaches the caller of getMoonEph.
        Dim pk(1) As DataColumn
        pk(0) = eph.Columns("JD")
        eph.PrimaryKey = pk
    End Sub

    Private Function LoadEphemerides() As Boolean

        Dim Datei As String = My.Application.Info.DirectoryPath & "\Ephemerides_Moon.csv"

        Dim lineData As String()
        Dim zeile As Integer = 0

        ' Dir returns an empty string when the file is absent.
        If Dir(Datei, FileAttribute.Normal).Length <= 0 Then
            MessageBox.Show("Ephemerides file not found: " & Datei, "Error in Ephemerides")
            Return False
        End If


        ' FileIO is much faster than text stream!
        Using myReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(Datei, System.Text.Encoding.Default)

            myReader.TextFieldType = FileIO.FieldType.Delimited
            myReader.SetDelimiters(";")

            While Not myReader.EndOfData
                Try
                    'Zeilenwerte einlesen

                    lineData = myReader.ReadFields

                    ' Skips the header line, whose first field is "date".
                    If lineData(0) <> "date" Then

                        ' Field 1 holds the JD. It is parsed as Single before being stored in a
                        ' Double column.
                        Dim JD As Single = CType(lineData(1).Replace(",", Dezimalkomma), Single)

                        Dim ApoOscspeed As Single = 1
                        ' An "r" after the number marks reverse motion, so the speed column gets
                        ' -1 instead of 1. The letter is removed before parsing, so "123,4r"
                        ' stores 123.4 with speed -1. An "r" at the very start of the field is not
                        ' counted.
                        If lineData(3).IndexOf("r") > 0 Then
                            ApoOscspeed = -1
                        End If
                        Dim ApoOsc As Single = CType(lineData(3).Replace(",", Dezimalkomma).Replace("r", ""), Single)

                        Dim ApoInterSpeed As Single = 1
                        If lineData(4).IndexOf("r") > 0 Then
                            ApoInterSpeed = -1
                        End If
                        Dim ApoInter As Single = CType(lineData(4).Replace(",", Dezimalkomma).Replace("r", ""), Single)

                        Dim NodeTrueSpeed As Single = 1
                        If lineData(6).IndexOf("r") > 0 Then
                            NodeTrueSpeed = -1
                        End If
                        Dim NodeTrue As Single = CType(lineData(6).Replace(",", Dezimalkomma).Replace("r", ""), Single)

                        eph.Rows.Add(JD, ApoOsc, ApoInter, NodeTrue, ApoOscspeed, ApoInterSpeed, NodeTrueSpeed)

                    End If

                Catch ex As FileIO.MalformedLineException
                    ' Only malformed lines are caught here. A field that fails to convert throws
                    ' out of LoadEphemerides.
                    MsgBox("Error in Line " & ex.Message)
                    Return False
                End Try
                zeile += 1
            End While

            myReader.Close()
        End Using

        Return True
    End Function

    ''' <summary>
    ''' get ephemerides of the moon (apogee and true node)
    ''' </summary>
    ''' <param name="pPlID">Planet-ID</param>
    ''' <param name="pJD">Julian Day</param>
    ''' <returns>False in error case or if no data available. Error is also logged.</returns>
    ''' <remarks>ALL other planets must be calulated on the fly.</remarks>
    Public Function getMoonEph(pPlID As Integer, pJD As Double, ByRef pApogeeOsc As Double, ByRef pApogeeInter As Double, ByRef pNodeTrue As Double, _
                               ByRef pApogeeOscSpeed As Single, ByRef pApogeeInterSpeed As Single, ByRef pNodeTrueSpeed As Single) As Boolean

        Dim result As DataRow()
        Dim filter As String

        Dim fact As Double

        If eph Is Nothing Then
            Call Init()
            ' Loading is tried only on this first call. Later calls query whatever rows the table
            ' holds.
            If LoadEphemerides() = False Then Return False
        End If

        ' A whole-day window around pJD. A pJD of 2460000.25 selects rows with JD from 2460000
        ' through 2460001, while an integral pJD selects only rows at exactly that value.
        filter = "JD >= " & Math.Floor(pJD) & " AND JD <= " & Math.Ceiling(pJD)

        result = eph.Select(filter, "JD ASC")

        If result.Count = 0 Then
            ' Speeds are not written here; the caller's values stay as they were.
            pApogeeInter = -1
            pApogeeOsc = -1
            pNodeTrue = -1
            Return False
        End If

        ' More than two rows are logged and also shown in the development version. Processing
        ' continues with the first two rows.
        If Not result.Count = 1 And Not result.Count = 2 Then
            logfile("mEphemeridenMoon/getMoonEph", "more than two values for JD:" & pJD.ToString(), 1)
            If mLicense.isDevelopmentVersion = True Then MessageBox.Show("more than two values for Chiron for JD:" & pJD.ToString() & "; Numb.Values:" & result.Count.ToString(), "Moon Ephemeriden")
        End If


        If result.Count = 1 Then
            pApogeeInter = result(0)("ApoInter")
            pApogeeOsc = result(0)("ApoOsc")
            pNodeTrue = result(0)("NodeTrue")
            pApogeeInterSpeed = result(0)("ApoInterSpeed")
            pApogeeOscSpeed = result(0)("ApoOscSpeed")
            pNodeTrueSpeed = result(0)("NodeTrueSpeed")
            Return True
        End If

        ' Fraction of the way from the earlier row to the later one, used to interpolate all three
        ' angles linearly. Rows at 2460000 and 2460001 with pJD 2460000.25 give 0.25.
        fact = ((pJD - result(0)("JD")) / (result(1)("JD") - result(0)("JD")))

        pApogeeInter = result(0)("ApoInter") + (result(1)("ApoInter") - result(0)("ApoInter")) * fact
        pApogeeOsc = result(0)("ApoOsc") + (result(1)("ApoOsc") - result(0)("ApoOsc")) * fact
        pNodeTrue = result(0)("NodeTrue") + (result(1)("NodeTrue") - result(0)("NodeTrue")) * fact

        ' The speed flags are not interpolated; they are taken from the earlier row.
        pApogeeInterSpeed = result(0)("ApoInterSpeed")
        pApogeeOscSpeed = result(0)("ApoOscSpeed")
        pNodeTrueSpeed = result(0)("NodeTrueSpeed")

        Return True

    End Function

End Module
