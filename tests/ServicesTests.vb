Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>Runs the stand-in server (stubs/SyncServer) as a process on 127.0.0.1, a free port.</summary>
Public Class StubServer
    Implements IDisposable

    ''' <summary>
    ''' Temporary folder handed to the server process as its data directory; tests write
    ''' versinfo.txt into it and read notifications.txt from it, and Dispose deletes it.
    ''' </summary>
    Public ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "aq3stub-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly BaseUrl As String
    Private ReadOnly _process As Process

    ''' <summary>
    ''' Binding a listener to port 0 lets the system pick an unused port, which is read and released
    ''' at once; the tests also use such a port with nothing listening on it to make a request fail.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Sub New()
        Dim port As Integer = FreePort()
        BaseUrl = "http://127.0.0.1:" & port
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(StubServer).Assembly.Location), "SyncServer.exe")
        ' The quoted executable path comes first, then host, port, the quoted data folder and 600.
        Dim args As String = """" & exe & """ 127.0.0.1 " & port & " """ & DataDir & """ 600"
        Dim onMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
        ' On Mono the program runs through the mono command with the whole argument string;
        ' otherwise the executable starts directly, and Substring(exe.Length + 3) drops the two
        ' quotes, the path and the space after it (a path of 8 characters removes the first 11).
        _process = Process.Start(New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, args, args.Substring(exe.Length + 3))) With {.UseShellExecute = False, .CreateNoWindow = True})
        ' Tries to connect up to 100 times, 100 ms apart (about 10 s), until the server accepts;
        ' if it never does, the loop ends quietly and the later requests fail.
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Points the application's update, notify and sync URLs at the stub, so the mUpdate
        ' routines under test reach it; these settings are shared by all tests of the class.
        Global.Aquarius3.My.MySettings.Default.UpdateVersionURL = BaseUrl & "/versinfo.txt"
        Global.Aquarius3.My.MySettings.Default.NotifyURL = BaseUrl & "/notify"
        Global.Aquarius3.My.MySettings.Default.SyncURL = BaseUrl & "/syncdb/aqsyncdb_1.php"
    End Sub

    ''' <summary>
    ''' Waits up to 5 s after killing so the process has ended before its data folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(5000)
        Directory.Delete(DataDir, True)
    End Sub
End Class

''' <summary>
''' xUnit creates one StubServer for all tests of this class and passes it to the constructor.
''' </summary>
Public Class ServicesTests
    Implements IClassFixture(Of StubServer)

    Private ReadOnly _server As StubServer
    ''' <summary>
    ''' Holds non-ASCII letters and the characters "#", "\", "&amp;", "%", "+" and "_" that separate
    ''' or escape fields in requests and records, so each round trip must escape them all.
    ''' </summary>
    Private Const Awkward As String = "Jürgen Müller-Größe #1 \\ Straße_2 & 50% +ä"

    Public Sub New(server As StubServer)
        _server = server
    End Sub

    ''' <summary>
    ''' One request as DiaWebSync.SendWebRequest/BuildRequestString sends it (doShuffle False); the
    ''' answer's text after "&lt;body&gt;" as ProcessWebResult takes it.
    ''' </summary>
    Private Function Sync(prefix As String, user As String, pw As String, serial As String, payload As String, Optional encrypt As Boolean = False) As String
        ' Both forms ask for noshuffle; only the plain form also sends noenc.
        Dim request As HttpWebRequest = CType(WebRequest.Create(Global.Aquarius3.My.MySettings.Default.SyncURL & If(encrypt, "?noshuffle=t", "?noenc=t&noshuffle=t")), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        ' Fields are joined by "_"; an empty payload adds no separator, so Sync("SO", "anna",
        ' "geheim", "S-0001", "") sends "P1_SO_anna_geheim_S-0001_fill".
        If payload.Length > 0 Then payload &= "_"
        Dim myRequest As String = "P1_" & prefix & "_" & user & "_" & pw & "_" & serial & "_" & payload & "_fill"
        Using w As New StreamWriter(request.GetRequestStream(), Encoding.ASCII)
            ' EncryptText's output already begins with "&syncreq=", as the round-trip test checks,
            ' so only the plain request adds that prefix.
            w.Write(If(encrypt, mUpdate.EncryptText(myRequest, False), "&syncreq=" & myRequest))
        End Using
        Dim feedback As String = ""
        Using r As New StreamReader(request.GetResponse().GetResponseStream())
            Do
                Dim line As String = r.ReadLine()
                If line Is Nothing Then Exit Do
                feedback &= line
            Loop
        End Using
        Return feedback.Substring(Math.Max(feedback.IndexOf("<body>") + 6, 0))
    End Function

    ''' <summary>The records of an AR answer, split as ProcessWebResult does.</summary>
    Private Function Records(response As String) As List(Of String())
        Dim result As New List(Of String())
        ' Skips the status before the first "#"; each record then runs up to "\\" and is split on
        ' "#", and reading continues after the next "#" past that terminator.
        response = response.Substring(response.IndexOf("#") + 1)
        Do
            Dim myPos As Integer = response.IndexOf("\\")
            If myPos <= 0 Then Exit Do
            result.Add(response.Substring(0, myPos).Split("#"c))
            If response.IndexOf("#", myPos + 1) < 0 Then Exit Do
            response = response.Substring(response.IndexOf("#", myPos + 1) + 1)
        Loop
        Return result
    End Function

    ''' <summary>
    ''' The text fields are URL-encoded so their own "#" and "\\" cannot split the record; the other
    ''' 16 fields are fixed.
    ''' </summary>
    Private Function Record(webId As String, first As String, last As String, place As String, note As String) As String
        ' ConvString's layout: WebID#PersonID#PersonIDMob#Type#First#Last#Date#Time#Country#Place#Lat#-Lon#TZ#DSTauto#DST#Calendar#HouseSys#Flags#LastUpdate#Note
        Return webId & "#17#0#1#" & mUpdate.myURLEncode(first) & "#" & mUpdate.myURLEncode(last) & "#+19650412#143000#DE#" & mUpdate.myURLEncode(place) & "#48.1#-11.6#1.0#1#0.0#0#1##20240101120000#" & mUpdate.myURLEncode(note)
    End Function

    <Fact>
    Public Sub RecordFieldsAndBodies_SurviveEncodingRoundTrips()
        Dim encoded As String = mUpdate.myURLEncode(Awkward)
        ' The encoded text uses only letters, digits, ".", "%" and "-", none of which separates
        ' fields.
        Assert.Matches("^[A-Za-z0-9.%-]*$", encoded)
        Assert.Equal(Awkward, mUpdate.myURLDecode(encoded))
        Assert.Equal("", mUpdate.myURLEncode(Nothing))

        Dim cipher As String = mUpdate.EncryptText(Awkward, False)
        Assert.StartsWith("&syncreq=", cipher)
        ' Apart from its prefix, the cipher uses only letters, digits, "_" and "-".
        Assert.Matches("^&syncreq=[A-Za-z0-9_-]+$", cipher)
        Assert.Equal(Awkward, mUpdate.DecryptText(cipher, False))
        ' credentials not stored yet: ParameterHorGetString's default ""
        Assert.Equal("", mUpdate.DecryptText("", False))
    End Sub

    <Fact>
    Public Sub ReadVersions_NewerSameAndStoppedServer()
        Dim newVersion As String = ""
        ' The stub serves this file at UpdateVersionURL; a version above the running 3.009.006
        ' yields True and is returned, and an equal one yields False.
        File.WriteAllText(Path.Combine(_server.DataDir, "versinfo.txt"), "3.010.001" & vbCrLf)
        Assert.True(mUpdate.ReadVersions(newVersion))
        Assert.Equal("3.010.001", newVersion)

        Assert.Equal("3.009.006", mUpdate.GetMainVersion())
        File.WriteAllText(Path.Combine(_server.DataDir, "versinfo.txt"), "3.009.006" & vbCrLf)
        Assert.False(mUpdate.ReadVersions(newVersion))

        Dim saved As String = Global.Aquarius3.My.MySettings.Default.UpdateVersionURL
        ' Nothing listens on a fresh free port, so the request fails and ReadVersions must answer
        ' False instead of throwing; Finally restores the shared setting.
        Global.Aquarius3.My.MySettings.Default.UpdateVersionURL = "http://127.0.0.1:" & StubServer.FreePort() & "/versinfo.txt"
        Try
            Assert.False(mUpdate.ReadVersions(newVersion))
        Finally
            Global.Aquarius3.My.MySettings.Default.UpdateVersionURL = saved
        End Try
    End Sub

    <Fact>
    Public Sub NotifyMe_ReachesServerAndNeverBlocksWithoutIt()
        Dim notices As String = Path.Combine(_server.DataDir, "notifications.txt")
        mUpdate.NotifyMe(clNotificationType.eNotificationType.SerNrEntry)
        ' NotifyMe returns before the stub has logged the notice, so this polls for up to 5 s.
        For i = 1 To 50
            If File.Exists(notices) AndAlso File.ReadAllText(notices).Contains("type=SerNrEntry&version=3.009.006") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("type=SerNrEntry&version=3.009.006", File.ReadAllText(notices))

        Dim saved As String = Global.Aquarius3.My.MySettings.Default.NotifyURL
        Global.Aquarius3.My.MySettings.Default.NotifyURL = "http://127.0.0.1:" & StubServer.FreePort() & "/notify"
        Try
            Dim watch As Stopwatch = Stopwatch.StartNew()
            mUpdate.NotifyMe(clNotificationType.eNotificationType.FirstStart)
            ' With no server, the call must still return within a second.
            Assert.True(watch.ElapsedMilliseconds < 1000)
            Threading.Thread.Sleep(500)   ' the failed send ends in its own thread without an exception
        Finally
            Global.Aquarius3.My.MySettings.Default.NotifyURL = saved
        End Try
    End Sub

    <Fact>
    Public Sub Sync_UploadFromOneClientArrivesAtAnother()
        ' The first installation (serial S-0001) runs RE, SO, WR and FI; WR uploads one record
        ' with WebID "0" and must be answered with "OK#".
        Assert.DoesNotContain("ERROR", Sync("RE", "anna", "geheim", "S-0001", "anna@mail.example"))
        Assert.DoesNotContain("ERROR", Sync("SO", "anna", "geheim", "S-0001", ""))
        Assert.StartsWith("OK#", Sync("WR", "anna", "geheim", "S-0001", "I_" & Record("0", "Jürgen", Awkward, "München", "Notiz: Mond # Venus \\ Ende")))
        Assert.DoesNotContain("ERROR", Sync("FI", "anna", "geheim", "S-0001", ""))

        ' second installation, same account, encrypted answer as with doEncrypt
        Dim answer As String = Sync("AR", "anna", "geheim", "S-0002", "", True)
        ' The second installation receives exactly that one record with all 20 fields; the server
        ' has replaced the WebID "0" with a positive number, and every encoded field decodes back
        ' to the uploaded text.
        Dim recs As List(Of String()) = Records(mUpdate.DecryptText(answer, False))
        Assert.Single(recs)
        Dim f As String() = recs(0)
        Assert.Equal(20, f.Length)
        Assert.True(CInt(f(0)) > 0)
        Assert.Equal("Jürgen", mUpdate.myURLDecode(f(4)))
        Assert.Equal(Awkward, mUpdate.myURLDecode(f(5)))
        Assert.Equal("+19650412", f(6))
        Assert.Equal("München", mUpdate.myURLDecode(f(9)))
        Assert.Equal("20240101120000", f(18))
        Assert.Equal("Notiz: Mond # Venus \\ Ende", mUpdate.myURLDecode(f(19)))
    End Sub

End Class
