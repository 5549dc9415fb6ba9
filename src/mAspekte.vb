' Loads aspect definitions (angle, maximum orb, multiples flag, symbol) from a tab-delimited file,
' and per-horoscope-type activity flags and orb percentages from a second file, then uses them to
' find aspects between chart points. Initialize must succeed before anything else works, so almost
' every public member calls it lazily while _Initialized is False. Inside Initialize,
' ReadConfigFromFile must run first because it sets MaxAspektID, which sizes the default and
' per-type tables. CalculateAspekts picks the point pairs for a chart type and hands each pair to
' IsAspekt, which writes into the chart's Aspects array; IsAspektExt returns the same kind of
' result in a new object instead. Module state such as _HoroskopType, GlobalFaktor and
' HalbsummenList is shared by all callers, so changing the selected type affects every
' single-argument accessor.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.IO

Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Controls.ControlTemplate
Imports System.Windows.Controls.Primitives
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32

Module mAspekte
   ''' <summary>
   ''' Integer tags for the group entries that AspektFillCombo appends after the configured aspects;
   ''' AspekteSetHoroskoptyp also maps the value of AspektTypUnaspektiert to horoscope type 1.
   ''' </summary>
   Friend Const AspektTypAllgemein As Integer = 15
   Friend Const AspektTypHarmonisch As Integer = 16
   Friend Const AspektTypSpannung As Integer = 17
   Friend Const AspektTypHauptaspekt As Integer = 18

   Friend Const AspektTypUnaspektiert As Integer = 19

   ''' <summary>
   ''' One data row of the aspect file, stored at the index equal to its ID. Winkel and MaxOrbis
   ''' hold the file's integers divided by 100, so a field of 12000 becomes 120.
   ''' </summary>
   Public Structure sAspektItem
      Public AspektType As Integer
      Public Winkel As Single
      Public MaxOrbis As Single
      Public Vielfache As Boolean
      Public CharFont As String
      Public Character As String
      Public System As Boolean
      Public isHauptaspekt As Boolean
   End Structure
   ''' <summary>
   ''' Indexed by aspect ID starting at 1, with slot 0 unused; ReadConfigFromFile allocates 21
   ''' slots. MaxAspektID is the highest ID read and bounds every loop over aspects.
   ''' </summary>
   Public AspektConfig() As sAspektItem
   Public MaxAspektID As Integer


   ''' <summary>
   ''' One half-sum hit: the midpoint of Planet1 and Planet2 forms aspect AspektArt with
   ''' AspektPlanet, at orb Orbis.
   ''' </summary>
   Public Structure sHalbsummeItem
      Public Planet1 As Integer
      Public Planet2 As Integer
      Public Orbis As Single
      Public AspektArt As Integer
      Public AspektPlanet As Integer
   End Structure
   ''' <summary>
   ''' Cleared and refilled by each AspekteHalbsummenCalculate call; AspekteHalbsummeGetItem reads
   ''' it by index, so results are only valid until the next calculation.
   ''' </summary>
   Private HalbsummenList As New List(Of sHalbsummeItem)

   ''' <summary>
   ''' Settings for one horoscope type and one aspect. OrbisPercent scales the averaged planet orbs
   ''' for that aspect, e.g. 75 means three quarters.
   ''' </summary>
   Private Structure AspektKonfigHoroskopTyp
      Public isActive As Boolean
      Public isActiveZo As Boolean
      Public OrbisPercent As Integer
   End Structure

   ''' <summary>
   ''' IDs of ConfigAspects.csv; the UCSymbol glyph of an aspect is its ID + 50.
   ''' </summary>
   Public Enum eAspektIDs
      Konjunktion = 1
      Opposition = 2
      Trigon = 3
      Quadrat = 4
      Sextil = 5
      Halbquadrat = 6
      Anderthalbquadrat = 7
      Quinkunx = 8
      Quintil = 9
      Biquintil = 10
      Nonagon = 11
      Halbsextil = 12
   End Enum

   ''' <summary>
   ''' Conjunction is an alias with the same value as Konjunktion, so both names compare equal.
   ''' </summary>
   Public Enum eAspekte
      Konjunktion = eAspektIDs.Konjunktion
      Conjunction = eAspektIDs.Konjunktion
      Opposition = eAspektIDs.Opposition
   End Enum

   ''' <summary>
   ''' Modes read by CheckAspektWiederholung to decide which aspects a reference chart must also
   ''' show.
   ''' </summary>
   Public Enum eAspektWiederholung
      disabled = 0
      Exakt = 1
      Hauptaspekte = 2
      Alle = 3
   End Enum

   Friend AspectConfigFilename As String = "ConfigAspects.csv"
   Friend AspektConfigHoroskoptypFilename As String = "ConfigAspectsHoroscoptype.csv"


   ''' <summary>
   ''' Indexed [horoscope type, aspect ID]; sized 22 by MaxAspektID + 2 in Initialize.
   ''' </summary>
   Private aAspektKonfigHoroskoptyp(,) As AspektKonfigHoroskopTyp
   ''' <summary>
   ''' Default orb percentages with the same shape, filled by SetStandard and copied in by
   ''' ResetStandardHoroskopartOrbis.
   ''' </summary>
   Private aStandardAspektOrbis(,) As Single
   ''' <summary>
   ''' Horoscope type whose row the single-argument accessors and CheckAspektWiederholung use;
   ''' starts at 1.
   ''' </summary>
   Private _HoroskopType As Integer = 1
   ''' <summary>
   ''' Repetition mode per horoscope type; Initialize loads indices 1 to 20 from the parameter store
   ''' and forces type 1 to disabled.
   ''' </summary>
   Private aAspektWiederholungRefhoroskop(21) As eAspektWiederholung
   ''' <summary>
   ''' Percent applied on top of every per-type orb percentage; Initialize sets 100, which leaves
   ''' them unchanged.
   ''' </summary>
   Public GlobalFaktor As Single
   Private _Initialized As Boolean = False
   ''' <summary>
   ''' Taken from the sixth field of the horoscope-type file's header and written back into the
   ''' header on save.
   ''' </summary>
   Private version As Integer = 0

   ''' <summary>
   ''' _Initialized is set only when both files were read, so after a failure the next lazy call
   ''' runs the whole sequence again.
   ''' </summary>
   Public Sub Initialize()
      If ReadConfigFromFile() Then
         SetStandard()

         ' Allocated only now because MaxAspektID is known after ReadConfigFromFile. Every type
         ' then gets the default orbs, and aspects 1 to 5 start active; the rest stay inactive
         ' until the file turns them on.
         ReDim aAspektKonfigHoroskoptyp(21, MaxAspektID + 1)
         For J As Integer = 1 To 21
            ResetStandardHoroskopartOrbis(J)
            For I As Integer = 1 To 5
               aAspektKonfigHoroskoptyp(J, I).isActive = True
               aAspektKonfigHoroskoptyp(J, I).isActiveZo = True
            Next
         Next

         ' File values override the defaults just set; a missing file keeps them all.
         If readAspectKonfigHoroskoptypeFromFile() Then
            For I As Integer = 1 To 20
               aAspektWiederholungRefhoroskop(I) = ParameterHorGetInteger(mParameter.eParameterType.Unspecified, I, 0, mParameter.eParameterID.ParIDHor_AspectRepetitions, mAspekte.eAspektWiederholung.disabled)
            Next
            ' Type 1 is overwritten after the loop, so a stored repetition mode for it never takes
            ' effect.
            aAspektWiederholungRefhoroskop(1) = mAspekte.eAspektWiederholung.disabled
            GlobalFaktor = 100
            _Initialized = True
         End If
      End If
   End Sub

   ''' <summary>
   ''' Expected columns: ID, angle × 100, multiples flag, max orb × 100, main-aspect flag, font,
   ''' system flag, symbol. The header row is the one whose first field is "ID". A malformed line
   ''' aborts with False. Other conversion errors are logged and the line is skipped, except in
   ''' development builds, where they abort. False is also returned when the file is absent or no ID
   ''' ≥ 1 was read.
   ''' </summary>
   Private Function ReadConfigFromFile() As Boolean
      Dim AspektType As Integer
      Dim dWinkel As Single
      Dim Vielfache As Boolean
      Dim dMaxOrbis As Single
      Dim bHauptaspekt As Boolean
      Dim CharFont As String
      Dim SystemAspect As Integer
      Dim CharSymbol As String

      ReDim AspektConfig(20)

      Dim Fullname As String = GetDatabaseDir() & "\" & AspectConfigFilename
      If Dir(Fullname) = "" Then
         MessageBox.Show("Aspect configuration file not found: " & Fullname, "Error in initialization")
         Return False
      End If

      Dim Read(0) As String
      Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser _
                 (Fullname, System.Text.Encoding.Default)
         MyReader.TextFieldType = FileIO.FieldType.Delimited
         MyReader.SetDelimiters(vbTab)
         While Not MyReader.EndOfData
            Try
               Read = MyReader.ReadFields()
               If Not Read(0) = "ID" Then
                  AspektType = CInt(Read(0))
                  ' CInt first, then divide, so only hundredths can be expressed: "4550" gives
                  ' 45.5.
                  dWinkel = CInt(Read(1)) / 100
                  Vielfache = CInt(Read(2)) = 1
                  dMaxOrbis = CInt(Read(3)) / 100
                  bHauptaspekt = CInt(Read(4)) = 1
                  CharFont = Read(5)
                  SystemAspect = CInt(Read(6))
                  CharSymbol = Read(7)
                  ' IDs outside 1 to 20 are not stored, because AspektConfig has 21 slots.
                  If AspektType > 0 And AspektType < AspektConfig.Length Then
                     With AspektConfig(AspektType)
                        .AspektType = AspektType
                        .Winkel = dWinkel
                        .Vielfache = Vielfache
                        .MaxOrbis = dMaxOrbis
                        .isHauptaspekt = bHauptaspekt
                        .CharFont = CharFont
                        .System = (SystemAspect = 1)
                        .Character = CharSymbol
                     End With
                  End If
                  If AspektType > MaxAspektID Then MaxAspektID = AspektType
               End If
            Catch ex As MalformedLineException
               MsgBox("Error in Line " & ex.Message)
               Return False
            Catch ex As Exception
               Dim s As String = "String-Init Line: " & Read(0) & "; Exception: " & ex.Message
               Logfile("mAspekte.ReadConfigFromFile", s, 0)
               If isDevelopmentVersion Then
                  MsgBox(s)
                  Return False
               End If
            End Try
         End While
         If MaxAspektID < 1 Then
            MessageBox.Show("Configuration Error: no aspects found in " & Fullname, "Internal error")
            Return False
         End If
         MyReader.Close()
      End Using
      Return True
   End Function

   ''' <summary>
   ''' The first line is a header whose sixth field is the version. Each later line holds type,
   ''' aspect ID, isActive, isActiveZo and orb percent. Lines with fewer than five fields are logged
   ''' and skipped. Any exception ends the read with False, which leaves Initialize without setting
   ''' _Initialized.
   ''' </summary>
   Private Function readAspectKonfigHoroskoptypeFromFile() As Boolean
      Dim sFunction As String = "mAspekte\readAspectKonfigHoroskoptypeFromFile"
      Dim ParameterFile As String

      ParameterFile = mDatabase.DatabaseDir & "\" & AspektConfigHoroskoptypFilename

      Dim Read(0) As String
      Dim MaxLineIndex As Integer
      Dim LineNo As Integer = 0
      Dim HoroskopType As Integer
      Dim AspektID As Integer
      Dim isActive As Integer
      Dim isActiveZo As Integer
      Dim AspektOrbis As Integer

      ' A missing file leaves the defaults in place; TextFieldParser would throw for it outside
      ' the Try.
      If Dir(ParameterFile) = "" Then Return True
      Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser _
                 (ParameterFile, System.Text.Encoding.Default)
         MyReader.TextFieldType = FileIO.FieldType.Delimited
         MyReader.SetDelimiters(vbTab)
         While Not MyReader.EndOfData
            Try
               Read = MyReader.ReadFields()
               LineNo += 1

               MaxLineIndex = Read.Length - 1
               ' MaxLineIndex < 4 means fewer than five fields.
               If MaxLineIndex < 4 Then
                  Logfile(sFunction, "ParameteFile " & ParameterFile & "; line too short; line-no: " & LineNo.ToString, 1)
                  If isDevelopmentVersion Then
                     MessageBox.Show("ParameteFile line too short; line-no: " & LineNo.ToString, sFunction)
                  End If
               Else
                  If LineNo = 1 Then
                     ' The header must carry six fields; with only five, Read(5) throws, and the
                     ' catch below makes the whole read fail.
                     version = CInt(Read(5))
                  Else
                     HoroskopType = CInt(Read(0))
                     AspektID = CInt(Read(1))
                     isActive = CInt(Read(2))
                     isActiveZo = CInt(Read(3))
                     AspektOrbis = CInt(Read(4))

                     ' Only types 1 to 20 and known aspect IDs are applied; other rows are ignored
                     ' silently.
                     If HoroskopType > 0 And HoroskopType < 21 _
                        And AspektID > 0 And AspektID <= MaxAspektID Then
                        With aAspektKonfigHoroskoptyp(HoroskopType, AspektID)
                           .isActive = (isActive = 1)
                           .isActiveZo = (isActiveZo = 1)
                           .OrbisPercent = AspektOrbis
                        End With
                     End If
                  End If
               End If
            Catch ex As MalformedLineException
               MsgBox("Error in file " & ParameterFile & " in line " & LineNo.ToString & ": " & ex.Message)
               Return False
            Catch ex As Exception
               MsgBox("fehler: " & ex.Message)
               Return False
            End Try
         End While
         MyReader.Close()
      End Using
      Return True
   End Function

   ''' <summary>
   ''' Rewrites the whole file from the table for types 1 to 20 and aspect IDs 1 to MaxAspektID, in
   ''' the layout the reader expects, so a save followed by a load round-trips. Nothing is written
   ''' when prepareForWrite returns False, and write errors are only shown in a message box.
   ''' </summary>
   Private Sub writeAspectConfigHoroskoptypeFile()
      If _Initialized = False Then Initialize()

      Dim Filename As String = mDatabase.DatabaseDir & "\" & AspektConfigHoroskoptypFilename
      Dim FilenameBck As String = Filename & "_bck"
      If Not prepareForWrite(Filename) Then Exit Sub

      Dim isActive As Integer
      Dim isActiveZo As Integer
      Dim AspektOrbis As Integer

      Dim Outline As String
      Dim Delim As String = vbTab

      Try
         Using FileWriter As New StreamWriter(Filename, False, System.Text.Encoding.UTF8)

         ' The sixth header column carries the version, which readAspectKonfigHoroskoptypeFromFile
         ' reads back from the header line.
         FileWriter.WriteLine("HoroscopType" & Delim & "AspectID" & Delim & "isActive" & Delim & "isActiveZodiac" & Delim & "OrbisPercent" & Delim & version.ToString)

         For HoroskopType As Integer = 1 To 20
            For AspektID As Integer = 1 To MaxAspektID
               With aAspektKonfigHoroskoptyp(HoroskopType, AspektID)
                  ' A Boolean converted to Integer in VB gives -1 for True, so the checks below
                  ' test for nonzero and write "1" or "0".
                  isActive = .isActive
                  isActiveZo = .isActiveZo
                  AspektOrbis = .OrbisPercent
               End With

               Outline = HoroskopType.ToString & Delim
               Outline &= AspektID.ToString & Delim
               If isActive Then
                  Outline &= "1" & Delim
               Else
                  Outline &= "0" & Delim
               End If
               If isActiveZo Then
                  Outline &= "1" & Delim
               Else
                  Outline &= "0" & Delim
               End If
               Outline &= AspektOrbis.ToString
               FileWriter.WriteLine(Outline)
            Next
         Next
         End Using
      Catch ex As Exception
         MessageBox.Show(ex.Message)
         Exit Sub
      End Try

   End Sub

   ''' <summary>
   ''' Reads or writes the repetition mode of the currently selected horoscope type. The setter also
   ''' stores the value in the parameter store, so it survives the next Initialize.
   ''' </summary>
   Public Property AspektWiederholungRefhoroskop() As Object
      Get
         If Not _Initialized Then Initialize()
         Return aAspektWiederholungRefhoroskop(_HoroskopType)
      End Get
      Set(ByVal value As Object)
         If Not _Initialized Then Initialize()
         aAspektWiederholungRefhoroskop(_HoroskopType) = value
         ParameterHorWrite(mParameter.eParameterType.Unspecified, _HoroskopType, 0, mParameter.eParameterID.ParIDHor_AspectRepetitions, aAspektWiederholungRefhoroskop(_HoroskopType), False)
      End Set
   End Property

   ''' <summary>
   ''' Linear search in ID order for the first configured aspect whose angle equals pWinkel exactly;
   ''' returns its ID, or 0 when none matches.
   ''' </summary>
   Public Function FindWinkel(ByVal pWinkel As Single) As Integer

      If Not _Initialized Then Initialize()
      FindWinkel = 0
      For I As Integer = 1 To MaxAspektID
         If AspektConfig(I).Winkel = pWinkel Then
            FindWinkel = AspektConfig(I).AspektType
            ' Setting the loop variable past the bound ends the For loop after the first match.
            I = MaxAspektID + 1
         End If
      Next
   End Function

   ''' <summary>
   ''' ID 0 is accepted and passed to STxt; IDs outside 0 to MaxAspektID give an empty string.
   ''' </summary>
   Public Function AspektName(AspektType As Integer) As String
      If Not _Initialized Then Initialize()
      If AspektType >= 0 And AspektType <= MaxAspektID Then
         AspektName = STxt(eTxt.AspectName, AspektType)
      Else
         AspektName = ""
      End If
   End Function

   ''' <summary>
   ''' Both result layers are cleared for every pair first, so any pair that IsAspekt does not visit
   ''' keeps type 0.
   ''' </summary>
   Public Sub CalculateAspekts(pHoroskop As clHoroskop)
      If _Initialized = False Then Initialize()

      Dim IT As New clHoroskop.sRefHoroskopItem
      Dim IZ As New clHoroskop.sRefHoroskopItem

      For I As Integer = 1 To objID_House1 - 1
         For J As Integer = 1 To objID_House1 - 1
            pHoroskop.Aspects(I, J, 0).AspectType = 0
            pHoroskop.Aspects(I, J, 1).AspectType = 0
         Next
      Next

      ' A synastry chart needs exactly two reference charts. Place, house system, date, planet
      ' positions and house cusps are copied from the first one so the combined chart has one
      ' person's frame. Then every ordered pair (I, J) of the first chart against the second is
      ' tested, including I = J.
      If pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Synastrie Then
         If pHoroskop.RefHoroskopList.Count <> 2 Then
            MessageBox.Show("Internal error; two horoscopes needed for a synastry chart; found: " & pHoroskop.RefHoroskopList.Count.ToString, "mAspekte.CalculateAspekts")
            Exit Sub
         End If
         Dim Property1 As clHoroskop = pHoroskop.RefHoroskopList(0).RefHoroskop
         pHoroskop.LandItem = Property1.LandItem
         pHoroskop.OrtItem = Property1.OrtItem
         pHoroskop.HouseSystem = Property1.HouseSystem
         pHoroskop.DateTime = Property1.DateTime

         For I As Integer = 1 To objID_House1 - 1
            pHoroskop.Planets(I).Length = Property1.Planets(I).Length
            pHoroskop.Planets(I).Speed = Property1.Planets(I).Speed
            pHoroskop.Planets(I).Azimut = Property1.Planets(I).Azimut
            pHoroskop.Planets(I).Height = Property1.Planets(I).Height
         Next
         For I As Integer = 1 To 12
            pHoroskop.Houses(I) = Property1.Houses.Clone()(I)
         Next

         IT = pHoroskop.RefHoroskopList(0)
         IZ = pHoroskop.RefHoroskopList(1)

         For I As Integer = 1 To objID_House1 - 1
            For J As Integer = 1 To objID_House1 - 1
               IsAspekt(pHoroskop, IT.RefHoroskop, IZ.RefHoroskop, I, J)
            Next
         Next
      ElseIf _
      pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Transit Or
     pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Progression Or
     pHoroskop.HoroskopType = clHoroskop.eHoroskopType.Direktion Then
         If pHoroskop.RefHoroskopList.Count <> 1 Then
            MessageBox.Show("Internal error: no reference horoscope found", "mAspekte.CalculateAspekts")
            Exit Sub
         End If
         IT = pHoroskop.RefHoroskopList(0)
         For I As Integer = 1 To objID_House1 - 1
            ' This changes the reference chart's stored speeds, so only the moving chart's own
            ' speed enters the applying test in IsAspekt.
            IT.RefHoroskop.Planets(I).Speed = 0
         Next

         For I As Integer = 1 To objID_House1 - 1
            For J As Integer = 1 To objID_House1 - 1
               IsAspekt(pHoroskop, IT.RefHoroskop, pHoroskop, I, J)
            Next
         Next
      Else
         ' Radix and other single charts test each unordered pair once, with I < J, so only the
         ' upper triangle of Aspects is filled.
         For I As Integer = 1 To objID_House1 - 2
            For J As Integer = I + 1 To objID_House1 - 1
               IsAspekt(pHoroskop, pHoroskop, pHoroskop, I, J)
            Next
         Next
      End If
   End Sub

   ''' <summary>
   ''' Returns the ID of the lowest-numbered aspect within orb, or else a mirror-point ID, or else
   ''' 0. Layer 0 of pTargetHoroskop.Aspects receives the regular aspect and layer 1 the mirror
   ''' point. Pass Nothing as the target to only get the ID. The mirror tests run only when the
   ''' regular test found nothing or found something; both depend on both points being active.
   ''' </summary>
   Public Function IsAspekt(pTargetHoroskop As clHoroskop, pHoroskop1 As clHoroskop, pHoroskop2 As clHoroskop, pPlanetID1 As Integer, pPlanetID2 As Integer) As Integer
      Dim MO As Integer
      Dim AspektWinkel As Single
      Dim dAW As Single

      Dim BW1 As Single
      Dim BW2 As Single

      Dim dOrbisSumme As Single
      Dim dDiff As Single
      Dim dOrbis As Single
      Dim Applikativ As Boolean
      If Not _Initialized Then Initialize()
      IsAspekt = 0
      ' AndAlso binds tighter than OrElse, so a pair is skipped only when both charts share a
      ' PersonID and the pair is node/node, AC/DC or MC/IC. Charts of different people are always
      ' tested.
      If Not pHoroskop1.PersonID = pHoroskop2.PersonID OrElse
   Not (pPlanetID1 = objID_AscendingMoonnode And pPlanetID2 = objID_DescendingMoonnode) AndAlso
   Not (pPlanetID1 = objID_AC And pPlanetID2 = objID_DC) AndAlso
   Not (pPlanetID1 = objID_MC And pPlanetID2 = objID_IC) Then

         BW1 = pHoroskop1.Planets(pPlanetID1).Length
         BW2 = pHoroskop2.Planets(pPlanetID2).Length
         If Not pTargetHoroskop Is Nothing Then
            With pTargetHoroskop.Aspects(pPlanetID1, pPlanetID2, 0)
               .AspectType = 0
               .Orbis = 0
               .Applikativ = 0
            End With
         End If

         'Berechnung von dDiff

         dDiff = Math.Abs(BW2 - BW1)
         ' Folds the distance to 0–180: longitudes 10 and 350 give 340, which becomes 20.
         If dDiff > 180 Then dDiff = 360 - dDiff

         'Berechnung gem. großer Abstand
         If pHoroskop1.HoroskopPlanetActive(pPlanetID1) And pHoroskop2.HoroskopPlanetActive(pPlanetID2) Then
            'Berechnung gem. großer Abstand

            Dim IsAsp As Boolean = False
            ' Aspect IDs are tried in ascending order and the first hit ends the loop, so
            ' overlapping orbs resolve to the lower ID.
            For MO = 1 To MaxAspektID
               ' Allowed orb is the mean of the two GetPlanetOrbis values times the type's percent
               ' for this aspect: orbs 8 and 6 give 7, and at 75 percent the limit is 5.25.
               dOrbisSumme = (GetPlanetOrbis(pPlanetID1) + GetPlanetOrbis(pPlanetID2)) / 2
               dOrbisSumme *= AspekteHoroskoptypOrbisPercent(MO) / 100
               AspektWinkel = AspektConfig(MO).Winkel
               dAW = Math.Abs(dDiff - AspektWinkel)
               If dAW <= dOrbisSumme Then IsAsp = True
               ' For aspects flagged as multiples, 2×, 3×… the base angle below 360 are tried
               ' against the folded distance. With a base of 40 and an orb of 2, a distance of 121
               ' matches 120, and AspektWinkel becomes 120 for the applying test.
               If IsAsp = False And AspektConfig(MO).Vielfache Then
                  Dim I2 As Integer = 2
                  Dim MW As Single = AspektConfig(MO).Winkel * I2
                  While MW < 360 And Not IsAsp
                     dAW = Math.Abs(dDiff - MW)
                     If dAW <= dOrbisSumme Then
                        IsAsp = True
                        AspektWinkel = MW
                     Else
                        I2 += 1
                        MW = AspektConfig(MO).Winkel * I2
                     End If
                  End While
               End If
               If IsAsp Then
                  ' Applying test: each longitude is advanced by its Speed and the distance is
                  ' refolded. If that lands closer to the matched angle or multiple than now, the aspect is
                  ' applying. With zero speeds the distance is unchanged and the result is
                  ' separating.
                  dDiff = Math.Abs((pHoroskop1.Planets(pPlanetID1).Length + pHoroskop1.Planets(pPlanetID1).Speed) - (pHoroskop2.Planets(pPlanetID2).Length + pHoroskop2.Planets(pPlanetID2).Speed))
                  If dDiff > 180 Then dDiff = 360 - dDiff
                  If Math.Abs(dDiff - AspektWinkel) < dAW Then
                     Applikativ = True
                  Else
                     Applikativ = False
                  End If
                  ' Truncated to tenths, not rounded: 2.37 is stored as 2.3.
                  dOrbis = Int(dAW * 10) / 10
                  If Not pTargetHoroskop Is Nothing Then
                     With pTargetHoroskop.Aspects(pPlanetID1, pPlanetID2, 0)
                        .AspectType = MO
                        .Orbis = dOrbis
                        .Applikativ = Applikativ
                     End With
                  End If
                  IsAspekt = MO
                  MO = MaxAspektID + 1
               End If
            Next
            'Spiegelpunkt 400 und .400 - Winkel auch berechnen
            MO = FindWinkel(400)
            If MO = 0 Then
               MsgBox("Error in Configuration, Mirrorpoint 0 not found", , "Errr in configuration")
            Else
               dOrbisSumme = (GetPlanetOrbis(pPlanetID1) + GetPlanetOrbis(pPlanetID2)) / 2
               dOrbisSumme *= AspekteHoroskoptypOrbisPercent(MO) / 100

               BW1 = pHoroskop1.Planets(pPlanetID1).Length
               BW2 = pHoroskop2.Planets(pPlanetID2).Length

               ' Hits when the two longitudes sum to about 360, i.e. lie mirrored about 0°: 10 and
               ' 350 give 0.
               dDiff = Math.Abs(360 - BW1 - BW2)
               If dDiff <= dOrbisSumme Then
                  If Not pTargetHoroskop Is Nothing Then
                     With pTargetHoroskop.Aspects(pPlanetID1, pPlanetID2, 1)
                        .AspectType = MO
                        .Orbis = dDiff
                        .Applikativ = False
                     End With
                  End If
                  ' The mirror ID becomes the return value only when no regular aspect was found;
                  ' layer 1 is written either way, and a later hit overwrites an earlier one.
                  If Not IsAsp Then IsAspekt = MO
               End If
               ' Shifting both points by 90 and testing again catches pairs whose longitudes sum
               ' to about 180: 100 and 80 become 10 and 350.
               BW1 -= 90
               If BW1 < 0 Then BW1 += 360
               BW2 -= 90
               If BW2 < 0 Then BW2 += 360
               dDiff = Math.Abs(360 - BW1 - BW2)
               If dDiff <= dOrbisSumme Then
                  If Not pTargetHoroskop Is Nothing Then
                     With pTargetHoroskop.Aspects(pPlanetID1, pPlanetID2, 1)
                        .AspectType = MO
                        .Orbis = dDiff
                        .Applikativ = False
                     End With
                  End If
                  If Not IsAsp Then IsAspekt = MO
               End If

               MO = FindWinkel(445)
               If MO = 0 Then
                  MsgBox("Error in Configuration, Mirrorpoint 45 not found", , "Errr in configuration")
               Else
                  dOrbisSumme = (GetPlanetOrbis(pPlanetID1) + GetPlanetOrbis(pPlanetID2)) / 2
                  dOrbisSumme *= AspekteHoroskoptypOrbisPercent(MO) / 100

                  ' The 45 shift catches longitudes summing to about 90: 50 and 40 become 5 and
                  ' 355.
                  BW1 = pHoroskop1.Planets(pPlanetID1).Length - 45
                  If BW1 < 0 Then BW1 += 360
                  BW2 = pHoroskop2.Planets(pPlanetID2).Length - 45
                  If BW2 < 0 Then BW2 += 360
                  dDiff = Math.Abs(360 - BW1 - BW2)
                  If dDiff <= dOrbisSumme Then
                     If Not pTargetHoroskop Is Nothing Then
                        With pTargetHoroskop.Aspects(pPlanetID1, pPlanetID2, 1)
                           .AspectType = MO
                           .Orbis = dDiff
                           .Applikativ = False
                        End With
                     End If
                     If Not IsAsp Then IsAspekt = MO
                  End If
                  ' The 135 shift catches sums of about 270: 100 and 170 become 325 and 35.
                  BW1 = pHoroskop1.Planets(pPlanetID1).Length - 135
                  If BW1 < 0 Then BW1 += 360
                  BW2 = pHoroskop2.Planets(pPlanetID2).Length - 135
                  If BW2 < 0 Then BW2 += 360
                  dDiff = Math.Abs(360 - BW1 - BW2)
                  If dDiff <= dOrbisSumme Then
                     If Not pTargetHoroskop Is Nothing Then
                        With pTargetHoroskop.Aspects(pPlanetID1, pPlanetID2, 1)
                           .AspectType = MO
                           .Orbis = dDiff
                           .Applikativ = False
                        End With
                     End If
                     If Not IsAsp Then IsAspekt = MO
                  End If
               End If
            End If
         End If
      End If
   End Function

   ''' <summary>
   ''' Runs the same search as IsAspekt but leaves both charts' Aspects untouched and returns a new
   ''' clObjectAspects, with asp(0) for the regular aspect and asp(1) for the mirror point. The main
   ''' loop uses _HoroskopType explicitly for activity and orbs; pAllObjects skips the activity
   ''' check. Returns Nothing for excluded pairs or when a mirror-point entry is absent from the
   ''' configuration.
   ''' </summary>
   Public Function IsAspektExt(pHoroskop1 As clHoroskop, pHoroskop2 As clHoroskop, pPlanetID1 As Integer, pPlanetID2 As Integer, Optional pAllObjects As Boolean = False) As clObjectAspects
      Dim J As Integer
      Dim MO As Integer
      Dim AspektWinkel As Single
      Dim dAW As Single

      Dim BW1 As Single
      Dim BW2 As Single
      Dim dOrbisSumme As Single
      Dim dOrbisEinzel As Single
      Dim dDiff As Single

      Dim Applikativ As Boolean

      ' All exclusions apply only when both charts share a PersonID. They cover identical points,
      ' node/node, AC/DC, MC/IC and house cusps J and J + 6, e.g. House1 with House7.
      If pHoroskop1.PersonID = pHoroskop2.PersonID And pPlanetID1 = pPlanetID2 Then Return Nothing

      If pHoroskop1.PersonID = pHoroskop2.PersonID Then
         If pPlanetID1 = objID_AscendingMoonnode And pPlanetID2 = objID_DescendingMoonnode Then
            Return Nothing
         End If
         If pPlanetID1 = objID_AC And pPlanetID2 = objID_DC Then
            Return Nothing
         End If
         If pPlanetID1 = objID_MC And pPlanetID2 = objID_IC Then
            Return Nothing
         End If
         For J = objID_House1 To objID_House1 + 5
            If pPlanetID1 = J And pPlanetID2 = J + 6 Then
               Return Nothing
            End If
         Next
      End If

      If Not _Initialized Then Initialize()

      Dim target As New clObjectAspects

      BW1 = pHoroskop1.Planets(pPlanetID1).Length
      ' A negative longitude is taken as not yet calculated, so the chart is computed and the
      ' value read again.
      If BW1 < 0 Then
         CalculatePlanets(pHoroskop1, True)
         BW1 = pHoroskop1.Planets(pPlanetID1).Length
      End If

      BW2 = pHoroskop2.Planets(pPlanetID2).Length
      If BW2 < 0 Then
         CalculatePlanets(pHoroskop2, True)
         BW2 = pHoroskop2.Planets(pPlanetID2).Length
      End If

      'Berechnung von dDiff

      dDiff = Math.Abs(BW2 - BW1)
      If dDiff > 180 Then dDiff = 360 - dDiff

      'Berechnung gem. großer Abstand
      If pAllObjects Or pHoroskop1.HoroskopPlanetActive(pPlanetID1, _HoroskopType) And pHoroskop2.HoroskopPlanetActive(pPlanetID2, _HoroskopType) Then

         Dim IsAsp As Boolean = False
         For MO = 1 To MaxAspektID
            dOrbisSumme = (GetPlanetOrbis(pPlanetID1, _HoroskopType) + GetPlanetOrbis(pPlanetID2, _HoroskopType)) / 2
            dOrbisSumme *= AspekteHoroskoptypOrbisPercent(MO, _HoroskopType) / 100
            AspektWinkel = AspektConfig(MO).Winkel
            dAW = Math.Abs(dDiff - AspektWinkel)
            If dAW <= dOrbisSumme Then IsAsp = True
            If IsAsp = False And AspektConfig(MO).Vielfache Then
               Dim I2 As Integer = 2
               Dim MW As Single = AspektConfig(MO).Winkel * I2
               While MW < 360 And Not IsAsp
                  dAW = Math.Abs(dDiff - MW)
                  If dAW <= dOrbisSumme Then
                     IsAsp = True
                     AspektWinkel = MW
                  Else
                     I2 += 1
                     MW = AspektConfig(MO).Winkel * I2
                  End If
               End While
            End If
            If IsAsp Then
               ' The operands are subtracted in the opposite order from IsAspekt, which Math.Abs
               ' makes irrelevant.
               dDiff = Math.Abs((pHoroskop2.Planets(pPlanetID2).Length + pHoroskop2.Planets(pPlanetID2).Speed) - (pHoroskop1.Planets(pPlanetID1).Length + pHoroskop1.Planets(pPlanetID1).Speed))
               If dDiff > 180 Then dDiff = 360 - dDiff
               If Math.Abs(dDiff - AspektWinkel) < dAW Then
                  Applikativ = True
               Else
                  Applikativ = False
               End If

               target.asp(0).Orbis = Int(dAW * 10) / 10
               target.asp(0).AspectType = MO
               target.asp(0).Applikativ = Applikativ

               ' Ends the loop at the first matching ID, as in IsAspekt.
               MO = MaxAspektID + 1
            End If
         Next

         Dim AspektOrbis As Single

         MO = FindWinkel(400)
         If MO = 0 Then
            MsgBox("Error in Configuration, Mirrorpoint 0 not found", , "Errr in configuration")
            Return Nothing
         End If
         AspektOrbis = (GetPlanetOrbis(pPlanetID1) + GetPlanetOrbis(pPlanetID2)) / 2
         AspektOrbis *= AspekteHoroskoptypOrbisPercent(MO) / 100

         BW1 = pHoroskop1.Planets(pPlanetID1).Length
         BW2 = pHoroskop2.Planets(pPlanetID2).Length

         dOrbisEinzel = Math.Abs(360 - BW1 - BW2)
         If dOrbisEinzel <= AspektOrbis Then
            ' Unlike IsAspekt, the mirror orb is truncated to tenths, and Applikativ repeats the
            ' regular result, which is False when no regular aspect was found.
            target.asp(1).Orbis = Int(dOrbisEinzel * 10) / 10
            target.asp(1).AspectType = MO
            target.asp(1).Applikativ = Applikativ
         End If
         BW1 -= 90
         If BW1 < 0 Then BW1 += 360
         BW2 -= 90
         If BW2 < 0 Then BW2 += 360
         dOrbisEinzel = Math.Abs(360 - BW1 - BW2)
         If dOrbisEinzel <= AspektOrbis Then
            target.asp(1).Orbis = Int(dOrbisEinzel * 10) / 10
            target.asp(1).AspectType = MO
            target.asp(1).Applikativ = Applikativ
         End If

         MO = FindWinkel(445)
         If MO = 0 Then
            MsgBox("Error in Configuration, Mirrorpoint 45 not found", , "Errr in configuration")
            Return Nothing
         End If
         AspektOrbis = (GetPlanetOrbis(pPlanetID1) + GetPlanetOrbis(pPlanetID2)) / 2
         AspektOrbis *= AspekteHoroskoptypOrbisPercent(MO) / 100

         BW1 = pHoroskop1.Planets(pPlanetID1).Length - 45
         If BW1 < 0 Then BW1 += 360
         BW2 = pHoroskop2.Planets(pPlanetID2).Length - 45
         If BW2 < 0 Then BW2 += 360

         dOrbisEinzel = Math.Abs(360 - BW1 - BW2)
         If dOrbisEinzel <= AspektOrbis Then
            target.asp(1).Orbis = Int(dOrbisEinzel * 10) / 10
            target.asp(1).AspectType = MO
            target.asp(1).Applikativ = Applikativ
         End If
         BW1 = pHoroskop1.Planets(pPlanetID1).Length - 135
         If BW1 < 0 Then BW1 += 360
         BW2 = pHoroskop2.Planets(pPlanetID2).Length - 135
         If BW2 < 0 Then BW2 += 360

         dOrbisEinzel = Math.Abs(360 - BW1 - BW2)
         If dOrbisEinzel <= AspektOrbis Then
            target.asp(1).Orbis = Int(dOrbisEinzel * 10) / 10
            target.asp(1).AspectType = MO
            target.asp(1).Applikativ = Applikativ
         End If
      End If

      Return target
   End Function

   ''' <summary>
   ''' Maps a configured angle to a glyph code. For the twelve regular angles this follows the
   ''' eAspektIDs order plus 50, e.g. 180 (Opposition, ID 2) gives 52. The mirror values 400 and 445
   ''' give 63 and 64, and any other angle gives 0, because the Single must match a Case exactly.
   ''' </summary>
   Public Function TranslateWinkelToSymbol(ByVal pWinkel As Single) As Integer
      If Not _Initialized Then Initialize()
      TranslateWinkelToSymbol = 0
      Select Case pWinkel
         Case 0
            TranslateWinkelToSymbol = 51
         Case 180
            TranslateWinkelToSymbol = 52
         Case 120
            TranslateWinkelToSymbol = 53
         Case 90
            TranslateWinkelToSymbol = 54
         Case 60
            TranslateWinkelToSymbol = 55
         Case 45
            TranslateWinkelToSymbol = 56
         Case 135
            TranslateWinkelToSymbol = 57
         Case 150
            TranslateWinkelToSymbol = 58
         Case 72
            TranslateWinkelToSymbol = 59
         Case 144
            TranslateWinkelToSymbol = 60
         Case 40
            TranslateWinkelToSymbol = 61
         Case 30
            TranslateWinkelToSymbol = 62
         Case 400
            TranslateWinkelToSymbol = 63
         Case 445
            TranslateWinkelToSymbol = 64
      End Select
   End Function

   ''' <summary>
   ''' Type AspektTypUnaspektiert is treated as type 1. Other values are stored unchecked, and later
   ''' table lookups index with them.
   ''' </summary>
   Public Sub AspekteSetHoroskoptyp(ByVal pHoroskopTyp As Integer)
      If Not _Initialized Then Initialize()
      If pHoroskopTyp = AspektTypUnaspektiert Then pHoroskopTyp = 1
      If Not _Initialized Then Initialize()
      _HoroskopType = pHoroskopTyp
   End Sub

   Public Function AspekteGetHoroskoptype() As Integer
      Return _HoroskopType
   End Function

   ''' <summary>
   ''' The overloads differ only in using either the selected type or an explicit one as the row.
   ''' </summary>
   Public Function AspekteHoroskoptypActive(ByVal pAspektID As Integer) As Boolean
      If Not _Initialized Then Initialize()
      AspekteHoroskoptypActive = aAspektKonfigHoroskoptyp(_HoroskopType, pAspektID).isActive
   End Function

   Public Function AspekteHoroskoptypActive(ByVal pAspektID As Integer, pHoroskopType As clHoroskop.eHoroskopType) As Boolean
      If Not _Initialized Then Initialize()
      AspekteHoroskoptypActive = aAspektKonfigHoroskoptyp(pHoroskopType, pAspektID).isActive
   End Function

   Public Function AspekteHoroskoptypActiveZo(ByVal pAspektID As Integer) As Boolean
      If Not _Initialized Then Initialize()
      AspekteHoroskoptypActiveZo = aAspektKonfigHoroskoptyp(_HoroskopType, pAspektID).isActiveZo
   End Function

   ''' <summary>
   ''' The product is converted to Integer with banker's rounding: 75 percent at GlobalFaktor 50
   ''' gives 37.5, which becomes 38.
   ''' </summary>
   Public Function AspekteHoroskoptypOrbisPercent(ByVal pAspektID As Integer) As Integer
      If Not _Initialized Then Initialize()
      AspekteHoroskoptypOrbisPercent = aAspektKonfigHoroskoptyp(_HoroskopType, pAspektID).OrbisPercent * (GlobalFaktor / 100)
   End Function
   Public Function AspekteHoroskoptypOrbisPercent(ByVal pAspektID As Integer, pHoroskopType As Integer) As Integer
      If Not _Initialized Then Initialize()
      AspekteHoroskoptypOrbisPercent = aAspektKonfigHoroskoptyp(pHoroskopType, pAspektID).OrbisPercent * (GlobalFaktor / 100)
   End Function

   ''' <summary>
   ''' The Single angle is rounded to an Integer, so a fractional angle such as 72.5 comes back as
   ''' 72.
   ''' </summary>
   Public Function AspekteHoroskoptypWinkel(ByVal pAspektID As Integer) As Integer
      If Not _Initialized Then Initialize()
      AspekteHoroskoptypWinkel = AspektConfig(pAspektID).Winkel
   End Function

   ''' <summary>
   ''' Changes apply to the selected type only. A negative pOrbisPercent leaves the orb unchanged,
   ''' and pFlush rewrites the whole file.
   ''' </summary>
   Public Sub UpdateAspekteHoroskoptyp(ByVal pAspektID As Integer, isActive As Boolean, isActiveZo As Boolean, pOrbisPercent As Integer, pFlush As Boolean)
      If Not _Initialized Then Initialize()
      aAspektKonfigHoroskoptyp(_HoroskopType, pAspektID).isActive = isActive
      aAspektKonfigHoroskoptyp(_HoroskopType, pAspektID).isActiveZo = isActiveZo
      If pOrbisPercent >= 0 Then aAspektKonfigHoroskoptyp(_HoroskopType, pAspektID).OrbisPercent = pOrbisPercent
      If pFlush Then UpdateAspekteHoroskoptyp(True)
   End Sub

   Public Sub UpdateAspekteHoroskoptypzO(ByVal pAspektID As Integer, isActiveZo As Boolean, pFlush As Boolean)
      If Not _Initialized Then Initialize()
      aAspektKonfigHoroskoptyp(_HoroskopType, pAspektID).isActiveZo = isActiveZo
      If pFlush Then UpdateAspekteHoroskoptyp(True)
   End Sub

   ''' <summary>
   ''' Without pFlush nothing happens, so callers can batch several updates and save once.
   ''' </summary>
   Public Sub UpdateAspekteHoroskoptyp(pFlush As Boolean)
      If Not _Initialized Then Initialize()
      If pFlush Then writeAspectConfigHoroskoptypeFile()
   End Sub

   ''' <summary>
   ''' The sign is dropped. The short form keeps one decimal, e.g. "7.5". The long form truncates to
   ''' whole minutes, so 2.5 gives "2° 30'".
   ''' </summary>
   Public Function OrbisGrad2String(pOrbis As Single, pShort As Boolean) As String
      Dim GRAD As Integer
      Dim Minuten As Integer
      Dim AbsRest As Single

      pOrbis = Math.Abs(pOrbis)
      If pShort Then
         OrbisGrad2String = Format(pOrbis, "#0.#")
      Else
         GRAD = Math.Floor(pOrbis)
         AbsRest = pOrbis - GRAD
         Minuten = Int(AbsRest * 60)
         OrbisGrad2String = Format(GRAD, "#0") & "° " & Format(Minuten, "#0") & "'"
      End If
   End Function

   ''' <summary>
   ''' Decides whether aspect pAspektID between two points may be shown, given aspect pAspektIDRef
   ''' between the same points in the reference chart. Disabled allows everything. Exakt needs equal
   ''' IDs. Alle needs any reference aspect. Hauptaspekte needs a main reference aspect or equal
   ''' IDs. An unknown mode returns False.
   ''' </summary>
   Public Function CheckAspektWiederholung(ByVal pAspektID As Integer, ByVal pAspektIDRef As Integer, Optional ByVal pRefAspActive As Boolean = True) As Boolean
      'Wenn ein Objekt im Referenz-Horoskop nicht aktiv ist, d.h. nich berechnet wird, dann darf kein Aspekt damit gerechnet werden
      If Not _Initialized Then Initialize()
      If aAspektWiederholungRefhoroskop(_HoroskopType) = 0 Then Return True
      ' An inactive reference aspect blocks every mode except disabled, which returned True above.
      If Not pRefAspActive Then Return False
      If aAspektWiederholungRefhoroskop(_HoroskopType) = eAspektWiederholung.Exakt Then
         Return pAspektID = pAspektIDRef
      End If
      If aAspektWiederholungRefhoroskop(_HoroskopType) = eAspektWiederholung.Alle Then
         Return pAspektIDRef > 0
      End If
      If aAspektWiederholungRefhoroskop(_HoroskopType) = eAspektWiederholung.Hauptaspekte Then
         Return IsHauptaspekt(pAspektIDRef) Or pAspektID = pAspektIDRef
      End If
      Return False
   End Function

   Public Function IsHauptaspekt(ByVal pAspektID As Integer) As Boolean
      If Not _Initialized Then Initialize()
      ' No range check: the ID must be within AspektConfig's bounds.
      IsHauptaspekt = AspektConfig(pAspektID).isHauptaspekt
   End Function

   Public Function AspekteHalbsummenCalculate(pHoroskop As clHoroskop, pOrbisPercent As Single, pAspekte() As Boolean) As Integer
      Dim HalbsummenLen As Double
      Dim HUAsp As Integer

      If Not _Initialized Then Initialize()

      Dim HoroskopUmgekehrt As New clHoroskop(clHoroskop.eHoroskopType.Radix)

      HalbsummenList.Clear()

      For I As Integer = 1 To objID_House1 - 2
         For J As Integer = I + 1 To objID_House1 - 1
            If pHoroskop.HoroskopPlanetActive(I) And pHoroskop.HoroskopPlanetActive(J) Then
               HalbsummenLen = WinkelSymetrale(pHoroskop.Planets(I).Length, pHoroskop.Planets(J).Length)
               For P As Integer = 1 To objID_House1 - 1
                  If Not P = I And Not P = J And pHoroskop.HoroskopPlanetActive(P) Then
                     HoroskopUmgekehrt.Planets(I).Length = HalbsummenLen
                     HoroskopUmgekehrt.Planets(J).Length = pHoroskop.Planets(P).Length
                     HUAsp = IsAspekt(HoroskopUmgekehrt, HoroskopUmgekehrt, HoroskopUmgekehrt, I, J)
                     ' A hit is rejected when its orb exceeds the mean of GetPlanetOrbis(1) and
                     ' GetPlanetOrbis(P), times the aspect's percent, times pOrbisPercent, or when
                     ' pAspekte disables that ID. With orbs 10 and 6, 75 percent and pOrbisPercent
                     ' 0.5, the limit is 3, so an orb of 3.4 is dropped.
                     If CSng((GetPlanetOrbis(1) + GetPlanetOrbis(P)) / 2 * (AspekteHoroskoptypOrbisPercent(HUAsp) / 100)) * pOrbisPercent < HoroskopUmgekehrt.Aspects(I, J, 0).Orbis Or pAspekte(HUAsp) = False Then HUAsp = 0
                     ' When no regular aspect exists, IsAspekt returns the mirror-point ID, which
                     ' is also in layer 1, so this comparison drops results that are only mirror
                     ' points.
                     If HUAsp = HoroskopUmgekehrt.Aspects(I, J, 1).AspectType Then HUAsp = 0
                     If HUAsp > 0 Then
                        Dim IT As New sHalbsummeItem
                        IT.Planet1 = I
                        IT.Planet2 = J
                        IT.AspektArt = HUAsp
                        IT.AspektPlanet = P
                        IT.Orbis = HoroskopUmgekehrt.Aspects(I, J, 0).Orbis
                        HalbsummenList.Add(IT)
                     End If
                  End If
               Next
            End If
         Next
      Next

      Return HalbsummenList.Count
   End Function
   ''' <summary>
   ''' pIndex is zero-based; an index past the end returns False and leaves the ByRef outputs
   ''' unchanged.
   ''' </summary>
   Public Function AspekteHalbsummeGetItem(pIndex As Integer, ByRef pPlanet1 As Integer, ByRef pPlanet2 As Integer, ByRef pAspektArt As Integer, ByRef pAspektPlanet As Integer, ByRef pOrbis As Single) As Boolean
      If Not _Initialized Then Initialize()
      AspekteHalbsummeGetItem = False
      If pIndex > HalbsummenList.Count - 1 Then Exit Function

      pPlanet1 = HalbsummenList(pIndex).Planet1
      pPlanet2 = HalbsummenList(pIndex).Planet2
      pAspektArt = HalbsummenList(pIndex).AspektArt
      pAspektPlanet = HalbsummenList(pIndex).AspektPlanet
      pOrbis = HalbsummenList(pIndex).Orbis

      Return True

   End Function

   ''' <summary>
   ''' Adds one Label per configured aspect, tagged with its ID, then five group entries tagged with
   ''' the pseudo types. It selects the entry whose tag equals pSelected and returns
   ''' AspektTypUnaspektiert.
   ''' </summary>
   Friend Function AspektFillCombo(ByVal pCombo As ComboBox, Optional pSelected As Integer = 0) As Integer
      Dim x As System.Windows.Controls.Label
      If Not _Initialized Then Initialize()
      pCombo.Items.Clear()
      For I As Integer = 1 To MaxAspektID
         x = New Label
         x.Padding = New Thickness(0)
         x.Content = AspektName(I)
         x.Tag = I
         pCombo.Items.Add(x)
         If pSelected = I Then pCombo.SelectedItem = x
      Next

      x = New Label
      x.Padding = New Thickness(0)
      x.Content = Txt(eTxt.AspGeneral)
      x.Tag = AspektTypAllgemein
      pCombo.Items.Add(x)
      If pSelected = x.Tag Then pCombo.SelectedItem = x

      x = New Label
      x.Padding = New Thickness(0)
      x.Content = Txt(eTxt.AspMainaspect)
      x.Tag = AspektTypHauptaspekt
      pCombo.Items.Add(x)
      If pSelected = x.Tag Then pCombo.SelectedItem = x

      x = New Label
      x.Padding = New Thickness(0)
      x.Content = Txt(eTxt.AspHarmonicAspect)
      x.Tag = AspektTypHarmonisch
      pCombo.Items.Add(x)
      If pSelected = x.Tag Then pCombo.SelectedItem = x

      x = New Label
      x.Padding = New Thickness(0)
      x.Content = Txt(eTxt.AspDynamicAspect)
      x.Tag = AspektTypSpannung
      pCombo.Items.Add(x)
      If pSelected = x.Tag Then pCombo.SelectedItem = x

      x = New Label
      x.Padding = New Thickness(0)
      x.Content = Txt(eTxt.DiaNoAspects)
      x.Tag = AspektTypUnaspektiert
      pCombo.Items.Add(x)
      If pSelected = x.Tag Then pCombo.SelectedItem = x

      Return AspektTypUnaspektiert
   End Function

   ''' <summary>
   ''' An aspect counts as harmonic unless its configured angle is 180, 90, 45, 135 or 150, so the
   ''' mirror points and any unlisted angle count as harmonic.
   ''' </summary>
   Friend Function AspektIsHarmonisch(ByVal pAspektId As Integer, Optional pPlanetID1 As Integer = 0, Optional pPlanetId2 As Integer = 0)
      If Not _Initialized Then Initialize()
      Select Case AspektConfig(pAspektId).Winkel
         Case 180, 90, 45, 135, 150
            Return False
         Case Else
            Return True
      End Select
   End Function
   ''' <summary>
   ''' Copies the default percentages for aspect IDs 1 to 14 of one type over the current ones.
   ''' </summary>
   Friend Sub ResetStandardHoroskopartOrbis(ByVal pHoroskopTyp As Integer)
      For I As Integer = 1 To 14
         aAspektKonfigHoroskoptyp(pHoroskopTyp, I).OrbisPercent = aStandardAspektOrbis(pHoroskopTyp, I)
      Next
   End Sub

   ''' <summary>
   ''' Type 1 defaults are set first and copied to types 2 to 21; type 6 is overridden only after
   ''' that copy, so moving the copy loop later would erase its values.
   ''' </summary>
   Private Sub SetStandard()
      ReDim aStandardAspektOrbis(21, MaxAspektID + 1)

      aStandardAspektOrbis(1, 1) = 100   'Konjunktion
      aStandardAspektOrbis(1, 2) = 100   '180
      aStandardAspektOrbis(1, 3) = 75   '120
      aStandardAspektOrbis(1, 4) = 75   '90
      aStandardAspektOrbis(1, 5) = 60   '60
      aStandardAspektOrbis(1, 6) = 50   '45
      aStandardAspektOrbis(1, 7) = 40   '135
      aStandardAspektOrbis(1, 8) = 40   '150
      aStandardAspektOrbis(1, 9) = 30   '72
      aStandardAspektOrbis(1, 10) = 30   '144
      aStandardAspektOrbis(1, 11) = 30   '40
      aStandardAspektOrbis(1, 12) = 30   '30
      aStandardAspektOrbis(1, 13) = 75
      aStandardAspektOrbis(1, 14) = 75

      For I As Integer = 2 To 21
         For J As Integer = 1 To 14
            aStandardAspektOrbis(I, J) = aStandardAspektOrbis(1, J)
         Next
      Next

      aStandardAspektOrbis(6, 1) = 100   'Konjunktion
      aStandardAspektOrbis(6, 2) = 100   '180
      aStandardAspektOrbis(6, 3) = 80   '120
      aStandardAspektOrbis(6, 4) = 80   '90
      aStandardAspektOrbis(6, 5) = 80   '60
      aStandardAspektOrbis(6, 6) = 70   '45
      aStandardAspektOrbis(6, 7) = 70   '135
      aStandardAspektOrbis(6, 8) = 70   '150
      aStandardAspektOrbis(6, 9) = 50   '72
      aStandardAspektOrbis(6, 10) = 40   '144
      aStandardAspektOrbis(6, 11) = 40   '40
      aStandardAspektOrbis(6, 12) = 40   '30
      aStandardAspektOrbis(6, 13) = 75
      aStandardAspektOrbis(6, 14) = 75

   End Sub

End Module
