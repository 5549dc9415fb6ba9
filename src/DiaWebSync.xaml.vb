Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Net
Imports System.IO
Imports System.Text

''' <summary>
''' Synchronizes the local chart database with an account on a web server and lets the user
''' register, update, recover or delete that account. The constructor restores stored credentials
''' and loads every chart whose HoroscopeType is 1 into _HoroskopList. comStartSync_Click then runs
''' a fixed sequence: reset every Action, purge marked charts, log in ("SO"), upload charts that
''' have no web ID, fetch the server list ("AR"), run ExecuteActions, send "FI", purge again and
''' commit. Each request passes through SendWebRequest, which builds an underscore-joined "P1_"
''' payload, posts it and hands the reply to ProcessWebResult; that method dispatches on the prefix.
''' The Action field of each list element carries decisions from one phase to the next, and
''' ErrorCancel, set mainly by IsError, stops the sequence between phases.
''' </summary>
Public Class DiaWebSync
	''' <summary>
	''' With both flags False, as initialized here, SendWebRequest adds noenc and noshuffle query
	''' parameters and posts the payload unscrambled; ProcessWebResult reads the flags again to undo
	''' the same steps on the reply.
	''' </summary>
	Private doEncrypt As Boolean = False
	Private doShuffle As Boolean = False
	''' <summary>
	''' Cleared at the start of each sync run. IsError and the AR parsing failures set it;
	''' comStartSync_Click checks it after the SO and AR requests, and ExecuteActions checks it
	''' after every chart.
	''' </summary>
	Private ErrorCancel As Boolean = False
	''' <summary>
	''' Holds the new password between the UA/CP button click and ProcessWebResult, which stores it
	''' only when the server reply contains no error.
	''' </summary>
	Private _saveText As String
	''' <summary>
	''' The server exchanges numbers with a point as the decimal separator, but CDbl/CSng parse by
	''' the current culture. ProcessOneLine therefore swaps "." for this separator before
	''' converting; for example "47.3769" becomes "47,3769" under a comma culture.
	''' </summary>
	Private Dezimalkomma As String
	''' <summary>
	''' List positions double as identifiers: BuildAuswahl stores them in CheckBox.Tag, and
	''' WriteHoroskop and SendWeb take them as indexes. Elements may only be appended
	''' (ProcessOneLine does this), never removed or reordered, while the window is open.
	''' </summary>
	Private _HoroskopList As New List(Of cHorElement)

	''' <summary>
	''' The sendWeb* values choose the I_/U_/D_ prefix in ConvString. The PC* values make
	''' ExecuteActions write to or delete from the local database. "initial" means no decision was
	''' reached, and ExecuteActions uploads such a chart when its doSync is set.
	''' </summary>
	Public Enum eAction As Integer
		initial = 0
		doNothing = 1
		sendWebInsert = 2
		sendWebUpdate = 3
		sendWebDelete = 4
		PCInsert = 5
		PCUpdate = 6
		PCNew = 7
		PCDelete = 8
	End Enum

	''' <summary>
	''' Fills the account fields from stored parameters. The user name and password are stored
	''' through EncryptText, so they are decrypted here; the e-mail address is stored as plain text.
	''' Then the chart list is built behind a wait cursor.
	''' </summary>
	Public Sub New()
		' Dieser Aufruf ist für Designer erforderlich.
		InitializeComponent()
		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
		InitLanguage()
		Dezimalkomma = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
		' The same stored user name goes into both tabs. The registration password stays empty, so
		' every account action requires the user to type it again.
		TextBoxUsername.Text = DecryptText(mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncUser, ""), False)
		TextBoxPassword.Password = DecryptText(mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncPW, ""), False)
		TextBoxRegisterUsername.Text = DecryptText(mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncUser, ""), False)
		TextBoxRegisterPassword.Password = ""
		TextBoxRegisterEmail.Text = mParameter.ParameterHorGetString(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncEmail, "")

		' DoEvents pumps the message queue so the wait cursor is drawn before BuildHoroskopList
		' blocks the UI thread.
		Me.Cursor = Input.Cursors.Wait
		System.Windows.Forms.Application.DoEvents()
		Dim mySuccess As Boolean = BuildHoroskopList()
		Me.Cursor = Input.Cursors.Arrow
		If mySuccess = False Then
			MessageBox.Show("Error during initialization of chart list", "DiaWebSync.New")
		End If
	End Sub

	''' <summary>
	''' The order of steps matters. New charts must be uploaded before the AR request so that the
	''' server's list already contains them. ExecuteActions depends on the Actions that the AR reply
	''' assigned.
	''' </summary>
	Private Sub comStartSync_Click(sender As Object, e As RoutedEventArgs) Handles comStartSync.Click
		ErrorCancel = False
		' Or evaluates both sides; either field being shorter than three characters stops the run
		' before any request is sent.
		If (TextBoxUsername.Text.Length < 3 Or TextBoxPassword.Password.Length < 3) Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgEnterRegAccountInfo), mTexts.Txt(mTexts.eTxt.Useraccount), MessageBoxButton.OK)
			TextBoxUsername.Focus()
			Exit Sub
		End If

		TextBoxOutput.Text = mTexts.Txt(mTexts.eTxt.MsgSyncStart) & vbCrLf
		TextBoxOutput.Text &= mTexts.Txt(mTexts.eTxt.MsgSyncInit) & " ..." & vbCrLf
		System.Windows.Forms.Application.DoEvents()
		' Clears Actions left from an earlier run in the same window. A chart that the AR reply
		' does not mention keeps "initial" and is uploaded by ExecuteActions if doSync is set.
		For I = 0 To _HoroskopList.Count - 1
			_HoroskopList(I).Action = eAction.initial
		Next

		Me.Cursor = Input.Cursors.Wait
		System.Windows.Forms.Application.DoEvents()
		' Called here with True and again at the end with False, and only after the later requests
		' have gone through.
		mDBServiceHoroskop.DeleteAllMarkedHoroskopes(True)
		Me.Cursor = Input.Cursors.Arrow

		System.Windows.Forms.Application.DoEvents()
		TextBoxOutput.Text &= mTexts.Txt(mTexts.eTxt.MsgSyncLoginServer) & " ..." & vbCrLf
		System.Windows.Forms.Application.DoEvents()
		' On success ProcessWebResult stores the entered credentials. A login error reply sets
		' ErrorCancel through IsError, and the check below then ends the run.
		SendWebRequest("SO", "")

		If (ErrorCancel = True) Then
			Exit Sub
		End If

		' Each uploaded chart is marked sendWebInsert. When the AR reply lists it, ProcessOneLine
		' recognizes that mark, adopts the server's web ID and switches the chart to PCUpdate.
		SendNewHoroskopesToWeb()
		TextBoxOutput.Text &= mTexts.Txt(mTexts.eTxt.MsgSyncGetHoroscopes) & " ..." & vbCrLf

		SendWebRequest("AR", "")
		If (ErrorCancel = True) Then
			Exit Sub
		End If

		' Performs the local writes and uploads decided while ProcessOneLine handled the AR
		' records.
		ExecuteActions()

		' ProcessWebResult has no branch for "FI", so the reply body is discarded.
		SendWebRequest("FI", "")
		' final step: if everythings worked fine, delete marked horoscope data which previously where needed 
		mDBServiceHoroskop.DeleteAllMarkedHoroskopes(False)

		mDBServiceHoroskop.commit()
	End Sub

	''' <summary>
	''' A WebID of 0 means the server has never assigned an ID, so such charts are sent as inserts.
	''' Charts with doSync turned off are skipped.
	''' </summary>
	Private Sub SendNewHoroskopesToWeb()
		System.Windows.Forms.Application.DoEvents()
		For I = 0 To _HoroskopList.Count - 1
			If (_HoroskopList(I).WebID = 0 And _HoroskopList(I).doSync = True) Then
				_HoroskopList(I).Action = eAction.sendWebInsert
				SendWeb(I)
			End If
		Next
	End Sub

	''' <summary>
	''' Every request has the layout P1_prefix_user_password_serial_payload_fill. The credentials
	''' always come from TextBoxUsername and TextBoxPassword, which is why the account buttons copy
	''' the registration fields into them first.
	''' </summary>
	Private Sub SendWebRequest(pPrefix As String, pRequestString As String)
		Dim myUrl As String
		Dim request As HttpWebRequest
		Dim requestStream As StreamWriter
		Dim responseStream As Stream
		Dim reader As StreamReader
		Dim answer As String
		Dim feedback As String
		Dim isEnde As Boolean = False
		Dim myRequest As String
		Dim requestString As String

		' Query parameters depend on the flags. Both False gives "?noenc=t&noshuffle=t".
		' Encryption without shuffling gives "?noshuffle=t". With both True nothing is appended.
		myUrl = My.Settings.SyncURL
		If doEncrypt = False Then
			myUrl &= "?noenc=t"
			If doShuffle = False Then
				myUrl &= "&noshuffle=t"
			End If
		Else
			If (doShuffle = False) Then
				myUrl &= "?noshuffle=t"
			End If
		End If
		request = HttpWebRequest.Create(myUrl)
		request.Method = "POST"
		request.ContentType = "application/x-www-form-urlencoded"
		' An underscore is added to a non-empty payload. Prefix "RE" with payload "a@b" yields
		' "P1_RE_user_pw_serial_a@b__fill"; an empty payload yields "..._serial__fill".
		If (pRequestString.Length > 0) Then
			pRequestString &= "_"
		End If
		myRequest = "P1_" & pPrefix & "_" & TextBoxUsername.Text & "_" & TextBoxPassword.Password & "_" & mLicense.Seriennummer & "_" & pRequestString & "_fill"
		requestString = BuildRequestString(myRequest)

		answer = String.Empty
		feedback = String.Empty
		isEnde = False
		Try
			requestStream = New StreamWriter(request.GetRequestStream(), System.Text.Encoding.ASCII)
			requestStream.Write(requestString)
			requestStream.Close()
			responseStream = request.GetResponse().GetResponseStream()
			reader = New StreamReader(responseStream)
			' StreamReader.ReadLine returns Nothing at the end of the stream. The VB "="
			' comparison also treats an empty line as Nothing, so reading stops at the first blank
			' line. Lines are joined without separators.
			Do Until isEnde = True
				answer = reader.ReadLine()
				If (answer = Nothing) Then
					isEnde = True
				Else
					feedback &= answer
				End If
			Loop
		Catch ex As Exception
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncConnectionError) & ": " & ex.Message, mTexts.Txt(mTexts.eTxt.MsgSyncConnection), MessageBoxButton.OK)
			Exit Sub
		End Try

		System.Windows.Forms.Application.DoEvents()
		' DoEvents lets the output box repaint before the possibly long reply processing.
		ProcessWebResult(pPrefix, feedback)
	End Sub

	''' <summary>
	''' Shuffling swaps each pair of characters: "P1_SO" becomes "1PS_". The loop steps by two up to
	''' Length - 2, so with an odd length the last character is not copied. ProcessWebResult applies
	''' the same swap to undo it.
	''' </summary>
	Private Function BuildRequestString(pRequest As String) As String
		Dim myNewPart As String = ""
		Dim myString As String = ""

		If doShuffle = True Then
			For I = 0 To pRequest.Length - 2 Step 2
				myNewPart &= pRequest.Substring(I + 1, 1) & pRequest.Substring(I, 1)
			Next
		Else
			myNewPart = pRequest
		End If

		If (doEncrypt = True) Then
			myString = mUpdate.EncryptText(myNewPart, False)
		Else
			' Unencrypted payloads are sent as the form field syncreq. Encrypted payloads go out
			' as the bare output of EncryptText.
			myString = "&syncreq=" & myNewPart
		End If

		Return (myString)
	End Function

	''' <summary>
	''' Dispatches on the request prefix. Account prefixes (RE, UA, CP, PR, SO, DR) only check for
	''' an error marker and then update stored parameters and fields. Any other prefix except FI is
	''' decoded, and only AR is parsed further.
	''' </summary>
	Private Sub ProcessWebResult(pPrefix As String, pResponse As String)
		Dim mySuccess As Boolean = False
		Dim myParts() As String

		' Keeps the text that follows the first "<body>" tag of the HTML reply.
		pResponse = pResponse.Substring(Math.Max(pResponse.IndexOf("<body>") + 6, 0))

		If (pPrefix = "WR") Then
			' written response
			If IsError(pResponse) = True Then
				Exit Sub
			End If
		ElseIf (pPrefix = "RE") Then
			If IsError(pResponse) = False Then
				MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncAccountCreated))
				TextBoxUsername.Text = TextBoxRegisterUsername.Text
				TextBoxPassword.Password = TextBoxRegisterPassword.Password
				' Only the last of the three parameter writes passes True; the first two pass
				' False.
				mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncUser, EncryptText(TextBoxUsername.Text, False), False)
				mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncPW, EncryptText(TextBoxPassword.Password, False), False)
				mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncEmail, TextBoxRegisterEmail.Text, True)
			Else
				Exit Sub
			End If
		ElseIf (pPrefix = "UA" Or pPrefix = "CP") Then
			If IsError(pResponse) = False Then
				MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncAccountUpdated))
				TextBoxPassword.Password = _saveText
				TextBoxRegisterPassword.Password = _saveText
				mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncPW, EncryptText(_saveText, False), False)
				mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncEmail, TextBoxRegisterEmail.Text, True)
			Else
				Exit Sub
			End If
		ElseIf (pPrefix = "PR") Then
			If IsError(pResponse) = False Then
				MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncPasswordSent))
			Else
				Exit Sub
			End If
		ElseIf (pPrefix = "SO") Then
			If IsError(pResponse) = False Then
				mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncUser, EncryptText(TextBoxUsername.Text, False), False)
				mParameter.ParameterHorWrite(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncPW, EncryptText(TextBoxPassword.Password, False), True)
			Else
				Exit Sub
			End If
		ElseIf (pPrefix = "DR") Then
			If IsError(pResponse) = False Then
				MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncAccountDeleted))
				TextBoxOutput.Text = mTexts.Txt(mTexts.eTxt.MsgSyncAccountDeleted) & ": " & TextBoxRegisterUsername.Text & vbCrLf
				mParameter.ParameterDelete(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncUser, False)
				mParameter.ParameterDelete(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncPW, False)
				mParameter.ParameterDelete(mParameter.eParameterType.Unspecified, 0, 0, mParameter.eParameterID.PARIDCommon_SyncEmail, True)
				TextBoxUsername.Text = ""
				TextBoxPassword.Password = ""
				TextBoxRegisterUsername.Text = ""
				TextBoxRegisterPassword.Password = ""
				TextBoxRegisterEmail.Text = ""
			Else
				Exit Sub
			End If
		ElseIf (pPrefix <> "FI") Then
			If (IsError(pResponse) = True) Then
				Exit Sub
			Else
				Dim myLineIndex As Integer
				Dim myPos As Integer
				Dim myLine As String
				Dim myPlain As String

				' Reverses BuildRequestString: first decrypt, then swap character pairs back.
				If (doEncrypt = True) Then
					myPlain = DecryptText(pResponse, False)
				Else
					myPlain = pResponse
				End If
				pResponse = ""
				If (doShuffle = True) Then
					For I = 0 To myPlain.Length - 2 Step 2
						pResponse &= myPlain.Substring(I + 1, 1) & myPlain.Substring(I, 1)
					Next
				Else
					pResponse = myPlain
				End If

				' Checked a second time on the decoded text, because an encoded reply can hide its
				' error marker from the first check.
				If IsError(pResponse) = True Then
					Exit Sub
				End If

				' The record list starts after the first "#". Each record ends with a literal
				' "\\", and the next record begins after the next "#". For example "#A#B\\#C#D\\"
				' yields "A#B" and then "C#D". Processing stops when no separator follows, when
				' the separator is at position 0, or after 500 records.
				If (pPrefix = "AR") Then
					myLineIndex = 0
					pResponse = pResponse.Substring(pResponse.IndexOf("#") + 1)
					Do Until mySuccess = True Or myLineIndex >= 500
						myPos = pResponse.IndexOf("\\")
						If (myPos > 0) Then
							myLine = pResponse.Substring(0, myPos)
							myParts = myLine.Split("#"c)
							If (myParts Is Nothing) Then
								TextBoxOutput.Text &= "Invalid server answer 1"
								Exit Sub
							ElseIf (myParts.Length < 18 And myParts.Length <> 6) Then
								TextBoxOutput.Text &= "Invalid server answer 2; Number of elements: " & myParts.Length
								Exit Sub
							Else
								Try
									' A record that fails validation is only logged and parsing
									' goes on. An exception, however, sets ErrorCancel and
									' abandons the rest of the list. Development builds log the
									' raw record.
									If (ProcessOneLine(myParts) = False) Then
										If (mLicense.isDevelopmentVersion = True) Then
											TextBoxOutput.Text &= myLine & " -> " & mTexts.Txt(mTexts.eTxt.ErrorCap) & vbCrLf
										Else
											TextBoxOutput.Text &= mTexts.Txt(mTexts.eTxt.MsgSyncAnswerError) & vbCrLf
										End If
									End If
								Catch ex As Exception
									If (mLicense.isDevelopmentVersion = True) Then
										TextBoxOutput.Text &= myLine & " -> " & mTexts.Txt(mTexts.eTxt.ErrorCap) & vbCrLf & ex.Message
									Else
										TextBoxOutput.Text &= mTexts.Txt(mTexts.eTxt.MsgSyncAnswerError) & vbCrLf
									End If
									ErrorCancel = True
									Exit Do
								End Try

								' Moves past the "\\" separator to the "#" that opens the next
								' record. If no "#" follows, the list is finished.
								If pResponse.IndexOf("#", myPos + 1) >= 0 Then
									pResponse = pResponse.Substring(pResponse.IndexOf("#", myPos + 1) + 1)
								Else
									mySuccess = True
								End If

								myLineIndex = myLineIndex + 1
							End If
						Else
							mySuccess = True
						End If
					Loop
				Else
					' Any decoded reply for a prefix other than AR is shown as an error (first 200
					' characters) and stops the run.
					MessageBox.Show("Error during Web Request: " & pResponse.Substring(0, Math.Min(pResponse.Length, 200)))
					ErrorCancel = True
					Exit Sub
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' In-memory snapshot of one chart that merges person, date and place data. BuildHoroskopList
	''' fills it from the database and ProcessOneLine fills it from a server record, so the two can
	''' be compared field by field.
	''' </summary>
	Private Class cHorElement
		''' <summary>
		''' 0 until the server has assigned an ID.
		''' </summary>
		Public WebID As Integer
		''' <summary>
		''' 0 for elements created from server records, and BuildAuswahl shows only elements with a
		''' positive PersonID.
		''' </summary>
		Public PersonID As Integer
		Public PersonIDMob As Integer
		Public HoroskopType As clHoroskop.eHoroskopType
		Public Anrede As Integer
		Public FirstName As String
		Public LastName As String
		Public HouseSystem As Integer
		Public isDeleted As Boolean
		Public Day As Integer
		Public Month As Integer
		Public Year As Integer
		Public Hour As Integer
		Public Minute As Integer
		Public Second As Integer
		Public BeforeChrist As Boolean
		Public Calendar As Integer
		Public DaylightSaving As Single
		Public DaylightSavingActive As Single
		Public ProgressionDirection As Integer
		Public OrtID As Integer
		Public OrtCountryCode As String
		Public OrtName As String
		Public OrtTimezone As Single
		Public OrtTimezoneUseManualOffset As Boolean
		Public OrtTimezoneManualOffset As Single
		Public OrtLatitude As Double
		Public OrtLongitude As Double
		''' <summary>
		''' Either empty or "D"; ConvString sets "D" whenever isDeleted is True.
		''' </summary>
		Public Flags As String
		''' <summary>
		''' ProcessOneLine turns this into a number in yyyyMMddHHmmss layout to compare it with the
		''' server's change stamp.
		''' </summary>
		Public LastUpdate As Date
		Public NoteText As String
		Public NoteTitle As String
		Public doSync As Boolean
		Public Action As eAction
		''' <summary>
		''' The row checkbox created by BuildAuswahl for this element, replaced on every rebuild.
		''' </summary>
		Public CheckBox As CheckBox

		''' <summary>
		''' With pWeb True, builds the WR payload: an action prefix followed by 20 "#"-separated
		''' fields in the same order ProcessOneLine reads them (web ID, person ID, mobile ID, type,
		''' names, signed date, time, country, place, latitude, negated longitude, timezone, DST
		''' automatic, DST, calendar, house system, flags, change stamp, note). With False, builds a
		''' readable one-line summary.
		''' </summary>
		Public Function ConvString(pWeb As Boolean) As String
			Dim myResult As String = ""

			If (pWeb) Then
				' Any Action other than the three sendWeb* values leaves the prefix empty.
				If (Action = eAction.sendWebInsert) Then
					myResult = "I_"
				ElseIf (Action = eAction.sendWebDelete) Then
					myResult = "D_"
				ElseIf (Action = eAction.sendWebUpdate) Then
					myResult = "U_"
				End If

				myResult &= WebID & "#" & PersonID & "#" & PersonIDMob & "#" & Format(CInt(HoroskopType), "0") & "#" & mUpdate.myURLEncode(FirstName) & "#" & mUpdate.myURLEncode(LastName) & "#"
				If (BeforeChrist = True) Then
					myResult &= "-"
				Else
					myResult &= "+"
				End If

				' Changes the element itself: a deleted chart keeps Flags "D" after it has been
				' sent.
				If (isDeleted = True) Then
					Flags = "D"
				End If
				' Sign plus yyyyMMdd gives the 9-character date that ProcessOneLine requires.
				' Decimals are formatted and then have "," replaced by ".", so 47.3769 is always
				' sent as "47.3769". Longitude is sent negated (8.5 becomes "-8.5000"), and
				' ProcessOneLine negates it back on the way in.
				myResult &= Format(Year, "0000") & Format(Month, "00") & Format(Day, "00") & "#" & Format(Hour, "00") & Format(Minute, "00") & Format(Second, "00") & "#" & OrtCountryCode & "#" & mUpdate.myURLEncode(OrtName) & "#" & Format(OrtLatitude, "0.0000").Replace(",", ".") & "#" & Format(-OrtLongitude, "0.0000").Replace(",", ".") & "#" & Format(OrtTimezone, "0.0").Replace(",", ".") & "#" & Format(DaylightSavingActive, "0") & "#" & Format(DaylightSaving, "0.0").Replace(",", ".") & "#" & Calendar & "#" & HouseSystem & "#" & Flags & "#" & LastUpdate.ToString("yyyyMMddHHmmss")
				myResult &= "#" & mUpdate.myURLEncode(NoteText)
			Else
				myResult = mTexts.STxt(mTexts.eTxt.HoroskopType, HoroskopType) & "; "

				myResult &= "MobID:" & PersonIDMob & "; "
				myResult &= "ID:" & PersonID & "; "
				myResult &= FirstName & " " & LastName & "; "

				myResult &= "HouseSystem:" & HouseSystem & "; "
				myResult &= Format(Year, "0000") & Format(Month, "00") & Format(Day, "00") & " "
				myResult &= Format(Hour, "00") & Format(Minute, "00") & Format(Second, "00") & "; "
				If (BeforeChrist = True) Then
					myResult &= "vChr; "
				Else
					myResult &= "nChr; "
				End If
				myResult &= "Kalender:" & Calendar & "; Sommerzeit Automatik:" & DaylightSavingActive & "; Sommerzeit:" & DaylightSaving & "; "
				myResult &= OrtCountryCode & "; " & OrtName & "; "
				If (OrtTimezoneUseManualOffset = True) Then
					myResult &= "Zeitzone manuell " & OrtTimezoneManualOffset & "; "
				Else
					myResult &= "Zeitzone " & OrtTimezone & "; "
				End If
				myResult &= OrtLatitude & "; " & OrtLongitude & "; "
				myResult &= LastUpdate.ToString()
				If (isDeleted = True) Then
					myResult &= " - gelöscht"
				End If
			End If
			Return (myResult)
		End Function

		''' <summary>
		''' Builds the log line for ExecuteActions: type name, full name and a localized text for
		''' the current Action. PCUpdate and sendWebUpdate share the "synchronized" text.
		''' </summary>
		Public Function ActionDoneText()
			Dim myResult As String = ""

			myResult = HoroskopType.ToString & " " & FirstName & " " & LastName
			Select Case Action
				Case eAction.sendWebInsert
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncActWebCreated)
				Case eAction.sendWebUpdate
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncSynchronized)
				Case eAction.sendWebDelete
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncActWebDeleted)
				Case eAction.PCInsert
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncActPCCreated)
				Case eAction.PCUpdate
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncSynchronized)
				Case eAction.PCDelete
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncActPCDeleted)
				Case eAction.doNothing
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncNoAction)
				Case Else
					myResult &= " " & mTexts.Txt(mTexts.eTxt.SyncNoAction)
			End Select
			Return (myResult)
		End Function

		''' <summary>
		''' Returns True as soon as any compared field differs. WebID, PersonID, PersonIDMob,
		''' LastUpdate, Anrede, OrtID, the manual timezone values and NoteTitle are left out, so a
		''' difference in those alone does not trigger a local update. Both loaders floor
		''' coordinates to four decimals, so unchanged places compare equal.
		''' </summary>
		Public Function somethingChanged(other As cHorElement) As Boolean
			Dim noChange As Boolean = (other.HoroskopType = HoroskopType) And (other.Hour = Hour) And (other.Minute = Minute) And (other.Second = Second)
			noChange = noChange And (other.Year = Year) And (other.Day = Day) And (other.Month = Month) And (other.BeforeChrist = BeforeChrist)
			noChange = noChange And (other.FirstName = FirstName) And (other.LastName = LastName) And (other.HouseSystem = HouseSystem)
			noChange = noChange And (other.DaylightSaving = DaylightSaving) And (other.DaylightSavingActive = DaylightSavingActive) And (other.isDeleted = isDeleted)
			noChange = noChange And (other.Calendar = Calendar) And (other.OrtCountryCode = OrtCountryCode) And (other.OrtName = OrtName)
			noChange = noChange And (other.OrtLatitude = OrtLatitude) And (other.OrtLongitude = OrtLongitude) And (other.Flags = Flags)
			noChange = noChange And (other.OrtTimezone = OrtTimezone) And (other.NoteText = NoteText)

			Return (Not noChange)
		End Function

		''' <summary>
		''' The same first-and-last-name test that the matching loop in ProcessOneLine performs
		''' inline.
		''' </summary>
		Public Function compareName(e As cHorElement) As Boolean
			Dim myResult As Boolean = (e.FirstName = FirstName) And (e.LastName = LastName)
			Return (myResult)
		End Function
	End Class

	''' <summary>
	''' Validates one AR record, turns it into a cHorElement and sets the Action of the matching
	''' local chart. Any invalid field logs a message and returns False without changing the list.
	''' Local charts are matched to records by exact first and last name.
	''' </summary>
	Private Function ProcessOneLine(pLine As String()) As Boolean
		Dim myInsert As Boolean = False
		Dim mySuccess As Boolean = False
		Dim myCounter As Integer
		Dim myDateLastChange As Long
		Dim myIDWeb As Integer
		Dim myIDMob As Integer
		Dim myHorType As Integer
		Dim myFirstname As String = ""
		Dim myLastname As String = ""
		Dim myDatum As New clDateTime
		Dim myLand As New mCountry.LandItem
		Dim myLongi As Double
		Dim myLati As Double
		Dim myZone As Single
		Dim mySuccessLandList As Boolean
		Dim myOrtID As Long
		Dim myHaussyst As Integer
		Dim myFlags As String = ""
		Dim myOrt As New mLocation.OrtItem
		Dim myNewHorElement As cHorElement
		Dim myLastUpdate As Long
		Dim myUseTimezoneManual As Boolean
		Dim myNote As String = ""

		' A leading "D" on the web ID marks a deletion record: "D42" gives web ID 42 with Flags
		' "D", and only the six short fields are read.
		If pLine(0).Substring(0, 1) = "D" Then
			pLine(0) = pLine(0).Substring(1)
			myFlags = "D"
		End If

		Try
			myIDWeb = CInt(pLine(0))
		Catch ex As Exception
			TextBoxOutput.Text &= "Invalid data for WebID " & pLine(0)
			Return (False)
		End Try
		Try
			' Only checked to be an integer; the new element's PersonID is set to 0 regardless.
			myCounter = CInt(pLine(1))
		Catch ex As Exception
			TextBoxOutput.Text &= "Invalid data for HoroskopIDPC: " & pLine(1) & vbCrLf
			Return (False)
		End Try
		Try
			myIDMob = CInt(pLine(2))
		Catch ex As Exception
			TextBoxOutput.Text &= "Invalid data for HoroskopIDMob: " & pLine(2) & vbCrLf
			Return (False)
		End Try

		If (myFlags = "D") Then
			myFirstname = mUpdate.myURLDecode(pLine(3))
			myLastname = mUpdate.myURLDecode(pLine(4))
			Try
				myDateLastChange = CLng(pLine(5))
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for LastChange " & pLine(5)
				Return (False)
			End Try
		Else
			Try
				myHorType = CInt(pLine(3))
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for HoroskopType: " & pLine(3) & vbCrLf
				Return (False)
			End Try

			myFirstname = mUpdate.myURLDecode(pLine(4))
			myLastname = mUpdate.myURLDecode(pLine(5))
			If myLastname.Length <= 0 Then
				TextBoxOutput.Text &= "Invalid data for Lastname, not allowed to be empty" & vbCrLf
				Return (False)
			End If
			' Expected layout: a sign followed by a four-digit year, a two-digit month and a
			' two-digit day. "-" sets before Christ; "+" or a space means after.
			If pLine(6).Length <> 9 Then
				TextBoxOutput.Text &= "Invalid data for Datum, Length: " & pLine(6) & vbCrLf
				Return (False)
			End If
			If (pLine(6).Substring(0, 1) = "-") Then
				myDatum.vorChr = True
			ElseIf Not ((pLine(6).Substring(0, 1) = "+") Or (pLine(6).Substring(0, 1) = " ")) Then
				TextBoxOutput.Text &= "Invalid data for, leading sign: " & pLine(6) & vbCrLf
				Return (False)
			End If
			Try
				myDatum.Year = CInt(pLine(6).Substring(1, 4))
				myDatum.Month = CInt(pLine(6).Substring(5, 2))
				myDatum.Day = CInt(pLine(6).Substring(7, 2))
				If Not myDatum.IsDateValid() Then
					TextBoxOutput.Text &= "Invalid data for Datum, value range: " & pLine(6) & vbCrLf
					Return (False)
				End If
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for Datum, datatype: " & pLine(6) & vbCrLf
				Return (False)
			End Try

			Try
				myDatum.Hour = CInt(pLine(7).Substring(0, 2))
				myDatum.Minute = CInt(pLine(7).Substring(2, 2))
				myDatum.Second = CInt(pLine(7).Substring(4, 2))
				If (myDatum.Hour < 0 And myDatum.Hour > 23) Or (myDatum.Minute < 0 And myDatum.Minute > 23) Or (myDatum.Second < 0 And myDatum.Second > 23) Then
					TextBoxOutput.Text &= "Invalid data for Datum, value range: " & pLine(7) & vbCrLf
					Return (False)
				End If
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for Zeit, datatype: " & pLine(7) & vbCrLf
				Return (False)
			End Try

			' Coordinates are converted with the local decimal separator and floored to four
			' decimals, the same cut that BuildHoroskopList applies. The longitude sign is flipped
			' back to the local convention.
			If pLine(10).Length < 3 Or pLine(11).Length < 3 Then
				TextBoxOutput.Text &= "Invalid data for longitude or latitude: too short " & pLine(10) & vbCrLf & pLine(11)
				Return (False)
			Else
				Try
					myLati = Math.Floor(CDbl(pLine(10).Replace(".", Dezimalkomma)) * 10000) / 10000
					myLongi = -Math.Floor(CDbl(pLine(11).Replace(".", Dezimalkomma)) * 10000) / 10000
				Catch ex As Exception
					TextBoxOutput.Text &= "Invalid data for longitude or latitude " & pLine(10) & vbCrLf & pLine(11)
					Return (False)
				End Try
			End If

			mySuccessLandList = mCountry.CountryGetCode(pLine(8), myLand)
			If mySuccessLandList = False Then
				' land not found
				TextBoxOutput.Text &= "Invalid data for country code: " & pLine(8) & vbCrLf
				Return (False)
			End If

			Try
				myZone = CSng(pLine(12).Replace(".", Dezimalkomma))
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for timezone: " & pLine(12) & vbCrLf
				Return (False)
			End Try
			' A zone value that TimezoneGetOffset does not accept is flagged as a manual offset;
			' the same number is then stored both as the timezone and as the manual offset.
			If mTimezone.TimezoneGetOffset(myZone) = False Then
				myUseTimezoneManual = True
			End If
			' myNote briefly holds the decoded place name from field 9. It needs at least three
			' characters and is reused for the note text from field 19 further down.
			myNote = mUpdate.myURLDecode(pLine(9))

			If (myNote.Length < 3) Then
				TextBoxOutput.Text &= "Invalid data for location name: too short " & myNote & vbCrLf
				Return (False)
			End If
			' The place is looked up or created locally and then read back, so OrtName comes from
			' the stored location rather than from the record. A result of zero or less means
			' failure.
			myOrtID = mLocation.locationFindOrCreate(myNote, myNote, myLand.CountryCode, myLati, myLongi, myZone, True, myInsert, -1, False)
			If (myOrtID <= 0) Then
				TextBoxOutput.Text &= "Error creating location " & myNote & "; country: " & myLand.CountryCode
				Return (False)
			End If
			If (mLocation.locationGetID(myOrtID, myOrt) <= 0) Then
				TextBoxOutput.Text &= "Error creating location/2 " & myNote & "; country: " & myLand.CountryCode
				Return (False)
			End If
			Try
				If (CSng(pLine(13)) = 0) Then
					myDatum.SommerzeitAutomatik = False
				Else
					myDatum.SommerzeitAutomatik = True
				End If
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for Daylight saving automatic " & pLine(13)
				Return (False)
			End Try

			Try
				myDatum.Sommerzeit = CSng(pLine(14).Replace(".", Dezimalkomma))
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for Daylight saving " & pLine(14)
				Return (False)
			End Try

			' Only the literal strings "0", "1" and "-1" are accepted.
			If (pLine(15) <> "0" And pLine(15) <> "1" And pLine(15) <> "-1") Then
				TextBoxOutput.Text &= "Invalid data for Kalender " & pLine(15) & vbCrLf
				Return (False)
			End If
			myDatum.Kalender = CSng(pLine(15))

			Try
				myHaussyst = CInt(pLine(16))
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for HausSystem; Datatype " & pLine(16)
				Return (False)
			End Try
			' House systems outside -1 to 8 are rejected.
			If (myHaussyst < -1 Or myHaussyst > 8) Then
				TextBoxOutput.Text &= "Invalid data for HausSystem; value range " & pLine(16)
				Return (False)
			End If
			' Field 17 may be empty or "D". A full record with "D" here is treated as a deletion
			' in the decision below.
			If pLine(17).Length > 0 And pLine(17) <> "D" Then
				TextBoxOutput.Text &= "Invalid data for Flags " & pLine(17)
				Return (False)
			End If
			myFlags = pLine(17)
			Try
				myDateLastChange = CLng(pLine(18))
			Catch ex As Exception
				TextBoxOutput.Text &= "Invalid data for LastChange " & pLine(18)
				Return (False)
			End Try
			myNote = mUpdate.myURLDecode(pLine(19))
		End If

		' For deletion records the date, place and type stay at their defaults; those records only
		' take part in name matching.
		myNewHorElement = New cHorElement
		myNewHorElement.isDeleted = (myFlags = "D")
		myNewHorElement.WebID = myIDWeb
		myNewHorElement.PersonID = 0
		myNewHorElement.PersonIDMob = myIDMob
		myNewHorElement.HoroskopType = myHorType
		myNewHorElement.FirstName = myFirstname
		myNewHorElement.LastName = myLastname
		myNewHorElement.HouseSystem = myHaussyst
		myNewHorElement.Day = myDatum.Day
		myNewHorElement.Month = myDatum.Month
		myNewHorElement.Year = myDatum.Year
		myNewHorElement.Hour = myDatum.Hour
		myNewHorElement.Minute = myDatum.Minute
		myNewHorElement.Second = myDatum.Second
		myNewHorElement.BeforeChrist = myDatum.vorChr
		myNewHorElement.Calendar = myDatum.Kalender
		myNewHorElement.DaylightSavingActive = myDatum.SommerzeitAutomatik
		myNewHorElement.DaylightSaving = myDatum.Sommerzeit
		myNewHorElement.OrtID = myOrtID
		myNewHorElement.OrtCountryCode = myLand.CountryCode
		myNewHorElement.OrtName = myOrt.Name
		myNewHorElement.OrtTimezone = myZone
		myNewHorElement.OrtTimezoneUseManualOffset = myUseTimezoneManual
		myNewHorElement.OrtTimezoneManualOffset = myZone
		myNewHorElement.OrtLatitude = myLati
		myNewHorElement.OrtLongitude = myLongi
		' Set to the local clock. The server's stamp stays in myDateLastChange and is used only
		' for the comparison below.
		myNewHorElement.LastUpdate = Date.Now
		myNewHorElement.Flags = myFlags
		myNewHorElement.doSync = True
		myNewHorElement.NoteTitle = ""
		myNewHorElement.NoteText = myNote
		' Linear search by name. With duplicate names only the first local chart is ever matched.
		Dim I As Integer = 0
		Do While (mySuccess = False) And (I < _HoroskopList.Count)
			If (_HoroskopList(I).FirstName = myFirstname And _HoroskopList(I).LastName = myLastname) Then
				mySuccess = True
			Else
				I += 1
			End If
		Loop
		If (mySuccess = False) Then
			If (myFlags <> "D") Then
				_HoroskopList.Add(myNewHorElement)
				WriteHoroskop(I, False)
				myNewHorElement.Action = eAction.sendWebUpdate
			End If
			ProcessOneLine = True
		ElseIf Not _HoroskopList(I).doSync Then
			ProcessOneLine = True
		Else
			' The chart was uploaded in this run. It takes the server's web ID and is rewritten
			' locally as PCUpdate, because WriteHoroskop stores WebID with the chart.
			If (_HoroskopList(I).Action = eAction.sendWebInsert) Then
				_HoroskopList(I).WebID = myIDWeb
				_HoroskopList(I).Action = eAction.PCUpdate
				ProcessOneLine = True
			Else
				' Packs the local timestamp into the yyyyMMddHHmmss digit layout of the server
				' stamp. For example 14:05:09 on day 7 of month 3 gives 307140509 before adding
				' Year × 10^10; the Long literal keeps the sum from overflowing.
				myLastUpdate = _HoroskopList(I).LastUpdate.Second + _HoroskopList(I).LastUpdate.Minute * 100 + _HoroskopList(I).LastUpdate.Hour * 10000 + _HoroskopList(I).LastUpdate.Day * 1000000 + _HoroskopList(I).LastUpdate.Month * 100000000 + _HoroskopList(I).LastUpdate.Year * 10000000000

				' If the server is newer, the local chart is deleted or updated, or left alone
				' when no compared field differs. If the local chart is newer, it is sent. If the
				' stamps are equal, nothing happens.
				If myLastUpdate < myDateLastChange Then ' PC older than Web
					If (myFlags = "D") Then
						_HoroskopList(I).Action = eAction.PCDelete
						ProcessOneLine = True
					Else
						If (_HoroskopList(I).somethingChanged(myNewHorElement) = True) Then
							_HoroskopList(I).Action = eAction.PCUpdate
						Else
							_HoroskopList(I).Action = eAction.doNothing
						End If
						ProcessOneLine = True
					End If
				ElseIf myLastUpdate > myDateLastChange Then ' PC newer than Web
					_HoroskopList(I).Action = eAction.sendWebUpdate
					ProcessOneLine = True
				Else
					_HoroskopList(I).Action = eAction.doNothing
					ProcessOneLine = True
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Rebuilds _HoroskopList from the database using the pattern "%". It returns False only when
	''' no person is found at all. Charts whose date/place data cannot be loaded are logged but
	''' still added with default values.
	''' </summary>
	Private Function BuildHoroskopList() As Boolean
		Dim mySuccess As Boolean
		Dim myListOfNames As New Collection
		Dim myOneName As mDBServiceHoroskop.DBHoroskopPersonItem
		Dim myOneElement As cHorElement

		mySuccess = (mDBServiceHoroskop.PersonFindName("%", myListOfNames, True) > 0)
		If (mySuccess = False) Then
			TextBoxOutput.Text &= "Error reading chart database; no charts found"
			Return (False)
		End If

		_HoroskopList.Clear()
		For I = 1 To myListOfNames.Count
			myOneName = DirectCast(myListOfNames.Item(I), mDBServiceHoroskop.DBHoroskopPersonItem)
			' Only charts with HoroscopeType 1 take part in syncing.
			If (myOneName.HoroscopeType = 1) Then
				myOneElement = New cHorElement
				myOneElement.WebID = myOneName.WebID
				myOneElement.Action = eAction.initial
				myOneElement.PersonID = myOneName.PersonId
				myOneElement.HoroskopType = myOneName.HoroscopeType
				myOneElement.Anrede = myOneName.Anrede
				myOneElement.FirstName = myOneName.FirstName
				myOneElement.LastName = myOneName.LastName
				myOneElement.HouseSystem = myOneName.HouseSystem
				myOneElement.isDeleted = myOneName.isDeleted
				myOneElement.LastUpdate = myOneName.LastHorDataUpdate
				myOneElement.doSync = myOneName.doSync

				Dim mDate As mDBServiceHoroskop.DBHoroskopDateTime
				Dim mPlaceExtension As mDBServiceHoroskop.DBHoroskopPersonOrt

				mySuccess = mDBServiceHoroskop.serviceLoadHoroscope(myOneElement.PersonID, myOneName, mDate, mPlaceExtension)
				If (mySuccess = False) Then
					TextBoxOutput.Text &= "Error reading chart database; Element not found for person: " & myOneName.PersonId & ", " & myOneName.FirstName & " " & myOneName.LastName
				Else
					myOneElement.Year = mDate.Year
					myOneElement.Month = mDate.Month
					myOneElement.Day = mDate.Day
					myOneElement.Hour = mDate.Hour
					myOneElement.Minute = mDate.Minute
					myOneElement.Second = mDate.Second
					myOneElement.BeforeChrist = (mDate.BeforeChrist <> 0)
					myOneElement.Calendar = mDate.Calendar
					myOneElement.DaylightSaving = mDate.DaylightSaving
					myOneElement.DaylightSavingActive = mDate.DaylightSavingActive
					myOneElement.ProgressionDirection = mDate.ProgressionDirection
					myOneElement.OrtTimezoneUseManualOffset = (mPlaceExtension.UseManualOffset <> 0)
					myOneElement.OrtTimezoneManualOffset = mPlaceExtension.ManualOffset
					myOneElement.OrtCountryCode = mPlaceExtension.CountryCode
					myOneElement.OrtID = mPlaceExtension.OrtID
					' Flooring to four decimals matches ProcessOneLine, so a place that comes back
					' unchanged from the server does not count as changed in somethingChanged.
					myOneElement.OrtLatitude = Int(mPlaceExtension.Latitude * 10000) / 10000
					myOneElement.OrtLongitude = Int(mPlaceExtension.Longitude * 10000) / 10000
					myOneElement.OrtName = mPlaceExtension.OrtName
					myOneElement.OrtTimezone = mPlaceExtension.TimezoneOffset
					myOneElement.OrtCountryCode = mPlaceExtension.CountryCode
				End If
				myOneElement.Flags = ""
				' Loads the chart's note so that notes are compared and uploaded along with the
				' chart data.
				mNote.noteGetHoroscopeID(myOneElement.PersonID, myOneElement.NoteTitle, myOneElement.NoteText, mNote.eNotesType.Notiz)
				_HoroskopList.Add(myOneElement)
			End If
		Next I

		BuildHoroskopList = True
	End Function


	''' <summary>
	''' Recreates one grid row per chart with a positive PersonID, with columns for checkbox, type,
	''' name and date/time. Clearing the panel first drops the old rows and their handlers, so
	''' calling this again does not duplicate rows.
	''' </summary>
	Private Sub BuildAuswahl()
		Dim myGrid As Grid
		Dim myColDefDoSync As ColumnDefinition
		Dim myColDefType As ColumnDefinition
		Dim myColDefName As ColumnDefinition
		Dim myColDefDate As ColumnDefinition
		Dim myLabel As Label
		Dim myCheckBox As CheckBox

		StackPanelAuswahl.Children.Clear()
		For I = 0 To _HoroskopList.Count - 1
			If (_HoroskopList(I).PersonID > 0) Then
				myGrid = New Grid
				myColDefDoSync = New ColumnDefinition
				myColDefType = New ColumnDefinition
				myColDefName = New ColumnDefinition
				myColDefDate = New ColumnDefinition
				myColDefDoSync.Width = New GridLength(130)
				myColDefType.Width = New GridLength(90)
				myColDefName.Width = New GridLength(300)
				myColDefDate.Width = New GridLength(200)
				myGrid.ColumnDefinitions.Add(myColDefDoSync)
				myGrid.ColumnDefinitions.Add(myColDefType)
				myGrid.ColumnDefinitions.Add(myColDefName)
				myGrid.ColumnDefinitions.Add(myColDefDate)

				myLabel = New Label
				myLabel.Padding = New Thickness(2)
				myLabel.FontSize = 12
				myLabel.Content = mTexts.STxt(mTexts.eTxt.HoroskopType, _HoroskopList(I).HoroskopType)
				myGrid.Children.Add(myLabel)
				Grid.SetColumn(myLabel, 1)

				With _HoroskopList(I)
					myLabel = New Label
					myLabel.Padding = New Thickness(2)
					myLabel.FontSize = 12
					myLabel.Content = (.FirstName & " " & .LastName).Trim
					If (mLicense.isDevelopmentVersion = True) Then
						myLabel.Content += "; pc:" & .PersonID.ToString & "/web:" & .WebID.ToString
					End If
					myGrid.Children.Add(myLabel)
					Grid.SetColumn(myLabel, 2)

					myLabel = New Label
					myLabel.Padding = New Thickness(2)
					myLabel.FontSize = 12
					myLabel.Content = Format(.Day, "00") & "." & Format(.Month, "00") & "." & Format(.Year, "0000") & "  " & Format(.Hour, "00") & ":" & Format(.Minute, "00") & ":" & Format(.Second, "00")
					myGrid.Children.Add(myLabel)
					Grid.SetColumn(myLabel, 3)

					myCheckBox = New CheckBox
					myCheckBox.Name = "ChkDoSync"
					' The list index stored here is how SyncEnabled_Click finds its element, so
					' the list must not be reordered while rows exist.
					myCheckBox.Tag = I
					myCheckBox.IsChecked = .doSync
					myCheckBox.Content = "           "
					myCheckBox.HorizontalAlignment = HorizontalAlignment.Right
					AddHandler myCheckBox.Click, AddressOf SyncEnabled_Click
					myGrid.Children.Add(myCheckBox)
					Grid.SetColumn(myCheckBox, 0)

					.CheckBox = myCheckBox
				End With

				StackPanelAuswahl.Children.Add(myGrid)

				AddHandler myGrid.MouseEnter, AddressOf DatenHighlightOn
				AddHandler myGrid.MouseLeave, AddressOf DatenHighlightOff
			End If
		Next
	End Sub

	Private Sub DatenHighlightOn(sender As Object, e As RoutedEventArgs)
		Dim myGrid As Grid = DirectCast(sender, Grid)

		myGrid.Background = Brushes.Wheat
	End Sub

	Private Sub DatenHighlightOff(sender As Object, e As RoutedEventArgs)
		Dim myGrid As Grid = DirectCast(sender, Grid)

		myGrid.Background = Brushes.Transparent
	End Sub

	''' <summary>
	''' Writes one list element to the database, or deletes it when pDelete is True. myError
	''' collects step markers so the catch message shows how far the write got. Out-of-range indexes
	''' return without doing anything.
	''' </summary>
	Private Sub WriteHoroskop(pII As Integer, pDelete As Boolean)
		Dim myError As String = "Error message;"

		Try
			If (pII < 0 Or pII > _HoroskopList.Count - 1) Then
				Exit Sub
			End If

			myError = myError + " 1;"
			If (pDelete = True) Then
				myError = myError + " d;"
				If _HoroskopList(pII).PersonID >= 0 Then
					mDBServiceHoroskop.DeleteAllPersonID(_HoroskopList(pII).PersonID, True)
				End If
			Else
				myError = myError + " 2;"
				With _HoroskopList(pII)
					Dim myPerson As mDBServiceHoroskop.DBHoroskopPersonItem
					Dim myDate As mDBServiceHoroskop.DBHoroskopDateTime
					Dim myOrt As mDBServiceHoroskop.DBHoroskopPersonOrt

					myError = myError + " 2;(" & .FirstName & "," & .LastName & "," & .PersonID.ToString & "," & .WebID.ToString & ");"

					myPerson.Anrede = .Anrede
					myPerson.FirstName = .FirstName
					myPerson.LastName = .LastName
					myPerson.HoroscopeType = .HoroskopType
					myPerson.HouseSystem = .HouseSystem
					myPerson.PersonId = .PersonID
					myPerson.WebID = .WebID
					myPerson.doSync = True
					myPerson.isDeleted = False
					' Written charts are always saved with syncing enabled, not deleted, and with
					' the current time as their change time.
					myPerson.LastHorDataUpdate = Date.Now

					myDate.Day = .Day
					myDate.Month = .Month
					myDate.Year = .Year
					myDate.Hour = .Hour
					myDate.Minute = .Minute
					myDate.Second = .Second
					If (.BeforeChrist = True) Then
						' Stays 0 (the structure default) for charts after Christ.
						myDate.BeforeChrist = 1
					End If
					myDate.Calendar = .Calendar
					myDate.DaylightSavingActive = .DaylightSavingActive
					myDate.DaylightSaving = .DaylightSaving
					myDate.ProgressionDirection = .ProgressionDirection

					myError = myError + " 3;"

					' Combined chart types have no place of their own, so empty place data is
					' stored for them.
					If (.HoroskopType = clHoroskop.eHoroskopType.Komposit) Or (.HoroskopType = clHoroskop.eHoroskopType.Combin) Or (.HoroskopType = clHoroskop.eHoroskopType.Synastrie) Then
						myOrt.CountryCode = ""
						myOrt.OrtID = 0
						myOrt.UseManualOffset = 0
						myOrt.ManualOffset = 0
						myOrt.TimezoneOffset = 0
						myOrt.Latitude = 0
						myOrt.Longitude = 0
						myOrt.OrtName = ""
					Else
						myError = myError + " 4(" & .OrtCountryCode & "," & .OrtName & ");"

						myOrt.CountryCode = .OrtCountryCode
						myOrt.OrtID = .OrtID
						myOrt.UseManualOffset = .OrtTimezoneUseManualOffset
						myOrt.ManualOffset = .OrtTimezoneManualOffset
						myOrt.TimezoneOffset = .OrtTimezone
						myOrt.Latitude = .OrtLatitude
						myOrt.Longitude = .OrtLongitude
						myOrt.OrtName = .OrtName
					End If

					Dim mReturn As mDBServiceHoroskop.DBServiceResult
					Dim myReturnPersonID As Integer

					myError = myError + " 5;"
					mReturn = mDBServiceHoroskop.serviceHoroscopeWrite(myPerson, myDate, myOrt, myReturnPersonID)
					myError = myError + " 6;"
					myPerson.PersonId = myReturnPersonID
					myDate.PersonID = myReturnPersonID
					myOrt.PersonID = myReturnPersonID
					' On a Duplicate result the write is repeated once with the person ID returned
					' by the first call, which the three assignments above copied into all
					' structures.
					If mReturn = mDBServiceHoroskop.DBServiceResult.Duplicate Then
						myError = myError + " dup;"
						mReturn = mDBServiceHoroskop.serviceHoroscopeWrite(myPerson, myDate, myOrt, myReturnPersonID)
					End If
					If mReturn <> mDBServiceHoroskop.DBServiceResult.Success Then
						MessageBox.Show("Error saving chart data: " & mReturn.ToString(), "clHoroskop.StoreToDB")
						Exit Sub
					End If

					myError = myError + " 7;"
					' A note is written only when it has text, so an empty server note does not
					' overwrite a local note.
					If (.NoteText IsNot Nothing) AndAlso (.NoteText.Length > 0) Then
						mNote.noteWrite(myPerson.PersonId, .NoteTitle, .NoteText, mNote.eNotesType.Notiz)
					End If
				End With
			End If
		Catch ex As Exception
			MessageBox.Show(ex.Message & vbCrLf & myError)
		End Try
	End Sub

	Private Sub comCancel_Click(sender As Object, e As RoutedEventArgs) Handles comCancel.Click
		Me.Close()
	End Sub

	''' <summary>
	''' Carries out the Action of each chart in list order. After each chart it logs the result and
	''' stops at once when a reply set ErrorCancel.
	''' </summary>
	Private Sub ExecuteActions()
		Dim myOK As Boolean = False

		If (TextBoxUsername.Text.Length <= 0 Or TextBoxPassword.Password.Length <= 0) Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgEnterRegAccountInfo), mTexts.Txt(mTexts.eTxt.Useraccount), MessageBoxButton.OK)
			TextBoxUsername.Focus()
			Exit Sub
		End If

		TextBoxOutput.Text &= mTexts.Txt(mTexts.eTxt.MsgSyncExecuteActions) & " ..." & vbCrLf & vbCrLf
		System.Windows.Forms.Application.DoEvents()

		For I = 0 To _HoroskopList.Count - 1
			myOK = False
			With _HoroskopList(I)
				' Written locally and then uploaded as an update. The Action is restored
				' afterwards so the log line reads as a PC insert.
				If (.Action = eAction.PCInsert) Then
					WriteHoroskop(I, False)
					.Action = eAction.sendWebUpdate
					SendWeb(I)
					.Action = eAction.PCInsert
					myOK = True
				ElseIf (.Action = eAction.PCUpdate) Then
					WriteHoroskop(I, False)
					myOK = True
				ElseIf (.Action = eAction.sendWebInsert) Then
					SendWeb(I)
					myOK = True
				ElseIf (.Action = eAction.sendWebUpdate) Then
					SendWeb(I)
					myOK = True
				ElseIf (.Action = eAction.PCDelete) Then
					WriteHoroskop(I, True)
					myOK = True
				ElseIf (.Action = eAction.sendWebDelete) Then
					SendWeb(I)
					myOK = True
				ElseIf (.Action = eAction.initial) Then
					If (.doSync = True) Then
						.Action = eAction.sendWebInsert
						SendWeb(I)
						myOK = True
					End If
				End If
			End With

			If (myOK = True) Then
				TextBoxOutput.Text += _HoroskopList(I).ActionDoneText() + vbCrLf
			End If
			If (ErrorCancel = True) Then
				Exit Sub
			End If
		Next
		TextBoxOutput.Text &= mTexts.Txt(mTexts.eTxt.DiaEnd) & "!" & vbCrLf
	End Sub

	''' <summary>
	''' Sends the element's Action-dependent payload as a WR request. Development builds also echo
	''' the payload to the output box.
	''' </summary>
	Private Sub SendWeb(pIndex As Integer)
		Dim myMessage As String

		myMessage = _HoroskopList(pIndex).ConvString(True)
		If (mLicense.isDevelopmentVersion = True) Then
			TextBoxOutput.Text &= myMessage & vbCrLf
		End If
		SendWebRequest("WR", myMessage)
	End Sub

	''' <summary>
	''' After confirmation, copies the registration credentials into the sync fields, because
	''' SendWebRequest always authenticates with those fields.
	''' </summary>
	Private Sub ComDelete_Click(sender As Object, e As RoutedEventArgs) Handles ComDelete.Click
		If (TextBoxRegisterUsername.Text.Length < 3 Or TextBoxRegisterPassword.Password.Length < 3) Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgEnterAccountInfo))
			Return
		End If

		Dim mReturn As MessageBoxResult
		mReturn = MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncDeleteAccountQuestion), mTexts.Txt(mTexts.eTxt.AccountDelete), MessageBoxButton.YesNo)
		If mReturn = MessageBoxResult.No Then
			Exit Sub
		End If

		' wenn Benutzer und Kennwort im Programm bereits bekannt sind, so werden diese als "User" und "PW" übertragen.
		TextBoxUsername.Text = TextBoxRegisterUsername.Text
		TextBoxPassword.Password = TextBoxRegisterPassword.Password
		SendWebRequest("DR", "")
	End Sub

	Private Sub ComRegister_Click(sender As Object, e As RoutedEventArgs) Handles ComRegister.Click
		If (TextBoxRegisterUsername.Text.Length < 3 Or TextBoxRegisterPassword.Password.Length < 3) Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgEnterAccountInfo))
			Return
		End If
		Dim mNewText As DiaCommonNewText
		' The password must be typed again in a dialog and must match before the RE request is
		' sent with the e-mail address as its payload.
		mNewText = New DiaCommonNewText(3, mTexts.Txt(mTexts.eTxt.AccountRegister), mTexts.Txt(mTexts.eTxt.RepeatPassword), "", True)
		mNewText.ShowDialog()
		If (mNewText.ResultOK = True) Then
			If (TextBoxRegisterPassword.Password <> mNewText.ResultString) Then
				MessageBox.Show(mTexts.Txt(mTexts.eTxt.PasswordNoMatch))
				Exit Sub
			End If
			' wenn Benutzer und Kennwort im Programm bereits bekannt sind, so werden diese als "User" und "PW" übertragen.
			TextBoxUsername.Text = TextBoxRegisterUsername.Text
			TextBoxPassword.Password = TextBoxRegisterPassword.Password
			SendWebRequest("RE", TextBoxRegisterEmail.Text)
		End If
	End Sub

	Private Sub ComUpdateAccount_Click(sender As Object, e As RoutedEventArgs) Handles ComUpdateAccount.Click
		If (TextBoxRegisterUsername.Text.Length < 3 Or TextBoxRegisterPassword.Password.Length < 3) Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgEnterAccountInfo))
			Return
		End If
		' The request authenticates with the sync credentials and sends the e-mail address. The
		' registration password is kept so that ProcessWebResult can store it on success.
		_saveText = TextBoxRegisterPassword.Password
		SendWebRequest("UA", TextBoxRegisterEmail.Text)
	End Sub

	Private Sub ComChangePassword_Click(sender As Object, e As RoutedEventArgs) Handles ComChangePassword.Click
		If (TextBoxRegisterUsername.Text.Length < 3 Or TextBoxRegisterPassword.Password.Length < 3) Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgEnterAccountInfo))
			Return
		End If
		Dim mNewText As DiaCommonNewText = New DiaCommonNewText(3, mTexts.Txt(mTexts.eTxt.PasswordChange), mTexts.Txt(mTexts.eTxt.PasswordNew), "", True)
		mNewText.ShowDialog()
		If (mNewText.ResultOK = True) Then
			' The new password is both the request payload and the value stored on success; the
			' current sync credentials authenticate the request.
			_saveText = mNewText.ResultString
			SendWebRequest("CP", mNewText.ResultString)
		End If
	End Sub

	Private Sub ComPWRecover_Click(sender As Object, e As RoutedEventArgs) Handles ComPWRecover.Click
		If (TextBoxRegisterUsername.Text.Length < 3) Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgEnterUsername))
			Return
		End If
		' The sync password field is cleared first, so the request goes out with an empty password
		' field.
		TextBoxPassword.Password = ""
		SendWebRequest("PR", "")
	End Sub

	''' <summary>
	''' Updates doSync in memory and in the database right away. "initial" lets ExecuteActions
	''' upload the chart, while "doNothing" keeps it out; comStartSync_Click resets every Action to
	''' "initial" anyway before the next run.
	''' </summary>
	Private Sub SyncEnabled_Click(sender As Object, e As RoutedEventArgs)
		Dim myCheckBox As CheckBox = DirectCast(sender, CheckBox)
		Dim myIndex As Integer = myCheckBox.Tag
		Dim myNewValue As Boolean = myCheckBox.IsChecked

		_HoroskopList(myIndex).doSync = myNewValue
		If (myNewValue = True) Then
			_HoroskopList(myIndex).Action = eAction.initial
		Else
			_HoroskopList(myIndex).Action = eAction.doNothing
		End If
		mDBServiceHoroskop.setDoSync(_HoroskopList(myIndex).PersonID, myNewValue, False)
	End Sub

	''' <summary>
	''' Looks for the server's error markers. The specific codes are checked before the bare "ERROR"
	''' catch-all, because each code contains that word. Any match shows a message, logs the text
	''' from the first "ERROR" onward and sets ErrorCancel.
	''' </summary>
	Private Function IsError(pResponse As String) As Boolean
		Dim myReturn As Boolean = False

		If pResponse.IndexOf("ERROR02") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError0201) & vbCrLf & mTexts.Txt(mTexts.eTxt.MsgSyncError0202), mTexts.Txt(mTexts.eTxt.MsgSyncErrorLogin))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR03") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError03), mTexts.Txt(mTexts.eTxt.MsgSyncFormaterror))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR04") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError04), mTexts.Txt(mTexts.eTxt.MsgSyncRegistrationError))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR05") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError05), mTexts.Txt(mTexts.eTxt.MsgSyncRegistrationError))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR06") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError06), mTexts.Txt(mTexts.eTxt.MsgSyncRegistrationError))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR07") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError07), mTexts.Txt(mTexts.eTxt.Synchronize))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR08") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError08), mTexts.Txt(mTexts.eTxt.Synchronize))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR09") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError09), mTexts.Txt(mTexts.eTxt.Synchronize))
			myReturn = True
		ElseIf pResponse.IndexOf("ERROR") >= 0 Then
			MessageBox.Show(mTexts.Txt(mTexts.eTxt.MsgSyncError) & ": " & pResponse.Substring(pResponse.IndexOf("ERROR")), mTexts.Txt(mTexts.eTxt.Synchronize))
			myReturn = True
		End If

		If (myReturn = True) Then
			TextBoxOutput.Text &= "Error: " & pResponse.Substring(pResponse.IndexOf("ERROR")) & vbCrLf
			ErrorCancel = True
		End If
		Return (myReturn)
	End Function

	''' <summary>
	''' Every size change rebuilds all rows and checkboxes from _HoroskopList.
	''' </summary>
	Private Sub StackPanelAuswahl_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles StackPanelAuswahl.SizeChanged
		BuildAuswahl()
	End Sub

	Private Sub comInfo_Click(sender As Object, e As RoutedEventArgs) Handles comInfo.Click
		mHelpProvider.HelpCall("80000")
	End Sub

	''' <summary>
	''' Sets every caption from the localized text table, so the window follows the program's
	''' current language.
	''' </summary>
	Private Sub InitLanguage()
		Me.Title = Txt(eTxt.Head_Sync)

		TabItemSync.Header = mTexts.Txt(eTxt.Synchronize)
		comStartSync.Content = mTexts.Txt(eTxt.SyncStart)
		comCancel.Content = mTexts.Txt(eTxt.DiaClose)
		labUsername.Content = mTexts.Txt(eTxt.Username)
		labPassword.Content = mTexts.Txt(eTxt.Password)
		comInfo.Content = Txt(eTxt.Information)

		TabItemAccount.Header = Txt(eTxt.Useraccount)
		lab1Username.Content = mTexts.Txt(eTxt.Username)
		lab1Password.Content = mTexts.Txt(eTxt.Password)
		ComRegister.Content = Txt(eTxt.AccountRegister)
		ComDelete.Content = Txt(eTxt.AccountDelete)
		labEmailAddress.Content = mTexts.Txt(eTxt.EmailAddress)
		labEmailInfo.Content = mTexts.Txt(eTxt.SyncEmailInfo)
		ComPWRecover.Content = Txt(eTxt.PasswordRecovery)
		ComChangePassword.Content = Txt(eTxt.PasswordChange)
		ComUpdateAccount.Content = Txt(eTxt.AccountUpdate)

		TabItemSelection.Header = mTexts.Txt(eTxt.HoroscopeSelection)
		GroupBox1.Header = mTexts.Txt(eTxt.Useraccount)
		labSynchronize.Content = mTexts.Txt(eTxt.Synchronize)
		labDateTime.Content = Txt(eTxt.DateAndTime)
	End Sub
End Class
