Option Explicit On
Imports System.Windows

Public Class clDateTime
#Region "Zeitkonstruktionen, Zeitzonen, Sommerzeitberechnung..."
#Region "Grundfunktionen"
    Public Day, Month, Year As Integer 'Tag, Monat und Jahr, Datum
    Public vorChr As Boolean = False           'Datum vor Christi Geburt?
    Public DateString As String 'Datum in String "dd.mm.yyyy"
    Public Hour, Minute, Second As Integer          'Zeitdefinition Stunde, Minute, Sekunde
    Dim _TimeIsSet As Boolean = False        'Time is set.. to avoid setting of time every time
    Public JD As Double                       'Julianisches Datum
    'Kalender 0=gregorianisch , 1=julianisch
    Public Const cCalenderGregorian As Integer = 0
    Public Const cCalenderJulian As Integer = 1
    Public Kalender As Integer
    Public AutoKalender As Boolean = True 'Automatische Ermittlung des Kalenders (Gregorianisch/Julianisch)
    Public SommerzeitAutomatik As Boolean 'Wenn Sommerzeitautomatik ist, wird sie entsprechend Land/Zeitzone berechnet..
    Public Sommerzeit As Single       'Demnach gibt es die Sommerzeitabweichung
    Public OffsetTotal As Single   'Gesamtabweichung Vorzeichenmäßig addiert
    'Progressionsrichtung
    Public ProgressionRichtung As Integer
#End Region


#Region "Konstruktoren"
#End Region

#Region "Funktionen und Prozeduren"
    Public Shared Sub KalenderFillCombo(ByVal cBox As System.Windows.Controls.ComboBox, ByVal selKalender As Integer)
        cBox.Items.Clear()
        cBox.Items.Add(mTexts.Txt(mTexts.eTxt.GregorianCalendar))
        cBox.Items.Add(mTexts.Txt(mTexts.eTxt.JulianCalendar))
        ' The items are added in the order of cCalenderGregorian (0) and cCalenderJulian (1), so
        ' the calendar value can be used directly as the index.
        cBox.SelectedIndex = selKalender
    End Sub
    Public Shared Sub KalenderMonthnameFillCombo(ByVal cBox As System.Windows.Controls.ComboBox, ByVal selMonth As Integer)
        cBox.Items.Clear()
        Dim i As Integer
        For i = 0 To 11
            cBox.Items.Add(Globalization.DateTimeFormatInfo.CurrentInfo.GetMonthName(i + 1))
        Next
        ' selMonth is zero-based: 0 selects January.
        cBox.SelectedIndex = selMonth
    End Sub
    Public Function DateTimeIsDateTime(ByVal pTag As Integer, ByVal pMonat As Integer, ByVal pJahr As Integer, ByVal pStunde As Integer, ByVal pMinute As Integer, ByVal pSekunde As Single, ByVal pUpdate As Boolean) As Boolean
        DateTimeIsDateTime = False
        Dim SekundeInt As Integer = Int(pSekunde)
        Dim yearOzero As Boolean
        ' System.Date only accepts years 1 to 9999, so year 0 is checked as year 1 and written
        ' back as 0.
        If pJahr = 0 Then
            yearOzero = True
            pJahr = 1
        End If
        Try
            ' Fractions of a second are truncated by Int before the check.
            Dim myDate As New Date(pJahr, pMonat, pTag, pStunde, pMinute, SekundeInt)
            DateTimeIsDateTime = True
            If pUpdate = True Then
                Day = myDate.Day
                Month = myDate.Month
                Year = myDate.Year
                Hour = myDate.Hour
                Minute = myDate.Minute
                Second = myDate.Second
                If yearOzero = True Then Year = 0
            End If
        Catch ex As Exception
            mDebug.Logfile("clDateTime\DateTimeIsDateTime", "Exception: " + ex.Message, 2)
            DateTimeIsDateTime = False
        End Try
    End Function
    Public Function DateTimeIsTimeString(ByVal pString As String, ByVal pUpdate As Boolean) As Boolean
        DateTimeIsTimeString = False
        Dim myTime As Date
        Dim s As String
        Dim negative As Boolean
        ' Left also takes an empty text, which then goes to Date.Parse like any other.
        If Left(pString, 1) = "-" Then
            negative = True
            pString = pString.Substring(1, pString.Length - 1)
        End If
        ' Today's date is put in front only so that Date.Parse reads the text as a time of day.
        s = Date.Today & " " & pString
        Try
            myTime = Date.Parse(s)
            DateTimeIsTimeString = True
            If pUpdate = True Then
                Hour = myTime.Hour
                Minute = myTime.Minute
                Second = myTime.Second
            End If
        Catch ex As Exception
            mDebug.Logfile("clDateTime\DateTimeIsTimeString 1", "Exception: " + ex.Message, 2)
            DateTimeIsTimeString = False
        End Try
        ' The minus sign applies only to Hour, and only when Hour was just set from the text;
        ' Minute and Second stay positive.
        If negative And pUpdate And DateTimeIsTimeString Then
            Hour = -Hour
        End If
    End Function
    Public Function DateTimeIsTimeString(ByVal pString As String, ByRef pHour As Integer, ByRef pMinute As Integer, ByRef pSecond As Integer) As Boolean
        DateTimeIsTimeString = False
        Dim myTime As Date
        Dim s As String
        Dim negative As Boolean
        If Left(pString, 1) = "-" Then
            negative = True
            pString = pString.Substring(1, pString.Length - 1)
        End If
        s = Date.Today & " " & pString
        Try
            myTime = Date.Parse(s)
            DateTimeIsTimeString = True
            pHour = myTime.Hour
            pMinute = myTime.Minute
            pSecond = myTime.Second
        Catch ex As Exception
            mDebug.Logfile("clDateTime\DateTimeIsTimeString 2", "Exception: " + ex.Message, 2)
            DateTimeIsTimeString = False
        End Try
        If negative Then
            pHour = -pHour
        End If
    End Function
    Public Sub CalcCaldat()
        ' Berechnet aus dem Julianischem Datum die Zeit im gregorianischen Kalender.
        Dim lngAlpha, dblA As Double
        Dim WEB, dblB, intE As Integer
        Dim temp, dblZaehl As Double
        Const CsJL = 2299161          'Der 15.10.1582 im greg. KalXE
        Const BigMVAL = 1867216.25 'Umrechungs Konstante
        Try

            ' The offset turns the stored UT value into local time, so both the calendar choice
            ' and the date fields follow local clock time. CalcJD subtracts the same
            ' OffsetTotal/24, so a round trip returns the same fields.
            Dim JDPlus As Double = JD + (OffsetTotal / 24.0) 'Es wird mit JD+OFFSET gerechnet (weil es sich um Ortszeit handelt und daher die historischen Zeitzonenunterschiede auch berücksichtigt werden müssen, und somit die Nacht vor dem 15.10.1582 0000 julianisch viele Bewohner/Usern weniger in den Julianischen Kalender kommt, als die gleiche Nacht im bürgerlichen Kalender (oder Sonnenstandkalender)
            ' Julian days begin at noon, so adding 0.5 and flooring gives the day number of the
            ' local civil day.
            dblA = Math.Floor(JDPlus + 0.5)

            '***** Gregorianisch oder Julianisch? *****
            If (AutoKalender And dblA < CsJL) Or Not AutoKalender And Kalender = cCalenderJulian Then
                'julianisch
                lngAlpha = dblA + 1524
                ' With AutoKalender on, Kalender is overwritten here as a result; with it off,
                ' Kalender is read as the input that picks the formula.
                Kalender = cCalenderJulian
            Else
                'gregorianisch
                WEB = Fix((dblA - BigMVAL) / 36524.25)
                ' Gregorian correction for the centuries skipped as leap years since the calendar
                ' switch.
                lngAlpha = dblA + (WEB - Fix(WEB / 4)) + 1525
                Kalender = cCalenderGregorian
            End If
            '***** Tage, Monate, Jahreszahl ermitteln *****
            dblB = Fix((lngAlpha - 122.1) / 365.25)
            dblZaehl = 365.0 * dblB + Fix(dblB / 4)
            intE = Fix((lngAlpha - dblZaehl) / 30.6001)
            Day = Fix(lngAlpha - dblZaehl + 0.5) - Fix(30.6001 * intE)  'Tage
            Month = intE - 1 - 12 * Fix(intE / 14) 'Monate
            Year = dblB - 4715 - Fix((7 + Month) / 10) '"Jahre" werden ohne Null gezählt.
            '***** Stunden, Minuten, Sekunden ermitteln *****
            temp = 24 * (JDPlus + 0.5 - dblA) 'Stunden ankommazahl umrechnen
            ' A negative year is stored as its absolute value with vorChr set; CalcJD negates it
            ' again when vorChr is true.
            If Year < 0 Then
                Year = -Year   'Es wird mit positiven Zahlen gerechnet..
                vorChr = True
            Else
                vorChr = False
            End If
            'Stunden in Stunden und Minuten umrechnen.
            Hour = Fix(temp)
            temp = (temp - Hour) * 60
            Minute = Fix(temp)
            temp = (temp - Minute) * 60
            Second = Fix(temp)
        Catch ex As Exception
            MessageBox.Show("Calculation Error in clDateTime.CalcCaldat: " + ex.Message + vbNewLine + "jd: " + JD.ToString + "; kalender:" + Kalender.ToString, "Calculation Error in clDateTime.CalcCaldat")
            ' After an error the fields are reset to 1.1.2015 12:00 with offset 1 and JD is
            ' recomputed from them, so JD and the fields agree again.
            OffsetTotal = 1
            Day = 1
            Month = 1
            Year = 2015
            Hour = 12
            Minute = 0
            Second = 0
            CalcJD()
        End Try
    End Sub
    Public Sub CalcJD()
        ' CALCULATES THE JULIAN DAY GIVEN THE DATE DAY, MONTH, YEAR.
        ' If the date is January 1 or 2, you must take the
        ' preceding year and month as 13 and 14, respectively.
        Dim dblmonth As Integer
        Dim change As Double
        Dim temp As Double
        Dim dblhour As Double
        Dim dblyear As Integer
        Dim intB As Integer
        'Monate und Tage, die unter 1 stehen müssen auf die Werte der nächtsgrößeren Einheit "übertragen" werden.
        dblmonth = Month
        dblhour = Second / 60 'Sekunden im Dezimalbruch umrechnen
        dblhour = (dblhour + Minute) / 60 'Minuten und (Sekunden) im Dezimalbruch umrechnen
        dblhour = dblhour + Hour 'Stunden einbeziehen (der Dezimalbruch beschreibt also Stunden, Minuten und Sekunden)
        If vorChr Then
            dblyear = -Year
        Else
            dblyear = Year
        End If
        ' Date packed as yyyymmdd, e.g. 4.10.1582 gives 15821004, the last day that counts as
        ' Julian. It uses the month before the January/February shift below.
        change = 10000.0 * Year + 100.0 * dblmonth + Day
        ' January and February count as months 13 and 14 of the previous year, so any leap day
        ' falls at the end of the counted year.
        If dblmonth <= 2 Then
            dblmonth = dblmonth + 12
            dblyear = dblyear - 1
        End If
        ' Julian date formula for the Julian Calendar (O.S. 1582 Oct. 4) and
        ' Gregorian Calendar (N.S. 1582 Oct. 15)
        If (AutoKalender And change <= 15821004) Or Not AutoKalender And Kalender = cCalenderJulian Then
            intB = -2 + Fix((dblyear + 4716) / 4) - 1179
            Kalender = cCalenderJulian
        Else
            intB = Fix(dblyear / 400) - Fix(dblyear / 100) + Fix(dblyear / 4)
            Kalender = cCalenderGregorian
        End If
        change = 365.0 * dblyear - 679004
        temp = change + intB + Fix(30.6001 * (dblmonth + 1)) + Day + dblhour / 24
        ' Worked example, Gregorian, offset 0: 1.1.2000 12:00 gives 50631 + 484 + 428 + 1 + 0.5 =
        ' 51544.5, and adding 2400000.5 gives JD 2451545.0.
        JD = temp + 2400000.5 - OffsetTotal / 24.0
    End Sub
    Public Function MJD() ' = Modifiziertes Juliani.Datum
        ' For example, JD 2451545.0 gives 51544.5.
        MJD = JD - 2400000.5
    End Function
    Public Function StrTime(Optional pSecond As Boolean = True) As String
        Try
            Dim tmpTime As DateTime
            tmpTime = New Date(Year, Month, Day, Hour, Minute, Second)
            StrTime = tmpTime.TimeOfDay.ToString
        Catch ex As Exception
            StrTime = "00:00:00"
        End Try
        If pSecond = False Then StrTime = StrTime.Substring(0, 5)
    End Function
    Public Function StrTime(ByVal pHourFraction As Single) As String 'String aus floating Point Zeitanteil "Stunden" erstellen
        Dim hourPart As Integer
        Dim minutePart As Integer
        Dim secondPart As Integer
        Dim sign As String = If(pHourFraction < 0, "-", "")
        ' For example, 1.5 gives "01:30:00" and -5.5 gives "-05:30:00". Seconds are rounded,
        ' while hours and minutes are floored.
        pHourFraction = Math.Abs(pHourFraction)
        hourPart = Math.Floor(pHourFraction)
        pHourFraction = (pHourFraction - hourPart) * 60
        minutePart = Math.Floor(pHourFraction)
        pHourFraction = (pHourFraction - minutePart) * 60
        secondPart = Math.Round(pHourFraction)
        StrTime = sign & Format(hourPart, "00") & ":" & Format(minutePart, "00") & ":" & Format(secondPart, "00")
    End Function
    Public Function StrDate(ByVal pDay As Integer, ByVal pMonth As Integer, ByVal pYear As Integer, Optional ByVal pInclYear As Boolean = True, Optional ByVal pInclWeekday As Boolean = False) As String
        Dim s As String = ""
        Try
            Dim yearOzero As Boolean = False
            ' Year 0 is formatted as 9999, which Date accepts, and the text is then changed to
            ' "0000".
            If pYear = 0 Then
                yearOzero = True
                pYear = 9999
            End If
            s = New Date(pYear, pMonth, pDay).Date.ToString("d")
            ' Keeping 5 characters drops the year only in cultures whose short date ends with the
            ' year, as "dd.MM.yyyy" does.
            If pInclYear = False Then s = s.Substring(0, 5)
            If yearOzero Then
                s = s.Replace("9999", "0000")
            End If
        Catch ex As Exception
            mDebug.Logfile("clDateTime\StrDate", "Invalid date: d/m/y: " + pDay.ToString + "/" + pMonth.ToString + "/" + pYear.ToString, 1)
            s = ""
        End Try
        If pInclWeekday Then
            s = mTexts.STxt(mTexts.eTxt.WeekDay, New Date(pYear, pMonth, pDay).DayOfWeek) + ", " + s
        End If
        StrDate = s
    End Function
    Public Function StrDate(Optional ByVal pInclYear As Boolean = True, Optional ByVal pInclWeekday As Boolean = False) As String
        StrDate = StrDate(Day, Month, Year, pInclYear, pInclWeekday)
    End Function
    Public Function GetMonthname(pMonth As Integer, pShort As Boolean) As String
        If pMonth < 1 Or pMonth > 12 Then Return ""
        Dim s As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.GetMonthName(pMonth)
        If pShort Then s = s.Substring(0, 1)
        Return s
    End Function
    Public Function GetDayname(pShort As Boolean) As String
        Dim s As String
        s = mTexts.STxt(mTexts.eTxt.WeekDay, DayOfWeek)
        If pShort Then s = s.Substring(0, 1)
        Return s
    End Function
    ''' <summary>
    ''' Needs Year in the range 1 to 9999; vorChr is not taken into account.
    ''' </summary>
    Public Function DayOfWeek() As System.DayOfWeek
        Dim tempdate As System.DateTime
        tempdate = New Date(Year, Month, Day)
        Return tempdate.DayOfWeek
    End Function
    Public Function IsDateValid() As Boolean
        ' Checks ranges only; the day is not compared with the length of the month, so 31 passes
        ' for February.
        If Day <= 0 Or Day > 31 Or Month <= 0 Or Month > 12 Or Hour < 0 Or Hour > 23 Or Minute < 0 Or Minute > 59 Or Second < 0 Or Second > 59 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function ConvToSystemDateTime() As Date
        Try
            ConvToSystemDateTime = New Date(Year, Month, Day, Hour, Minute, Second)
        Catch
            'Fehler abfangen...
            mDebug.Logfile("Fehler bei Datumsumwandlung clDateTime.ConvToSystemDateTime", 0)
            ' On failure the result is Date(0), which is 1.1.0001 00:00.
            ConvToSystemDateTime = New Date(0)
        End Try
    End Function
    ''' <summary>
    ''' Copies every public field into pTargetDateTime; _TimeIsSet is not copied.
    ''' </summary>
    Public Sub CloneItem(pTargetDateTime As clDateTime)
        'Wird mit pTargetDateTime als Zielobjekt gerufen...
        pTargetDateTime.Day = Day
        pTargetDateTime.Month = Month
        pTargetDateTime.Year = Year
        pTargetDateTime.vorChr = vorChr
        pTargetDateTime.DateString = DateString
        pTargetDateTime.Hour = Hour
        pTargetDateTime.Minute = Minute
        pTargetDateTime.Second = Second
        pTargetDateTime.JD = JD
        pTargetDateTime.Kalender = Kalender
        pTargetDateTime.AutoKalender = AutoKalender
        pTargetDateTime.SommerzeitAutomatik = SommerzeitAutomatik
        pTargetDateTime.Sommerzeit = Sommerzeit
        pTargetDateTime.OffsetTotal = OffsetTotal
        pTargetDateTime.ProgressionRichtung = ProgressionRichtung
    End Sub
    Public Function DateTimeIsDateString(ByVal pStringDate As String) As Boolean
        DateTimeIsDateString = False
        Dim myDate As Date
        Try
            myDate = Date.Parse(pStringDate)
            DateTimeIsDateString = True
            Day = myDate.Day
            Month = myDate.Month
            Year = myDate.Year
        Catch ex As Exception
            DateTimeIsDateString = False
        End Try
    End Function
#End Region


#Region "Sommerzeitermittlung"
    Public Sub TimezoneDLS()
        Dim dls As System.Globalization.DaylightTime
        dls = TimeZone.CurrentTimeZone.GetDaylightChanges(1999)
        Dim i As TimeZoneInfo
        i = TimeZoneInfo.FindSystemTimeZoneById("Central Europe Standard Time")
        Dim timezones As System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInfo)
        timezones = TimeZoneInfo.GetSystemTimeZones

        For Each tz As TimeZoneInfo In timezones
            Dim t() As System.TimeZoneInfo.AdjustmentRule
            t = tz.GetAdjustmentRules
        Next

    End Sub
#End Region
#End Region


End Class

Partial Public Class AquariusStart


    Private Sub AquariusStart_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
        Me.InitializeComponent()

        'Lizenz
        If mLicense.LicenseType = mLicense.eLicense.Beta Or mLicense.LicenseType = mLicense.eLicense.BetaExpired Then
            ' Both Beta and BetaExpired show the end date, which is always formatted as dd.MM.yyyy
            ' whatever the culture.
            LabLicenseType.Content = "Beta Testphase bis " & mLicense.BetaEnddate.ToString("dd.MM.yyyy")
        Else
            LabLicenseType.Content = mLicense.LicenseName()
        End If
        LabLicenseVersion.Content = "V " & mUpdate.GetMainVersion


    End Sub
End Class
