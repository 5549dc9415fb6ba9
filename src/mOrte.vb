''' <summary>
''' Place helpers. The lookups open the location database on first use, so callers need not call
''' Initialize themselves.
''' </summary>
Module mOrte
    Private _Initialized As Boolean = False

    ''' <summary>
    ''' initialisiert die Orte-Database; muss einmal ausgeführt werden
    ''' </summary>
    Friend Sub Initialize()
        locationInitialize()
        ' The flag is set only after locationInitialize returns, so an initialization that throws
        ' is tried again on the next lookup.
        _Initialized = True
    End Sub

    ''' <summary>
    ''' holt die Daten des Ortes mit der angegebenen ID in OrtResultItem
    ''' </summary>
    ''' <param name="OrtID">Ort-ID des gewünschten Ortes</param>
    ''' <returns>Ergebnis von locationGetID</returns>
    Friend Function OrtGetID(ByVal OrtID As Integer, ByRef OrtResultItem As OrtItem) As Integer
        If _Initialized = False Then Initialize()
        Return locationGetID(OrtID, OrtResultItem)
    End Function

    ''' <summary>
    ''' initialisiert die Aufzählung der Orte in der ComboBox pComboBox mit den Orten des Landes pCountryCode
    ''' </summary>
    ''' <param name="pCountryCode">Country-Code des Landes der aktuell gewählten Orte</param>
    ''' <param name="pComboBox">ComboBox, in der die Orte ausgewählt werden können</param>
    ''' <param name="pSelectedOrt">ID des markierten Ortes</param>
    Friend Sub OrtFillCombo(ByVal pCountryCode As String, pComboBox As System.Windows.Controls.ComboBox, ByVal pSelectedOrt As Integer)
        If _Initialized = False Then Initialize()
        locationFillCombo(pCountryCode, pComboBox, pSelectedOrt)
    End Sub

    ''' <summary>
    ''' Example: 12.5 gives "12° 30'". Math.Floor rounds toward minus infinity, so -12.5 gives "-13°
    ''' 30'".
    ''' </summary>
    Friend Function GradMinuteString(ByVal wert As Double) As String
        Dim grad As Integer
        Dim minute As Integer
        Dim result As String

        grad = Math.Floor(wert)
        minute = ((wert - grad) * 60)
        If minute = 60 Then grad = grad + 1 : minute = 0
        result = grad.ToString("##0") & "° " & minute.ToString("00") & "'"
        Return result
    End Function

    ''' <summary>
    ''' 180° of longitude map to 12 hours, which is 15° per hour. Example: 7.5 gives "-00:30:00".
    ''' Each part is truncated, not rounded.
    ''' </summary>
    Friend Function OrtLength_to_Timestring(ByVal l As Single) As String
        Dim uhr, min, sek As Integer
        Dim ac As String
        ac = ""
        ' Positive longitudes get a leading minus. Zero and negative values get no sign.
        If l > 0 Then ac = "-"
        Dim erg As Single
        erg = Math.Abs(l) / 180 * 12
        uhr = Int(erg)
        erg = (erg - uhr) * 60
        min = Int(erg)
        erg = (erg - min) * 60
        sek = Int(erg)
        OrtLength_to_Timestring = ac & Format$(uhr, "00") + ":" & Format$(min, "00") + ":" & Format$(sek, "00")

    End Function

    ''' <summary>
    ''' Accepts "deg° min'" or "deg min". Example: "12° 30'" gives 12 + 30/60 = 12.5.
    ''' </summary>
    Friend Function ConvStringToGrad(ByVal Inp As String) As Single
        Dim j As Integer
        Dim a As String
        Dim gr As Integer, mi As Integer
        j = InStr(1, Inp, "°")
        ' The input must contain "°" or a space. Otherwise j stays 0, Left$ is called with length
        ' -1, and it throws.
        If j = 0 Then j = InStr(1, Inp, " ")
        a = Left$(Inp, j - 1)
        If a <> "" Then gr = Val(a) Else gr = 0
        a = Right$(Inp, Len(Inp) - j)
        j = InStr(1, a, "'")
        If j <> 0 Then a = Left$(a, j - 1)
        If a <> "" Then mi = Math.Abs(Val(a)) Else mi = 0
        ' Allowed ranges are degrees -360..360 and minutes 0..59. Anything else throws.
        If gr < -360 Or gr > 360 Or mi < 0 Or mi > 59 Then
            Throw New Exception("Invalid Value for Grad/Minute")
        End If
        ConvStringToGrad = gr + (mi / 60.0#)
    End Function

    ''' <summary>
    ''' Copies the fields one by one into an existing target. A field added to OrtItem is not copied
    ''' unless it is added here.
    ''' </summary>
    Friend Sub CloneOrtItem(pTargetItem As OrtItem, pSourceItem As OrtItem)
        pTargetItem.OrtID = pSourceItem.OrtID
        pTargetItem.Name = pSourceItem.Name
        pTargetItem.AltName = pSourceItem.AltName
        pTargetItem.Laenge = pSourceItem.Laenge
        pTargetItem.Breite = pSourceItem.Breite
        pTargetItem.CountryCode = pSourceItem.CountryCode
        pTargetItem.TimezoneOffset = pSourceItem.TimezoneOffset
        pTargetItem.UseManualOffset = pSourceItem.UseManualOffset
        pTargetItem.ManualOffset = pSourceItem.ManualOffset
        pTargetItem.Priority = pSourceItem.Priority
        pTargetItem.Region = pSourceItem.Region
    End Sub
End Module
