''' <summary>
''' Models a bibliographic record as a keyed collection of MarcZone fields plus single-character
''' leader positions. It converts the record between four forms: the binary exchange layout (Val),
''' one text line per field (ValTxt), HTML spans (ValHtm), and a record/header XML element (ValXml
''' and ValXmlNode). Each reading setter first empties the field collection, then builds new
''' MarcZone objects from its input and files them under their Uid. Leader positions keep their
''' previous values unless the input supplies them. Writers walk the collection by 1-based position,
''' so output follows insertion order, and MarcSousZone handles a single subfield the same way,
''' holding a one-character code and its text in two forms kept in step.
''' </summary>
Public Class MarcNotice
    ''' <summary>
    ''' Taken from MarcMisc when the object is built; it replaces ¤UID in Title and Tooltip and
    ''' forms the id attribute in ValHtm.
    ''' </summary>
    Private m_lUid As Integer = MarcMisc.GetUid()
    ''' <summary>
    ''' Optional templates for Title and Tooltip; an empty string means the My.Settings template is
    ''' used instead.
    ''' </summary>
    Private m_sTemplateTitle As String = ""
    Private m_sTemplateToolTip As String = ""

    ''' <summary>
    ''' Fields are keyed by the string form of their MarcZone Uid, while integer lookups go by
    ''' 1-based position, as with any VB Collection.
    ''' </summary>
    Private m_xZone As Collection = New Collection

    ''' <summary>
    ''' Leader positions are named after their offset in the 24-character leader; the initial values
    ''' are also the fallbacks Val restores when a field is not exactly one character long.
    ''' </summary>
    Private m_sPos05_StatutNotice As String = "n"
    Private m_sPos06_TypeDocument As String = "a"
    Private m_sPos07_NiveauBibliographique As String = "m"
    Private m_sPos08_NiveauHierarchique As String = " "
    Private m_sPos09 As String = " "
    Private m_sPos10 As String = "2"
    Private m_sPos11 As String = "2"
    Private m_sPos17_NiveauEncodage As String = " "
    Private m_sPos18_CatalogageDescriptif As String = " "
    Private m_sPos19 As String = " "
    Private m_sPos20 As String = "4"
    Private m_sPos21 As String = "5"
    Private m_sPos22 As String = "0"
    Private m_sPos23 As String = " "

    ''' <summary>
    ''' Fills the ¤UID placeholder with this record's Uid converted to text; the rest of the
    ''' template is left untouched.
    ''' </summary>
    Private Function build(sStr As String) As String
        Dim sOut As String = sStr
        sOut = sOut.Replace("¤UID", m_lUid)
        Return sOut
    End Function

    ''' <summary>
    ''' Empties the field collection only; leader positions stay as they were, so each reading
    ''' setter inherits previous leader values for anything its input does not set.
    ''' </summary>
    Private Sub init()
        m_xZone.Clear()
    End Sub

    ''' <summary>
    ''' Changing Uid affects only later Title, Tooltip and ValHtm output.
    ''' </summary>
    Public Property Uid() As Integer
        Get
            Return m_lUid
        End Get
        Set(value As Integer)
            m_lUid = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Dim sStr As String = m_sTemplateTitle
            ' An empty template falls back to the application setting, and either way ¤UID is
            ' substituted on every read.
            If (sStr = String.Empty) Then sStr = My.Settings.MarcNoticeTitle
            Return build(sStr)
        End Get
        Set(value As String)
            m_sTemplateTitle = value
        End Set
    End Property

    Public Property Tooltip() As String
        Get
            Dim sStr As String = m_sTemplateToolTip
            If (sStr = "") Then sStr = My.Settings.MarcNoticeTooltip
            Return build(sStr)
        End Get
        Set(value As String)
            m_sTemplateToolTip = value
        End Set
    End Property

    ''' <summary>
    ''' Public counterpart of init: removes every field but keeps the leader.
    ''' </summary>
    Public Sub Clr()
        m_xZone.Clear()
    End Sub

    ''' <summary>
    ''' Wraps the text in a new MarcZone and files it under its own Uid, which is returned for later
    ''' use with Del or GetByUid; Collection.Add throws if that key is already present.
    ''' </summary>
    Public Function Add(ByVal sZone As String) As Integer
        Dim oZone As MarcZone = New MarcZone
        oZone.Val = sZone
        m_xZone.Add(oZone, oZone.Uid)
        Return oZone.Uid
    End Function

    Public Sub Del(lUid As Integer)
        ' The Uid is looked up as a key; Remove gets CStr so it removes by key, since an Integer
        ' argument would be taken as a 1-based position.
        If Not m_xZone.Contains(lUid) Then Exit Sub
        m_xZone.Remove(CStr(lUid))
    End Sub

    Public Function GetByPos(lPos As Integer) As MarcZone
        ' Positions run from 1 to Count; anything outside gives Nothing rather than an exception.
        If (lPos < 1 Or lPos > m_xZone.Count) Then Return Nothing
        Return m_xZone(lPos)
    End Function
    Public Function GetByUid(lUid As Integer) As MarcZone
        ' CStr forces a key lookup; indexing with the Integer would return the field at that
        ' position instead.
        If Not m_xZone.Contains(lUid) Then Return Nothing
        Return m_xZone(CStr(lUid))
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return m_xZone.Count
        End Get
    End Property

    Public Property StatutNotice() As String
        Get
            Return m_sPos05_StatutNotice
        End Get
        Set(value As String)
            m_sPos05_StatutNotice = value
        End Set
    End Property
    Public Property TypeDocument() As String
        Get
            Return m_sPos06_TypeDocument
        End Get
        Set(value As String)
            m_sPos06_TypeDocument = value
        End Set
    End Property
    Public Property NiveauBibliographique() As String
        Get
            Return m_sPos07_NiveauBibliographique
        End Get
        Set(value As String)
            m_sPos07_NiveauBibliographique = value
        End Set
    End Property
    Public Property NiveauHierarchique() As String
        Get
            Return m_sPos08_NiveauHierarchique
        End Get
        Set(value As String)
            m_sPos08_NiveauHierarchique = value
        End Set
    End Property
    Public Property NiveauEncodage() As String
        Get
            Return m_sPos17_NiveauEncodage
        End Get
        Set(value As String)
            m_sPos17_NiveauEncodage = value
        End Set
    End Property
    Public Property CatalogageDescriptif() As String
        Get
            Return m_sPos18_CatalogageDescriptif
        End Get
        Set(value As String)
            m_sPos18_CatalogageDescriptif = value
        End Set
    End Property

    ''' <summary>
    ''' Binary exchange form: a 24-character leader, a directory of 12-character entries, one
    ''' separator, the field data and a closing terminator; the setter parses the same layout back.
    ''' </summary>
    Public Property Val() As String
        Get
            Dim sVal As String = ""

            Dim sDir As String = ""
            Dim sAdresses As String = ""

            ' Fields are emitted in collection order, each directory entry recording where its
            ' text starts in the data built so far.
            For i As Integer = 1 To Me.Count
                Dim oZone As MarcZone = m_xZone(i)
                Dim sZone As String = oZone.Val
                '12 digits: 3 cols for field num, 4 cols for field content length (incl. Record separator), 
                '           5 cols for field content starting address in the current buffer
                sDir = sDir & oZone.Num & Format(sZone.Length, "0000") & Format(sVal.Length, "00000")
                ' Appending after the directory entry is what makes the start address equal the
                ' data length before this field: with fields of 10 and 20 characters the entries
                ' get starts 00000 and 00010 and lengths 0010 and 0020.
                sVal = sVal & sZone
            Next

            ' Any leader field that is not exactly one character is reset to its default, and the
            ' reset is stored, so reading Val can change the object; this keeps the leader at
            ' exactly 24 characters.
            If (m_sPos05_StatutNotice.Length <> 1) Then m_sPos05_StatutNotice = "n"
            If (m_sPos06_TypeDocument.Length <> 1) Then m_sPos06_TypeDocument = "a"
            If (m_sPos07_NiveauBibliographique.Length <> 1) Then m_sPos07_NiveauBibliographique = "m"
            If (m_sPos08_NiveauHierarchique.Length <> 1) Then m_sPos08_NiveauHierarchique = " "
            If (m_sPos09.Length <> 1) Then m_sPos09 = " "
            If (m_sPos10.Length <> 1) Then m_sPos10 = "2"
            If (m_sPos11.Length <> 1) Then m_sPos11 = "2"
            If (m_sPos17_NiveauEncodage.Length <> 1) Then m_sPos17_NiveauEncodage = " "
            If (m_sPos18_CatalogageDescriptif.Length <> 1) Then m_sPos18_CatalogageDescriptif = " "
            If (m_sPos19.Length <> 1) Then m_sPos19 = " "
            If (m_sPos20.Length <> 1) Then m_sPos20 = "4"
            If (m_sPos21.Length <> 1) Then m_sPos21 = "5"
            If (m_sPos22.Length <> 1) Then m_sPos22 = "0"
            If (m_sPos23.Length <> 1) Then m_sPos23 = " "

            ' Record length counts leader, directory, separator and terminator, one character each
            ' for the last two, and the base address is where data starts. With fields of 10 and
            ' 20 characters the directory is 24 long, so the length is 24+24+1+30+1 = 80, written
            ' 00080, and the base address is 24+24+1 = 49, written 00049.
            Dim sEtiq As String = Format(24 + sDir.Length + 1 + sVal.Length + 1, "00000") & _
                                  m_sPos05_StatutNotice & _
                                  m_sPos06_TypeDocument & _
                                  m_sPos07_NiveauBibliographique & _
                                  m_sPos08_NiveauHierarchique & _
                                  m_sPos09 & _
                                  m_sPos10 & _
                                  m_sPos11 & _
                                  Format(24 + sDir.Length + 1, "00000") & _
                                  m_sPos17_NiveauEncodage & _
                                  m_sPos18_CatalogageDescriptif & _
                                  m_sPos19 & _
                                  m_sPos20 & _
                                  m_sPos21 & _
                                  m_sPos22 & _
                                  m_sPos23

            Return sEtiq & sDir & MarcMisc.g_sIs2 & sVal & MarcMisc.g_sIs3

        End Get
        Set(value As String)
            ' Fields are cleared before the length check, so input shorter than 24 characters
            ' leaves an empty field list with the old leader.
            init()

            If (value.Length < 24) Then Exit Property

            Dim sEtiq As String = value.Substring(0, 5)

            m_sPos05_StatutNotice = value.Substring(5, 1)
            m_sPos06_TypeDocument = value.Substring(6, 1)
            m_sPos07_NiveauBibliographique = value.Substring(7, 1)
            m_sPos08_NiveauHierarchique = value.Substring(8, 1)
            m_sPos09 = value.Substring(9, 1)
            m_sPos10 = value.Substring(10, 1)
            m_sPos11 = value.Substring(11, 1)
            ' The base address from positions 12-16 is used below only to check that the directory
            ' ends where the header says.
            Dim sBaseAddress As String = value.Substring(12, 5)
            m_sPos17_NiveauEncodage = value.Substring(17, 1)
            m_sPos18_CatalogageDescriptif = value.Substring(18, 1)
            m_sPos19 = value.Substring(19, 1)
            m_sPos20 = value.Substring(20, 1)
            m_sPos21 = value.Substring(21, 1)
            m_sPos22 = value.Substring(22, 1)
            m_sPos23 = value.Substring(23, 1)

            ' The separator is searched for after the leader; its index plus one is the offset of
            ' the first data character, which must equal the base address in the header or the
            ' record is left with no fields.
            Dim lPosIS2 As Integer = value.IndexOf(MarcMisc.g_sIs2, 24) + 1
            If (Format(lPosIS2, "00000") <> sBaseAddress) Then
                'Erreur: Etiquette #sEtiq# incompatible
                Exit Property
            End If

            ' The directory spans from the end of the leader to the separator, and data offsets
            ' count from the first character after the separator, matching the start addresses the
            ' getter writes.
            Dim lLenDir As Integer = lPosIS2 - 24
            Dim sDir As String = value.Substring(24, lLenDir)
            Dim sVal As String = value.Substring(lPosIS2)

            ' Each directory entry is 12 characters, so a 24-character directory yields 2 fields.
            Dim lMax As Integer = lLenDir / 12
            For lPos As Integer = 0 To lMax - 1
                Dim sEntry As String = sDir.Substring(lPos * 12, 12)
                Dim oZone As MarcZone = New MarcZone()
                Dim sField As String = sEntry.Substring(0, 3)
                Dim sLong As String = sEntry.Substring(3, 4)
                Dim sStart As String = sEntry.Substring(7, 5)
                ' Entry layout is tag (3), length (4), start (5): for an entry 200002500010 the
                ' zone receives tag 200 followed by the 25 data characters starting at offset 10.
                oZone.Val = sField & sVal.Substring(CInt(CLng(sStart)), CInt(CLng(sLong)))
                m_xZone.Add(oZone, oZone.Uid)
            Next

        End Set
    End Property

    ''' <summary>
    ''' Plain text form with one field per line, each taken from MarcZone.ValTxt.
    ''' </summary>
    Public Property ValTxt() As String
        Get
            Dim sVal As String = ""
            For i As Integer = 1 To Me.Count
                Dim oZone As MarcZone = m_xZone(i)
                Dim sZone As String = oZone.ValTxt
                sVal = sVal & sZone & vbNewLine
            Next
            Return sVal
        End Get
        Set(value As String)
            init()
            ' Splitting on line feed alone and then trimming handles both CRLF and LF input, since
            ' Trim drops the leftover carriage return; blank lines are skipped and outer spaces of
            ' each line are lost.
            For Each sLine As String In value.Split(vbLf)
                sLine = sLine.Trim()
                If (sLine <> "") Then
                    Dim oZone As MarcZone = New MarcZone()
                    oZone.ValTxt = sLine
                    m_xZone.Add(oZone, oZone.Uid)
                End If
            Next
        End Set
    End Property

    Public ReadOnly Property ValHtm() As String
        Get
            Dim sVal As String = ""
            For i As Integer = 1 To Me.Count
                Dim oZone As MarcZone = m_xZone(i)
                Dim sZone As String = oZone.ValHtm
                sVal = sVal & vbTab & sZone & vbNewLine
            Next
            ' Field HTML is inserted as MarcZone.ValHtm produces it, each on its own tab-indented
            ' line, inside a span whose id is u followed by the Uid.
            Return "<span class=""notice"" id=""u" & Uid & """>" & sVal & "</span>"
        End Get
    End Property

    Public Property ValXml() As String
        Get
            ' Same leader as Val but with five spaces where the record length and base address go.
            ' Fields are used as they stand, without Val's reset, so each must be one character
            ' for the positions to line up.
            Dim sLeader As String = "     " & _
                                    m_sPos05_StatutNotice & _
                                    m_sPos06_TypeDocument & _
                                    m_sPos07_NiveauBibliographique & _
                                    m_sPos08_NiveauHierarchique & _
                                    m_sPos09 & _
                                    m_sPos10 & _
                                    m_sPos11 & _
                                    "     " & _
                                    m_sPos17_NiveauEncodage & _
                                    m_sPos18_CatalogageDescriptif & _
                                    m_sPos19 & _
                                    m_sPos20 & _
                                    m_sPos21 & _
                                    m_sPos22 & _
                                    m_sPos23
            Dim sVal As String = vbTab & "<header>" & sLeader & "</header>" & vbNewLine

            For i As Integer = 1 To Me.Count
                Dim oZone As MarcZone = m_xZone(i)
                Dim sZone As String = oZone.ValXml
                sVal = sVal & vbTab & sZone & vbNewLine
            Next

            ' Output is a record element holding one header element and then one line per field,
            ' in collection order.
            Return "<record>" & vbNewLine & sVal & "</record>"
        End Get
        Set(value As String)
            init()
            Dim oDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            ' With no resolver, external DTDs and entities referenced by the input are not fetched
            ' while loading.
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(value)
            ' Only a root element named record, without a namespace, is selected and handed to the
            ' node setter.
            ValXmlNode = oDoc.SelectSingleNode("record")
        End Set
    End Property

    Public Property ValXmlNode() As System.Xml.XmlNode
        Get
            Dim oDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            ' This is a new document built from ValXml, so edits to the returned node do not reach
            ' this record. Its record element is returned, the node the setter reads.
            oDoc.LoadXml(ValXml)
            Return oDoc.DocumentElement
        End Get
        Set(value As System.Xml.XmlNode)
            init()
            ' From here any runtime error skips just the failing statement, so malformed parts
            ' leave their leader positions or fields unchanged rather than stopping the import.
            On Error Resume Next

            '"<header>5 + 1 + 1 + 6 + " a  m \  ^^ +22 /+23 "</header>"
            Dim xLeader As System.Xml.XmlNode = value.SelectSingleNode("header")
            ' Each leader position is read only when the header is long enough; shorter headers
            ' leave the remaining positions as they were. Positions 0-4 and 12-16 are not read.
            If xLeader IsNot Nothing Then
                ' InnerXml counts characters of the raw markup, so an escaped character in the
                ' header takes up several positions.
                Dim sLeader As String = xLeader.InnerXml
                If (sLeader.Length > 5) Then
                    m_sPos05_StatutNotice = sLeader.Substring(5, 1)
                End If
                If (sLeader.Length > 6) Then
                    m_sPos06_TypeDocument = sLeader.Substring(6, 1)
                End If
                If (sLeader.Length > 7) Then
                    m_sPos07_NiveauBibliographique = sLeader.Substring(7, 1)
                End If
                If (sLeader.Length > 8) Then
                    m_sPos08_NiveauHierarchique = sLeader.Substring(8, 1)
                End If
                If (sLeader.Length > 9) Then
                    m_sPos09 = sLeader.Substring(9, 1)
                End If
                If (sLeader.Length > 10) Then
                    m_sPos10 = sLeader.Substring(10, 1)
                End If
                If (sLeader.Length > 11) Then
                    m_sPos11 = sLeader.Substring(11, 1)
                End If
                If (sLeader.Length > 17) Then
                    m_sPos17_NiveauEncodage = sLeader.Substring(17, 1)
                End If
                If (sLeader.Length > 18) Then
                    m_sPos18_CatalogageDescriptif = sLeader.Substring(18, 1)
                End If
                If (sLeader.Length > 19) Then
                    m_sPos19 = sLeader.Substring(19, 1)
                End If
                If (sLeader.Length > 20) Then
                    m_sPos20 = sLeader.Substring(20, 1)
                End If
                If (sLeader.Length > 21) Then
                    m_sPos21 = sLeader.Substring(21, 1)
                End If
                If (sLeader.Length > 22) Then
                    m_sPos22 = sLeader.Substring(22, 1)
                End If
                If (sLeader.Length > 23) Then
                    m_sPos23 = sLeader.Substring(23, 1)
                End If
            End If

            '"<header06_09>3</header06_09>"
            Dim xHeader06_09 As System.Xml.XmlNode = value.SelectSingleNode("header06_09")
            ' Separate header elements are applied after the full header and in this order, so a
            ' later one overrides an earlier one for the same position: a header with a at
            ' position 6 followed by a header06 element holding x leaves TypeDocument as x.
            If xHeader06_09 IsNot Nothing Then
                ' Characters of header06_09 map to positions 6, 7, 8 and 9 in turn; a shorter
                ' value sets only the leading ones.
                Dim sHeader06_09 As String = xHeader06_09.InnerXml
                If (sHeader06_09.Length > 0) Then
                    m_sPos06_TypeDocument = sHeader06_09.Substring(0, 1)
                End If
                If (sHeader06_09.Length > 1) Then
                    m_sPos07_NiveauBibliographique = sHeader06_09.Substring(1, 1)
                End If
                If (sHeader06_09.Length > 2) Then
                    m_sPos08_NiveauHierarchique = sHeader06_09.Substring(2, 1)
                End If
                If (sHeader06_09.Length > 3) Then
                    m_sPos09 = sHeader06_09.Substring(3, 1)
                End If
            End If

            '"<header17_19>3</header17_19>"
            Dim xHeader17_19 As System.Xml.XmlNode = value.SelectSingleNode("header17_19")
            If xHeader17_19 IsNot Nothing Then
                ' Characters of header17_19 map to positions 17, 18 and 19 in turn.
                Dim sHeader17_19 As String = xHeader17_19.InnerXml
                If (sHeader17_19.Length > 0) Then
                    m_sPos17_NiveauEncodage = sHeader17_19.Substring(0, 1)
                End If
                If (sHeader17_19.Length > 1) Then
                    m_sPos18_CatalogageDescriptif = sHeader17_19.Substring(1, 1)
                End If
                If (sHeader17_19.Length > 2) Then
                    m_sPos19 = sHeader17_19.Substring(2, 1)
                End If
            End If

            '"<header05>3</header05>"
            Dim xHeader05 As System.Xml.XmlNode = value.SelectSingleNode("header05")
            If xHeader05 IsNot Nothing Then
                Dim sHeader05 As String = xHeader05.InnerXml
                If (sHeader05.Length > 0) Then
                    m_sPos05_StatutNotice = sHeader05.Substring(0, 1)
                End If
            End If

            '"<header06>5</header06>"
            Dim xHeader06 As System.Xml.XmlNode = value.SelectSingleNode("header06")
            If xHeader06 IsNot Nothing Then
                Dim sHeader06 As String = xHeader06.InnerXml
                If (sHeader06.Length > 0) Then
                    m_sPos06_TypeDocument = sHeader06.Substring(0, 1)
                End If
            End If

            '"<header07>5</header07>"
            Dim xHeader07 As System.Xml.XmlNode = value.SelectSingleNode("header07")
            If xHeader07 IsNot Nothing Then
                Dim sHeader07 As String = xHeader07.InnerXml
                If (sHeader07.Length > 0) Then
                    m_sPos07_NiveauBibliographique = sHeader07.Substring(0, 1)
                End If
            End If

            '"<header08>5</header08>"
            Dim xHeader08 As System.Xml.XmlNode = value.SelectSingleNode("header08")
            If xHeader08 IsNot Nothing Then
                Dim sHeader08 As String = xHeader08.InnerXml
                If (sHeader08.Length > 0) Then
                    m_sPos08_NiveauHierarchique = sHeader08.Substring(0, 1)
                End If
            End If

            '"<header09>2</header09>"
            Dim xHeader09 As System.Xml.XmlNode = value.SelectSingleNode("header09")
            If xHeader09 IsNot Nothing Then
                Dim sHeader09 As String = xHeader09.InnerXml
                If (sHeader09.Length > 0) Then
                    m_sPos09 = sHeader09.Substring(0, 1)
                End If
            End If

            '"<header10>4</header10>"
            Dim xHeader10 As System.Xml.XmlNode = value.SelectSingleNode("header10")
            If xHeader10 IsNot Nothing Then
                Dim sHeader10 As String = xHeader10.InnerXml
                If (sHeader10.Length > 0) Then
                    m_sPos10 = sHeader10.Substring(0, 1)
                End If
            End If

            '"<header11>5</header11>"
            Dim xHeader11 As System.Xml.XmlNode = value.SelectSingleNode("header11")
            If xHeader11 IsNot Nothing Then
                Dim sHeader11 As String = xHeader11.InnerXml
                If (sHeader11.Length > 0) Then
                    m_sPos11 = sHeader11.Substring(0, 1)
                End If
            End If

            ' Each single-position element sets its position from its first character, and an
            ' empty element changes nothing.
            Dim xHeader17 As System.Xml.XmlNode = value.SelectSingleNode("header17")
            If xHeader17 IsNot Nothing Then
                Dim sHeader17 As String = xHeader17.InnerXml
                If (sHeader17.Length > 0) Then
                    m_sPos17_NiveauEncodage = sHeader17.Substring(0, 1)
                End If
            End If

            Dim xHeader18 As System.Xml.XmlNode = value.SelectSingleNode("header18")
            If xHeader18 IsNot Nothing Then
                Dim sHeader18 As String = xHeader18.InnerXml
                If (sHeader18.Length > 0) Then
                    m_sPos18_CatalogageDescriptif = sHeader18.Substring(0, 1)
                End If
            End If

            Dim xHeader19 As System.Xml.XmlNode = value.SelectSingleNode("header19")
            If xHeader19 IsNot Nothing Then
                Dim sHeader19 As String = xHeader19.InnerXml
                If (sHeader19.Length > 0) Then
                    m_sPos19 = sHeader19.Substring(0, 1)
                End If
            End If

            Dim xHeader20 As System.Xml.XmlNode = value.SelectSingleNode("header20")
            If xHeader20 IsNot Nothing Then
                Dim sHeader20 As String = xHeader20.InnerXml
                If (sHeader20.Length > 0) Then
                    m_sPos20 = sHeader20.Substring(0, 1)
                End If
            End If

            Dim xHeader21 As System.Xml.XmlNode = value.SelectSingleNode("header21")
            If xHeader21 IsNot Nothing Then
                Dim sHeader21 As String = xHeader21.InnerXml
                If (sHeader21.Length > 0) Then
                    m_sPos21 = sHeader21.Substring(0, 1)
                End If
            End If

            Dim xHeader22 As System.Xml.XmlNode = value.SelectSingleNode("header22")
            If xHeader22 IsNot Nothing Then
                Dim sHeader22 As String = xHeader22.InnerXml
                If (sHeader22.Length > 0) Then
                    m_sPos22 = sHeader22.Substring(0, 1)
                End If
            End If

            Dim xHeader23 As System.Xml.XmlNode = value.SelectSingleNode("header23")
            If xHeader23 IsNot Nothing Then
                Dim sHeader23 As String = xHeader23.InnerXml
                If (sHeader23.Length > 0) Then
                    m_sPos23 = sHeader23.Substring(0, 1)
                End If
            End If

            ' Control fields, and only those data fields with at least one subfield child, become
            ' zones in document order; each MarcZone parses its own node.
            Dim xDico As System.Xml.XmlNodeList = value.SelectNodes("controlfield | datafield[subfield]")
            For Each xNode As System.Xml.XmlNode In xDico
                Dim oZone As MarcZone = New MarcZone()
                oZone.ValXmlNode = xNode
                m_xZone.Add(oZone, oZone.Uid)
            Next

        End Set
    End Property
End Class

''' <summary>
''' One subfield: a one-character code plus its text held in two forms, each set through a MarcMisc
''' converter from the other so that they correspond.
''' </summary>
Public Class MarcSousZone
    Private m_lUid As Integer = MarcMisc.GetUid()
    Private m_sTemplateTitle As String = ""
    Private m_sTemplateToolTip As String = ""
    Private m_sCod As String = ""
    Private m_sTxt_Iso5426 As String = ""
    Private m_sTxt_Win1252 As String = ""

    ''' <summary>
    ''' The longer placeholders are replaced before ¤TXT; otherwise ¤TXT would match the start of
    ''' ¤TXT_ISO5426 and leave _ISO5426 behind the inserted text. Bare ¤TXT gets the TxtWin1252
    ''' form.
    ''' </summary>
    Private Function build(sStr As String) As String
        Dim sOut As String = sStr
        sOut = sOut.Replace("¤COD", Cod)
        sOut = sOut.Replace("¤TXT_ISO5426", TxtIso5426)
        sOut = sOut.Replace("¤TXT_WIN1252", TxtWin1252)
        sOut = sOut.Replace("¤TXT", TxtWin1252)
        Return sOut
    End Function

    ''' <summary>
    ''' Clears code and both text forms together; Uid and templates are kept.
    ''' </summary>
    Private Sub init()
        m_sCod = ""
        m_sTxt_Iso5426 = ""
        m_sTxt_Win1252 = ""
    End Sub

    Public Property Uid() As Integer
        Get
            Return m_lUid
        End Get
        Set(value As Integer)
            m_lUid = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Dim sStr As String = m_sTemplateTitle
            If (sStr = String.Empty) Then sStr = My.Settings.MarcSousZoneTitle
            Return build(sStr)
        End Get
        Set(value As String)
            m_sTemplateTitle = value
        End Set
    End Property

    Public Property Tooltip() As String
        Get
            Dim sStr As String = m_sTemplateToolTip
            If (sStr = "") Then sStr = My.Settings.MarcSousZoneTooltip
            Return build(sStr)
        End Get
        Set(value As String)
            m_sTemplateToolTip = value
        End Set
    End Property

    Public Property Cod() As String
        Get
            Return m_sCod
        End Get
        Set(value As String)
            m_sCod = value
        End Set
    End Property

    Public Property TxtIso5426() As String
        Get
            Return m_sTxt_Iso5426
        End Get
        Set(value As String)
            m_sTxt_Iso5426 = value
            ' Setting either text form recomputes the other, so the pair stays matched; writing
            ' the fields directly, as init does, skips that conversion.
            m_sTxt_Win1252 = MarcMisc.DiacToAnsi(m_sTxt_Iso5426)
        End Set
    End Property

    Public Property TxtWin1252() As String
        Get
            Return m_sTxt_Win1252
        End Get
        Set(value As String)
            m_sTxt_Win1252 = value
            m_sTxt_Iso5426 = MarcMisc.AnsiToDiac(m_sTxt_Win1252)
        End Set
    End Property

    Public Property Val() As String
        Get
            ' Binary form: separator, code and then the TxtIso5426 text.
            Return MarcMisc.g_sIs1 & Cod & TxtIso5426
        End Get
        Set(value As String)
            init()
            Dim sVal As String = value
            ' Empty input leaves the subfield cleared.
            If (sVal = String.Empty) Then Exit Property

            ' The leading separator is optional; the next character becomes the code and the rest
            ' the text, which also fills TxtWin1252 through its setter.
            If (sVal.Substring(0, 1) = MarcMisc.g_sIs1) Then
                sVal = sVal.Remove(0, 1)
            End If

            Cod = sVal.Substring(0, 1)
            TxtIso5426 = sVal.Substring(1)

        End Set
    End Property

    Public Property ValTxt() As String
        Get
            ' Text form is a dollar sign, the code, then the TxtWin1252 text, so code a with text
            ' Paris gives $aParis.
            Return "$" & Cod & TxtWin1252
        End Get
        Set(value As String)
            init()
            Dim sVal As String = value
            If (sVal = String.Empty) Then Exit Property

            ' The dollar prefix is optional, so aParis and $aParis read the same.
            If (sVal.Substring(0, 1) = "$") Then
                sVal = sVal.Remove(0, 1)
            End If
            ' "$" alone, like an empty value, leaves code and text empty.
            If (sVal = String.Empty) Then Exit Property

            Cod = sVal.Substring(0, 1)
            TxtWin1252 = sVal.Substring(1)

        End Set
    End Property

    Public ReadOnly Property ValHtm() As String
        Get
            ' Both the code attribute and the content are HTML-encoded, and the content repeats
            ' the code before the text.
            Return "<span class=""sous_zone"" id=""u" & Uid & """ code=""" & System.Net.WebUtility.HtmlEncode(Cod) & """>" & System.Net.WebUtility.HtmlEncode(Cod & TxtWin1252) & "</span>"
        End Get
    End Property

    Public Property ValXml() As String
        Get
            ' The text is escaped through MarcMisc.EscapeXML and uses the TxtWin1252 form.
            Return "<subfield code=""" & Cod & """>" & MarcMisc.EscapeXML(TxtWin1252) & "</subfield>"
        End Get
        Set(value As String)
            init()
            Dim xDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            xDoc.XmlResolver = Nothing
            xDoc.LoadXml(value)
            ' Only a root element named subfield is selected; otherwise Nothing reaches the node
            ' setter, which then leaves the subfield cleared.
            ValXmlNode = xDoc.SelectSingleNode("subfield")
        End Set
    End Property

    Public Property ValXmlNode() As System.Xml.XmlNode
        Get
            Dim oDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
            oDoc.LoadXml(ValXml)
            Return oDoc.DocumentElement
        End Get
        Set(value As System.Xml.XmlNode)
            init()
            ' With Resume Next, a node lacking a code attribute fails only that statement: the
            ' code stays empty while the text is still read.
            On Error Resume Next
            If (value Is Nothing) Then Exit Property

            Cod = value.Attributes("code").Value
            ' InnerText decodes entities, so &amp; becomes a single ampersand, and setting
            ' TxtWin1252 also derives the other form.
            TxtWin1252 = value.InnerText
        End Set
    End Property
End Class
