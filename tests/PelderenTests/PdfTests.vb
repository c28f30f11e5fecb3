Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Each test gets its own random temp directory for the PDFs it builds, and Dispose deletes it.
''' xUnit creates a new instance of the class per test, so tests never share files.
''' </summary>
Public Class PdfTests
    Implements IDisposable

    ''' <summary>
    ''' The directory is created in the field initializer, so it exists before Formulaire or
    ''' FormsWithoutXfaOrNotPdf writes into it.
    ''' </summary>
    Private ReadOnly m_sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly m_oXfa As New SdXfaCom

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes every generated form and the "texte.pdf" file, with no
        ' need to track them.
        Directory.Delete(m_sDir, True)
    End Sub

    ''' <summary>
    ''' A one-page PDF whose AcroForm has the text field "type"; with sData, also an XFA datasets
    ''' packet holding sData.
    ''' </summary>
    Private Function Formulaire(sType As String, Optional sData As String = Nothing) As String
        Dim oPdf As New MemoryStream
        Dim oDoc As New Document
        ' The writer must be bound to the document and stream before Open, or nothing written
        ' after Open reaches oPdf.
        Dim oWriter As PdfWriter = PdfWriter.GetInstance(oDoc, oPdf)
        oDoc.Open()
        oDoc.Add(New Paragraph("Formulaire"))
        Dim oField As New TextField(oWriter, New Rectangle(100, 700, 300, 720), "type")
        ' sType is stored exactly as given. GetFieldReadsAnAcroFormField passes " PSI-G3 " and
        ' expects "PSI-G3", so any trimming is done by the code under test.
        oField.Text = sType
        oWriter.AddAnnotation(oField.GetTextField())
        If sData IsNot Nothing Then
            ' The fragments are concatenated without escaping, so callers must pass well-formed
            ' XML. The xfa prefix that G1 uses in its photo attribute resolves only because
            ' xmlns:xfa is declared on the datasets element.
            Dim sXdp As String = "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""><xfa:datasets xmlns:xfa=""http://www.xfa.org/schema/xfa-data/1.0/""><xfa:data><form1><type>" & sType & "</type>" & sData & "</form1></xfa:data></xfa:datasets></xdp:xdp>"
            ' The XDP goes into its own stream object, referenced from the AcroForm's XFA entry.
            ' When sData is Nothing no XFA entry is written, which gives the "noxfa" and "" cases.
            oWriter.AcroForm.Put(PdfName.Xfa, oWriter.AddToBody(New PdfStream(Text.Encoding.UTF8.GetBytes(sXdp))).IndirectReference)
        End If
        ' Close finishes the PDF into the MemoryStream. ToArray still returns the bytes after the
        ' writer has closed that stream.
        oDoc.Close()
        Dim sFile As String = Path.Combine(m_sDir, Path.GetRandomFileName() & ".pdf")
        File.WriteAllBytes(sFile, oPdf.ToArray())
        Return sFile
    End Function

    ''' <summary>
    ''' With no orders the products element is left empty. G1("", "", …) gives empty checkbox
    ''' groups, as used by PsiFormAlonePOGivesTheSingleOrder.
    ''' </summary>
    Private Function G1(sCbN1 As String, sCbN1N2 As String, ParamArray aOrders() As String) As String
        Return Formulaire("PSI-G1", "<tab_G1_conclusion><r_content_n1>" & sCbN1 & "</r_content_n1><r_content_n1_n2>" & sCbN1N2 & "</r_content_n1_n2></tab_G1_conclusion>" &
                          "<tab_G1_products_information>" & String.Concat(aOrders.Select(Function(s) "<Order><NR>" & s & "</NR></Order>")) & "</tab_G1_products_information>" &
                          "<photo xfa:contentType=""image/jpeg"">/9j/4AAQSkZJRg==</photo>")
    End Function

    Private Function G3(sCb As String) As String
        Return Formulaire("PSI-G3", "<tab_G3_conclusion><r_content>" & sCb & "</r_content></tab_G3_conclusion>")
    End Function

    <Fact>
    Public Sub GetFieldReadsAnAcroFormField()
        Dim sFile As String = Formulaire(" PSI-G3 ")
        Assert.Equal("PSI-G3", m_oXfa.GetField(sFile, "type"))
        ' A field that is not in the form gives an empty string, not an error text.
        Assert.Equal("", m_oXfa.GetField(sFile, "absent"))
    End Sub

    <Fact>
    Public Sub GetFieldXfaReadsTheDataByXPath()
        Dim sFile As String = G1("<cb>1</cb>", "", "PO-1", "PO-2")
        ' XPath positions start at 1, so Order[2] selects the second order, "PO-2".
        Assert.Equal("PO-2", m_oXfa.GetFieldXfa(sFile, "//tab_G1_products_information/Order[2]/NR"))
        Assert.Equal("image/jpeg", m_oXfa.GetFieldXfa(sFile, "//xfa:data/form1/photo/@xfa:contentType"))
        ' When the form has XFA but the path matches no node, the result is "nothing". When the
        ' form has no XFA at all, the next line expects "".
        Assert.Equal("nothing", m_oXfa.GetFieldXfa(sFile, "//tab_G3_conclusion"))
        Assert.Equal("", m_oXfa.GetFieldXfa(Formulaire("PSI-G1"), "//tab_G1_conclusion"))
    End Sub

    <Fact>
    Public Sub GetXfaWithoutImageEmptiesTheImages()
        Dim sXml As String = m_oXfa.GetXfaWithoutImage(G1("<cb>1</cb>", "", "PO-1"))
        ' The answer starts at the datasets element, so the xdp wrapper is not part of it. The
        ' photo keeps its element but loses its content.
        Assert.StartsWith("<xfa:datasets ", sXml)
        Assert.Contains("<NR>PO-1</NR>", sXml)
        Assert.Contains("<photo></photo>", sXml)
        Assert.Equal("", m_oXfa.GetXfaWithoutImage(Formulaire("PSI-G1")))
    End Sub

    ''' <summary>
    ''' Trace of the fourth case: n1 ticks its third box (FAIL), but n1_n2 ticks its first box
    ''' (PASS), and PASS wins. A lone middle box with no other tick gives no status.
    ''' </summary>
    <Theory>
    <InlineData("<cb>1</cb><cb>0</cb><cb>0</cb>", "", "PASS")>
    <InlineData("<cb>0</cb><cb>0</cb><cb>1</cb>", "", "FAIL")>
    <InlineData("", "<cb>0</cb><cb>1</cb>", "FAIL")>
    <InlineData("<cb>0</cb><cb>0</cb><cb>1</cb>", "<cb>1</cb>", "PASS")>
    <InlineData("<cb>0</cb><cb>1</cb><cb>0</cb>", "<cb>0</cb>", "")>
    Public Sub PsiG1StatusLetPassBeatFail(sCbN1 As String, sCbN1N2 As String, sStatus As String)
        Assert.Equal(sStatus, m_oXfa.PsiFormStatus(G1(sCbN1, sCbN1N2, "PO-1")))
    End Sub

    ''' <summary>
    ''' Trace: the first box alone gives PASS, the first two give PENDING, all three give FAIL, and
    ''' no tick gives "".
    ''' </summary>
    <Theory>
    <InlineData("<cb>1</cb>", "PASS")>
    <InlineData("<cb>1</cb><cb>1</cb>", "PENDING")>
    <InlineData("<cb>1</cb><cb>1</cb><cb>1</cb>", "FAIL")>
    <InlineData("<cb>0</cb><cb>0</cb><cb>0</cb>", "")>
    Public Sub PsiG3StatusLetFailBeatPendingBeatPass(sCb As String, sStatus As String)
        Assert.Equal(sStatus, m_oXfa.PsiFormStatus(G3(sCb)))
    End Sub

    <Fact>
    Public Sub PsiFormAlonePOGivesTheSingleOrder()
        Assert.Equal("PO-1", m_oXfa.PsiFormAlonePO(G1("", "", "PO-1")))
        ' Two orders give "", just as a G3 form with no orders does on the next line.
        Assert.Equal("", m_oXfa.PsiFormAlonePO(G1("", "", "PO-1", "PO-2")))
        Assert.Equal("", m_oXfa.PsiFormAlonePO(G3("<cb>1</cb>")))
    End Sub

    <Fact>
    Public Sub FormsWithoutXfaOrNotPdf()
        Dim sPlain As String = Formulaire("PSI-G1")
        ' An XFA-less PDF gives "noxfa" for the status and PO methods, while GetFieldXfa and
        ' GetXfaWithoutImage give "" for the same case.
        Assert.Equal("noxfa", m_oXfa.PsiFormStatus(sPlain))
        Assert.Equal("noxfa", m_oXfa.PsiFormAlonePO(sPlain))
        Dim sText As String = Path.Combine(m_sDir, "texte.pdf")
        File.WriteAllText(sText, "pas un PDF")
        ' Bytes that are not a PDF produce an "erreur #" text rather than an exception from each
        ' public method.
        Assert.StartsWith("erreur #", m_oXfa.GetField(sText, "type"))
        Assert.StartsWith("erreur #", m_oXfa.GetFieldXfa(sText, "//x"))
        Assert.StartsWith("erreur #", m_oXfa.GetXfaWithoutImage(sText))
        Assert.StartsWith("erreur #", m_oXfa.PsiFormStatus(sText))
        Assert.StartsWith("erreur #", m_oXfa.PsiFormAlonePO(sText))
        Assert.Equal(GetType(SdXfaCom).Assembly.GetName().Version.ToString(), m_oXfa.Version())
    End Sub
End Class
