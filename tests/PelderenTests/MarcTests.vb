''' <summary>
''' Drives the MARC classes through conversions that must be lossless: a two-record file is filled
''' from the text constant through ValTxt, saved as text, exchange format, XML or HTML, and read
''' back, and the text form must equal the constant. xUnit builds a new instance for each test, so
''' each gets its own random temporary folder, which Dispose removes with its contents. Other tests
''' work on single records, fields and subfields: leader and directory values, a bad base address,
''' positional subfields of field 100, diacritic conversion, edits by uid, XML node copies and title
''' tokens.
''' </summary>
Public Class MarcTests
    Implements IDisposable

    Private ReadOnly m_sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ' Two records: control fields, data fields with indicators and several subfields, accents, a 100.
    Private Const g_sTxt As String = "001FRBN000123" & vbCrLf & "100  $a20030505d1970    ba0frey0103    ba" & vbCrLf &
        "200 1$aLes Misérables$bTexte imprimé$fVictor Hugo" & vbCrLf & "700 1$aHugo$bVictor$f1802-1885" & vbCrLf & vbCrLf &
        "001FRBN000456" & vbCrLf & "200 1$aÊtre et avoir été$eroman$fÉmile Zola" & vbCrLf & "210  $aParis$cÉd. Garçon$d1998 °C" & vbCrLf & vbCrLf

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sDir, True)
    End Sub

    ''' <summary>
    ''' Each call fills a new fichier, so no test sees another's changes.
    ''' </summary>
    Private Function Fichier() As MarcFichier
        Dim oFichier As New MarcFichier
        oFichier.ValTxt = g_sTxt
        Return oFichier
    End Function

    <Fact>
    Public Sub TxtRoundTripKeepsRecordsAndFields()
        Dim sFile As String = Path.Combine(m_sDir, "f.txt")
        Fichier().SaveTxt(sFile)
        Dim oFichier As New MarcFichier
        oFichier.LoadTxt(sFile)
        Assert.Equal(2, oFichier.Count)
        ' Positions are 1-based; the first record holds the fields 001, 100, 200 and 700.
        Assert.Equal(4, oFichier.GetByPos(1).Count)
        Assert.Equal(g_sTxt, oFichier.ValTxt)
    End Sub

    <Fact>
    Public Sub IsoRoundTripWritesDiacritics()
        Dim sFile As String = Path.Combine(m_sDir, "f.mrc")
        Fichier().Save(sFile)
        ' ISO-8859-1 maps each byte to one character, so the assertions check the raw bytes: the
        ' accent mark comes before its base letter.
        Dim sBytes As String = File.ReadAllText(sFile, Text.Encoding.GetEncoding("ISO-8859-1"))
        Assert.Contains("Les Mis" & ChrW(&HC2) & "erables", sBytes)
        Assert.Contains(ChrW(&HC3) & "Etre", sBytes)
        Dim oFichier As New MarcFichier
        oFichier.Load(sFile)
        Assert.Equal(2, oFichier.Count)
        Assert.Equal(g_sTxt, oFichier.ValTxt)
        Assert.Equal(sBytes, oFichier.Val)
    End Sub

    <Fact>
    Public Sub XmlRoundTripKeepsIndicatorsAndText()
        Dim sFile As String = Path.Combine(m_sDir, "f.xml")
        Fichier().SaveXml(sFile)
        Assert.Contains("<subfield code=""a"">Les Misérables</subfield>", File.ReadAllText(sFile, Text.Encoding.GetEncoding("ISO-8859-1")))
        Dim oFichier As New MarcFichier
        oFichier.LoadXml(sFile)
        Assert.Equal(g_sTxt, oFichier.ValTxt)
        ' The third field of the first record is the 200, whose second indicator is "1".
        Assert.Equal("1", oFichier.GetByPos(1).GetByPos(3).Id2)
    End Sub

    <Fact>
    Public Sub HtmShowsEveryField()
        Dim sFile As String = Path.Combine(m_sDir, "f.htm")
        Fichier().SaveHtm(sFile)
        Dim sHtm As String = File.ReadAllText(sFile)
        Assert.StartsWith("<span class=""fichier""", sHtm)
        ' Splitting on the marker gives one piece more than its occurrences, so this counts two
        ' records.
        Assert.Equal(2, sHtm.Split(New String() {"class=""notice"""}, StringSplitOptions.None).Length - 1)
        ' The subfield text begins with its code letter, and é is written as a character
        ' reference.
        Assert.Contains("code=""a"">aLes Mis&#233;rables</span>", sHtm)
    End Sub

    <Fact>
    Public Sub LeaderAndDirectoryGiveLengthsAndAddresses()
        Dim oNotice As New MarcNotice
        oNotice.Add("001123456789")
        oNotice.Add("200 1" & g_sIs1 & "aTitre")
        Dim sVal As String = oNotice.Val
        ' Leader 24 + directory 2 x 12 + IS2 = base 49; fields of 10 and 11 characters; + IS3.
        Assert.Equal("00070nam  2200049   450 001001000000200001000010" & g_sIs2 & "123456789" & g_sIs2 & " 1" & g_sIs1 & "aTitre" & g_sIs2 & g_sIs3, sVal)
        Dim oRelu As New MarcNotice
        oRelu.Val = sVal
        Assert.Equal(sVal, oRelu.Val)
    End Sub

    <Fact>
    Public Sub WrongBaseAddressReadsNoField()
        Dim oNotice As New MarcNotice
        oNotice.Add("001123456789")
        ' Positions 12 to 16 of the leader hold the base address; "00099" points past the record,
        ' so no field is read, and a five-character string gives none either.
        Dim sVal As String = oNotice.Val.Remove(12, 5).Insert(12, "00099")
        Dim oRelu As New MarcNotice
        oRelu.Val = sVal
        Assert.Equal(0, oRelu.Count)
        oRelu.Val = "court"
        Assert.Equal(0, oRelu.Count)
    End Sub

    <Fact>
    Public Sub Field100PositionalSubfieldsOverlayTheDefault()
        Dim oZone As New MarcZone
        oZone.ValXml = "<datafield tag=""100"" ind1="" "" ind2="" ""><subfield code=""a0"">20240102</subfield><subfield code=""a22"">ger</subfield><subfield code=""b"">x</subfield></datafield>"
        ' Subfield "a0" is laid over the default 100 value at offset 0 and "a22" at offset 22;
        ' subfield "b" does not appear in the result.
        Dim s100 As String = "20240102d" & Space(11) & "y0gery0103    ba"
        Assert.Equal("  " & g_sIs1 & "a" & s100 & g_sIs2, oZone.Val)
        Assert.Contains("<subfield code=""a"">" & s100 & "</subfield>", oZone.ValXml)
        oZone.ValTxt = "100  $a20240102d"
        Assert.Equal("  " & g_sIs1 & "a20240102d" & g_sIs2, oZone.Val)
    End Sub

    <Fact>
    Public Sub DiacriticsConvertBothWays()
        Dim sAnsi As String = "Àéêïç ÉÊÇ 20 °C"
        Dim sDiac As String = AnsiToDiac(sAnsi)
        ' Each accented letter becomes a mark followed by its base letter, and DiacToAnsi restores
        ' the original text.
        Assert.Equal("ÁAÂeÃeÈiÐc ÂEÃEÐC 20 ÊC", sDiac)
        Assert.Equal(sAnsi, DiacToAnsi(sDiac))
        ' The no-break space becomes a plain space, a change that is not undone.
        Assert.Equal("a b", AnsiToDiac("a" & ChrW(160) & "b"))
    End Sub

    <Fact>
    Public Sub AddAndDelEditRecordsInMemory()
        Dim oFichier As MarcFichier = Fichier()
        ' Add returns the uid of the copy of record 2; once record 1 is deleted, the remaining
        ' records move up one position.
        Dim lUid As Integer = oFichier.Add(oFichier.GetByPos(2).Val)
        oFichier.Del(oFichier.GetByPos(1).Uid)
        Assert.Equal(2, oFichier.Count)
        Assert.Equal("001FRBN000456", oFichier.GetByUid(lUid).GetByPos(1).ValTxt)
        Dim sSecond As String = g_sTxt.Substring(g_sTxt.IndexOf("001FRBN000456"))
        Assert.Equal(sSecond & sSecond, oFichier.ValTxt)
    End Sub

    <Fact>
    Public Sub ValXmlNodeCopiesRecordsFieldsAndSubfields()
        Dim oFichier As MarcFichier = Fichier()
        Dim oCopie As New MarcFichier
        oCopie.ValXmlNode = oFichier.ValXmlNode
        Assert.Equal(g_sTxt, oCopie.ValTxt)
        Dim oNotice As New MarcNotice
        oNotice.ValXmlNode = oFichier.GetByPos(2).ValXmlNode
        Assert.Equal(oFichier.GetByPos(2).ValTxt, oNotice.ValTxt)
        Dim oZone As New MarcZone
        oZone.ValXmlNode = oFichier.GetByPos(1).GetByPos(3).ValXmlNode
        Assert.Equal("200 1$aLes Misérables$bTexte imprimé$fVictor Hugo", oZone.ValTxt)
        Dim oSousZone As New MarcSousZone
        oSousZone.ValXmlNode = oZone.GetByPos(2).ValXmlNode
        Assert.Equal("$bTexte imprimé", oSousZone.ValTxt)
    End Sub

    <Fact>
    Public Sub TitlesFallBackToSettingsAndFillTokens()
        Dim oFichier As MarcFichier = Fichier()
        Assert.Equal("Fichier", oFichier.Title)
        oFichier.Tooltip = "Fichier ¤UID"
        ' The ¤UID token in the tooltip is replaced by the fichier's uid when it is read.
        Assert.Equal("Fichier " & oFichier.Uid, oFichier.Tooltip)
        Dim oZone As MarcZone = oFichier.GetByPos(2).GetByPos(2)
        Assert.Equal("200", oZone.Title)
        Assert.Equal("$aÊtre et avoir été", oZone.GetByPos(1).Title)
        oZone.GetByPos(1).Tooltip = "¤TXT_ISO5426"
        Assert.Equal("ÃEtre et avoir ÂetÂe", oZone.GetByPos(1).Tooltip)
        Assert.Equal("Notice", oFichier.GetByPos(1).Title)
    End Sub
End Class
