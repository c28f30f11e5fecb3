Imports System.Text

Public Class CSip
	''' <summary>
	''' Holds the CSdp instance that each handler except TraiteAcsResend calls to build its reply
	''' body. After a handler gets through its checks, it copies that object's GetMessage text into
	''' m_sMessage.
	''' </summary>
	Private m_oSdp As New CSdp
	''' <summary>
	''' When True (the default), each handler reads the sequence digit and the checksum from the
	''' AY/AZ segment, rejects frames whose checksum does not match, and appends a checksum to its
	''' reply. When False, all of that is skipped, the sequence number passed on stays empty, and
	''' the reply gets only the trailing vbCr.
	''' </summary>
	Public g_bErrorDetection As Boolean = True
	''' <summary>
	''' Reply to the most recent request other than a resend, kept by TraiteMessage so that
	''' TraiteAcsResend can return it again unchanged, including its checksum and trailing vbCr.
	''' </summary>
	Public g_sLastMessage As String = ""

	''' <summary>
	''' Diagnostic text exposed by GetMessage. Each handler overwrites it with a stage marker ([1]
	''' to [4]) as it goes. If a handler returns early with an error, the marker shows how far it
	''' got. On success it ends up holding the CSdp message instead.
	''' </summary>
	Public m_sMessage As String = ""
	Public Function GetMessage() As String
		Return m_sMessage
	End Function
	''' <summary>
	''' Passes all four arguments straight to the CSdp instance; this class keeps none of them
	''' itself.
	''' </summary>
	Public Sub Init(sPath As String, app As Object, sInstitutionId As String, sCentre As String)
		m_oSdp.Init(sPath, app, sInstitutionId, sCentre)
	End Sub
	''' <summary>
	''' Writes a trace line and then releases the CSdp instance through its own Free.
	''' </summary>
	Public Function Free() As Boolean
		Trace.WriteLine("Sip.Free")
		m_oSdp.Free()
	End Function
	''' <summary>
	''' Sums the ASCII byte values of the frame and returns the two's complement of that sum as four
	''' upper-case hex digits. Adding the four-digit value to the byte sum therefore gives zero in
	''' the low 16 bits. Characters outside ASCII are encoded as "?" (63) before summing. Example:
	''' "A" sums to 65, the negation gives -65, Hex gives "FFFFFFBF", and the result is "FFBF"; 65 +
	''' 0xFFBF = 0x10000. An empty string gives "0000".
	''' </summary>
	Public Function BuildChecksum(sTrame As String) As String
		Dim aTrame() As Byte = Encoding.ASCII.GetBytes(sTrame)
		Dim lChecksum As Integer = 0
		Dim c As Byte

		For Each c In aTrame
			lChecksum += c
		Next

		' Bitwise Not plus one is the arithmetic negation of the sum in 32-bit two's complement.
		' The sign bits this leaves in the upper half are dropped by the Right call below.
		lChecksum = (Not (lChecksum)) + 1
		' Hex of a negative Integer yields eight digits and of a small positive one fewer. Padding
		' with "0000" and keeping the last four always gives exactly four characters, e.g. 0
		' becomes "0000" and 0xABC becomes "0ABC".
		Return Right("0000" & Hex(lChecksum), 4)
	End Function
	''' <summary>
	''' Plain string equality against BuildChecksum's output, so a received checksum only matches if
	''' it is written with upper-case hex letters. An empty received value never matches, because
	''' the computed one always has four characters.
	''' </summary>
	Private Function VerifyChecksum(sChecksum As String, sTrame As String) As Boolean
		Return (sChecksum = BuildChecksum(sTrame))
	End Function


	''' <summary>
	''' Dispatches a frame on its first two characters to the matching handler and returns that
	''' handler's reply. An unknown or too-short type code matches none of the tests and yields an
	''' empty string. For every type except "97", the reply (error text included) is remembered so
	''' that a later "97" frame can repeat it.
	''' </summary>
	Public Function TraiteMessage(sTrame As String) As String
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2)

		' Clearing first means that if a handler throws, a following resend returns an empty
		' string rather than an older reply.
		If sType <> "97" Then g_sLastMessage = ""
		' The type codes are distinct, so at most one of these independent tests runs a handler;
		' the order of the tests has no effect.
		If sType = "09" Then sMessage = Traite09Checkin(sTrame)
		If sType = "11" Then sMessage = Traite11Checkout(sTrame)
		If sType = "15" Then sMessage = TraiteHold(sTrame)
		If sType = "29" Then sMessage = TraiteRenew(sTrame)
		If sType = "65" Then sMessage = TraiteRenewAll(sTrame)
		If sType = "17" Then sMessage = Traite17ItemInformation(sTrame)
		If sType = "19" Then sMessage = Traite19ItemStatusUpdate(sTrame)
		If sType = "01" Then sMessage = TraiteBlockPatron(sTrame)
		If sType = "23" Then sMessage = Traite23PatronStatus(sTrame)
		If sType = "25" Then sMessage = TraitePatronEnable(sTrame)
		If sType = "35" Then sMessage = TraiteEndPatronSession(sTrame)
		If sType = "63" Then sMessage = Traite63PatronInformation(sTrame)
		If sType = "37" Then sMessage = TraiteFeePaid(sTrame)
		If sType = "93" Then sMessage = Traite93Login(sTrame)
		If sType = "97" Then sMessage = TraiteAcsResend(sTrame)
		If sType = "99" Then sMessage = Traite99AcsStatus(sTrame)

		' Stores the exact string returned, so a resend replays error messages as well as normal
		' replies. "97" is excluded so that repeated resends keep returning the same reply.
		If sType <> "97" Then g_sLastMessage = sMessage
		Return sMessage
	End Function



	''' <summary>
	''' Parses a "09" frame and builds its reply through Get10CheckIn. The header is read by
	''' position, then the pipe-separated tagged fields are read, and the AY/AZ trailer is checked
	''' when error detection is on. The reply body is built only when an AB item id is present. The
	''' same four-stage sequence is repeated by each handler below, with different header offsets,
	''' tags and CSdp calls.
	''' </summary>
	Public Function Traite09Checkin(sTrame As String) As String
		m_sMessage = "Traite09Checkin [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2)
		Dim sRenewOk As String = Mid(sTrame, 3, 1)
		' Positions 4 to 21 are taken as the transaction date. The 18 characters at positions 22
		' to 39 are not read at all, since field parsing starts at 40.
		Dim sTransDate As String = Mid(sTrame, 4, 18)
		Dim sItemId As String = ""			' AB
		Dim sInstitutionId As String = ""	' AO
		Dim sTerminalPassword As String = ""			' AC
		Dim sNoBackOk As String = ""		' BI
		Dim sCurrentLocation As String = "" ' AP
		Dim sScannedCheckIn As String = ""	' CH
		Dim sSequenceNumber As String = ""
		Dim lSeq As Integer = 99			' AY
		Dim sChecksum As String = ""	' AZ
		m_sMessage = "Traite09Checkin [2]" & vbCrLf
		' Mid returns an empty string when the frame is shorter than 40 characters. The split then
		' yields one empty segment, and the loop ends at once with no fields read.
		Dim sVariables As String = Mid(sTrame, 40)
		' Each segment is a two-letter tag followed by its value. The loop stops at the first
		' segment shorter than two characters, so an empty segment (for example from "||" or a
		' trailing pipe) hides every field after it. If a tag appears twice, the later value wins.
		For Each sVar As String In sVariables.Split("|"c)
			If sVar.Length < 2 Then Exit For
			Dim sVariableName As String = sVar.Substring(0, 2)
			Dim sVariableValue As String = sVar.Substring(2)

			If sVariableName = "AP" Then sCurrentLocation = sVariableValue
			If sVariableName = "AO" Then sInstitutionId = sVariableValue
			If sVariableName = "AB" Then sItemId = sVariableValue
			If sVariableName = "AC" Then sTerminalPassword = sVariableValue
			If sVariableName = "CH" Then sScannedCheckIn = sVariableValue
			If sVariableName = "BI" Then sNoBackOk = sVariableValue

			' The sequence and checksum are read only from a segment that starts with "AY", so a
			' checksum sent without an AY segment is never picked up.
			If g_bErrorDetection Then
				If sVariableName = "AY" Then
					' Only the single character after "AY" is taken as the sequence number. A
					' non-digit or a missing character (IsNumeric of an empty string is False)
					' ends the handler with an error string instead of a reply.
					sSequenceNumber = Mid(sVar, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sVariableName = Mid(sVar, 4, 2)
					If sVariableName = "AZ" Then
						sChecksum = Mid(sVar, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite09Checkin [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			' LastIndexOf returns -1 when there is no "AZ" at all. An "AZ" at index 0 is also
			' refused, so the frame must carry at least one character before its checksum tag.
			If sTrame.LastIndexOf("AZ") >= 1 Then
				' The checksum covers the frame from its start through the letters "AZ"
				' themselves, leaving out the checksum digits and anything after them. Example:
				' with the last "AZ" at zero-based index 30, the first 32 characters are summed.
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			' If error detection is on and no AY/AZ segment was found, sChecksum is still empty,
			' so this check always fails and returns the error naming both values.
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite09Checkin [4]" & vbCrLf
		' With no AB field, sMessage stays empty. With error detection on, the reply then becomes
		' just "0000" from BuildChecksum("") followed by vbCr. The sequence passed on is the raw
		' digit string, empty when error detection is off.
		If sItemId <> "" Then sMessage = m_oSdp.Get10CheckIn(sItemId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			' The checksum is computed over the whole string returned by CSdp, so anything that
			' must be covered, such as an AY/AZ trailer, has to be in that string already.
			sMessage &= BuildChecksum(sMessage)
		End If
		' Each normal reply ends with a carriage return. The error strings returned earlier get
		' neither a checksum nor this terminator.
		sMessage &= vbCr
		' Replaces the stage marker, so after a successful call GetMessage reports CSdp's text
		' rather than this class's progress.
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header layout is type (1-2), two one-character flags (3 and 4), then two 18-character dates
	''' (5-22 and 23-40), so the tagged fields begin at position 41. Only the AB item id, AA patron
	''' id, AO institution and sequence are forwarded to Get12CheckOut.
	''' </summary>
	Public Function Traite11Checkout(sTrame As String) As String
		m_sMessage = "Traite11Checkout [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2)
		Dim sRenewalPolicy As String = Mid(sTrame, 3, 1)
		Dim sNoBlock As String = Mid(sTrame, 4, 1)
		Dim sTransDate As String = Mid(sTrame, 5, 18)
		Dim sReturnDate As String = Mid(sTrame, 23, 18)
		Dim sPatronId As String = ""		' AA
		Dim sInstitutionId As String = ""	' AO
		Dim sItemId As String = "" 			' AB
		Dim sTerminalPassword As String = ""	' AC
		Dim sCurrentLocation As String = ""		' CH
		Dim sPatronIdentifier As String = ""
		Dim sExpectedKeyword As String = ""		' B0
		Dim sNoBackOk As String = ""		' BI
		Dim sSequenceNumber As String = ""
		Dim lSeq As Integer = 99			' AY
		Dim sChecksum As String = ""	' AZ
		m_sMessage = "Traite11Checkout [2]" & vbCrLf
		' Starting one past the 40-character fixed header. A shorter frame yields no fields, hence
		' no item id and an empty reply body.
		Dim sVariables As String = Mid(sTrame, 41)
		For Each sVar As String In sVariables.Split("|"c)
			If sVar.Length < 2 Then Exit For
			Dim sVariableName As String = sVar.Substring(0, 2)
			Dim sVariableValue As String = sVar.Substring(2)

			If sVariableName = "AO" Then sInstitutionId = sVariableValue
			If sVariableName = "AA" Then sPatronId = sVariableValue
			If sVariableName = "AB" Then sItemId = sVariableValue
			If sVariableName = "AC" Then sTerminalPassword = sVariableValue
			If sVariableName = "CH" Then sCurrentLocation = sVariableValue
			If sVariableName = "B0" Then sExpectedKeyword = sVariableValue
			If sVariableName = "BI" Then sNoBackOk = sVariableValue

			If g_bErrorDetection Then
				If sVariableName = "AY" Then
					sSequenceNumber = Mid(sVar, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sVariableName = Mid(sVar, 4, 2)
					If sVariableName = "AZ" Then
						sChecksum = Mid(sVar, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite11Checkout [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite11Checkout [4]" & vbCrLf
		' The reply is built only when an AB item id was found; an AA patron id may still be empty
		' here.
		If sItemId <> "" Then sMessage = m_oSdp.Get12CheckOut(sItemId, sPatronId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header is type, a one-character hold mode at 3 and an 18-character date at 4-21, so the
	''' fields start at 22. Many tags are parsed, but only item id, AA patron id, institution and
	''' sequence are forwarded to GetHold.
	''' </summary>
	Public Function TraiteHold(sTrame As String) As String
		m_sMessage = "TraiteHold [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sHoldMode As String = Mid(sTrame, 3, 1)
		Dim sTransDate As String = Mid(sTrame, 4, 18)
		Dim sExpirationDate As String = "" 	' BW
		Dim sPickupLocation As String = "" 	' BS
		Dim sPatronId As String = "" 		' AA
		Dim sPatronId2 As String = "" 		' BY
		Dim sInstitutionId As String = "" 	' AO
		Dim sTitle As String = "" 			' AJ
		Dim sTerminalPassword As String = "" 			' AC
		Dim sExpectedKeyword As String = "" 	' BO
		Dim sItemId As String = "" 				' AB
		Dim sPatronPassword As String = "" 		' AD
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 			' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "TraiteHold [2]" & vbCrLf
		' Position 22 is the first character after the 21-character fixed header.
		Dim sFields As String = Mid(sTrame, 22)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "BW" Then sExpirationDate = sFieldValue
			If sFieldId = "BS" Then sPickupLocation = sFieldValue
			If sFieldId = "BY" Then sPatronId2 = sFieldValue
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AD" Then sPatronPassword = sFieldValue
			If sFieldId = "AB" Then sItemId = sFieldValue
			If sFieldId = "AJ" Then sTitle = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "BO" Then sExpectedKeyword = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "TraiteHold [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraiteHold [4]" & vbCrLf
		' The reply depends on an AB item id even for a hold request. Without one, the body stays
		' empty and only the checksum and vbCr are sent.
		If sItemId <> "" Then sMessage = m_oSdp.GetHold(sItemId, sPatronId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Same fixed header as the "11" frame: type, two flags, two 18-character dates. The item,
	''' patron, institution and sequence values are then handed to GetRenew.
	''' </summary>
	Public Function TraiteRenew(sTrame As String) As String
		m_sMessage = "TraiteRenew [1]" & vbCrLf
		'29b20140815    114844                AOUL|AA22903667880000|AB3600905502|AC8290|CHbibliotheque automatique|BO|AY3AZE7B
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sRenewalPolicy As String = Mid(sTrame, 3, 1)
		Dim sNoBlock As String = Mid(sTrame, 4, 1)
		Dim sTransDate As String = Mid(sTrame, 5, 18)
		Dim sReturnDate As String = Mid(sTrame, 23, 18)
		Dim sPatronId As String = "" 			' AA
		Dim sInstitutionId As String = "" 		' AO
		Dim sItemId As String = "" 				' AB
		Dim sExpectedKeyword As String = "" 	' BO
		Dim sTerminalPassword As String = "" 	' AC
		Dim sCurrentLocation As String = ""		' CH
		Dim sPatronPassword As String = "" 	' AD
		Dim sTitle As String = ""				' AJ
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 			' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "TraiteRenew [2]" & vbCrLf
		' Fields start after the 40-character header, as in Traite11Checkout.
		Dim sFields As String = Mid(sTrame, 41)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AD" Then sPatronPassword = sFieldValue
			If sFieldId = "AB" Then sItemId = sFieldValue
			If sFieldId = "AJ" Then sTitle = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "CH" Then sCurrentLocation = sFieldValue
			If sFieldId = "BO" Then sExpectedKeyword = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "TraiteRenew [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraiteRenew [4]" & vbCrLf
		' Renewal of a single item requires an AB item id; the AA patron id is passed as found,
		' possibly empty.
		If sItemId <> "" Then sMessage = m_oSdp.GetRenew(sItemId, sPatronId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Reads an 18-character date from position 3 and the tagged fields from 21. Unlike the
	''' single-item handlers, the reply is keyed on the AA patron id rather than an item id.
	''' </summary>
	Public Function TraiteRenewAll(sTrame As String) As String
		m_sMessage = "TraiteRenewAll [1]" & vbCrLf
		'65N20140905    143654AOUL|AA99401500189900|AD0000|AC|AY0AZ6C24
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sDate As String = Mid(sTrame, 3, 18)
		Dim sPatronId As String = "" 		' AA
		Dim sTerminalPassword As String = "" 	' AC
		Dim sPatronPassword As String = "" 	' AD
		Dim sInstitutionId As String = "" 	' AO
		Dim sExpectedKeyword As String = "" 	' BO
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "TraiteRenewAll [2]" & vbCrLf
		' Position 21 follows the 2-character type and the 18 characters read as the date.
		Dim sFields As String = Mid(sTrame, 21)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AD" Then sPatronPassword = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "BO" Then sExpectedKeyword = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "TraiteRenewAll [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraiteRenewAll [4]" & vbCrLf
		' Without an AA patron id no reply body is built, so the answer is only "0000" and vbCr
		' when error detection is on.
		If sPatronId <> "" Then sMessage = m_oSdp.GetRenewAll(sPatronId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header is the type plus an 18-character date, so the fields start at 21. An AB item id, the
	''' institution and the sequence go to Get18ItemInformation.
	''' </summary>
	Public Function Traite17ItemInformation(sTrame As String) As String
		m_sMessage = "Traite17ItemInformation [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sDate As String = Mid(sTrame, 3, 18)
		Dim sInstitutionId As String = "" 		' AO
		Dim sItemId As String = "" 	' AB
		Dim sTerminalPassword As String = "" 	' AC
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "Traite17ItemInformation [2]" & vbCrLf
		' Position 21 is directly after the 20-character fixed header.
		Dim sFields As String = Mid(sTrame, 21)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AB" Then sItemId = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite17ItemInformation [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite17ItemInformation [4]" & vbCrLf
		' The item id is the only value that decides whether a body is built.
		If sItemId <> "" Then sMessage = m_oSdp.Get18ItemInformation(sItemId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Same 20-character header as the "17" frame. The parsed AC and CH values are not forwarded:
	''' Get20ItemStatusUpdateResponse receives only the item id and the sequence.
	''' </summary>
	Public Function Traite19ItemStatusUpdate(sTrame As String) As String
		m_sMessage = "Traite19ItemStatusUpdate [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sDate As String = Mid(sTrame, 3, 18)
		Dim sInstitutionId As String = "" 	' AO
		Dim sItemId As String = "" 	' AB
		Dim sTerminalPassword As String = ""
		Dim sCurrentLocation As String = ""
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "Traite19ItemStatusUpdate [2]" & vbCrLf
		Dim sFields As String = Mid(sTrame, 21)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AB" Then sItemId = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "CH" Then sCurrentLocation = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite19ItemStatusUpdate [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite19ItemStatusUpdate [4]" & vbCrLf
		' No institution is passed here, unlike the other item handlers.
		If sItemId <> "" Then sMessage = m_oSdp.Get20ItemStatusUpdateResponse(sItemId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header is type, a one-character card-retained flag at 3 and an 18-character date at 4-21, so
	''' the fields start at 22. The reply is keyed on the AA patron id.
	''' </summary>
	Public Function TraiteBlockPatron(sTrame As String) As String
		m_sMessage = "TraiteBlockPatron [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sCardRetained As String = Mid(sTrame, 3, 1)
		Dim sDate As String = Mid(sTrame, 4, 18)
		Dim sInstitutionId As String = "" 	' AO
		Dim sMessage2 As String = "" 	' AL
		Dim sPatronId As String = "" 	' AA
		Dim sTerminalPassword As String = "" 	' AC
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "TraiteBlockPatron [2]" & vbCrLf
		' Position 22 follows the 21-character fixed header.
		Dim sFields As String = Mid(sTrame, 22)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AL" Then sMessage2 = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "TraiteBlockPatron [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraiteBlockPatron [4]" & vbCrLf
		' The AL text and the card-retained flag are parsed but not passed to GetBlockPatron.
		If sPatronId <> "" Then sMessage = m_oSdp.GetBlockPatron(sPatronId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Type plus an 18-character date, fields from 21, reply keyed on the AA patron id. The AD
	''' value is read into sValidPatron but not forwarded.
	''' </summary>
	Public Function TraitePatronEnable(sTrame As String) As String
		m_sMessage = "TraitePatronEnable [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sDate As String = Mid(sTrame, 3, 18)
		Dim sInstitutionId As String = "" 	' AO
		Dim sPatronId As String = "" 	' AA
		Dim sTerminalPassword As String = "" 	' AC
		Dim sValidPatron As String = "" 	' AD
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "TraitePatronEnable [2]" & vbCrLf
		' Position 21 follows the 20-character fixed header.
		Dim sFields As String = Mid(sTrame, 21)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "AD" Then sValidPatron = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "TraitePatronEnable [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraitePatronEnable [4]" & vbCrLf
		' An absent AA field leaves the body empty, and only a checksum and vbCr are returned.
		If sPatronId <> "" Then sMessage = m_oSdp.GetPatronEnable(sPatronId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	' same as patron status
	Public Function TraiteEndPatronSession(sTrame As String) As String
		m_sMessage = "TraiteEndPatronSession [1]" & vbCrLf
		'35Y20140107    151424                AOUG|          BL|AA|AE|BP0000|BQ00|BZ0020|CA0003|CB0012|BV0.00|AFSolde des factures:0.00 EUR.|CC0.00|CD0.00|AY2AZ6D58
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		' Layout matches TraitePatronEnable: an 18-character date from position 3 and tagged
		' fields from 21, with the reply built by Get36EndSessionResponse from the AA patron id.
		Dim sDate As String = Mid(sTrame, 3, 18)
		Dim sInstitutionId As String = "" 	' AO
		Dim sPatronId As String = "" 	' AA
		Dim sTerminalPassword As String = "" 	' AC
		Dim sValidPatron As String = "" 	' AD
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "TraiteEndPatronSession [2]" & vbCrLf
		Dim sFields As String = Mid(sTrame, 21)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "AD" Then sValidPatron = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "TraiteEndPatronSession [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraiteEndPatronSession [4]" & vbCrLf
		' As in the other patron handlers, nothing is asked of CSdp when no AA patron id was
		' found.
		If sPatronId <> "" Then sMessage = m_oSdp.Get36EndSessionResponse(sPatronId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header is type, a three-character language code at 3-5 and an 18-character date at 6-23, so
	''' the fields start at 24. The language code is forwarded with the patron id.
	''' </summary>
	Public Function Traite23PatronStatus(sTrame As String) As String
		m_sMessage = "Traite23PatronStatus [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sLanguage As String = Mid(sTrame, 3, 3)
		Dim sDate As String = Mid(sTrame, 6, 18)
		Dim sInstitutionId As String = "" 	' AO
		Dim sPatronId As String = "" 	' AA
		Dim sTerminalPassword As String = "" 	' AC
		Dim sPatronPassword As String = ""	' AD
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "Traite23PatronStatus [2]" & vbCrLf
		' Position 24 follows the 23-character fixed header.
		Dim sFields As String = Mid(sTrame, 24)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "AD" Then sPatronPassword = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite23PatronStatus [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite23PatronStatus [4]" & vbCrLf
		' The language is passed exactly as read, three characters or fewer if the frame is short.
		If sPatronId <> "" Then sMessage = m_oSdp.Get24PatronStatusResponse(sPatronId, sLanguage, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header adds a ten-character summary field at 24-33 after the language and date, so the
	''' fields start at 34. The summary and the BP and BQ values are passed as raw strings to
	''' Get64PatronInformationResponse.
	''' </summary>
	Public Function Traite63PatronInformation(sTrame As String) As String
		m_sMessage = "Traite63PatronInformation [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sLanguage As String = Mid(sTrame, 3, 3)
		Dim sDate As String = Mid(sTrame, 6, 18)
		' Kept as a ten-character string. Its characters are not interpreted here but handed on to
		' CSdp.
		Dim sSummary As String = Mid(sTrame, 24, 10)
		Dim sInstitutionId As String = "" 	' AO
		Dim sPatronId As String = "" 	' AA
		Dim sTerminalPassword As String = ""
		Dim sPatronPassword As String = ""
		Dim sHoldItemsLimit As String = ""
		Dim sItemsLimit As String = ""
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "Traite63PatronInformation [2]" & vbCrLf
		' Position 34 follows the 33-character fixed header.
		Dim sFields As String = Mid(sTrame, 34)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "AO" Then sInstitutionId = sFieldValue
			If sFieldId = "AA" Then sPatronId = sFieldValue
			If sFieldId = "AC" Then sTerminalPassword = sFieldValue
			If sFieldId = "AD" Then sPatronPassword = sFieldValue
			If sFieldId = "BP" Then sHoldItemsLimit = sFieldValue
			If sFieldId = "BQ" Then sItemsLimit = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite63PatronInformation [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite63PatronInformation [4]" & vbCrLf
		' BP and BQ stay empty strings when those tags are absent, and CSdp receives them that
		' way.
		If sPatronId <> "" Then sMessage = m_oSdp.Get64PatronInformationResponse(sPatronId, sSummary, sHoldItemsLimit, sItemsLimit, sLanguage, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Reads a date at 4-21, a fee type at 22, a currency type at 23 and three characters at 24-26
	''' as the fee amount. The reply depends on the AA patron id, and the BK transaction id is also
	''' forwarded.
	''' </summary>
	Public Function TraiteFeePaid(sTrame As String) As String
		m_sMessage = "TraiteFeePaid [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sDate As String = Mid(sTrame, 4, 18)
		Dim sFeeType As String = Mid(sTrame, 22, 1)
		Dim sCurrencyType As String = Mid(sTrame, 23, 1)
		' Only three characters are taken, and the value is not forwarded to GetFeePaid.
		Dim sFeeAmount As String = Mid(sTrame, 24, 3)
		Dim sPaidAmount As String = "" 	' BV
		Dim sInstitutionId As String = "" 	' AO
		Dim sPatronId As String = "" 	' AA
		Dim sPatronPassword As String = "" 	' AD
		Dim sTransactionId As String = "" 	' BK
		Dim sFeeIdentifier As String = "" 	' CG
		Dim sTerminalPassword As String = "" 	' AC
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = ""	' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "TraiteFeePaid [2]" & vbCrLf
		' Field parsing starts at position 12, inside the range read as the date. The first
		' segment therefore carries header characters and is matched only on its own first two
		' characters.
		Dim sFields As String = Mid(sTrame, 12)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			' Same tag-to-variable assignment as the If chains in the other handlers. A repeated
			' tag keeps its last value.
			Select Case sFieldId
				Case "BV"
					sPaidAmount = sFieldValue
				Case "AO"
					sInstitutionId = sFieldValue
				Case "AA"
					sPatronId = sFieldValue
				Case "AC"
					sTerminalPassword = sFieldValue
				Case "AD"
					sPatronPassword = sFieldValue
				Case "CG"
					sFeeIdentifier = sFieldValue
				Case "BK"
					sTransactionId = sFieldValue
			End Select
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "TraiteFeePaid [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraiteFeePaid [4]" & vbCrLf
		' Only the patron id, BK transaction id, institution and sequence reach CSdp; BV, CG, AD
		' and the header values do not.
		If sPatronId <> "" Then sMessage = m_oSdp.GetFeePaid(sPatronId, sTransactionId, sInstitutionId, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header is type, a status code at 3, a three-character print width at 4-6 and a
	''' four-character version at 7-10. The fields, of which only AY/AZ are used, start at 11.
	''' </summary>
	Public Function Traite99AcsStatus(sTrame As String) As String
		m_sMessage = "Traite99AcsStatus [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sStatusCode As String = Mid(sTrame, 3, 1)
		Dim sMaxPrintWidth As String = Mid(sTrame, 4, 3)
		Dim sVersion As String = Mid(sTrame, 7, 4)
		Dim sSeq As String = ""
		Dim lSeq As Integer = 99 				' AY
		Dim sChecksum As String = "" 				' AZ
		m_sMessage = "Traite99AcsStatus [2]" & vbCrLf
		' Position 11 follows the 10-character fixed header.
		Dim sFields As String = Mid(sTrame, 11)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSeq = Mid(sField, 3, 1)
					If IsNumeric(sSeq) Then
						lSeq = Convert.ToInt32(sSeq)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSeq & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite99AcsStatus [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite99AcsStatus [4]" & vbCrLf
		' Called whatever the fields contained: no tag is required before building this reply. The
		' version is passed as read.
		sMessage = m_oSdp.Get98AcsStatusResponse(sVersion, sSeq, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Header is type plus two one-character algorithm codes, so the fields start at 5. CN and CO
	''' are forwarded to Get94LoginResponse, while CP and the algorithm codes are not.
	''' </summary>
	Public Function Traite93Login(sTrame As String) As String
		m_sMessage = "Traite93Login [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		Dim sUIDAlgorithm As String = Mid(sTrame, 3, 1)
		Dim sPWDAlgorithm As String = Mid(sTrame, 4, 1)
		Dim sLoginUserId As String = ""			' CN
		Dim sLoginPassword As String = "" 		' CO
		Dim sLocationCode As String = "" 		' CP
		Dim sSequenceNumber As String = ""
		Dim sChecksum As String = "" 		' AZ
		Dim lSeq As Integer = 99 				' AY
		m_sMessage = "Traite93Login [2]" & vbCrLf
		' Position 5 follows the 4-character fixed header.
		Dim sFields As String = Mid(sTrame, 5)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If sFieldId = "CN" Then sLoginUserId = sFieldValue
			If sFieldId = "CO" Then sLoginPassword = sFieldValue
			If sFieldId = "CP" Then sLocationCode = sFieldValue
			If g_bErrorDetection Then
				If sFieldId = "AY" Then
					sSequenceNumber = Mid(sField, 3, 1)
					If IsNumeric(sSequenceNumber) Then
						lSeq = Convert.ToInt32(sSequenceNumber)
					Else
						Return "Erreur : impossible de déterminer le N° de séquence (lu " & sSequenceNumber & ")."
					End If
					' AZ (checksum) this value MUST be the final variable in each message
					sFieldId = Mid(sField, 4, 2)
					If sFieldId = "AZ" Then
						sChecksum = Mid(sField, 6, 4)
					End If
				End If
			End If
		Next
		m_sMessage = "Traite93Login [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "Traite93Login [4]" & vbCrLf
		' Unlike most handlers there is no presence test: CSdp is called even when CN or CO is
		' missing, and receives empty strings.
		sMessage = m_oSdp.Get94LoginResponse(sLoginUserId, sLoginPassword, sSequenceNumber, g_bErrorDetection)
		If g_bErrorDetection Then
			sMessage &= BuildChecksum(sMessage)
		End If
		sMessage &= vbCr
		m_sMessage = m_oSdp.GetMessage()
		Return sMessage
	End Function

	''' <summary>
	''' Answers a "97" frame by returning the reply TraiteMessage stored for the previous request.
	''' It checks the frame's own checksum first when error detection is on.
	''' </summary>
	Public Function TraiteAcsResend(sTrame As String) As String
		m_sMessage = "TraiteAcsResend [1]" & vbCrLf
		Dim sMessage As String = ""
		Dim sChecksum As String = "" 		' AZ
		Dim sType As String = Mid(sTrame, 1, 2) ' ???
		m_sMessage = "TraiteAcsResend [2]" & vbCrLf
		' Everything after the two-character type is scanned; no fixed header fields exist for
		' this frame.
		Dim sFields As String = Mid(sTrame, 3)
		For Each sField As String In sFields.Split("|"c)
			If sField.Length < 2 Then Exit For
			Dim sFieldId As String = sField.Substring(0, 2)
			Dim sFieldValue As String = sField.Substring(2)
			If g_bErrorDetection Then
				If sFieldId = "AZ" Then
					' Here the checksum segment stands alone without an AY prefix. For a segment
					' "AZ" followed by four hex digits, characters 3 to 6 are those digits.
					sChecksum = Mid(sField, 3, 4)
				End If
			End If
		Next
		m_sMessage = "TraiteAcsResend [3]" & vbCrLf

		If g_bErrorDetection Then
			' vérification du checksum éventuel
			Dim sTrameChecksum As String = ""
			' The checksum rules match the other handlers: the frame is summed up to and including
			' its last "AZ".
			If sTrame.LastIndexOf("AZ") >= 1 Then
				sTrameChecksum = Left(sTrame, sTrame.LastIndexOf("AZ") + 2)
			Else
				Return "Erreur : impossible de lire le checksum."
			End If
			If Not VerifyChecksum(sChecksum, sTrameChecksum) Then
				Return "Erreur : problème de checksum (lu " & sChecksum & " calculé " & BuildChecksum(sTrameChecksum) & ")."
			End If
		End If

		m_sMessage = "TraiteAcsResend [4]" & vbCrLf
		' Returns the stored reply as it is, with no new checksum. An empty string is returned if
		' nothing was stored yet or the last stored reply was empty.
		Return g_sLastMessage
	End Function
End Class
