''' <summary>
''' Keeps an ordered set of MarcNotice records and converts the whole set between a raw
''' separator-delimited string, a line-based text form, HTML and XML. Each setter (Val, ValTxt,
''' ValXml, ValXmlNode) first empties the set, then builds one MarcNotice per record and stores it
''' keyed by that notice's Uid. Each getter joins the per-notice outputs in insertion order. The
''' Load and Save pairs only move those strings to and from files, using ISO-8859-1 for the raw and
''' XML forms and the default encoding for text and HTML.
''' </summary>
<ComClass()>
Public Class MarcFichier

    '********************************************************************************
    ' Properties
    Private m_lUid As Integer = GetUid()
    ''' <summary>
    ''' An empty template makes Title fall back to My.Settings.MarcFichierTitle, and Tooltip to
    ''' MarcFichierTooltip in the same way.
    ''' </summary>
    Private m_sTemplateTitle As String = ""
    Private m_sTemplateToolTip As String = ""
    ''' <summary>
    ''' Notices in insertion order, each stored under its Uid converted to a string key. Collection
    ''' positions are 1-based.
    ''' </summary>
    Private m_xNotice As Collection = New Collection()


    '********************************************************************************
    ' Build string with variables
    Private Function build(ByVal sStr As String) As String
        Dim sTxt As String = sStr
        ' Every ¤UID in the template becomes the instance Uid, e.g. "Fichier ¤UID" gives "Fichier
        ' 7" when Uid is 7. Other text is left as is.
        sTxt = sTxt.Replace("¤UID", Me.m_lUid)
        Return sTxt
    End Function

    '********************************************************************************
    ' Init the object
    Private Sub init()
        ' Removes notices only, keeping Uid and the templates. Each content setter calls it before
        ' rebuilding.
        Me.m_xNotice.Clear()
    End Sub


    '********************************************************************************
    ' Uid
    Public Property Uid As Integer
        Get
            Return Me.m_lUid
        End Get
        Set(lUid As Integer)
            Me.m_lUid = lUid
        End Set
    End Property


    '********************************************************************************
    ' Title
    Public Property Title As String
        Get
            Dim sTemplate As String = Me.m_sTemplateTitle
            If sTemplate = String.Empty Then
                sTemplate = My.Settings.MarcFichierTitle
            End If
            ' The template is re-read and expanded on each get, so a later Uid change shows in the
            ' next Title. Setting an empty template brings back the settings default.
            Return build(sTemplate)
        End Get
        Set(sTemplate As String)
            Me.m_sTemplateTitle = sTemplate
        End Set
    End Property

    '********************************************************************************
    ' Tooltip
    Public Property Tooltip As String
        Get
            Dim sTemplate As String = Me.m_sTemplateToolTip
            If sTemplate = "" Then
                sTemplate = My.Settings.MarcFichierTooltip
            End If
            Return build(sTemplate)
        End Get
        Set(sTemplate As String)
            Me.m_sTemplateToolTip = sTemplate
        End Set
    End Property


    '********************************************************************************
    ' Clear all the Notices
    Public Sub Clr()
        Me.m_xNotice.Clear()
    End Sub

    '********************************************************************************
    ' Add ZoneNotice to Notice
    '   - sZone : String - String of ZoneNotice
    '   > return created Uid
    Public Function Add(sZone As String) As Integer
        Dim oZone As New MarcNotice
        oZone.Val = sZone
        ' The key is the Uid converted to a string, matching the CStr keys used by Del and
        ' GetByUid. Collection raises an error if a notice with the same Uid is already present.
        Me.m_xNotice.Add(Item:=oZone, Key:=oZone.Uid)
        Return oZone.Uid
    End Function

    '********************************************************************************
    ' Del ZoneNotice to Notice
    '   - lUid : Integer - Uid of the ZoneNotice to remove
    Public Sub Del(lUid As Integer)
        ' The Integer Uid is converted to the same string key Add used. An unknown Uid returns
        ' without error.
        If Not Me.m_xNotice.Contains(lUid) Then Exit Sub
        Me.m_xNotice.Remove(CStr(lUid))
    End Sub

    '********************************************************************************
    ' Get MarcNotice
    '    - index : index of the collection
    '   > return MarcNotice, else Nothing
    Public Function GetByPos(lPos As Integer) As MarcNotice
        ' Valid positions run from 1 to Count, and anything else gives Nothing instead of an
        ' error. For example, with 3 notices, 3 returns the last one and 4 or 0 returns Nothing.
        If lPos < 1 Or lPos > Me.m_xNotice.Count Then Return Nothing
        Return Me.m_xNotice.Item(lPos)
    End Function

    '********************************************************************************
    ' Get MarcNotice
    '    - Uid of the ZoneNotice
    '   > return MarcNotice, else Nothing
    Public Function GetByUid(lUid As Integer) As MarcNotice
        If Me.m_xNotice.Contains(lUid) = False Then Return Nothing
        ' CStr is required because Item given an Integer reads it as a position, not a key;
        ' without it, Uid 5 would fetch the fifth notice.
        Return Me.m_xNotice.Item(CStr(lUid))
    End Function

    '********************************************************************************
    ' Get number of ZoneNotice
    '   > return Integer
    Public ReadOnly Property Count() As Integer
        Get
            Return Me.m_xNotice.Count
        End Get
    End Property


    '********************************************************************************
    ' Get/Set String
    Public Property Val As String
        Get
            Dim sStr As String = ""
            ' Values are joined with nothing between them. The setter already appends the group
            ' separator to each record it stores.
            For i As Integer = 1 To Me.Count
                Dim oZone As MarcNotice = Me.m_xNotice.Item(i)
                Dim s As String = oZone.Val
                sStr += s
            Next i
            Return (sStr)
        End Get
        Set(sStr As String)
            Me.init()
            ' Splitting removes the group separator, so it is appended back to each piece. Empty
            ' pieces, such as the one after a trailing separator, are skipped. For example,
            ' "A<GS>B<GS>" yields the notices "A<GS>" and "B<GS>".
            Dim tSplit As String() = sStr.Split(MarcMisc.g_sIs3)
            For Each s In tSplit
                If s <> "" Then
                    Dim oZone As New MarcNotice
                    oZone.Val = s + MarcMisc.g_sIs3
                    Me.m_xNotice.Add(Item:=oZone, Key:=oZone.Uid)
                End If
            Next s
        End Set
    End Property

    '********************************************************************************
    ' Load MarcNotice
    '   - sFile : String - filename
    Public Sub Load(sFile As String)
        ' The whole file is read as ISO-8859-1, one byte per character, and the Val setter
        ' replaces any existing notices with its records.
        Dim sTemp As String = System.IO.File.ReadAllText(sFile, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        Me.Val = sTemp
    End Sub

    '********************************************************************************
    ' Save MarcNotice
    '   - sFile : String - filename
    Public Sub Save(sFile As String)
        Dim sTemp As String = Me.Val
        ' Written back with the same single-byte encoding Load uses, so a Load then Save keeps
        ' byte values.
        System.IO.File.WriteAllText(sFile, sTemp, System.Text.Encoding.GetEncoding("ISO-8859-1"))
    End Sub


    '********************************************************************************
    ' Get/Set ValTxt
    Public Property ValTxt As String
        Get
            Dim sStr As String = ""
            For i As Integer = 1 To Me.Count
                Dim oZone As MarcNotice = Me.m_xNotice.Item(i)
                Dim s As String = oZone.ValTxt
                ' Text form holds one line per field, and a blank line ends each record.
                sStr += (s + vbNewLine)
            Next i
            Return (sStr)
        End Get
        Set(sStr As String)
            Me.init()
            ' Records are separated by the blank line the getter writes, with LF or CRLF; Trim
            ' strips the line breaks around a record, and empty pieces are skipped.
            Dim tSplit As String() = System.Text.RegularExpressions.Regex.Split(sStr, "\r?\n[ \t]*\r?\n")
            For Each s In tSplit
                s = s.Trim()
                If s <> "" Then
                    Dim oZone As New MarcNotice
                    oZone.ValTxt = s
                    Me.m_xNotice.Add(Item:=oZone, Key:=oZone.Uid)
                End If
            Next s
        End Set
    End Property

    '********************************************************************************
    ' Load MarcNotice 
    '   - sFile : String - filename
    Public Sub LoadTxt(sFile As String)
        ' Read with the framework's default encoding detection (UTF-8 unless a byte-order mark
        ' says otherwise). SaveTxt writes UTF-8, so the pair round-trips.
        Dim sTemp As String = System.IO.File.ReadAllText(sFile)
        Me.ValTxt = sTemp
    End Sub

    '********************************************************************************
    ' Save MarcNotice
    '   - sFile : String - filename
    Public Sub SaveTxt(sFile As String)
        Dim sTemp As String = Me.ValTxt
        System.IO.File.WriteAllText(sFile, sTemp)
    End Sub


    '********************************************************************************
    ' Get ValHtm
    Public ReadOnly Property ValHtm As String
        Get
            Dim sStr As String = ""
            For i As Integer = 1 To Me.Count
                Dim oZone As MarcNotice = Me.m_xNotice.Item(i)
                Dim s As String = oZone.ValHtm
                sStr += (s + vbNewLine)
            Next i
            ' All notices are wrapped in one span whose id is "u" followed by the instance Uid,
            ' e.g. id="u7". Each notice's HTML is inserted unescaped.
            Return ("<span class=""fichier"" id=""u" + CStr(Me.Uid) + """>" + sStr + "</span>")
        End Get
    End Property

    '********************************************************************************
    ' Save MarcNotice
    '   - sFile : String - filename
    Public Sub SaveHtm(sFile As String)
        Dim sTemp As String = Me.ValHtm
        System.IO.File.WriteAllText(sFile, sTemp)
    End Sub


    '********************************************************************************
    ' Get/Set ValXml
    Public Property ValXml As String
        Get
            Dim sStr As String = ""
            For i As Integer = 1 To Me.Count
                Dim oZone As MarcNotice = Me.m_xNotice.Item(i)
                Dim s As String = oZone.ValXml
                sStr += (s + vbNewLine)
            Next i
            ' Each notice's XML goes on its own line inside a single <records> root, the element
            ' the setter looks for.
            Return ("<records>" + vbNewLine + sStr + "</records>")
        End Get
        Set(sStr As String)
            Me.init()
            Dim oXml As New Xml.XmlDocument
            ' With no resolver, external DTDs or entities referenced by the input are not fetched
            ' during parsing.
            oXml.XmlResolver = Nothing
            ' Malformed text throws here, after init has already emptied the set, so a failed
            ' parse leaves no notices.
            oXml.LoadXml(sStr)
            ' If the root is not named records, SelectSingleNode returns Nothing and that is what
            ' ValXmlNode receives.
            Me.ValXmlNode = oXml.SelectSingleNode("/records")
        End Set
    End Property

    '********************************************************************************
    ' Get/Set ValXmlNode
    Public Property ValXmlNode As Xml.XmlNode
        Get
            Dim oXml As New Xml.XmlDocument
            ' A new document is parsed from the text each time, so changes to the returned node do
            ' not reach the records. Its <records> element is returned, the node the setter reads.
            oXml.LoadXml(Me.ValXml)
            Return (oXml.DocumentElement)
        End Get
        Set(oNode As Xml.XmlNode)
            Me.init()
            ' From here on, errors such as a duplicate key in Add do not reach the caller;
            ' execution resumes at the next statement.
            On Error Resume Next
            ' The relative path picks only direct child elements named record, in document order.
            Dim oNoticeList As Xml.XmlNodeList = oNode.SelectNodes("record")
            For Each oNotice As Xml.XmlNode In oNoticeList
                Dim oMarcNotice As New MarcNotice
                oMarcNotice.ValXmlNode = oNotice
                Me.m_xNotice.Add(oMarcNotice, oMarcNotice.Uid)
            Next oNotice
        End Set
    End Property

    '********************************************************************************
    ' Load MarcNotice
    '   - sFile : String - filename
    Public Sub LoadXml(sFile As String)
        ' Decoded as ISO-8859-1 whatever the XML declaration says, because LoadXml receives
        ' already-decoded text and ignores the declared encoding.
        Dim sStr As String = System.IO.File.ReadAllText(sFile, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        Me.ValXml = sStr
    End Sub

    '********************************************************************************
    ' Save MarcNotice
    '   - sFile : String - filename
    Public Sub SaveXml(sFile As String)
        Dim sStr As String = Me.ValXml
        ' The declaration names the same encoding the bytes are written in, so other XML readers
        ' decode the file as LoadXml expects.
        System.IO.File.WriteAllText(sFile, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" + vbNewLine + sStr, System.Text.Encoding.GetEncoding("ISO-8859-1"))
    End Sub

End Class
