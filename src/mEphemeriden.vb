' Supplies distance, longitude and latitude for objects that have their own ephemeris file, by
' table lookup and linear interpolation. getAsteroid maps an object ID to a file number, creates
' the shared DataTable on first use and loads that object's file once, recording this in
' Initialized. LoadEphemerides converts each row's polar position to Cartesian form, applies the
' matrix from PMATECL for the row's epoch and converts the result back before storing it. A query
' then takes the rows within 20 days of the requested JD. It returns a single exact row, or it
' interpolates between the first two.
Imports System.Math
Imports System.Globalization
Imports System.Data
Imports System.Windows

Module mEphemeriden

    ''' <summary>
    ''' Flags, indexed by file number, for files already loaded into eph. All objects' rows share
    ''' the one table.
    ''' </summary>
    Private Initialized(maxObjectExtended) As Boolean

    Private _Module As String = "mEphemeriden"
    Private eph As DataTable
    ''' <summary>
    ''' The current culture's decimal separator. Commas in the files are replaced by it so that CDbl
    ''' parses them under any culture.
    ''' </summary>
    Private Dezimalkomma As String

    Private Sub Init()
        eph = New DataTable("Ephemeride")
        eph.Columns.Add("PlID", GetType(Integer))
        eph.Columns.Add("JD", GetType(Single))
        eph.Columns.Add("R", GetType(Single))
        eph.Columns.Add("L", GetType(Single))
        eph.Columns.Add("B", GetType(Single))

        Dezimalkomma = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        ' Rows are keyed by file number and JD. A repeated JD within one file makes Rows.Add
        ' throw, and the loader's general catch handles it.
        Dim pk(2) As DataColumn
        pk(0) = eph.Columns("PlID")
        pk(1) = eph.Columns("JD")
        eph.PrimaryKey = pk
    End Sub

    ''' <summary>
    ''' Reads one semicolon-separated file per object. The header line starts with "PlID". Fields 3
    ''' to 6 hold JD, R, L and B, and the position is converted before it is stored.
    ''' </summary>
    Private Function LoadEphemerides(pEphObjectID As Integer) As Boolean
        Dim jdagl As Double, x As Double, y As Double, z As Double, t, dist, lat As Double
        Dim lon As Double
        Dim xeasy(3, 3) As Double

        Dim Datei As String = My.Application.Info.DirectoryPath & "\Ephemerides_" & pEphObjectID & ".csv"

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

                    If lineData(0) <> "PlID" Then

                        jdagl = CDbl(lineData(3).Replace(",", Dezimalkomma))

                        dist = CDbl(lineData(4).Replace(",", Dezimalkomma))
                        lon = CDbl(lineData(5).Replace(",", Dezimalkomma))
                        lat = CDbl(lineData(6).Replace(",", Dezimalkomma))

                        Call mMyMath.CART(dist, lat, lon, x, y, z)

                        ' Julian centuries since JD 2451545. For example, a JD of 2488070 gives t
                        ' = 1.
                        t = (jdagl - 2451545) / 36525

                        ' PMATECL is given 0 and t and fills xeasy. PRECART applies xeasy to the
                        ' Cartesian vector, and Polar then turns the vector back into distance,
                        ' latitude and longitude.
                        Call mMyMath.PMATECL(0, t, xeasy)
                        Call mMyMath.PRECART(xeasy, x, y, z)
                        Call mMyMath.Polar(x, y, z, dist, lat, lon)

                        ' All values, JD included, are narrowed to Single for storage. The later
                        ' filter and the exact-match test therefore work at Single precision.
                        eph.Rows.Add(CInt(lineData(0)), CSng(jdagl), CSng(dist), CSng(lon), CSng(lat))

                    End If

                Catch ex As FileIO.MalformedLineException
                    MsgBox("Error in Line " & ex.Message)
                    Return False
                Catch ex As Exception
                    Dim message As String = "mEphemeriden; PID: " & pEphObjectID.ToString & "; Exception: " & ex.Message
                    Call logfile(_Module, message, 0)
                    ' Outside the development version the error is only logged. The line is
                    ' skipped and loading continues.
                    If mLicense.isDevelopmentVersion = True Then
                        MsgBox(message)
                        Return False
                    End If
                End Try
                zeile += 1
            End While

            myReader.Close()
        End Using

        ' zeile also counts the header and skipped lines. A file with no lines returns True
        ' without marking the object as loaded, so the next call reads the file again.
        If zeile > 0 Then Initialized(pEphObjectID) = True
        Return True
    End Function

    ''' <summary>
    ''' Get Ephemerides for asteroids from file
    ''' </summary>
    ''' <param name="pObjectID">ID of object</param>
    ''' <param name="pJD">requested Julian day </param>
    ''' <param name="pR">Ephemeride (r)</param>
    ''' <param name="pL">Ephemeride (L)</param>
    ''' <param name="pB">Ephemeride (B)</param>
    ''' <returns>returns True if successful</returns>
    ''' <remarks>ALL other planets must be calulated on the fly.</remarks>
    Public Function getAsteroid(pObjectID As Integer, pJD As Double, ByRef pR As Double, ByRef pL As Double, ByRef pB As Double) As Boolean

        Dim result As DataRow()
        Dim filter As String

        Dim wert1, wert2, fact As Double

        ' A file number of 0 means the object has no ephemeris file.
        Dim object_index As Integer = EphemeridenFileID(pObjectID)
        If object_index = 0 Then Return False

        If eph Is Nothing Then Call Init()

        If Initialized(object_index) = False AndAlso LoadEphemerides(object_index) = False Then
            Return False
        End If

        ' The window is 20 days either side of pJD. Any comma is replaced by a point because
        ' DataTable filter expressions use invariant number format.
        filter = "PlID = " & object_index & " AND JD > " & CStr(pJD - 20).Replace(",", ".") & " AND JD < " & CStr(pJD + 20).Replace(",", ".")

        result = eph.Select(filter, "JD ASC")

        ' A single row that is not the requested date lies beyond the file's first or last row.
        If result.Count = 0 OrElse (result.Count = 1 AndAlso CSng(pJD) <> CSng(result(0)("JD"))) Then
            ' A value of -1 in all three outputs signals that no usable row was found.
            pR = -1
            pL = -1
            pB = -1
            Return False
        End If

        ' More than two rows are logged and also shown in the development version. Processing
        ' still continues with the first two rows.
        If Not result.Count = 1 And Not result.Count = 2 Then
            logfile("mEphemeriden/getAsteroid", "more than two results for JD:" & pJD.ToString(), 1)
            If mLicense.isDevelopmentVersion = True Then MessageBox.Show("more than two values for Chiron for JD:" & pJD.ToString() & "; Numb.Values:" & result.Count.ToString(), "Chiron Database")
        End If


        If result.Count = 1 Then
            pR = result(0)("R")
            pL = result(0)("L")
            pB = result(0)("B")
            Return True
        End If

        wert1 = CType(result(0)("L"), Double)
        wert2 = CType(result(1)("L"), Double)

        ' Longitude wraps at 360, so when the two values differ by more than 90 the smaller one is
        ' raised by 360. For 350 and 10, the 10 becomes 370, and the halfway point gives 360,
        ' which degnorm then normalizes.
        If Abs(wert1 - wert2) > 90 Then
            If wert1 < wert2 Then
                wert1 += 360
            Else
                wert2 += 360
            End If
        End If

        ' Fraction of the way from the first row's JD to the second's. Rows at 2460000 and 2460010
        ' with pJD 2460004 give 0.4, and R and B use the same factor.
        fact = ((pJD - result(0)("JD")) / (result(1)("JD") - result(0)("JD")))

        pL = wert1 + (wert2 - wert1) * fact
        pR = result(0)("R") + (result(1)("R") - result(0)("R")) * fact
        pB = result(0)("B") + (result(1)("B") - result(0)("B")) * fact

        pL = degnorm(pL)

        Return True
    End Function

End Module
