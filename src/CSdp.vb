''' <summary>
''' Answers the SIP2 requests that CSip has parsed, from the host application's database: one
''' record at a time through sdpRsOnce, lists through a recordset opened with app.newRecordset.
''' Each Get... returns the response without checksum and final CR, which CSip adds.
''' </summary>
Public Class CSdp
	''' <summary>
	''' Number of days a loan or a renewal lasts.
	''' </summary>
	Private Const g_iDureePret As Integer = 21
	''' <summary>
	''' Host application object; Exemplaires opens its own recordsets through it, so Init must have
	''' set it before any list is read.
	''' </summary>
	Private m_app As Object = Nothing
	Private m_sPath As String = ""
	Private m_sInstitutionId As String = ""
	Private m_sCentre As String = ""
	Private m_sMessage As String = ""
	''' <summary>
	''' Each sdpRsOnce is bound to one table by Init, and every Get... reads through them, so Init
	''' comes before any response and Free after the last.
	''' </summary>
	Private m_RsEmprunteur As New sdpRsOnce
	Private m_RsExemplaire As New sdpRsOnce
	Private m_RsLogin As New sdpRsOnce

	''' <summary>
	''' Path and app are stored first, then each single-record reader is initialised on its table
	''' name with the same path.
	''' </summary>
	Public Sub Init(sPath As String, app As Object, sInstitutionId As String, sCentre As String)
		m_sPath = sPath
		m_app = app
		m_sInstitutionId = sInstitutionId
		m_sCentre = sCentre
		m_RsEmprunteur.Init(app, "RsEmprunteur", sPath)
		m_RsExemplaire.Init(app, "RsExemplaire", sPath)
		m_RsLogin.Init(app, "RsLogin", sPath)
	End Sub

	Public Sub Free()
		m_RsEmprunteur.Free()
		m_RsExemplaire.Free()
		m_RsLogin.Free()
		m_app = Nothing
	End Sub

	''' <summary>
	''' A line about the last request; it starts with "* " when the request was refused or failed.
	''' </summary>
	Public Function GetMessage() As String
		Return m_sMessage
	End Function

	'------------------------------------------------------------------------------
	'   Outils
	'------------------------------------------------------------------------------
	Private Function DateTransaction() As String
		' 18 characters: eight of date, four blanks in the zone position, six of time, for example
		' "20240102    093005".
		Return Format(Now, "yyyyMMdd    HHmmss")
	End Function

	Private Function Institution(sInstitutionId As String) As String
		' An empty AO in the request falls back to the institution given to Init.
		If sInstitutionId = "" Then Return m_sInstitutionId
		Return sInstitutionId
	End Function

	''' <summary>
	''' The sequence field is added only with error detection, and the string ends on "AZ" so that
	''' the checksum CSip adds follows directly.
	''' </summary>
	Private Function Fin(sMessage As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		If bErrorDetection Then sMessage &= "AY" & sSequenceNumber & "AZ"
		Return sMessage
	End Function

	''' <summary>
	''' Sets the message of the request; sRefus is "" or the "¤-" error that refused it.
	''' </summary>
	Private Sub Compte(sOperation As String, sRefus As String)
		' Each call replaces m_sMessage, so GetMessage only ever reports the last request.
		If sRefus = "" Then
			m_sMessage = sOperation & " : accepté" & vbCrLf
		Else
			m_sMessage = "* " & sOperation & " : refusé " & sRefus & vbCrLf
		End If
	End Sub

	''' <summary>
	''' Screen message (AF) of a refusal: "¤-NO RESULT, FIND '9' [sdpRsOnce.RsExemplaire]" gives
	''' "NO RESULT".
	''' </summary>
	Private Function Ecran(sRefus As String) As String
		If sRefus = "" Then Return ""
		' Substring(2) drops the two-character "¤-" and the text before the first comma is kept;
		' "¤-BLOCKED" gives "BLOCKED".
		Return sRefus.Substring(2).Split(","c)(0)
	End Function

	''' <summary>
	''' The "¤-" error that sValeur holds, or "".
	''' </summary>
	Private Function Refus(sValeur As String) As String
		If IsError(sValeur) Then Return sValeur
		Return ""
	End Function

	''' <summary>
	''' The field's value, or "" when the record cannot be read.
	''' </summary>
	Private Function Valeur(rs As sdpRsOnce, sFind As String, sChamp As String) As String
		' A record that cannot be read gives an empty field in the response rather than the error
		' text.
		Dim sValeur As String = rs.GetField(sFind, sChamp)
		If IsError(sValeur) Then Return ""
		Return sValeur
	End Function

	''' <summary>
	''' "" when the borrower may borrow in the centre given to Init, else the "¤-" reason.
	''' </summary>
	Private Function EtatEmprunteur(sPatronId As String) As String
		' The checks run in this order and the first one that fails is the reason: unreadable
		' patron, blocked ("O"), expired, no right in the centre.
		Dim sBloque As String = m_RsEmprunteur.GetField(sPatronId, "Bloque")
		If IsError(sBloque) Then Return sBloque
		If sBloque = "O" Then Return "¤-BLOCKED"
		' Dates are yyyyMMdd strings, so text order is date order: an end of "20240101" read on
		' 20240102 is expired, an end equal to today is not.
		If m_RsEmprunteur.GetField(sPatronId, "Fin abonnement") < Format(Now, "yyyyMMdd") Then Return "¤-ACCOUNT EXPIRED"
		If Not m_RsEmprunteur.GetEntries(sPatronId, "DroitEmprunteur").Contains(m_sCentre) Then Return "¤-NO LOAN"
		Return ""
	End Function

	''' <summary>
	''' A sub-field (_CODE, _COTE or _PRET) of the copy's InfoExemplaire, or "".
	''' </summary>
	Private Function SousChampExemplaire(sItemId As String, sSousChamp As String) As String
		' Entries are keyed by the item id, and each entry by sub-field name; both keys are tested
		' before indexing, so a missing copy or sub-field gives "".
		Dim cInfo As Collection = m_RsExemplaire.GetEntries(sItemId, "InfoExemplaire")
		If IsError(cInfo) OrElse Not cInfo.Contains(sItemId) Then Return ""
		If Not cInfo(sItemId).Contains(sSousChamp) Then Return ""
		Return cInfo(sItemId)(sSousChamp)
	End Function

	Private Function EnPret(sItemId As String) As Boolean
		' The copy counts as free only when IsNoResult accepts the answer of the current-loan
		' lookup by barcode; any other answer counts as on loan.
		Return Not IsNoResult(m_RsExemplaire.GetField(F_prets_en_cours_par_code_barre(sItemId), "EtatDoc"))
	End Function

	''' <summary>
	''' Moves the return date of the copy that sFind opens and returns it.
	''' </summary>
	Private Function Prolonge(sFind As String) As String
		' A loan on 20240102 gets "20240123"; the value is written and committed through
		' UpdateClose on the same key sFind.
		Dim sRetour As String = Format(Now.AddDays(g_iDureePret), "yyyyMMdd")
		m_RsExemplaire.SetField(sFind, "Date retour", sRetour)
		m_RsExemplaire.UpdateClose(sFind)
		Return sRetour
	End Function

	''' <summary>
	''' Barcodes of the copies that sFind selects, read through a recordset of its own; with
	''' bEnRetard only those whose return date is past.
	''' </summary>
	Private Function Exemplaires(sFind As String, Optional bEnRetard As Boolean = False) As List(Of String)
		Dim aCodes As New List(Of String)
		' A separate recordset from m_app, not m_RsExemplaire, walked from the first row to EOF
		' and then closed; a selection with no rows gives an empty list.
		Dim rs As Object = m_app.newRecordset("RsExemplaire", m_sPath, "")
		rs.Open(sFind)
		rs.MoveFirst()
		Do Until rs.EOF
			' Overdue means a return date strictly before today, compared as yyyyMMdd strings; a
			' copy due today is not overdue.
			If Not bEnRetard OrElse rs.Fields.Item("Date retour").Value < Format(Now, "yyyyMMdd") Then aCodes.Add(rs.Fields.Item("Code barre objet").Value)
			rs.MoveNext()
		Loop
		rs.Close()
		Return aCodes
	End Function

	Private Function Champs(sId As String, aValeurs As List(Of String)) As String
		Dim s As String = ""
		For Each sValeur As String In aValeurs
			' ("AS", {"111", "222"}) gives "AS111|AS222|", and an empty list gives "".
			s &= sId & sValeur & "|"
		Next
		Return s
	End Function

	''' <summary>
	''' The 14 status flags, language and date that 24, 26 and 64 begin with.
	''' </summary>
	Private Function Statut(sPatronId As String, sLanguage As String) As String
		' Of the fourteen flags, positions 1, 2 and 4 (charge, renewal and hold privileges denied)
		' are "Y" when EtatEmprunteur refuses, and position 11 (excessive fines) when the fine is
		' above 0; an unreadable fine is "", so Val gives 0.
		Dim sRefus As String = IIf(EtatEmprunteur(sPatronId) = "", " ", "Y")
		Dim sAmende As String = IIf(Val(Valeur(m_RsEmprunteur, sPatronId, "Amende")) > 0, "Y", " ")
		Return sRefus & sRefus & " " & sRefus & "      " & sAmende & "   " & sLanguage & DateTransaction()
	End Function

	Private Function Identite(sPatronId As String, sInstitutionId As String) As String
		' An unknown patron gets BL "N" and empty AE and BV fields.
		Dim bConnu As Boolean = Not IsError(m_RsEmprunteur.GetField(sPatronId, "Nom"))
		Return "AO" & Institution(sInstitutionId) & "|AA" & sPatronId & "|AE" & Valeur(m_RsEmprunteur, sPatronId, "Nom") & _
			"|BL" & IIf(bConnu, "Y", "N") & "|BV" & Valeur(m_RsEmprunteur, sPatronId, "Amende") & "|"
	End Function

	'------------------------------------------------------------------------------
	'   Réponses
	'------------------------------------------------------------------------------
	Public Function Get94LoginResponse(sLoginUserId As String, sLoginPassword As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' An unknown login keeps the read error as its refusal; otherwise the stored password must
		' equal the given one.
		Dim sRefus As String = m_RsLogin.GetField(sLoginUserId, "Mot de passe")
		If Not IsError(sRefus) Then sRefus = IIf(sRefus = sLoginPassword, "", "¤-PASSWORD INVALID")
		Compte("Login " & sLoginUserId, sRefus)
		' "941" when accepted, "940" when refused.
		Return Fin("94" & IIf(sRefus = "", "1", "0"), sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get98AcsStatusResponse(sVersion As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		If sVersion.Trim() = "" Then sVersion = "2.00"
		Compte("Statut ACS", "")
		' Fixed answer: online, check-in, check-out and renewal allowed, status update and offline
		' not, timeout "030", retries "003", then BX with sixteen "Y".
		Return Fin("98YYYYNN030003" & DateTransaction() & sVersion & "AO" & m_sInstitutionId & "|BXYYYYYYYYYYYYYYYY|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get24PatronStatusResponse(sPatronId As String, sLanguage As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' EtatEmprunteur runs here for the message and again inside Statut for the flags.
		Compte("Statut lecteur " & sPatronId, EtatEmprunteur(sPatronId))
		Return Fin("24" & Statut(sPatronId, sLanguage) & Identite(sPatronId, sInstitutionId), sSequenceNumber, bErrorDetection)
	End Function

	Public Function GetBlockPatron(sPatronId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' SetField returns "" on success, and only then is the record committed; the response
		' reuses the 24 layout with language "000".
		Dim sRefus As String = m_RsEmprunteur.SetField(sPatronId, "Bloque", "O")
		If sRefus = "" Then m_RsEmprunteur.UpdateClose(sPatronId)
		Compte("Blocage lecteur " & sPatronId, sRefus)
		Return Fin("24" & Statut(sPatronId, "000") & Identite(sPatronId, sInstitutionId), sSequenceNumber, bErrorDetection)
	End Function

	Public Function GetPatronEnable(sPatronId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		Dim sRefus As String = m_RsEmprunteur.SetField(sPatronId, "Bloque", "")
		If sRefus = "" Then m_RsEmprunteur.UpdateClose(sPatronId)
		Compte("Déblocage lecteur " & sPatronId, sRefus)
		' Same steps as GetBlockPatron with an empty Bloque value, but the answer code is 26.
		Return Fin("26" & Statut(sPatronId, "000") & Identite(sPatronId, sInstitutionId), sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get36EndSessionResponse(sPatronId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' Ending a session only needs a readable patron: "36Y" or "36N".
		Dim sRefus As String = Refus(m_RsEmprunteur.GetField(sPatronId, "Nom"))
		Compte("Fin de session " & sPatronId, sRefus)
		Return Fin("36" & IIf(sRefus = "", "Y", "N") & DateTransaction() & "AO" & Institution(sInstitutionId) & "|AA" & sPatronId & "|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get64PatronInformationResponse(sPatronId As String, sSummary As String, sHoldItemsLimit As String, sItemsLimit As String, sLanguage As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' Overdue and charged lists both come from the current loans, so every overdue copy is
		' also counted among the loans.
		Dim aReservations As List(Of String) = Exemplaires(F_CV("Reservation", sPatronId))
		Dim aRetards As List(Of String) = Exemplaires(F_prets_en_cours_par_code_emprunteur(sPatronId), True)
		Dim aPrets As List(Of String) = Exemplaires(F_prets_en_cours_par_code_emprunteur(sPatronId))
		Dim sAmendes As String = IIf(Val(Valeur(m_RsEmprunteur, sPatronId, "Amende")) > 0, "0001", "0000")
		' Counts are four digits (3 loans give "0003"); the fine count is only "0001" or "0000",
		' and recall and unavailable counts are always "0000".
		Dim sMessage As String = "64" & Statut(sPatronId, sLanguage) & Format(aReservations.Count, "0000") & Format(aRetards.Count, "0000") & _
			Format(aPrets.Count, "0000") & sAmendes & "0000" & "0000" & Identite(sPatronId, sInstitutionId)
		' Mid beyond the end of sSummary gives "", so a short summary asks for no list, and
		' several "Y" append several lists.
		If Mid(sSummary, 1, 1) = "Y" Then sMessage &= Champs("AS", aReservations)
		If Mid(sSummary, 2, 1) = "Y" Then sMessage &= Champs("AT", aRetards)
		If Mid(sSummary, 3, 1) = "Y" Then sMessage &= Champs("AU", aPrets)
		' Only a readable patron is checked here, so a blocked patron is still "accepté".
		Compte("Informations lecteur " & sPatronId, Refus(m_RsEmprunteur.GetField(sPatronId, "Nom")))
		Return Fin(sMessage, sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get12CheckOut(sItemId As String, sPatronId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		Dim sRetour As String = ""
		Dim sRefus As String = EtatEmprunteur(sPatronId)
		' Each later check runs only while sRefus is "", so the first reason found is the one
		' kept.
		If sRefus = "" Then sRefus = Refus(m_RsExemplaire.GetField(sItemId, "EtatDoc"))
		If sRefus = "" And SousChampExemplaire(sItemId, "_PRET") <> "A" Then sRefus = "¤-NOT LOANABLE"
		If sRefus = "" AndAlso EnPret(sItemId) Then sRefus = "¤-ON LOAN"
		If sRefus = "" Then
			' These two SetField calls have no UpdateClose of their own; Prolonge's UpdateClose on
			' the same sItemId comes after them.
			m_RsExemplaire.SetField(sItemId, "EtatDoc", "En prêt")
			m_RsExemplaire.SetField(sItemId, "Code emprunteur", sPatronId)
			sRetour = Prolonge(sItemId)
		End If
		Compte("Prêt " & sItemId & " à " & sPatronId, sRefus)
		' Accepted gives "1NNY" (ok, no renewal, no magnetic media, desensitize); refused gives
		' "0NNN" with an empty AH.
		Return Fin("12" & IIf(sRefus = "", "1NNY", "0NNN") & DateTransaction() & "AO" & Institution(sInstitutionId) & "|AA" & sPatronId & "|AB" & sItemId & _
			"|AJ" & Valeur(m_RsExemplaire, sItemId, "Titre") & "|AH" & sRetour & "|AF" & Ecran(sRefus) & "|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get10CheckIn(sItemId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' The copy is found through its current loan; no loan leaves the lookup error as the
		' refusal and AA empty.
		Dim sPret As String = F_prets_en_cours_par_code_barre(sItemId)
		Dim sPatronId As String = m_RsExemplaire.GetField(sPret, "Code emprunteur")
		Dim sRefus As String = ""
		If IsError(sPatronId) Then
			sRefus = sPatronId
			sPatronId = ""
		Else
			m_RsExemplaire.SetField(sPret, "EtatDoc", "En rayon")
			m_RsExemplaire.SetField(sPret, "Code emprunteur", "")
			m_RsExemplaire.SetField(sPret, "Date retour", "")
			m_RsExemplaire.UpdateClose(sPret)
		End If
		' The alert is read after the return, from the copy's own Reservation field.
		Dim sAlerte As String = IIf(Valeur(m_RsExemplaire, sItemId, "Reservation") = "", "N", "Y")
		Compte("Retour " & sItemId, sRefus)
		Return Fin("10" & IIf(sRefus = "", "1Y", "0N") & "N" & sAlerte & DateTransaction() & "AO" & Institution(sInstitutionId) & "|AB" & sItemId & _
			"|AQ" & SousChampExemplaire(sItemId, "_COTE") & "|AJ" & Valeur(m_RsExemplaire, sItemId, "Titre") & "|AA" & sPatronId & "|AF" & Ecran(sRefus) & "|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function GetRenew(sItemId As String, sPatronId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		Dim sPret As String = F_prets_en_cours_par_code_barre(sItemId)
		Dim sRetour As String = ""
		Dim sRefus As String = EtatEmprunteur(sPatronId)
		If sRefus = "" Then sRefus = m_RsExemplaire.GetField(sPret, "Code emprunteur")
		' sRefus holds the borrower code here; an error from either step is kept, otherwise a loan
		' held by P2 and renewed by P1 gives "¤-OTHER PATRON".
		If Not IsError(sRefus) Then sRefus = IIf(sRefus = sPatronId, "", "¤-OTHER PATRON")
		If sRefus = "" Then sRetour = Prolonge(sPret)
		Compte("Prolongation " & sItemId & " pour " & sPatronId, sRefus)
		Return Fin("30" & IIf(sRefus = "", "1YNY", "0NNN") & DateTransaction() & "AO" & Institution(sInstitutionId) & "|AA" & sPatronId & "|AB" & sItemId & _
			"|AJ" & Valeur(m_RsExemplaire, sItemId, "Titre") & "|AH" & sRetour & "|AF" & Ecran(sRefus) & "|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function GetRenewAll(sPatronId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		Dim sRefus As String = EtatEmprunteur(sPatronId)
		Dim aRenouveles As New List(Of String)
		Dim aNonRenouveles As New List(Of String)
		' No per-copy check is made: with an accepted patron every current loan is prolonged,
		' otherwise every one goes to the BN list.
		For Each sItemId As String In Exemplaires(F_prets_en_cours_par_code_emprunteur(sPatronId))
			If sRefus = "" Then
				Prolonge(sItemId)
				aRenouveles.Add(sItemId)
			Else
				aNonRenouveles.Add(sItemId)
			End If
		Next
		Compte("Prolongation de tous les prêts de " & sPatronId, sRefus)
		Return Fin("66" & IIf(sRefus = "", "1", "0") & Format(aRenouveles.Count, "0000") & Format(aNonRenouveles.Count, "0000") & DateTransaction() & _
			"AO" & Institution(sInstitutionId) & "|" & Champs("BM", aRenouveles) & Champs("BN", aNonRenouveles), sSequenceNumber, bErrorDetection)
	End Function

	Public Function GetHold(sItemId As String, sPatronId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		Dim sRefus As String = EtatEmprunteur(sPatronId)
		' The Reservation field takes the patron id, replacing any earlier value, and is committed
		' only when SetField succeeds.
		If sRefus = "" Then sRefus = m_RsExemplaire.SetField(sItemId, "Reservation", sPatronId)
		If sRefus = "" Then m_RsExemplaire.UpdateClose(sItemId)
		Compte("Réservation " & sItemId & " pour " & sPatronId, sRefus)
		' The available flag is "Y" only for an accepted hold on a copy that is not on loan.
		Return Fin("16" & IIf(sRefus = "", "1", "0") & IIf(sRefus = "" AndAlso Not EnPret(sItemId), "Y", "N") & DateTransaction() & "AO" & Institution(sInstitutionId) & _
			"|AA" & sPatronId & "|AB" & sItemId & "|AJ" & Valeur(m_RsExemplaire, sItemId, "Titre") & "|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get18ItemInformation(sItemId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		Dim sRefus As String = Refus(m_RsExemplaire.GetField(sItemId, "EtatDoc"))
		' "01" for an unreadable copy, "03" available, "08" reserved, "04" on loan; the loan test
		' comes last, so a reserved copy on loan gives "04".
		Dim sStatut As String = "01"
		If sRefus = "" Then
			sStatut = "03"
			If Valeur(m_RsExemplaire, sItemId, "Reservation") <> "" Then sStatut = "08"
			If EnPret(sItemId) Then sStatut = "04"
		End If
		Compte("Information exemplaire " & sItemId, sRefus)
		Return Fin("18" & sStatut & "00" & "01" & DateTransaction() & "AB" & sItemId & "|AJ" & Valeur(m_RsExemplaire, sItemId, "Titre") & _
			"|AH" & Valeur(m_RsExemplaire, sItemId, "Date retour") & "|AQ" & SousChampExemplaire(sItemId, "_COTE") & "|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function Get20ItemStatusUpdateResponse(sItemId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' Nothing is written: the copy's title is only read, and the response always gives item
		' properties "0".
		Dim sRefus As String = Refus(m_RsExemplaire.GetField(sItemId, "Titre"))
		Compte("Mise à jour exemplaire " & sItemId, sRefus)
		Return Fin("20" & "0" & DateTransaction() & "AB" & sItemId & "|AJ" & Valeur(m_RsExemplaire, sItemId, "Titre") & "|", sSequenceNumber, bErrorDetection)
	End Function

	Public Function GetFeePaid(sPatronId As String, sTransactionId As String, sInstitutionId As String, sSequenceNumber As String, bErrorDetection As Boolean) As String
		' The whole fine is set to "0.00" whatever amount was paid, and committed only when
		' SetField succeeds.
		Dim sRefus As String = m_RsEmprunteur.SetField(sPatronId, "Amende", "0.00")
		If sRefus = "" Then m_RsEmprunteur.UpdateClose(sPatronId)
		Compte("Paiement " & sPatronId, sRefus)
		Return Fin("38" & IIf(sRefus = "", "Y", "N") & DateTransaction() & "AO" & Institution(sInstitutionId) & "|AA" & sPatronId & "|BK" & sTransactionId & "|", sSequenceNumber, bErrorDetection)
	End Function

End Class
