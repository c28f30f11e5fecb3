' Holds one MARC field: a three-character tag, two indicators, and either raw text for control
' fields or an ordered, Uid-keyed collection of MarcSousZone subfields. The field is loaded from
' and rendered to separator-delimited text (Val), "$"-delimited text (ValTxt) and XML (ValXml,
' ValXmlNode), and it is also rendered as HTML (ValHtm). The Val, ValTxt, ValXml and ValXmlNode
' setters each call init first, so they replace the whole field. For tag 100, Val and ValXml
' overlay subfields onto a fixed-width default.
Option Explicit On
Imports System.Xml

Public Class MarcZone
	' -- Membres --------------------------------------------------------------
	Private m_lUid As Integer
	Private m_sTemplateTitle As String
	Private m_sTemplateToolTip As String
	Private m_sId1 As String
	Private m_sId2 As String
	Private m_sNum As String
	Private m_sTxt As String
	''' <summary>
	''' Subfields in insertion order; the Collection indexes from 1 and keys each entry by its Uid
	''' as a string, so lookups work by position or by Uid.
	''' </summary>
	Private m_xSousZone As Collection
	' -- Init -----------------------------------------------------------------
	Public Sub New()
		m_lUid = GetUid()
		m_sTemplateTitle = ""
		m_sTemplateToolTip = ""
		m_sId1 = ""
		m_sId2 = ""
		m_sNum = ""
		m_sTxt = ""
		m_xSousZone = New Collection
	End Sub

	''' <summary>
	''' Fills the placeholders in sequence from current values; for example, with Num "200" the
	''' template "Zone ¤NUM" gives "Zone 200".
	''' </summary>
	Private Function build(ByVal sStr As String) As String
		build = sStr
		build = build.Replace("¤ID1", m_sId1)
		build = build.Replace("¤ID2", m_sId2)
		build = build.Replace("¤NUM", m_sNum)
		build = build.Replace("¤TXT", m_sTxt)
	End Function

	''' <summary>
	''' Indicators reset to a space each because the text parsers keep them when no indicator pair
	''' is detected.
	''' </summary>
	Private Sub init()
		m_sId1 = " "
		m_sId2 = " "
		m_sNum = ""
		m_sTxt = ""
		m_xSousZone.Clear()
	End Sub

	' -- Propriétés -----------------------------------------------------------
	Public Property Uid() As Integer
		Get
			Return m_lUid
		End Get
		Set(ByVal value As Integer)
			m_lUid = value
		End Set
	End Property

	Public Property Title() As String
		Get
			Title = m_sTemplateTitle
			If Title = String.Empty Then
				Title = My.Settings.MarcZoneTitle
			End If
			Title = build(Title)
		End Get
		Set(ByVal value As String)
			m_sTemplateTitle = value
		End Set
	End Property

	Public Property Tooltip() As String
		Get
			Tooltip = m_sTemplateToolTip
			If Tooltip = "" Then
				Tooltip = My.Settings.MarcZoneTooltip
			End If
			Tooltip = build(Tooltip)
		End Get
		Set(ByVal value As String)
			m_sTemplateToolTip = value
		End Set
	End Property

	Public Property Id1() As String
		Get
			Return m_sId1
		End Get
		Set(ByVal value As String)
			m_sId1 = value
		End Set
	End Property

	Public Property Id2() As String
		Get
			Return m_sId2
		End Get
		Set(ByVal value As String)
			m_sId2 = value
		End Set
	End Property


	Public Property Num() As String
		Get
			Return m_sNum
		End Get
		Set(ByVal value As String)
			m_sNum = value
		End Set
	End Property

	Public Property Txt() As String
		Get
			Return m_sTxt
		End Get
		Set(ByVal value As String)
			m_sTxt = value
		End Set
	End Property

	Public ReadOnly Property IsControlField() As Boolean
		Get
			' A tag starting with "00", such as "001", marks a control field; an empty tag counts
			' as a data field.
			Return m_sNum.StartsWith("00")
		End Get
	End Property

	Public ReadOnly Property IsDataField() As Boolean
		Get
			Return Not IsControlField
		End Get
	End Property

	' -- Méthodes -------------------------------------------------------------

	Public Sub Clr()
		m_xSousZone.Clear()
	End Sub

	Public Function Add(ByVal sSousZone As String) As Integer
		Dim oSousZone As New MarcSousZone
		oSousZone.Val = sSousZone
		m_xSousZone.Add(oSousZone, oSousZone.Uid)
		Add = oSousZone.Uid
	End Function

	Public Sub Del(ByVal lUid As Integer)
		If Not m_xSousZone.Contains(lUid) Then
			' Erreur, pas de sous-zone de cet uid
			Exit Sub
		End If
		m_xSousZone.Remove(CStr(lUid))
	End Sub

	Public Function GetByPos(ByVal lPos As Integer) As MarcSousZone
		' Positions are 1-based, matching the Collection; 0 or Count+1 return Nothing.
		If lPos < 1 Or lPos > m_xSousZone.Count Then
			'Erreur, pas de sous-zone à cette position
			Return Nothing
		End If
		Return m_xSousZone(lPos)
	End Function

	Public Function GetByUid(ByVal lUid As Integer) As MarcSousZone
		If Not m_xSousZone.Contains(lUid) Then
			' Erreur, pas de sous-zone de cet uid
			Return Nothing
		End If
		Return m_xSousZone(CStr(lUid))
	End Function

	Public ReadOnly Property Count() As Integer
		Get
			Return m_xSousZone.Count
		End Get
	End Property

	Public Property Val() As String
		Get
			' cas spécial pour le 100 Fournis par le SUDOC
			If m_sNum = "100" Then
				Val = ""
				Dim lPos100 As Integer
				For lPos100 = 1 To Me.Count
					Dim oSsZone As MarcSousZone = m_xSousZone(lPos100)
					If oSsZone.Cod.Length > 1 AndAlso oSsZone.Cod.Substring(0, 1) = "a" Then
						If Val = "" Then
							' code qui suit est répété ci-dessous.
							Val = Default100a()
						End If
						Dim lCodePos As Integer = oSsZone.Cod.Substring(1)
						Dim lCodeLen As Integer = oSsZone.TxtIso5426.Length

						Val = Val.Substring(0, lCodePos) & oSsZone.TxtIso5426 & Val.Substring(lCodePos + lCodeLen)
					End If
				Next
				If Val.Length > 0 Then
					' Only the overlaid template is written for tag 100, as a single subfield a;
					' other subfields are not output on this path.
					Return m_sId1 & m_sId2 & g_sIs1 & "a" & Val & g_sIs2
				End If
			End If

			If IsControlField Then
				' The tag is not included in this output, whereas the setter reads it from the
				' first three characters.
				Return m_sTxt & g_sIs2
			End If
			Dim sVal As String = ""
			Dim lPos As Integer
			For lPos = 1 To Me.Count
				Dim oSsZone As MarcSousZone = m_xSousZone(lPos)
				sVal &= oSsZone.Val
			Next
			Return m_sId1 & m_sId2 & sVal & g_sIs2
		End Get
		Set(ByVal value As String)
			' For input "200" & "1 " & g_sIs1 & "aTitre" & g_sIs2, Num becomes "200", the
			' indicators become "1" and " ", and one subfield is built. Input shorter than three
			' characters leaves the field reset.
			init()
			If value.Length < 3 Then
				Return
			End If
			m_sNum = value.Substring(0, 3)
			Dim sDonnees As String = value.Substring(3)
			If sDonnees.EndsWith(g_sIs2) Then
				sDonnees = sDonnees.Substring(0, sDonnees.Length - 1)
			End If
			If IsControlField Then
				m_sTxt = sDonnees
				Return
			End If
			' Indicators are taken only when the third data character is the separator; otherwise
			' both stay a space and all the data is split.
			If sDonnees.Length >= 3 AndAlso sDonnees.Substring(2, 1) = g_sIs1 Then
				m_sId1 = sDonnees.Substring(0, 1)
				m_sId2 = sDonnees.Substring(1, 1)
				sDonnees = sDonnees.Substring(2)
			End If
			Dim sSsZones() As String = sDonnees.Split(CChar(g_sIs1))
			Dim iSsZoneIndex As Integer
			For iSsZoneIndex = 0 To sSsZones.Length - 1
				Dim sSsZone As String = sSsZones(iSsZoneIndex)
				If sSsZone <> "" Then
					Dim oSsZone As New MarcSousZone
					' The separator that Split removed is put back before the piece is handed to
					' MarcSousZone.Val.
					oSsZone.Val = g_sIs1 & sSsZone
					m_xSousZone.Add(oSsZone, oSsZone.Uid)
				End If
			Next
		End Set
	End Property

	Public Property ValTxt() As String
		Get
			If IsControlField Then
				Return m_sNum & m_sTxt
			End If
			Dim sVal As String = ""
			Dim lPos As Integer
			For lPos = 1 To Me.Count
				Dim oSsZone As MarcSousZone = m_xSousZone(lPos)
				sVal &= oSsZone.ValTxt
			Next
			Return m_sNum & m_sId1 & m_sId2 & sVal
		End Get
		Set(ByVal value As String)
			' Input "200  $aTitre" gives Num "200", two space indicators and one subfield from
			' "aTitre"; trailing spaces are trimmed, and pieces are passed without the "$".
			init()
			If value.Length < 3 Then
				Return
			End If
			m_sNum = value.Substring(0, 3)
			Dim sDonnees As String = value.Substring(3)
			If IsControlField Then
				m_sTxt = sDonnees.TrimEnd
				Return
			End If
			If sDonnees.Length >= 3 AndAlso sDonnees.Substring(2, 1) = "$" Then
				m_sId1 = sDonnees.Substring(0, 1)
				m_sId2 = sDonnees.Substring(1, 1)
				sDonnees = sDonnees.Substring(2)
			End If
			sDonnees = sDonnees.TrimEnd

			Dim sSsZones() As String = sDonnees.Split("$"c)
			Dim iSsZoneIndex As Integer
			For iSsZoneIndex = 0 To sSsZones.Length - 1
				Dim sSsZone As String = sSsZones(iSsZoneIndex)
				If sSsZone <> "" Then
					Dim oSsZone As New MarcSousZone
					oSsZone.ValTxt = sSsZone
					m_xSousZone.Add(oSsZone, oSsZone.Uid)
				End If
			Next
		End Set
	End Property

	Public ReadOnly Property ValHtm() As String
		Get
			If IsControlField Then
				Return "<span class=""zone"" id=""u" & Uid & """ tag=""" & Num & """>" & m_sNum & m_sTxt & "</span>"
			End If
			Dim sVal As String = ""
			Dim lPos As Integer
			For lPos = 1 To Me.Count
				Dim oSsZone As MarcSousZone = m_xSousZone(lPos)
				sVal &= oSsZone.ValHtm
			Next
			Return "<span class=""zone"" id=""u" & Uid & """ tag=""" & Num & """ ind1=""" & Id1 & """ ind2=""" & Id2 & """>" & sVal & "</span>"
		End Get
	End Property

	''' <summary>
	''' Joins twelve fixed pieces into a 36-character string; the offsets in subfield codes used by
	''' Val and ValXml index into it.
	''' </summary>
	Private Shared Function Default100a() As String
		' 100 a 20030505d1970    ba0frey0103    ba
		Dim sA As String = "aaaammjj" ' date de  création
		Dim sB As String = "d" ' retro-conversion (passage de l'analogique au numérique)
		Dim sD As String = "    " ' diplome
		Dim sE As String = "    " ' pays
		Dim sF As String = "   " ' langue
		Dim sG As String = "y" ' premier caractère chinois compressé anglais romanisé
		Dim sH As String = "0" ' Index
		Dim sI As String = "fre" ' caractère langue
		Dim sJ As String = "y" ' variant de code 1
		Dim sK As String = "0103" ' variant de code 2
		Dim sL As String = "    " ' variant de code 3
		Dim sM As String = "ba" ' code graphique
		Dim sVal As String
		sVal = sA & sB & sD & sE & sF & sG & sH & sI & sJ & sK & sL & sM
		Default100a = sVal
	End Function

	Public Property ValXml() As String
		Get
			' Same overlay as in Val but with TxtWin1252 text, escaped inside one subfield a with
			' blank indicators.
			If m_sNum = "100" Then
				Dim sVal100 As String = ""
				Dim lPos100 As Integer
				For lPos100 = 1 To Me.Count
					Dim oSsZone As MarcSousZone = m_xSousZone(lPos100)
					If oSsZone.Cod.Length > 1 AndAlso oSsZone.Cod.Substring(0, 1) = "a" Then
						If sVal100 = "" Then
							' code qui suit est répété ci-dessus
							sVal100 = Default100a()
						End If
						Dim lCodePos As Integer = oSsZone.Cod.Substring(1)
						Dim lCodeLen As Integer = oSsZone.TxtWin1252.Length

						sVal100 = sVal100.Substring(0, lCodePos) & oSsZone.TxtWin1252 & sVal100.Substring(lCodePos + lCodeLen)
					End If
				Next
				If sVal100.Length > 0 Then
					Return "<datafield tag=""100"" ind1="" "" ind2="" "">" & vbNewLine & vbTab & vbTab & "<subfield code=""a"">" & EscapeXML(sVal100) & "</subfield>" & vbNewLine & vbTab & "</datafield>"
				End If
			End If
			If IsControlField Then
				Return "<controlfield tag=""" & m_sNum & """>" & EscapeXML(m_sTxt) & "</controlfield>"
			End If
			Dim sVal As String = ""
			Dim lPos As Integer
			For lPos = 1 To Me.Count
				Dim oSsZone As MarcSousZone = m_xSousZone(lPos)
				sVal &= vbTab & vbTab & oSsZone.ValXml & vbNewLine
			Next
			Return "<datafield tag=""" & m_sNum & """ ind1=""" & m_sId1 & """ ind2=""" & m_sId2 & """>" & vbNewLine & sVal & vbTab & "</datafield>"
		End Get
		Set(ByVal value As String)
			init()
			Dim oXmlDoc As New Xml.XmlDocument
			' The root must be a controlfield, or a datafield with at least one subfield;
			' otherwise Nothing is passed on, and the ValXmlNode setter stops at its handler,
			' leaving the field reset.
			oXmlDoc.LoadXml(value)
			Me.ValXmlNode = oXmlDoc.SelectSingleNode("controlfield | datafield[subfield]")
		End Set
	End Property

	Public Property ValXmlNode() As XmlNode
		Get
			Dim oXmlDoc As New XmlDocument
			oXmlDoc.LoadXml(ValXml)
			' The element is returned, not its document, so the setter can read it back.
			Return oXmlDoc.DocumentElement
		End Get
		Set(ByVal value As XmlNode)
			init()
			' Any error, such as a missing tag, ind1 or ind2 attribute, jumps to Sortie without
			' raising and keeps whatever was already assigned.
			On Error GoTo Sortie
			m_sNum = value.Attributes("tag").Value
			If IsControlField Then
				m_sTxt = value.InnerText
				Exit Property
			End If
			m_sId1 = value.Attributes("ind1").Value
			m_sId2 = value.Attributes("ind2").Value
			Dim oSsZones As XmlNodeList = value.SelectNodes("subfield")
			Dim oSsZone As MarcSousZone
			Dim oCode As XmlNode
			For Each oCode In oSsZones
				oSsZone = New MarcSousZone
				oSsZone.ValXmlNode = oCode
				m_xSousZone.Add(oSsZone, oSsZone.Uid)
			Next
Sortie:
		End Set
	End Property

End Class
