' COM-visible helpers that open a PDF by path with iTextSharp and read AcroForm fields by name or
' XFA data nodes by XPath. Every file-reading public method opens its own PdfReader in a Using
' block, delegates to a private reader over AcroFields or the XFA DOM, and turns any exception
' into a string starting "erreur #" with the message and a method tag, so callers test the
' returned text rather than catch. Private converters map raw text to dates, booleans or doubles,
' falling back to a caller-given default. The PSI methods combine the AcroForm "type" field with
' XFA checkbox or order nodes to derive a status or a single order number.
Imports iTextSharp.text.pdf
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Xml

<ComClass()> Public Class SdXfaCom

    ''' <summary>
    ''' Returns the trimmed value, or "" when the field is absent or the lookup throws, so callers
    ''' never receive Nothing.
    ''' </summary>
    Private Function FormField(ByVal form As AcroFields, ByVal sFieldName As String) As String
        Try
            Dim sField As String = form.GetField(sFieldName)
            If sField Is Nothing Then
                Return ""
            Else
                sField = sField.Trim()
                Return sField
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Tries dd/mm/yyyy first, then yyyy-mm-dd; "31/12/2020" gives 31 December 2020. Any other
    ''' text, an empty field, or an impossible date such as 31/02/2020 (the Date constructor throws
    ''' and is caught) yields dDefault.
    ''' </summary>
    Private Function FormFieldDate(ByVal form As AcroFields, ByVal sFieldName As String, _
                                   Optional ByVal dDefault As Date = #1/1/1900#) As Date
        Try
            Dim regex As Regex = New Regex("^(?<dd>\d\d)/(?<mm>\d\d)/(?<yyyy>\d\d\d\d)$")
            Dim match As Match = regex.Match(FormField(form, sFieldName))
            If Not match.Success Then
                regex = New Regex("^(?<yyyy>\d\d\d\d)-(?<mm>\d\d)-(?<dd>\d\d)$")
                match = regex.Match(FormField(form, sFieldName))
                If Not match.Success Then Return dDefault
            End If
            Dim dReturn As Date = New Date(CInt(match.Groups("yyyy").Value), CInt(match.Groups("mm").Value), CInt(match.Groups("dd").Value))
            Return dReturn
        Catch ex As Exception
            Return dDefault
        End Try
    End Function

    ''' <summary>
    ''' Only the exact strings "1" and "0" count; "true", "" or a missing field give bDefault.
    ''' </summary>
    Private Function FormFieldBoolean(ByVal form As AcroFields, ByVal sFieldName As String, _
                                Optional ByVal bDefault As Boolean = False) As Boolean
        Dim str As String = FormField(form, sFieldName)
        If str = "1" Then Return True
        If str = "0" Then Return False
        Return bDefault
    End Function

    Private Function FormFieldDouble(ByVal form As AcroFields, ByVal sFieldName As String, _
                        Optional ByVal fDefault As Double = 0) As Double
        Dim str As String = FormField(form, sFieldName)
        If IsNumeric(str) Then
            Return CDbl(str)
        Else
            ' Second attempt for text the current culture does not accept as numeric: every '.'
            ' becomes ',' and the text is tried once more; text still not numeric returns
            ' fDefault.
            If str.IndexOf("."c) <> -1 Then
                str = str.Replace(".", ",")
            End If
            If IsNumeric(str) Then
                Return CDbl(str)
            Else
                Return fDefault
            End If
        End If
    End Function

    ''' <summary>
    ''' sFieldName is an XPath evaluated with the xfa prefix bound to the XFA data namespace, and
    ''' only the first match is used. Marker strings separate outcomes: "present" without XFA,
    ''' "nothing" when no node matches, "" when the query throws, as with an invalid XPath;
    ''' PsiFormAlonePO relies on "nothing".
    ''' </summary>
    Private Function FormFieldXfa(ByVal xfa As iTextSharp.text.pdf.XfaForm, ByVal sFieldName As String) As String
        Try
            If xfa.XfaPresent = False Then Return "present"
            Dim doc As XmlDocument = xfa.DomDocument
            Dim root As XmlNode
            Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
            nsmgr.AddNamespace("xfa", "http://www.xfa.org/schema/xfa-data/1.0/")
            root = doc.SelectSingleNode(sFieldName, nsmgr)
            If root Is Nothing Then Return "nothing"
            If root.NodeType = XmlNodeType.Attribute Then
                Return root.Value.Trim
            Else
                Return root.InnerText.Trim
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same two formats and fallback as FormFieldDate, but on the XFA node; the "nothing" and
    ''' "present" markers match neither pattern and so give dDefault.
    ''' </summary>
    Private Function FormFieldXfaDate(ByVal xfa As iTextSharp.text.pdf.XfaForm, ByVal sFieldName As String, _
                                   Optional ByVal dDefault As Date = #1/1/1900#) As Date
        Try
            Dim regex As Regex = New Regex("^(?<dd>\d\d)/(?<mm>\d\d)/(?<yyyy>\d\d\d\d)$")
            Dim match As Match = regex.Match(FormFieldXfa(xfa, sFieldName))
            If Not match.Success Then
                regex = New Regex("^(?<yyyy>\d\d\d\d)-(?<mm>\d\d)-(?<dd>\d\d)$")
                match = regex.Match(FormFieldXfa(xfa, sFieldName))
                If Not match.Success Then Return dDefault
            End If
            Dim dReturn As Date = New Date(CInt(match.Groups("yyyy").Value), CInt(match.Groups("mm").Value), CInt(match.Groups("dd").Value))
            Return dReturn
        Catch ex As Exception
            Return dDefault
        End Try
    End Function

    ''' <summary>
    ''' Same "1"/"0" rule as FormFieldBoolean; the "nothing" marker for a missing node falls to
    ''' bDefault.
    ''' </summary>
    Private Function FormFieldXfaBoolean(ByVal xfa As iTextSharp.text.pdf.XfaForm, ByVal sFieldName As String, _
                                        Optional ByVal bDefault As Boolean = False) As Boolean
        Dim str As String = FormFieldXfa(xfa, sFieldName)
        If str = "1" Then Return True
        If str = "0" Then Return False
        Return bDefault
    End Function

    ''' <summary>
    ''' Blanks, in the DOM from xfa.DomDocument, every element whose xfa:contentType starts with
    ''' "image/": its text and all its attributes, contentType included, are removed. The outer XML
    ''' of the first xfa:datasets element found anywhere is then returned, or "" if there is none.
    ''' </summary>
    Private Function GetXfaWithoutImage(xfa As iTextSharp.text.pdf.XfaForm) As String
        Dim doc As XmlDocument = xfa.DomDocument
        Dim lNode As XmlNodeList
        Dim root As XmlNode
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("xfa", "http://www.xfa.org/schema/xfa-data/1.0/")
        Dim sSelect As String = "//*[starts-with(@xfa:contentType,'image/')]"
        lNode = doc.SelectNodes(sSelect, nsmgr)
        For i As Integer = 0 To lNode.Count - 1
            lNode(i).InnerText = ""
            lNode(i).Attributes.RemoveAll()
        Next
        root = doc.SelectSingleNode("//xfa:datasets", nsmgr)
        If root Is Nothing Then Return ""
        Return root.OuterXml
    End Function

    ''' <summary>
    ''' Returns "" for a PDF without XFA, otherwise the datasets XML with image content blanked.
    ''' </summary>
    Function GetXfaWithoutImage(ByVal sFileName As String) As String
        Try
            Using pdfReader As New PdfReader(sFileName)
                Dim xfa As New iTextSharp.text.pdf.XfaForm(pdfReader)
                If xfa.XfaPresent = False Then Return ""
                Dim sXml As String = GetXfaWithoutImage(xfa)
                Return sXml
            End Using
        Catch ex As System.Exception
            Return "erreur #" & ex.Message & ", (GetXfaWithoutImage)"
        End Try
    End Function

    ''' <summary>
    ''' A missing field gives "" through FormField, while a failure opening the file gives the
    ''' "erreur #" text.
    ''' </summary>
    Function GetField(ByVal sFileName As String, ByVal sFieldName As String) As String
        Try
            Using pdfReader As New PdfReader(sFileName)
                Dim pdfForm As AcroFields = pdfReader.AcroFields
                Return FormField(pdfForm, sFieldName)
            End Using
        Catch ex As System.Exception
            Return "erreur #" & ex.Message & ", (GetField)"
        End Try
    End Function

    ''' <summary>
    ''' sFieldName is an XPath, not a plain name; a PDF without XFA gives "" and a non-matching path
    ''' gives "nothing".
    ''' </summary>
    Function GetFieldXfa(ByVal sFileName As String, ByVal sFieldName As String) As String
        Try
            Using pdfReader As New PdfReader(sFileName)
                Dim xfa As New iTextSharp.text.pdf.XfaForm(pdfReader)
                If xfa.XfaPresent = False Then Return ""
                Return FormFieldXfa(xfa, sFieldName)
            End Using
        Catch ex As System.Exception
            Return "erreur #" & ex.Message & ", (GetFieldXfa)"
        End Try
    End Function

    ''' <summary>
    ''' Returns "noxfa" without XFA; otherwise "" unless "type" is PSI-G1 or PSI-G3 and a ticked
    ''' checkbox sets a status.
    ''' </summary>
    Function PsiFormStatus(ByVal sFileName As String) As String
        Try
            Using pdfReader As New PdfReader(sFileName)
                Dim pdfForm As AcroFields = pdfReader.AcroFields
                Dim xfa As New iTextSharp.text.pdf.XfaForm(pdfReader)
                If xfa.XfaPresent = False Then Return "noxfa"
                Dim sPsiFormStatus As String = ""
                Dim PsiType As String = FormField(pdfForm, "type")
                If PsiType = "PSI-G1" Then
                    ' Checkboxes are addressed by position within their XFA row; a missing box or
                    ' any value other than "1" reads as False.
                    Dim CbY1D As Boolean = FormFieldXfaBoolean(xfa, "//tab_G1_conclusion/r_content_n1/cb[3]", False)
                    Dim CbY1B As Boolean = FormFieldXfaBoolean(xfa, "//tab_G1_conclusion/r_content_n1/cb[1]", False)
                    Dim CbN1C As Boolean = FormFieldXfaBoolean(xfa, "//tab_G1_conclusion/r_content_n1_n2/cb[2]", False)
                    Dim CbN1G As Boolean = FormFieldXfaBoolean(xfa, "//tab_G1_conclusion/r_content_n1_n2/cb[1]", False)

                    If CbY1D Or CbN1C Then
                        sPsiFormStatus = "FAIL"
                        ' The acrobat rule seems to be "SUCCESS trumps FAILURE", so we check in order
                    End If
                    ' With cb[3] of r_content_n1 and cb[1] of r_content_n1_n2 both ticked, FAIL is
                    ' set first and then overwritten with PASS.
                    If CbY1B Or CbN1G Then sPsiFormStatus = "PASS"

                End If
                ' Each later check overwrites the earlier one, so FAIL beats PENDING, which beats
                ' PASS; cb[1] and cb[2] both ticked give PENDING.
                If PsiType = "PSI-G3" Then
                    Dim Cb7 As Boolean = FormFieldXfaBoolean(xfa, "//tab_G3_conclusion/r_content/cb[1]", False)
                    If Cb7 Then sPsiFormStatus = "PASS"

                    Dim Cb6 As Boolean = FormFieldXfaBoolean(xfa, "//tab_G3_conclusion/r_content/cb[2]", False)
                    If Cb6 Then sPsiFormStatus = "PENDING"

                    Dim Cb4 As Boolean = FormFieldXfaBoolean(xfa, "//tab_G3_conclusion/r_content/cb[3]", False)
                    If Cb4 Then sPsiFormStatus = "FAIL"

                End If

                Return sPsiFormStatus
            End Using
        Catch ex As System.Exception
            Return "erreur #" & ex.Message & ", (GetField)"

        End Try
    End Function

    ''' <summary>
    ''' Returns "noxfa" without XFA. For PSI-G1 with one order row, it returns the trimmed NR of
    ''' that row; with no order row at all, Order1 is itself "nothing" and that marker is returned.
    ''' </summary>
    Function PsiFormAlonePO(ByVal sFileName As String) As String
        Try
            Using pdfReader As New PdfReader(sFileName)
                Dim pdfForm As AcroFields = pdfReader.AcroFields
                Dim xfa As New iTextSharp.text.pdf.XfaForm(pdfReader)
                If xfa.XfaPresent = False Then Return "noxfa"
                ' if alone PO, returns product or order number ; else returns empty string
                Dim PsiType As String = FormField(pdfForm, "type")

                If PsiType = "PSI-G1" Then
                    Dim Order1 As String = FormFieldXfa(xfa, "//tab_G1_products_information/Order[1]/NR")
                    Dim Order2 As String = FormFieldXfa(xfa, "//tab_G1_products_information/Order[2]/NR")
                    ' A second Order row ("nothing" when there is none) means more than one order,
                    ' so no number is returned.
                    If Order2 <> "nothing" Then
                        Return ""
                    Else
                        Return Order1
                    End If
                End If

                If PsiType = "PSI-G3" Then Return ""
            End Using
        Catch ex As System.Exception
            Return "erreur #" & ex.Message & ", (GetField)"
        End Try
        ' Reached for any "type" other than PSI-G1 or PSI-G3.
        Return ""
    End Function

    Public Function Version() As String

        Dim psdpk As New Pelderen.PelderenVersion()
        Return psdpk.version()

    End Function

End Class
