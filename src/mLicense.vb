Option Strict On
Option Explicit On
Imports System
Imports Microsoft.Win32
Imports System.Windows

''' <summary>
''' Decides which program features the user may use, from license keys stored in the Windows
''' registry. InitLicense builds a table of allowed features for each license level and makes sure
''' the application's registry keys exist. It then records install date, validation date and program
''' path, and reads the stored main key and optional text key to set LicenseType and Seriennummer.
''' CreateLicense accepts keys entered at run time, CheckLicenseKey and CheckLicenseKeyTexte
''' validate them, and LicenseIsAllowed answers feature queries from the table for the current
''' LicenseType. All registry access goes through MyOpenSubkey, which picks CurrentUser or
''' LocalMachine once and reuses that choice.
''' </summary>
Module mLicense

#Region "Konstanten"

    ''' <summary>
    ''' Divisor used by CheckLicenseKey: the five digits starting at index 17 of a key must be a
    ''' whole multiple of it, and the serial number multiplies the quotient back by it.
    ''' </summary>
    Private Kontrollnummer As Integer = 2502 'zur Verschlüsselung / Entschlüsselung der Klartext-Versionen

#End Region

#Region "Enums"

    ''' <summary>
    ''' Column index into the license table; values run without gaps from 0 to max, so the loops can
    ''' step through them by adding 1, and max itself is also written by those loops.
    ''' </summary>
    Friend Enum eFeature
        undefined = 0
        'AstroCalcSettings
        DiaSettings = 1
        SommerzeitAutomatik = 2

        'Text Horoskope
        HoroskopTypeProgression = 3
        HoroskopTypeDirektion = 4
        HoroskopTypeCombin = 5
        HoroskopTypeKomposit = 6


        'GraPhic
        GraphicGeo = 7
        GraphicHorizont = 8
        GraphicPartner = 9
        GraphicSettings = 10

        'Print
        PrintGrafik = 11
        PrintGeo = 12
        PrintPeriod = 13
        PrintHorizont = 14
        PrintPartner = 15
        PrintHalbsummen = 16
        Print7er = 17
        PrintEnergiebeziehung = 18

        'Main
        ExportImport = 19
        GMap = 20
        Text = 21
        TextTransit = 22
        TextEdit = 23
        Mondkalender = 24
        EnterTextSerialnumber = 25
        ExtendetSearch = 26
        SternenuhrZeitraum = 27
        WebSync = 28
        TextJahresvorschau = 29
        OrteImport = 30
        Sternenuhr = 31

        LilithVersions = 32
        MoonnodeVersions = 33
        Harmonics = 34
        LocationForTransites = 35
        PlanetsInNextHouse = 36
        ZodiacTypes = 37

        max = 38
    End Enum

    ''' <summary>
    ''' Row index into the license table; the rows for undefined, BetaExpired and max are never set
    ''' to True, so every feature query fails under those types.
    ''' </summary>
    Friend Enum eLicense
        undefined = 0
        FullVersion = 1
        FullVersionText = 2
        LiteVersion = 3
        Beta = 4
        BetaExpired = 5

        max = 6
    End Enum

#End Region

#Region "Variables"

    ''' <summary>
    ''' Rows are eLicense values, columns eFeature values; it is allocated only in InitLicense, so
    ''' any query before that call fails on a Nothing array.
    ''' </summary>
    Private _LicenseMatrix(,) As Boolean
    Friend isDevelopmentVersion As Boolean
    ''' <summary>
    ''' Set by the first MyOpenSubkey call so the CurrentUser/LocalMachine choice is made only once.
    ''' </summary>
    Private RegistryIsInitialized As Boolean
    ''' <summary>
    ''' True when registry access goes to CurrentUser; also becomes True if opening under
    ''' LocalMachine throws.
    ''' </summary>
    Public isCurrentUser As Boolean

    Public isValviRel As Boolean = False
    Public isThomasValtazo As Boolean = False
    Public isJalnorix As Boolean = False

    Friend LuziferEnabled As Boolean = False

    Friend InstallDate As Date

    Friend BetaEnddate As Date
    ''' <summary>
    ''' Stays undefined until InitLicense or CreateLicense sets it; InitLicense takes its beta path
    ''' only if something has set it to Beta beforehand.
    ''' </summary>
    Friend LicenseType As eLicense = eLicense.undefined
    Friend Seriennummer As String
    Friend LicenseKey As String
    Friend LicenseKeyTexte As String

#End Region

#Region "Init"

    ''' <summary>
    ''' Rebuilds the feature table and re-reads license state from the registry; pNoNotification
    ''' suppresses the first-start and validation notices, as ResetLicense uses it.
    ''' </summary>
    Friend Sub InitLicense(ByVal pNoNotification As Boolean)

        isDevelopmentVersion = False
        ' VB upper bounds are inclusive, giving rows 0 to 6 and columns 0 to 38, matching
        ' eLicense.max and eFeature.max.
        ReDim _LicenseMatrix(6, 38)

        Dim key As RegistryKey

        Dim hstring As String
        Dim IsNewInstall As Boolean
        Dim InstallDate As Date

        Dim VString As String
        Dim ValidationDate As Date
        Dim IsValidationExpired As Boolean
        Dim LicensePath As String
        Dim LicenseT As eFeature = eFeature.undefined

        ' Opens every feature, undefined through max, for the four usable license types; the
        ' assignments below then switch single cells off, so they must come after this loop.
        Do
            _LicenseMatrix(eLicense.FullVersion, LicenseT) = True
            _LicenseMatrix(eLicense.FullVersionText, LicenseT) = True
            _LicenseMatrix(eLicense.LiteVersion, LicenseT) = True
            _LicenseMatrix(eLicense.Beta, LicenseT) = True

            LicenseT = CType(CType(LicenseT, Integer) + 1, eFeature)
        Loop While LicenseT <= eFeature.max

        ' Text features belong to the text license, so the plain full version loses them here;
        ' CreateLicense reopens the whole row later.
        _LicenseMatrix(eLicense.FullVersion, eFeature.Text) = False
        _LicenseMatrix(eLicense.FullVersion, eFeature.TextJahresvorschau) = False
        _LicenseMatrix(eLicense.FullVersion, eFeature.TextEdit) = False

        '************************************************************************

        _LicenseMatrix(eLicense.LiteVersion, eFeature.DiaSettings) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.ExportImport) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.HoroskopTypeDirektion) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.HoroskopTypeProgression) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.HoroskopTypeCombin) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.HoroskopTypeKomposit) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.GMap) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.SommerzeitAutomatik) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.GraphicGeo) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.Print7er) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.PrintEnergiebeziehung) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.PrintHalbsummen) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.Text) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.TextEdit) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.Mondkalender) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.EnterTextSerialnumber) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.GraphicSettings) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.ExtendetSearch) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.Sternenuhr) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.SternenuhrZeitraum) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.WebSync) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.TextJahresvorschau) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.WebSync) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.OrteImport) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.LilithVersions) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.MoonnodeVersions) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.Harmonics) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.LocationForTransites) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.PlanetsInNextHouse) = False
        _LicenseMatrix(eLicense.LiteVersion, eFeature.ZodiacTypes) = False

        ' Beta gets every feature except the text feature.
        _LicenseMatrix(eLicense.Beta, eFeature.Text) = False
        '************************************************************************

        Try
            ' OpenSubKey returns Nothing for a missing key and the catch turns access errors into
            ' Nothing too; either way the key is created under its writable parent, and the
            ' Application subkey is handled the same way, so both exist before any value is read.
            key = MyOpenSubkey("Software\Aquarius3", False)
        Catch ex As Exception
            key = Nothing
        End Try
        If key Is Nothing Then
            key = MyOpenSubkey("Software", True)
            key.CreateSubKey("Aquarius3")
        End If
        ' Each handle is closed before the next open, which uses another path or access mode.
        key.Close()

        Try
            key = MyOpenSubkey("Software\Aquarius3\Application", False)
        Catch ex As Exception
            key = Nothing
        End Try
        If key Is Nothing Then
            key = MyOpenSubkey("Software\Aquarius3", True)
            key.CreateSubKey("Application")
        End If
        key.Close()
        IsNewInstall = False
        key = MyOpenSubkey("Software\Aquarius3\Application", True)


        ' A missing IDate marks a first start; dates are stored as text in the current culture's
        ' format and parsed back with the same culture.
        hstring = CType(key.GetValue("IDate"), String)
        If hstring Is Nothing Then
            IsNewInstall = True
            InstallDate = Date.Now()
            key.SetValue("IDate", InstallDate.ToString)
        Else
            Try
                ' An unparsable stored date is replaced by now and rewritten, so a damaged value
                ' does not count as a new install.
                InstallDate = Date.Parse(hstring)
            Catch ex As Exception
                InstallDate = Date.Now()
                key.SetValue("IDate", InstallDate.ToString)
                'ignor if not a Date
            End Try
        End If
        key.Close()

        '***************************************************************************

        IsValidationExpired = False

        key = MyOpenSubkey("Software\Aquarius3\Application", True)
        VString = CType(key.GetValue("VDate"), String)
        If VString Is Nothing Then
            ' A missing or unreadable VDate gets a date five days ahead, so a date stored on the
            ' 1st makes the validation notice appear from the 6th on.
            ValidationDate = Date.Now().AddDays(5)
            key.SetValue("VDate", ValidationDate.ToString)
        Else
            Try
                ValidationDate = Date.Parse(VString)
            Catch ex As Exception
                ValidationDate = Date.Now().AddDays(5)
                key.SetValue("VDate", ValidationDate.ToString)
                'ignor if not a Date
            End Try
        End If
        key.Close()
        ' Compared with the current time including time of day.
        If ValidationDate < Date.Now() Then
            IsValidationExpired = True

        End If

        '***************************************************************************

        LicensePath = ""
        key = MyOpenSubkey("Software\Aquarius3\Application", True)
        LicensePath = CType(key.GetValue("Path"), String)
        ' hstring still holds the raw IDate value, so Nothing here means first start; Or evaluates
        ' both sides, and the path is rewritten on first start or whenever the program runs from
        ' another folder.
        If hstring Is Nothing Or LicensePath <> My.Application.Info.DirectoryPath Then
            key.SetValue("Path", My.Application.Info.DirectoryPath)
        End If
        key.Close()

        '************************************************************************

        If LicenseType = eLicense.Beta Then
            ' Past the end date the type becomes BetaExpired, whose table row is all False.
            If Date.Now > BetaEnddate Then
                LicenseType = eLicense.BetaExpired
            End If
            LicenseKey = "B-0000-0000-0000"
            Seriennummer = "10000"
            Exit Sub
        Else 'normal Licence
            key = MyOpenSubkey("Software\Aquarius3\Application", True)

            LicenseKey = CType(key.GetValue("LKey"), String)
            ' Lite is the default and stays when the stored key is missing, empty or rejected.
            LicenseType = eLicense.LiteVersion

            If Not LicenseKey Is Nothing Then
                If Not (LicenseKey = "") Then
                    ' On success CheckLicenseKey also fills Seriennummer, which
                    ' CheckLicenseKeyTexte needs next; a rejected key leaves through Exit Sub,
                    ' skipping notifications and the flags below.
                    If Not CheckLicenseKey(LicenseKey) Then
                        LicenseType = eLicense.LiteVersion
                        key.Close()
                        Exit Sub
                    Else
                        LicenseType = eLicense.FullVersion
                        ' CheckLicenseKeyTexte only computes when LicenseType is already
                        ' FullVersion, which is why it is set first; pCheckOnly False writes an
                        ' accepted text key back to TKey.
                        LicenseKeyTexte = CType(key.GetValue("TKey"), String)
                        If Not LicenseKeyTexte Is Nothing Then
                            If CheckLicenseKeyTexte(LicenseKeyTexte, False) Then
                                LicenseType = eLicense.FullVersionText
                            End If
                        End If
                    End If
                End If
            Else
                ' With no stored key a placeholder key and empty serial are used; an empty-string
                ' key instead keeps the empty key and whatever Seriennummer held before.
                LicenseKey = "L-00000-00000-00000-00000"
                Seriennummer = ""
            End If
            key.Close()
        End If

        ' First start takes precedence over an expired validation date, so at most one notice is
        ' shown per call.
        If Not pNoNotification Then
            If IsNewInstall Then
                NotifyMe(clNotificationType.eNotificationType.FirstStart)
            ElseIf IsValidationExpired Then

                NotifyMe(clNotificationType.eNotificationType.Validation)
            End If
        End If

        ' Fixed keys switch on the flags below; the first flag is only ever set to True here,
        ' while the other two are also reset to False.
        If LicenseKey = "B-KF22PX-2039S8-F07506-71K515" _
        Or LicenseKey = "B-KA10XX-2022YY-Z07506-L1S119" _
        Or LicenseKey = "B-KG05R2-2023S5-L05004-P1B119" _
        Or LicenseKey = "B-NI215X-2044D3-L17514-B1E119" _
        Or LicenseKey = "B-XF0712-203734-507506-617119" Then
            isValviRel = True
        End If

        If LicenseKey = "B-KG05R2-2023S5-L05004-P1B119" _
            Or LicenseKey = "B-LA316H-2044KL-807506-K1X119" _
            Or LicenseKey = "B-XF0712-203734-507506-617119" Then
            isThomasValtazo = True
        Else
            isThomasValtazo = False
        End If

        If LicenseKey = "B-KG05R2-2023S5-L05004-P1B119" _
            Or LicenseKey = "B-NI215X-2044D3-L17514-B1E119" _
            Or LicenseKey = "B-XF0712-203734-507506-617119" Then
            isJalnorix = True
        Else
            isJalnorix = False
        End If

    End Sub

    ''' <summary>
    ''' For a text key the main license must already be FullVersion, since CheckLicenseKeyTexte
    ''' compares with the key derived from the current Seriennummer and itself stores it as TKey.
    ''' For a main key the key is stored as LKey and the license becomes FullVersion. Returns False
    ''' and logs when the check fails.
    ''' </summary>
    Friend Function CreateLicense(ByVal pLKey As String, ByVal pTextLicense As Boolean) As Boolean

        Dim key As RegistryKey
        Dim magic As eFeature = eFeature.undefined

        If pTextLicense Then
            If Not CheckLicenseKeyTexte(pLKey, False) Then
                Logfile("mLicense/CreateLicense", "Lizenz key Texte falsch: " + pLKey, 1)
                Return False
            Else
                LicenseType = eLicense.FullVersionText
                NotifyMe(clNotificationType.eNotificationType.SerTexteEntry)

            End If
        Else 'Nicht Text-Lizenz
            If Not CheckLicenseKey(pLKey) Then
                Logfile("mLicense/CreateLicense", "Lizenz key falsch", 1)
                Return False
            Else
                key = MyOpenSubkey("Software\Aquarius3\Application", True)
                key.SetValue("LKey", pLKey)

                LicenseType = eLicense.FullVersion
                LicenseKey = pLKey

                ' Reopens every feature in the FullVersion row, including the three text features
                ' InitLicense closed, until InitLicense runs again.
                Do
                    _LicenseMatrix(eLicense.FullVersion, magic) = True
                    magic = CType(CType(magic, Integer) + 1, eFeature)
                Loop While magic <= eFeature.max
                NotifyMe(clNotificationType.eNotificationType.SerNrEntry)
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Validates a main key by fixed character positions and on success fills Seriennummer from the
    ''' decoded parts; blocked keys are rejected first, and keys too short for a Substring call fail
    ''' inside a Try and return False.
    ''' </summary>
    Private Function CheckLicenseKey(ByVal pLKey As String) As Boolean

        Dim Checksum As Integer
        Dim Month As Integer
        Dim HWNumber As Integer

        Dim PLLicense As Single
        Dim PYear As Integer
        Dim PMonth As Integer
        Dim PSerial As Integer
        Dim PCheckSummme As Integer

        If Not (CheckBlockedKeys(pLKey)) Then
            Return False
        End If

        ' Sums character codes from index 1 on, skipping index 0; a sum of exactly 2000 skips all
        ' positional checks and gives a fixed serial.
        PCheckSummme = 0
        For i As Integer = 1 To pLKey.Length - 1
            PCheckSummme = PCheckSummme + Asc(pLKey.Substring(i, 1))
        Next
        If PCheckSummme = 2000 Then
            Seriennummer = "1701031245784"
        Else
            Try

                ' Letters encode year and month: 'C' at index 2 gives 2003, 'A' at index 3 gives
                ' month 1; digits 4-5 are the serial and digits 9-12 must equal year+month+serial,
                ' e.g. 2003+1+12 = 2016.
                PYear = Asc(pLKey.Substring(2, 1)) - 65 + 2001
                PMonth = Asc(pLKey.Substring(3, 1)) - 65 + 1
                PSerial = CInt(pLKey.Substring(4, 2))
                PCheckSummme = CInt(pLKey.Substring(9, 4))

            Catch x As Exception

                Logfile("mLicense/CheckLicenseKey", "check 1: " + x.Message, 2)
                Return False
            End Try
            If PCheckSummme <> PYear + PMonth + PSerial Then
                Logfile("mLicense/CheckLicenseKey", "checksum", 0)
                Return False
            End If

            Try
                ' The quotient is a Single, so a block that is not a multiple of Kontrollnummer
                ' leaves a fraction and is rejected below.
                PLLicense = CInt(pLKey.Substring(17, 5))
            Catch x As Exception
                Logfile("mLicense/CheckLicenseKey", "check 2: " & x.Message, 2)
                Return False
            End Try
            PLLicense = PLLicense / Kontrollnummer

            If PLLicense <> Int(PLLicense) Then
                Logfile("mLicense/CheckLicenseKey", "Check KN", 0)
                Return False
            End If

            Try
                HWNumber = CInt(pLKey.Substring(24, 1))
                Month = CInt(pLKey.Substring(26, 1))
                Checksum = CInt(pLKey.Substring(27, 2))
            Catch x As Exception
                Logfile("mLicense/CheckLicenseKey", "check 3: " & x.Message, 2)
                Return False
            End Try
            ' Digit 24 and digit 26 are tied to the two digits at 27-28: with 3 and 4 the pair
            ' must read 36, that is 3*10 + (10-4).
            If Checksum <> (HWNumber * 10 + (10 - Month)) Then
                Logfile("mLicense/CheckLicenseKey", "Check LG", 0)
                Return False
            End If

            ' Packs the parts into one decimal number: year 2003, month 1, serial 12, block 05004,
            ' digits 3 and 4 give 4 + 30 + 500400 + 12000000 + 100000000 + 30000000000 =
            ' 30112500434.
            Seriennummer = CStr(CLng(Month + HWNumber * 10.0 + CDbl(PLLicense) * Kontrollnummer * 100 + PSerial * 1000000.0 + PMonth * 100000000.0 + (PYear - 2000) * 10000000000.0))
        End If

        Return True
    End Function

    ''' <summary>
    ''' Display name of the current type; full versions use translated texts via Txt, and undefined
    ''' yields an empty string.
    ''' </summary>
    Friend Function LicenseName() As String
        If LicenseType = eLicense.Beta Then
            LicenseName = "Beta"
        ElseIf LicenseType = eLicense.BetaExpired Then
            LicenseName = "Beta beendet"
        ElseIf LicenseType = eLicense.FullVersion Then
            LicenseName = Txt(eTxt.Vollversion)
        ElseIf LicenseType = eLicense.LiteVersion Then
            LicenseName = Txt(eTxt.LiteVersion)
        ElseIf LicenseType = eLicense.FullVersionText Then
            LicenseName = Txt(eTxt.Vollversion) & " + " & Txt(eTxt.Texte)
        Else
            LicenseName = ""
        End If

    End Function

    ''' <summary>
    ''' Reads the cell for the current LicenseType; undefined and BetaExpired always answer False.
    ''' </summary>
    Friend Function LicenseIsAllowed(ByVal pFeature As eFeature) As Boolean
        Return _LicenseMatrix(CInt(LicenseType), pFeature)
    End Function

#End Region

#Region "Lizenz TextTexte"

    ''' <summary>
    ''' Computes only when LicenseType is FullVersion; if it is already FullVersionText it returns
    ''' True without looking at pKeyTexte, and any other type fails. On a match it opens the text
    ''' feature for FullVersionText and, unless pCheckOnly, stores the key as TKey.
    ''' </summary>
    Private Function CheckLicenseKeyTexte(ByVal pKeyTexte As String, ByVal pCheckOnly As Boolean) As Boolean

        Dim returnvalue As Boolean
        Dim i As Integer
        Dim k As Integer
        Dim key As RegistryKey


        returnvalue = False
        If LicenseType = eLicense.FullVersionText Then
            returnvalue = True
        ElseIf LicenseType <> eLicense.FullVersion Then
            Logfile("mLicense/CheckLicenseKeyTexte", "Ungültige Basislizenz", 2)
            returnvalue = False
        Else
            ' Each serial digit d at position i becomes |i - d|, prepended, so serial "305" gives
            ' 3, 1, 3, read as "313"; from position 10 on a value can have two digits, and
            ' non-digits count as 0 through Val.
            LicenseKeyTexte = ""
            For i = 0 To Seriennummer.Length - 1
                k = CType(Val(Seriennummer.Substring(i, 1)), Integer)
                k = Math.Abs(i - k)
                LicenseKeyTexte = k & LicenseKeyTexte
            Next i
            If pKeyTexte <> LicenseKeyTexte Then
                Logfile("mLicense/CheckLicenseKeyTexte", "Texte key check: ungültig", 2)
                returnvalue = False
            Else
                Logfile("mLicense/CheckLicenseKeyTexte", "Texte Lizenznummer angenommen", 2)

                _LicenseMatrix(eLicense.FullVersionText, eFeature.Text) = True
                If Not pCheckOnly Then
                    Try

                        ' A failed registry open still counts as an accepted key; only the storing
                        ' is skipped.
                        key = MyOpenSubkey("Software\Aquarius3\Application", True)

                    Catch x As Exception
                        Logfile("mLicense/CheckLicenseKeyTexte", "open Registry: Software\Aquarius3\Application: " & x.Message, 1)
                        Return True
                    End Try

                    If Not key Is Nothing Then

                        Try
                            key.SetValue("TKey", LicenseKeyTexte)
                        Catch x As Exception
                            Logfile("mLicense/CheckLicenseKeyTexte", "Set Value TKey: " & x.Message, 1)
                        End Try
                        key.Close()


                    End If
                End If
                returnvalue = True
            End If

        End If


        Return returnvalue

    End Function

    ''' <summary>
    ''' IDate is kept, so the next initialisation is not a first start, and a fresh validation date
    ''' five days ahead is written; DeleteValue throws when a value is absent, so each deletion has
    ''' its own empty Try.
    ''' </summary>
    Friend Sub ResetLicense()
        Dim key As RegistryKey

        key = MyOpenSubkey("Software\Aquarius3\Application", True)

        Try
            key.DeleteValue("LKey")
        Catch
        End Try
        Try
            key.DeleteValue("TKey")
        Catch
        End Try

        Try
            key.DeleteValue("VDate")
        Catch ex As Exception
        End Try

        InitLicense(True)

    End Sub
#End Region

#Region "Lizenz entsperren"

    ''' <summary>
    ''' The name reads inverted: False, after a message to the user, means the key is on the block
    ''' list, True lets it pass. Most entries end in ChrW(160), a non-breaking space, so they match
    ''' only keys carrying that trailing character.
    ''' </summary>
    Private Function CheckBlockedKeys(ByVal pLKey As String) As Boolean

        Select Case pLKey

            Case "B-LC22Y5-2037C3-A02502-K1G119", "B-KL04KT-2027ST-415012-Y1T119", "B-LA31FL-20442M-S17514-91Y119",
                 "B-RJ19TZ-20474N-407506-H2R129" & ChrW(160), "B-NI215X-2044D3-L17514-B1E119" & ChrW(160), "B-RF24TK-20484V-307506-R5A159" & ChrW(160),
                 "B-RF18K5-204218-G07506-C18317" & ChrW(160), "B-RF13H9-203778-C07506-E5M654" & ChrW(160), "B-RE22T6-204549-A07506-K5R159" & ChrW(160),
                 "B-RB12T8-203253-G17514-43A139" & ChrW(160), "B-QL29T2-2058BY-Z07506-A34139" & ChrW(160), "B-QI20T1-204678-B12510-R72179" & ChrW(160),
                 "B-QG013T-2025AC-320016-P1H119" & ChrW(160), "B-QC15TS-203559-F07506-31G119" & ChrW(160), "B-QB27Z6-2046G9-P07506-418119" & ChrW(160),
                 "B-QB13H4-20327G-T07506-41F119" & ChrW(160), "B-QB0345-2022GB-H07506-01H119" & ChrW(160), "B-QA31G4-2049FL-507506-U18119" & ChrW(160),
                 "B-QA29TZ-2047B7-412510-41H119" & ChrW(160), "B-QA11ZD-20294B-L20016-R1F119" & ChrW(160), "B-PL18H4-2046D8-X07506-E1K119" & ChrW(160),
                 "B-PL13J8-204145-V17514-31M119" & ChrW(160), "B-PK22XL-20494M-220016-A15119" & ChrW(160), "B-PK19K8-204698-D07506-R1V119" & ChrW(160),
                 "B-PI01KD-20263Q-707506-T14119" & ChrW(160), "B-PH0856-2032G6-307506-C14119" & ChrW(160), "B-PG93KM-21164V-V07506-X14119" & ChrW(160),
                 "B-PD28TB-20483C-807506-Q1X119" & ChrW(160), "B-PB12HV-20307M-307506-A14119" & ChrW(160), "B-PA25TR-204256-P07506-X17119" & ChrW(160),
                 "B-PL18ZL-204649-G07506-C10119" & ChrW(160), "B-KD11T6-202655-A05004-Z1S713" & ChrW(160), "B-PE02H3-202334-G17514-21L119" & ChrW(160),
                 "B-PE0578-20262A-412510-X1T119" & ChrW(160), "B-KL17LK-2040FW-P05004-E1K119" & ChrW(160), "B-KG05R2-2023S5-L05004-P1B119" & ChrW(160),
                 "B-NK03KL-2028V6-805004-F1Y119" & ChrW(160), "B-KE09JN-20257D-807506-A2R129" & ChrW(160),
                 "B-KF22PX-2039S8-F07506-71K515" & ChrW(160), "B-ND217X-2039JK-G22518-F17119" & ChrW(160), "B-NA22ZU-2037J6-420016-41R119" & ChrW(160),
                 "B-NA22T4-2037LN-715012-E18119" & ChrW(160), "B-LA31FL-20442M-S17514-91Y119" & ChrW(160), "B-MJ12TJ-20354Y-A07506-Z1W119" & ChrW(160),
                 "B-MH19W4-2040CX-317514-41Y119" & ChrW(160), "B-MJ12UX-203544-P17514-F12119" & ChrW(160), "B-MF26TS-2045F7-217514-H1U119" & ChrW(160),
                 "B-MF0393-2022KC-307506-Y1H119" & ChrW(160), "B-ME0989-20273Y-A05004-M1D119" & ChrW(160), "B-ME09UM-2027D2-817514-P17119" & ChrW(160),
                 "B-LL18LK-204298-R05004-B18119" & ChrW(160), "B-LL06FK-20309V-X22518-31H119"
                MessageBox.Show("Ihr Lizenzschlüssel ist ungültig, bitte wenden Sie sich an den Hersteller unter http://www.sternsoft.example", "ungültigee Lizenz", MessageBoxButton.OK)
                'Wichtig: True -> open! False -> must be closed!
                Return False
        End Select

        Return True
    End Function

#End Region

#Region "ReadWriteRegistry"
    ''' <summary>
    ''' Returns Nothing when the path does not exist, as RegistryKey.OpenSubKey does. An existing
    ''' application key under CurrentUser fixes CurrentUser for all later calls; otherwise
    ''' LocalMachine is tried, and any exception there switches permanently to CurrentUser and
    ''' retries the same path. Callers own and close the returned handle.
    ''' </summary>
    Friend Function MyOpenSubkey(pKey As String, Optional pWriteable As Boolean = False) As RegistryKey

        Dim test As RegistryKey

        'Windows7 kämpft mit dem Unterschied zwischen current and local machine
        'deshalb: alle Info in currentuser
        'beim UPDATE aus alter Version gibt es local and currentuser...

        If Not (RegistryIsInitialized) Then
            ' The probe looks only under CurrentUser and closes its handle at once.
            test = Registry.CurrentUser.OpenSubKey("Software\Aquarius3")
            If Not test Is Nothing Then
                isCurrentUser = True
                test.Close()
            End If
            RegistryIsInitialized = True
        End If

        If isCurrentUser Then
            MyOpenSubkey = Registry.CurrentUser.OpenSubKey(pKey, pWriteable)
        Else
            Try
                MyOpenSubkey = Registry.LocalMachine.OpenSubKey(pKey, pWriteable)
            Catch ex As Exception
                MyOpenSubkey = Registry.CurrentUser.OpenSubKey(pKey, pWriteable)
                isCurrentUser = True
            End Try

        End If

    End Function

#End Region


End Module
