' Loads a tab-separated table of border points from the database directory into a module-level
' DataTable on first use and gives callers copies of its rows as borderItem objects. borderGetAll
' calls ReadBorderFromFile while borderInit is still False, so the file is parsed once per
' successful load and later calls read only the cached table. Each row is keyed by country and
' point index, and the file holds coordinates as integer thousandths.
Imports System.Math
Imports System.Data
Imports System.Collections.ObjectModel

Module mBorder

    ' file with borders of all countries
    Friend borderFileName As String = "border.csv"

    Private borderDT As DataTable
    ''' <summary>
    ''' Set to True only at the end of a read that hit no error. An aborted read leaves it False, so
    ''' the next borderGetAll call rebuilds the table from scratch.
    ''' </summary>
    Private borderInit As Object = False

#Region "Classes"

    ''' <summary>
    ''' One border point: a country number, the index of the point, longitude in Laenge and latitude
    ''' in Breite. ToString shows Kommentar, which borderGetAll leaves empty.
    ''' </summary>
    Public Class borderItem

        Public Land As Integer
        Public Index As Integer
        Public Laenge, Breite As Single

        Public Kommentar As String

        Public Overrides Function ToString() As String
            Return Kommentar
        End Function

    End Class

#End Region

#Region "operations"

    ''' <summary>
    ''' Appends one new borderItem per table row to pUmrissResult in table order and returns the
    ''' number of rows copied. It does not clear what the collection already holds.
    ''' </summary>
    Public Function borderGetAll(pUmrissResult As Collection(Of borderItem)) As Integer

        Dim bi As borderItem
        Dim iTo As Integer, i As Integer


        If Not borderInit Then ReadBorderFromFile()

        iTo = borderDT.Rows.Count - 1

        For i = 0 To iTo

            bi = New borderItem
            bi.Land = borderDT.Rows(i)("Country")
            bi.Index = borderDT.Rows(i)("Index")
            bi.Laenge = borderDT.Rows(i)("Longitude")
            bi.Breite = borderDT.Rows(i)("Latitude")

            bi.Kommentar = ""
            pUmrissResult.Add(bi)
        Next


        Return borderDT.Rows.Count

    End Function

    ''' <summary>
    ''' Read umriss file; a datatable is created if not already available
    ''' </summary>
    Private Sub ReadBorderFromFile()

        Dim Datei As String
        Dim lineData As String()
        Dim zeile As Integer = 0
        Dim pk(2) As DataColumn
        Dim Maxindex As Integer = 0


        borderDT = New DataTable("Border")
        borderDT.Columns.Add("Country", GetType(Integer))
        borderDT.Columns.Add("Index", GetType(Integer))
        borderDT.Columns.Add("Longitude", GetType(Single))
        borderDT.Columns.Add("Latitude", GetType(Single))

        pk(0) = borderDT.Columns("Country")
        pk(1) = borderDT.Columns("Index")
        borderDT.PrimaryKey = pk

        Datei = mDatabase.DatabaseDir & "\" & borderFileName
        ' FileIO is much faster than text stream!
        Using myReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(Datei, System.Text.Encoding.Default)

            myReader.TextFieldType = FileIO.FieldType.Delimited
            myReader.SetDelimiters("" & vbTab)

            While Not myReader.EndOfData
                Try
                    'Zeilenwerte einlesen

                    lineData = myReader.ReadFields

                    ' Eine Zeile erfolgreich  eingelesen.
                    If lineData(0) = "Country" Then Continue While

                    zeile += 1

                    Dim axis, axi As Integer, ayis, ayi As Single

                    axis = CInt(lineData(0))
                    axi = CInt(lineData(1))
                    ' The file stores integer thousandths, so a field of 12345 becomes 12.345.
                    ' Field 2 goes into Longitude and field 3 into Latitude. A non-integer field
                    ' makes CInt throw, and the read aborts in the general handler.
                    ayi = CInt(lineData(2)) / 1000
                    ayis = CInt(lineData(3)) / 1000
                    Maxindex = Max(Maxindex, CInt(lineData(5)))

                    ' A duplicate Country and Index pair violates the primary key, and the
                    ' resulting exception ends the read.
                    borderDT.Rows.Add(axis, axi, ayi, ayis)

                Catch ex As FileIO.MalformedLineException
                    MsgBox("Error in file " & Datei & " in line " & zeile.ToString & ": " & ex.Message)
                    Return
                Catch ex As Exception
                    MsgBox("fehler: " & ex.Message)
                    Return
                End Try
            End While

            myReader.Close()
        End Using

        borderInit = True
    End Sub

#End Region

End Module
