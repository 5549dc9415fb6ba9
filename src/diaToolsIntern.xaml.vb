' A WPF window of developer test buttons for the wider program. Most Click handlers take text from
' inpID or inpName, call a lookup or calculation routine from another module (places, horoscope
' persons, planet positions, time zones) and write the result into TxtOutput, either replacing or
' appending. A left click on CanvasHittest reports the type of visual under the mouse. Two helper
' routines fetch a text file over HTTP, one through WebRequest and one through WebClient.
Imports System.Net
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Forms.PrintDialog
Imports System.Collections.ObjectModel


Public Class diaToolsIntern
    Dim myDocument As New FixedDocument
    Dim myFlowDocument As New FlowDocument

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Hittest is attached here instead of through a Handles clause, so it runs for each left
        ' button press on the canvas.
        AddHandler CanvasHittest.MouseLeftButtonDown, AddressOf Hittest

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub


    Private Sub Hittest(ByVal Sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim pForeground As HitTestResult

        ' Retrieve the coordinate of the mouse position.
        Dim pt As Point = e.GetPosition(CanvasHittest)

        ' Retrieve the coordinates of the mouse click.
        pForeground = VisualTreeHelper.HitTest(CanvasHittest, pt)

        ' VisualHit is the topmost visual found at the click point, and the message shows the name
        ' of its dependency object type.
        System.Windows.MessageBox.Show("Clicket item: " & pForeground.VisualHit.DependencyObjectType.Name)

    End Sub


    Private Sub comGetOrtID_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comGetOrtID.Click

        Dim ID As Integer
        Dim OrtID As Integer
        Dim ortitem As New mLocation.OrtItem


        ' With implicit conversion the text becomes an Integer, so non-numeric input raises an
        ' InvalidCastException before any lookup happens.
        ID = inpID.Text

        OrtID = mOrte.OrtGetID(ID, ortitem)

        ' OrtGetID fills ortitem and returns an ID. The lookup counts as found only when the
        ' returned ID equals the one typed in.
        If OrtID = ID Then

            TxtOutput.Text = ortitem.OrtID & vbCrLf & ortitem.Name & vbCrLf & ortitem.Laenge & " / " & ortitem.Breite
        Else
            System.Windows.MessageBox.Show("Ort nicht gefunden")
        End If


    End Sub

    Private Sub comGetOrtName_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comGetOrtName.Click

        Dim ortitem As New mLocation.OrtItem
        Dim orte As New Collection(Of Aquarius3.mLocation.OrtItem)

        Dim anz As Integer
        Dim i As Integer

        TxtOutput.Text = ""
        ' locationGetName fills orte and returns how many items it added. Collection(Of T) is
        ' zero-based, so the loop runs from 0 to anz - 1.
        anz = locationGetName(inpName.Text, orte, "")

        For i = 0 To anz - 1
            ortitem = orte.Item(i)
            TxtOutput.Text = TxtOutput.Text & vbCrLf & "ID: " & ortitem.OrtID & "; Name: " & ortitem.Name
        Next


    End Sub

    Private Sub comGetOrtLand_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comGetOrtLand.Click

        Dim ortitem As New mLocation.OrtItem
        Dim orte As New Collection(Of Aquarius3.mLocation.OrtItem)

        Dim anz As Integer
        Dim i As Integer

        TxtOutput.Text = ""
        ' The country code is read from the same inpID box that the ID lookup uses.
        anz = locationGetCountryCode(inpID.Text, orte)

        For i = 0 To anz - 1
            ortitem = orte.Item(i)
            TxtOutput.Text = TxtOutput.Text & vbCrLf & "ID: " & ortitem.OrtID & "; Name: " & ortitem.Name
        Next

    End Sub


    Private Sub comGetHoroskopName_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comGetHoroskopName.Click
        Dim Horitem As New mDBServiceHoroskop.DBHoroskopPersonItem
        Dim HorItems As New Collection
        Dim horoskop As New clHoroskop(clHoroskop.eHoroskopType.unknown)
        Dim anz As Integer
        Dim i As Integer

        TxtOutput.Text = ""
        ' The non-generic VB Collection is one-based, which is why this loop runs from 1 to anz,
        ' unlike the place loops above.
        anz = mDBServiceHoroskop.PersonFindName(inpName.Text, HorItems, False)

        For i = 1 To anz
            Horitem = HorItems.Item(i)
            TxtOutput.Text = TxtOutput.Text & vbCrLf & PersonItemString(Horitem, False)
        Next

    End Sub

    Private Sub GetInternetData()

        Dim request As WebRequest = WebRequest.Create("http://www.vendor.example/versinfo.txt")
        request.Credentials = CredentialCache.DefaultCredentials
        ' The cast to HttpWebResponse relies on the http scheme of the request URL. The status
        ' description is written first and the body is appended after a line break.
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        TxtOutput.Text = response.StatusDescription
        Dim data As Stream = response.GetResponseStream()
        Dim reader As New StreamReader(data)
        Dim responseFromServer As String = reader.ReadToEnd()
        TxtOutput.Text = TxtOutput.Text & vbCrLf & responseFromServer
        reader.Close()
        data.Close()
        response.Close()


    End Sub

    Private Sub WebClientTest()
        Dim client As WebClient = New WebClient

        ' Add a user agent header in case the 
        ' requested URI contains a query.

        client.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")

        Dim baseUrl As String = "http://www.vendor.example/versinfo.txt"

        ' DownloadString blocks the UI thread until the whole text has arrived.
        Dim data As String = client.DownloadString(baseUrl)

        TxtOutput.Text = data

        ' DownloadFile writes to a fixed local path and replaces any file already there.
        client.DownloadFile("http://www.vendor-downloads.example/Data/AquariusV2_8_Lite.exe", "c:\temp\aqs_l.exe")

    End Sub


    Private Sub comInternet_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        WebClientTest()

    End Sub


    Private Sub StartApplication()
        ' Start the process.
        System.Diagnostics.Process.Start("c:\somepath\somefile.exe")
        ' Terminate this application.
        System.Windows.Forms.Application.Restart()
    End Sub

    Private Sub comInstallStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The folder of the running executable is stored as the string value AppPath. After that,
        ' an external program is started and this application shuts down.
        Dim subkey As RegistryKey = MyOpenSubkey("Software\Aquarius3\Application", True)

        subkey.SetValue("AppPath", My.Application.Info.DirectoryPath, RegistryValueKind.String)

        subkey.Close()

        System.Diagnostics.Process.Start("c:\temp\notepad.exe")
        My.Application.Shutdown()


    End Sub


    Private Sub comCalcAllHor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comCalcAllHor.Click

        Dim myRow As mDBServiceHoroskop.DBHoroskopPersonItem
        Dim AllMyData As New Collection

        Dim MyHoroskop As New clHoroskop(clHoroskop.eHoroskopType.unknown)
        Dim j As Integer
        Dim qty As Integer = 1

        TxtOutput.Text = Date.Now.ToString & ": Start" & vbCrLf
        ' All person rows matched by "%" are collected first. Each horoscope is then loaded qty
        ' times, and the two timestamps bracket the run so the output works as a timing
        ' measurement.
        PersonFindName("%", AllMyData, False)


        For j = 1 To qty 'qty times

            For Each myRow In AllMyData
                ' A missing person opens a modal message box, which pauses the loop until it is
                ' dismissed.
                If Not MyHoroskop.LoadFromDB(myRow.PersonId, False) Then
                    System.Windows.MessageBox.Show("nicht gefunden; PersonID=" & myRow.PersonId)
                End If

            Next

        Next

        ' Anz is the row count times qty. For example, 250 rows with qty 1 give Anz=250.
        TxtOutput.Text = TxtOutput.Text & Date.Now.ToString & ": Finished; Anz=" & AllMyData.Count * qty & vbCrLf

    End Sub
    Private Sub ComNotifyWeb_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ComNotifyWeb.Click

        NotifyMe(clNotificationType.eNotificationType.FirstStart)

    End Sub

    Private Sub comDistaqnce_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comDistaqnce.Click


        Dim hor As New clHoroskop(clHoroskop.eHoroskopType.Radix)
        Dim planetLength As Double
        Dim planetDistance As Double
        Dim distmin As Double
        Dim distmax As Double
        Dim jdtemp As Double
        Dim jdmin As Double
        Dim jdmax As Double

        Dim pl_no As Integer
        Dim mytime As New clDateTime

        TxtOutput.Text = ""


        ' For each planet number from objID_Merkur to objID_Pluto, Julian days are scanned from 1
        ' January 1000 across 365 × 1000 days in 5-day steps. That is 365000 / 5 + 1 = 73001
        ' samples per planet, and the nearest and farthest values are recorded.
        For pl_no = objID_Merkur To objID_Pluto

            ' The large start for distmin and zero for distmax let the first sample set both
            ' extremes.
            distmin = 9999999999
            distmax = 0

            mytime.Year = 1000
            mytime.Month = 1
            mytime.Day = 1
            mytime.CalcJD()

            For jdtemp = mytime.JD To mytime.JD + 365.0 * 1000 Step 5

                CalculateOnePlanet(pl_no, jdtemp, hor, planetLength, planetDistance)

                ' The value compared is the one CalculateOnePlanet returns in planetDistance. A tie keeps
                ' the earlier date because the comparisons are strict.
                If planetDistance < distmin Then
                    distmin = planetDistance
                    jdmin = jdtemp
                End If

                If planetDistance > distmax Then
                    distmax = planetDistance
                    jdmax = jdtemp
                End If

            Next

            ' CalcCaldat turns each stored Julian day back into a calendar date. Each output line
            ' shows the planet number, the date and value of the minimum, an arrow, then the date
            ' and value of the maximum.
            mytime.JD = jdmin
            mytime.CalcCaldat()
            TxtOutput.Text = TxtOutput.Text & pl_no.ToString & ": " & mytime.StrDate(True, False) & "; " & Format(distmin, "0.0000")

            mytime.JD = jdmax
            mytime.CalcCaldat()
            TxtOutput.Text = TxtOutput.Text & "  -->  " & mytime.StrDate(True, False) & "; " & Format(distmax, "0.0000") & vbCrLf


        Next


    End Sub

    Private Sub ComTest_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ComTest.Click

        Dim myTmp As String
        Dim i As Integer

        For i = 1 To 10000
            ' ChrW turns each code from 1 to 10000 into one character. DoEvents lets the window
            ' repaint after every assignment, so each character appears briefly in turn.
            myTmp = ChrW(i)
            TxtOutput.Text = myTmp

            System.Windows.Forms.Application.DoEvents()
        Next

    End Sub

    Private Sub comTimezoneTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles comTimezoneTool.Click
        Dim tmpTime As New clDateTime

        ' All of the work is left to TimezoneDLS on a fresh clDateTime instance.
        tmpTime.TimezoneDLS()
    End Sub

End Class
