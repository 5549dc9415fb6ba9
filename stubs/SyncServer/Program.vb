' STAND-IN for the vendor's servers of Aquarius3 - not the vendor's server. A small local
' replacement so that the program (settings UpdateVersionURL, NotifyURL, SyncURL) and its tests
' can run against this machine:
'   GET  /versinfo.txt            the file <datadir>/versinfo.txt (first line: newest version)
'   POST /notify                  appends the notice (type=...&version=...) to <datadir>/notifications.txt
'   POST /syncdb/aqsyncdb_1.php   web sync as DiaWebSync builds and parses it
' Usage: mono SyncServer.exe <address> <port> <datadir> [seconds to run]
'
' Sync request: form body "&syncreq=" + "P1_<CMD>_<user>_<password>_<serial>_<payload>_fill"
' (payload empty or followed by "_"). Without ?noenc=t the value is mUpdate.EncryptText's
' cipher, without noshuffle=t character pairs are swapped. The value is taken as the client
' writes it (the client does not form-encode it; record fields are myURLEncode'd).
' Answer: "<html><body>" + text + "</body></html>"; text is "OK..." or an error code:
'   ERROR02 login (unknown user / wrong password)   ERROR03 request format
'   ERROR04 user name taken                         ERROR05 user name or password shorter than 3
'   ERROR06 no e-mail address for password recovery ERROR07 record not found
'   ERROR08 unknown command
' Commands: RE register (payload e-mail), SO login, UA update account (payload e-mail),
' CP change password (payload new password), DR delete account, PR password recovery (the
' "mail" goes to <datadir>/outbox.txt), WR write record (payload I_/U_/D_ + 20 '#' fields,
' answer "OK#<WebID>"), AR all records of the account ("<count>#" + records each followed by
' "\\#"; deleted ones as "D<WebID>#PersonID#PersonIDMob#First#Last#LastChange"; encrypted and
' shuffled like the request), FI finish.
' Accounts and records persist in <datadir>/accounts.txt and <datadir>/records.txt (tab-separated).
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module Program
    Private Const CryptPassphrase As String = "Aquarius3/syncdb/aqsyncdb_1"
    Private DataDir As String
    Private Accounts As New Dictionary(Of String, String())   ' user -> password, serial, e-mail
    Private Records As New List(Of String())                  ' user, WebID, "D" or "", record
    Private NextWebID As Integer = 1
    Private StopTimer As Threading.Timer

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("usage: SyncServer.exe <address> <port> <datadir> [seconds to run]")
            Return 1
        End If
        DataDir = args(2)
        Directory.CreateDirectory(DataDir)
        Load()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://" & args(0) & ":" & args(1) & "/")
        listener.Start()
        If args.Length > 3 Then StopTimer = New Threading.Timer(Sub(o) Environment.Exit(0), Nothing, CInt(args(3)) * 1000, Threading.Timeout.Infinite)
        Console.WriteLine("SyncServer (stand-in) listening on http://" & args(0) & ":" & args(1) & "/, data in " & DataDir)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim answer As String = Nothing
            Dim urlPath As String = ctx.Request.Url.AbsolutePath
            Dim versionFile As String = Path.Combine(DataDir, "versinfo.txt")
            If urlPath.EndsWith("/versinfo.txt") And File.Exists(versionFile) Then
                answer = File.ReadAllText(versionFile)
            ElseIf urlPath.EndsWith("/notify") Then
                File.AppendAllText(Path.Combine(DataDir, "notifications.txt"), Date.Now.ToString("s") & vbTab & body & vbLf)
                answer = "OK"
            ElseIf urlPath.EndsWith("/aqsyncdb_1.php") Then
                answer = "<html><body>" & Sync(ctx.Request.QueryString("noenc") <> "t", ctx.Request.QueryString("noshuffle") <> "t", body) & "</body></html>"
            End If
            If answer Is Nothing Then ctx.Response.StatusCode = 404 : answer = "not found"
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            ctx.Response.ContentType = If(urlPath.EndsWith(".php"), "text/html", "text/plain")
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Function

    Private Function Sync(encrypted As Boolean, shuffled As Boolean, body As String) As String
        If Not body.Contains("syncreq=") Then Return "ERROR03"
        Dim request As String = body.Substring(body.IndexOf("syncreq=") + 8)
        If encrypted Then request = Decrypt(request)
        If shuffled Then request = Shuffle(request)
        Dim parts As String() = request.Split(New Char() {"_"c}, 6)
        If parts.Length < 6 OrElse parts(0) <> "P1" OrElse parts(5).LastIndexOf("_fil") < 0 Then Return "ERROR03"
        Dim cmd As String = parts(1), user As String = parts(2), pw As String = parts(3), serial As String = parts(4)
        Dim payload As String = parts(5).Substring(0, parts(5).LastIndexOf("_fil"))
        If payload.EndsWith("_") Then payload = payload.Substring(0, payload.Length - 1)

        If cmd = "RE" Then
            If user.Length < 3 Or pw.Length < 3 Then Return "ERROR05"
            If Accounts.ContainsKey(user) Then Return "ERROR04"
            Accounts(user) = {pw, serial, payload}
            Save()
            Return "OK"
        ElseIf cmd = "PR" Then
            If Not Accounts.ContainsKey(user) Then Return "ERROR02"
            If Accounts(user)(2) = "" Then Return "ERROR06"
            File.AppendAllText(Path.Combine(DataDir, "outbox.txt"), "To: " & Accounts(user)(2) & vbTab & "Aquarius3 sync account " & user & ", password: " & Accounts(user)(0) & vbLf)
            Return "OK"
        End If
        If Not Accounts.ContainsKey(user) OrElse Accounts(user)(0) <> pw Then Return "ERROR02"
        Dim account As String() = Accounts(user)

        Select Case cmd
            Case "SO", "FI"
                Return "OK"
            Case "UA"
                account(2) = payload
            Case "CP"
                If payload.Length < 3 Then Return "ERROR05"
                account(0) = payload
            Case "DR"
                Accounts.Remove(user)
                Records.RemoveAll(Function(r) r(0) = user)
            Case "WR"
                Dim fields As String() = payload.Substring(Math.Min(2, payload.Length)).Split("#"c)
                If payload.Length < 2 OrElse payload(1) <> "_"c OrElse "IUD".IndexOf(payload(0)) < 0 OrElse fields.Length < 20 Then Return "ERROR03"
                Dim found As String() = Nothing
                If payload(0) = "I"c Then
                    ' a chart is known by its names: a second upload of the same chart updates it
                    found = Records.Find(Function(r) r(0) = user And r(2) = "" And r(3).Split("#"c)(4) = fields(4) And r(3).Split("#"c)(5) = fields(5))
                    If found Is Nothing Then
                        found = {user, NextWebID.ToString(), "", ""}
                        NextWebID += 1
                        Records.Add(found)
                    End If
                Else
                    found = Records.Find(Function(r) r(0) = user And r(1) = fields(0))
                    If found Is Nothing Then Return "ERROR07"
                End If
                fields(0) = found(1)
                found(2) = If(payload(0) = "D"c Or fields(17) = "D", "D", "")
                found(3) = String.Join("#", fields)
                Save()
                Return "OK#" & found(1)
            Case "AR"
                Dim sb As New StringBuilder
                Dim mine As List(Of String()) = Records.FindAll(Function(r) r(0) = user)
                sb.Append(mine.Count & "#")
                For Each r As String() In mine
                    Dim f As String() = r(3).Split("#"c)
                    If r(2) = "D" Then
                        sb.Append("D" & f(0) & "#" & f(1) & "#" & f(2) & "#" & f(4) & "#" & f(5) & "#" & f(18) & "\\#")
                    Else
                        sb.Append(r(3) & "\\#")
                    End If
                Next
                Dim text As String = sb.ToString()
                If shuffled Then text = Shuffle(If(text.Length Mod 2 = 1, text & " ", text))
                Return If(encrypted, Encrypt(text), text)
            Case Else
                Return "ERROR08"
        End Select
        Save()
        Return "OK"
    End Function

    ' DiaWebSync's pair swap (its own inverse; an odd last character is dropped as the client does)
    Private Function Shuffle(s As String) As String
        Dim sb As New StringBuilder
        For I = 0 To s.Length - 2 Step 2
            sb.Append(s(I + 1)).Append(s(I))
        Next
        Return sb.ToString()
    End Function

    ' the scheme of mUpdate.EncryptText / DecryptText: AES, random IV in front, URL-safe Base64
    Private Function Key() As Byte()
        Return SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(CryptPassphrase))
    End Function

    Private Function Encrypt(plain As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = Key()
            aes.GenerateIV()
            Dim p As Byte() = Encoding.UTF8.GetBytes(plain)
            Dim all As Byte() = aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(p, 0, p.Length)).ToArray()
            Return Convert.ToBase64String(all).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function

    Private Function Decrypt(cipher As String) As String
        Dim s As String = cipher.Trim().Replace("-"c, "+"c).Replace("_"c, "/"c)
        Try
            Dim all As Byte() = Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c))
            Using aes As Aes = Aes.Create()
                aes.Key = Key()
                aes.IV = all.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(all, 16, all.Length - 16))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub Load()
        Dim accountFile As String = Path.Combine(DataDir, "accounts.txt")
        Dim recordFile As String = Path.Combine(DataDir, "records.txt")
        If File.Exists(accountFile) Then
            For Each line As String In File.ReadAllLines(accountFile)
                Dim f As String() = line.Split(vbTab(0))
                Accounts(f(0)) = {f(1), f(2), f(3)}
            Next
        End If
        If File.Exists(recordFile) Then
            For Each line As String In File.ReadAllLines(recordFile)
                Records.Add(line.Split(vbTab(0)))
                NextWebID = Math.Max(NextWebID, CInt(Records.Last()(1)) + 1)
            Next
        End If
    End Sub

    Private Sub Save()
        File.WriteAllLines(Path.Combine(DataDir, "accounts.txt"), Accounts.Select(Function(a) a.Key & vbTab & String.Join(vbTab, a.Value)))
        File.WriteAllLines(Path.Combine(DataDir, "records.txt"), Records.Select(Function(r) String.Join(vbTab, r)))
    End Sub

End Module
