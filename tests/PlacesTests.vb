Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' Places, time zones and relations, read from and written to copies of the shipped data files in a
''' temporary database folder.
''' </summary>
Public Class PlacesTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "aq3places" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
        For Each f In {"location.csv", "timezone.csv", "pprelation.csv"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(dir, f))
        Next
        mDatabase.DatabaseDir = dir
        mLocation.locationInitialize()
    End Sub

    <Fact>
    Public Sub locationFindName_FindsPlaceWithAndWithoutCountry()
        Dim found As New Collection(Of mLocation.OrtItem)
        Assert.Equal(1, mLocation.locationFindName("Wien", found, True, "AT"))
        With found(0)
            Assert.Equal("AT", .CountryCode)
            Assert.Equal(48.2082, .Breite, 4)
            Assert.Equal(-16.3738, .Laenge, 4)       ' East is negative
            Assert.Equal(1.0, .TimezoneOffset, 4)
        End With
        Assert.Equal(0, mLocation.locationFindName("Wien", found, True, "DE"))
        Assert.Equal(0, found.Count)
        ' without the country, any case, and by the alternative name
        Assert.Equal(1, mLocation.locationFindName("münchen", found, False, "AT"))
        Assert.Equal("DE", found(0).CountryCode)
        Assert.Equal(1, mLocation.locationFindName("Cologne", found, False, ""))
        Assert.Equal("Köln", found(0).Name)
        Assert.Equal(3, mLocation.locationGetCountryCode("CH", found))
        Assert.Equal({"Bern", "Genève", "Zürich"}, found.Select(Function(o) o.Name).ToArray)
        ' the Geo map shows places from a minimum priority up
        Assert.Equal(5, mLocation.locationGetPriority(9, found))
        Assert.True(found.All(Function(o) o.Priority >= 9))
    End Sub

    ''' <summary>
    ''' "Suchen" in the places dialog appends "*": the name only has to start with the typed text.
    ''' </summary>
    <Fact>
    Public Sub locationFindName_TrailingStarFindsByNameStart()
        Dim found As New Collection(Of mLocation.OrtItem)
        Assert.Equal(1, mLocation.locationFindName("Mün*", found, False, ""))
        Assert.Equal("München", found(0).Name)
        Assert.Equal(0, mLocation.locationFindName("Mün", found, False, ""))
    End Sub

    <Fact>
    Public Sub locationAddUpdateDelete_AreReadBackAfterCommitAndReload()
        Dim place As New mLocation.OrtItem
        Dim id As Integer = mLocation.locationAdd("Bregenz", "", "AT", 47.5031, -9.7471, 1, 0, "Vorarlberg", True, False, False)
        Assert.True(id > 21)

        mLocation.locationInitialize()
        Assert.Equal(id, mLocation.locationGetID(id, place))
        Assert.Equal("Bregenz", place.Name)
        Assert.Equal(-9.7471, place.Laenge, 4)
        Assert.Equal(47.5031, place.Breite, 4)
        Assert.Equal("Vorarlberg", place.Region)

        Assert.True(mLocation.locationUpdate(id, "Bregenz am Bodensee", "Bregenz", "AT", 47.5, -9.75, 1, 2, "Vorarlberg", True))
        Assert.False(mLocation.locationUpdate(id + 1, "x", "", "AT", 0, 0, 0, 0, "", True))
        mLocation.locationInitialize()
        mLocation.locationGetID(id, place)
        Assert.Equal("Bregenz am Bodensee", place.Name)
        Assert.Equal(2, place.Priority)
        Assert.Equal(-9.75, place.Laenge, 4)

        mLocation.locationDeleteID(id, True)
        mLocation.locationInitialize()
        Assert.Equal(0, mLocation.locationGetID(id, New mLocation.OrtItem))
        Assert.Equal(1, mLocation.locationGetID(1, place))      ' Wien is kept
    End Sub

    <Fact>
    Public Sub locationFindOrCreate_CreatesOnlyOnce()
        Dim inserted As Boolean = True
        Assert.Equal(1, mLocation.locationFindOrCreate("Wien", "Wien", "AT", 48.2, -16.37, 1, True, inserted, -1, False))
        Assert.False(inserted)
        Dim id As Integer = mLocation.locationFindOrCreate("Dornbirn", "Dornbirn", "AT", 47.41, -9.74, 1, True, inserted, -1, False)
        Assert.True(inserted)
        mLocation.locationInitialize()
        Assert.Equal(id, mLocation.locationFindOrCreate("Dornbirn", "Dornbirn", "AT", 47.41, -9.74, 1, True, inserted, -1, False))
        Assert.False(inserted)
    End Sub

    <Fact>
    Public Sub TimezoneGetOffset_FindsZoneByHours()
        Dim zone As New mTimezone.TimeZoneItem
        Assert.True(mTimezone.TimezoneGetOffset(1.0F, zone))
        Assert.Equal("+01:00 CET", zone.ToString)
        Assert.True(mTimezone.TimezoneGetOffset(-8.0F, zone))
        Assert.Equal(-8.0F, zone.Offset)
        Assert.Equal("PST", zone.ShortName)
        Assert.False(mTimezone.TimezoneGetOffset(5.25F, zone))
        Assert.Equal("PST", zone.ShortName)                  ' unchanged when not found
        Assert.True(mTimezone.TimezoneGetOffset(5.5F, zone))
        Assert.Equal("+05:30 IST", zone.ToString)
        Assert.True(mTimezone.TimezoneGetOffset(0.0F))
        Assert.False(mTimezone.TimezoneGetOffset(100.0F))     ' hours, not hours*100
    End Sub

    ' The zone of every place (all of which mLocation finds by "*") and the default zone of every
    ' country are in timezone.csv: the places dialog and import take a place's zone from that list.
    <Fact>
    Public Sub PlacesAndCountries_HaveZonesOfTheList()
        Dim places As New Collection(Of mLocation.OrtItem)
        Assert.True(mLocation.locationFindName("*", places, False, "") > 300)
        Dim zones = places.Select(Function(o) o.TimezoneOffset).ToList()
        zones.AddRange(File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "country.csv")).Skip(1).Select(Function(l) CSng(l.Split(ControlChars.Tab)(4)) / 100))
        Assert.All(zones, Sub(z) Assert.True(mTimezone.TimezoneGetOffset(z), z.ToString))
    End Sub

    ' The places dialog shows a coordinate through GradMinuteString and reads it back through
    ' ConvStringToGrad; minutes that round up to 60 carry into the degree.
    <Fact>
    Public Sub GradMinuteString_ReadsBackThroughConvStringToGrad()
        Assert.Equal("11° 00'", mOrte.GradMinuteString(10.999))
        Assert.Equal(11.0F, mOrte.ConvStringToGrad(mOrte.GradMinuteString(10.999)))
    End Sub

    ' DiaDatainput shows a stored manual offset through StrTime(Single).
    <Fact>
    Public Sub StrTime_ShowsNegativeManualOffsetWithItsSign()
        Assert.Equal("-05:30:00", New clDateTime().StrTime(-5.5F))
    End Sub

    ' Checking a negative time text without update leaves the stored time as it was; an emptied
    ' time or offset box (DiaDatainput) is read, not thrown on.
    <Fact>
    Public Sub DateTimeIsTimeString_NegativeTextSetsHourOnlyOnUpdate()
        Dim t As New clDateTime With {.Hour = 5}
        Assert.True(t.DateTimeIsTimeString("-01:30:00", False))
        Assert.Equal(5, t.Hour)
        Assert.True(t.DateTimeIsTimeString("-01:30:00", True))
        Assert.Equal({-1, 30}, {t.Hour, t.Minute})
        Assert.True(t.DateTimeIsTimeString("", True))
        Assert.Equal({0, 0}, {t.Hour, t.Minute})
        Dim h, m, s As Integer
        Assert.True(t.DateTimeIsTimeString("", h, m, s))
    End Sub

    ' StrDate with its own day, month and year names the weekday of that date. The weekday names
    ' come from mTexts, whose loader needs WPF, so a small table stands in for strings.csv.
    <Fact>
    Public Sub StrDate_NamesTheWeekdayOfThePassedDate()
        Dim table As New Data.DataTable()
        table.Columns.Add("key", GetType(Integer))
        table.Columns.Add("index", GetType(Integer))
        table.Columns.Add("DE")
        table.Columns.Add("EN")
        For d = 0 To 6
            table.Rows.Add(mTexts.eTxt.WeekDay, d, "W" & d, "")
        Next
        Dim texts = GetType(clDateTime).Assembly.GetType("Aquarius3.mTexts")
        Dim tableField = texts.GetField("txTable", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim initField = texts.GetField("_Initialized", BindingFlags.NonPublic Or BindingFlags.Static)
        tableField.SetValue(Nothing, table)
        initField.SetValue(Nothing, True)
        Try
            Dim dt As New clDateTime With {.Day = 1, .Month = 1, .Year = 2024}     ' a Monday
            Assert.StartsWith("W3, ", dt.StrDate(3, 1, 2024, True, True))           ' a Wednesday
            Assert.StartsWith("W1, ", dt.StrDate(True, True))
        Finally
            initField.SetValue(Nothing, False)
            tableField.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub PPRelations_WriteFilterDeleteAndReadBack()
        reloadRelations()
        Dim rel As Collection = Nothing
        Assert.True(mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToRadix, 7, 3, False))
        mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToFolder, 7, 20, False)
        mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToFolder, 8, 20, False)
        mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToStichwort, 7, 20, False)
        Assert.True(mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToFolder, 7, 20, False))   ' duplicate
        Assert.Equal(4, mPPRelation.servicePPRelationsGetAll(rel))

        ' by direction and type; the result (1-based) is replaced on each call
        Assert.Equal(3, mPPRelation.servicePPRelationGetID(7, rel, True, False, mPPRelation.eRefHoroskopType.none))
        Assert.Equal(1, mPPRelation.servicePPRelationGetID(7, rel, True, False, mPPRelation.eRefHoroskopType.ToStichwort))
        Assert.Equal(20, rel.Item(1).ToPersonID)
        Assert.Equal(2, mPPRelation.servicePPRelationGetID(20, rel, False, True, mPPRelation.eRefHoroskopType.ToFolder))
        Assert.Equal({7, 8}, {rel.Item(1).FromPersonID, rel.Item(2).FromPersonID})
        Assert.Equal(1, mPPRelation.servicePPRelationGetID(3, rel, True, True, mPPRelation.eRefHoroskopType.none))

        ' -1 matches any From; only the folder relations to 20 go
        mPPRelation.servicePPRelationDelete(-1, 20, mPPRelation.eRefHoroskopType.ToFolder, False)
        mPPRelation.commit()
        reloadRelations()
        Assert.Equal(2, mPPRelation.servicePPRelationsGetAll(rel))
        Assert.Equal(mPPRelation.eRefHoroskopType.ToRadix, CType(rel.Item(1), mPPRelation.DBHoroskopPPRelation).RelationType)
        Assert.Equal(mPPRelation.eRefHoroskopType.ToStichwort, CType(rel.Item(2), mPPRelation.DBHoroskopPPRelation).RelationType)
    End Sub

    ''' <summary>
    ''' The first base chart of a synastry is its inner chart; swapping them (StoreToDB deletes and
    ''' rewrites the relations) must survive the reload, also from the file.
    ''' </summary>
    <Fact>
    Public Sub PPRelations_BaseChartsComeBackInStoredOrder()
        reloadRelations()
        Dim rel As Collection = Nothing
        mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToRadix, 30, 12, False)
        mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToRadix, 30, 11, False)
        mPPRelation.servicePPRelationGetID(30, rel, True, False, mPPRelation.eRefHoroskopType.none)
        Assert.Equal({12, 11}, {rel.Item(1).ToPersonID, rel.Item(2).ToPersonID})

        mPPRelation.servicePPRelationDelete(30, -1, mPPRelation.eRefHoroskopType.ToRadix, False)
        mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToRadix, 30, 11, False)
        mPPRelation.servicePPRelationWrite(mPPRelation.eRefHoroskopType.ToRadix, 30, 12, True)
        reloadRelations()
        mPPRelation.servicePPRelationGetID(30, rel, True, False, mPPRelation.eRefHoroskopType.ToRadix)
        Assert.Equal({11, 12}, {rel.Item(1).ToPersonID, rel.Item(2).ToPersonID})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' mPPRelation reads its file once; this makes the next call read it again.
    ''' </summary>
    Private Shared Sub reloadRelations()
        GetType(mPPRelation.DBHoroskopPPRelation).DeclaringType.GetField("_init", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
    End Sub

End Class
