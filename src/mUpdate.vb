Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Services that talk to the vendor's servers: program version and update check, notifications,
''' and the encodings of the web sync (record fields, encrypted request and response bodies).
''' The server addresses are the settings UpdateVersionURL, NotifyURL and SyncURL (My.Settings).
''' </summary>
Module mUpdate
    '
    ' Key of the symmetric scheme shared with the sync server (stored credentials and sync bodies).
    Private Const CryptPassphrase As String = "Aquarius3/syncdb/aqsyncdb_1"
    '
    ''' <summary>
    ''' Program version from the assembly in the form of the release notes: 3.9.6 -> "3.009.006".
    ''' </summary>
    Public Function GetMainVersion() As String
        Dim myVersion As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Return myVersion.Major & "." & myVersion.Minor.ToString("000") & "." & myVersion.Build.ToString("000")
    End Function

    ''' <summary>
    ''' Reads the version file (first line, e.g. "3.009.007") from the update server. True when it
    ''' names a newer version than GetMainVersion; False when not, or when the server cannot be
    ''' reached or the file holds no version.
    ''' </summary>
    Public Function ReadVersions(ByRef newVersion As String) As Boolean
        Dim myNew As Version = Nothing
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(My.Settings.UpdateVersionURL), HttpWebRequest)
            request.Timeout = 10000
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                newVersion = (reader.ReadLine() & "").Trim()
            End Using
        Catch ex As Exception
            Return False
        End Try
        If Not Version.TryParse(newVersion, myNew) Then Return False
        Return myNew > Version.Parse(GetMainVersion())
    End Function

    ''' <summary>
    ''' Sends a notice (type and program version) to the vendor's server in the background. The
    ''' caller never waits; when the server cannot be reached the notice is dropped.
    ''' </summary>
    Public Sub NotifyMe(ByVal pType As clNotificationType.eNotificationType)
        Dim myUrl As String = My.Settings.NotifyURL
        Dim myBody As String = "type=" & pType.ToString() & "&version=" & GetMainVersion()
        Dim myThread As New Threading.Thread(
            Sub()
                Try
                    Using client As New WebClient
                        client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                        client.UploadString(myUrl, myBody)
                    End Using
                Catch ex As Exception
                    ' no network or no server: the notice is not sent
                End Try
            End Sub)
        myThread.IsBackground = True
        myThread.Start()
    End Sub

    ''' <summary>
    ''' Encodes a field of a sync record as %XX of its UTF-8 bytes; only letters, digits, '-' and '.'
    ''' stay, so the result is ASCII and holds none of the separators '#', '\\', '_', '&amp;', '+'.
    ''' </summary>
    Public Function myURLEncode(ByVal s As String) As String
        Dim sb As New StringBuilder
        For Each b As Byte In Encoding.UTF8.GetBytes(If(s, ""))
            If (b >= 48 And b <= 57) Or (b >= 65 And b <= 90) Or (b >= 97 And b <= 122) Or b = 45 Or b = 46 Then
                sb.Append(ChrW(b))
            Else
                sb.Append("%" & b.ToString("X2"))
            End If
        Next
        Return sb.ToString()
    End Function

    Public Function myURLDecode(ByVal s As String) As String
        Return Uri.UnescapeDataString(s)
    End Function

    ''' <summary>
    ''' AES of the UTF-8 text with a random IV in front, written as URL-safe Base64 after
    ''' "&amp;syncreq=", so that the result is a complete form body for the sync server.
    ''' pFlag: all callers pass False; no other variant is defined.
    ''' </summary>
    Public Function EncryptText(ByVal pPlain As String, ByVal pFlag As Boolean) As String
        Using myAes As Aes = Aes.Create()
            myAes.Key = CryptKey()
            myAes.GenerateIV()
            Dim myPlain As Byte() = Encoding.UTF8.GetBytes(pPlain)
            Dim myCipher As Byte() = myAes.CreateEncryptor().TransformFinalBlock(myPlain, 0, myPlain.Length)
            Dim myAll As Byte() = myAes.IV.Concat(myCipher).ToArray()
            Return "&syncreq=" & Convert.ToBase64String(myAll).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function

    ''' <summary>
    ''' Inverse of EncryptText. Takes the text after "syncreq=" when present and stops at '&lt;' (the
    ''' rest of a server's HTML answer). Empty or unreadable text gives "".
    ''' </summary>
    Public Function DecryptText(ByVal pCipher As String, ByVal pFlag As Boolean) As String
        Dim myText As String = pCipher
        If myText.Contains("syncreq=") Then myText = myText.Substring(myText.IndexOf("syncreq=") + 8)
        If myText.Contains("<") Then myText = myText.Substring(0, myText.IndexOf("<"))
        myText = myText.Trim().Replace("-"c, "+"c).Replace("_"c, "/"c)
        If myText.Length = 0 Then Return ""
        Try
            Dim myAll As Byte() = Convert.FromBase64String(myText.PadRight(myText.Length + (4 - myText.Length Mod 4) Mod 4, "="c))
            Using myAes As Aes = Aes.Create()
                myAes.Key = CryptKey()
                myAes.IV = myAll.Take(16).ToArray()
                Dim myPlain As Byte() = myAes.CreateDecryptor().TransformFinalBlock(myAll, 16, myAll.Length - 16)
                Return Encoding.UTF8.GetString(myPlain)
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function CryptKey() As Byte()
        Using mySha As SHA256 = SHA256.Create()
            Return mySha.ComputeHash(Encoding.UTF8.GetBytes(CryptPassphrase))
        End Using
    End Function

End Module
