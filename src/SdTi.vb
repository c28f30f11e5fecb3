''' <summary>
''' Exposes text extraction from a file to COM callers through IFilterReader, plus a file picker, a
''' version query and a log-name setter. FullText and Text both call SdIFilter with an empty path
''' and differ only in whether characters outside letters, digits and whitespace are stripped.
''' SdIFilter returns False with a reason in sMotif when the reader reports one; otherwise it hands
''' back the cleaned text through sTexte. Errors caught by the wrappers' handlers come back as
''' strings beginning "erreur #" plus a letter tag, so callers must inspect the returned text.
''' </summary>
<ComClass()>
Public Class SdTi

    ''' <summary>
    ''' sPath and sFileName are joined as is, so sPath must be empty or end with a separator. A
    ''' non-empty Motif means the reader cannot deliver text: the reader is disposed and False is
    ''' returned, with sTexte left unchanged.
    ''' </summary>
    Public Function SdIFilter(ByVal sPath As String, ByVal sFileName As String, ByRef sTexte As String, ByRef xRegKey As List(Of String), ByRef sMotif As String, ByVal bTextOnly As Boolean) As Boolean

        Kernel.Log("--- " & "SdIFilter(""{0}"",""{1}"",-,-,-,""{2}""", sPath, sFileName, bTextOnly)

        Dim xReader As New IFilterReader(sPath & sFileName)
        xRegKey = (xReader.RegKey)
        sMotif = xReader.Motif

        If (sMotif.Length > 0) Then
            Kernel.Log("*** " & "Motif ""{0}""", sMotif)
            For Each sRegKey As String In xRegKey
                Kernel.Log("    * sRegKey ""{0}""", sRegKey)
            Next
            xReader.Dispose()
            xReader = Nothing
            Return False
        End If

        ' A failed read releases the filter before the error goes on to the caller.
        Try
            sTexte = xReader.ReadToEnd()
        Catch
            xReader.Dispose()
            Throw
        End Try

        ' Text is cut at the first null character, so "abc" followed by a null and more bytes
        ' becomes "abc".
        Dim nIndex As Integer = sTexte.IndexOf(vbNullChar, StringComparison.Ordinal)
        If (nIndex <> -1) Then
            sTexte = sTexte.Substring(0, nIndex)
        End If

        If (bTextOnly) Then
            ' Keeps ASCII letters, digits, whitespace and the listed accented Latin letters;
            ' anything else becomes a space, e.g. "a--b" gives "a  b", which the next step reduces
            ' to "a b".
            Dim rgx2 As New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9\sÀÁÂÃÄÅÇÈÉÊËÌÍÎÏÑÒÓÔÕÖÙÚÛÜÝàáâãäåçèéêëìíîïñòóôõöùúûüýÿ]")
            sTexte = rgx2.Replace(sTexte, " ")

            Dim rgx As New System.Text.RegularExpressions.Regex("\s\s+")
            sTexte = rgx.Replace(sTexte, " ")
        Else
            ' Only runs of two or more whitespace characters collapse to one space; punctuation
            ' and a lone newline or tab survive.
            Dim rgx As New System.Text.RegularExpressions.Regex("\s\s+")
            sTexte = rgx.Replace(sTexte, " ")
        End If

        xReader.Dispose()
        xReader = Nothing


        Return True
    End Function
    '
    Public Function FullText(ByVal sFileName As String) As String
        ' Any runtime error, including one rethrown by SdIFilter, jumps to Err_L0 and is returned
        ' as text tagged (b); the Text function uses (d).
        On Error GoTo Err_L0

        Dim sTexte As String, sMotif As String, xKeys As List(Of String)

        Kernel.Log("[DATETIME] " & "SdTi.FullText(""{0}""", sFileName)

        sTexte = ""
        sMotif = ""
        xKeys = New List(Of String)

        If SdIFilter("", sFileName, sTexte, xKeys, sMotif, False) Then
            ' The log shows at most the first 50 characters, with "[...]" marking that the text
            ' was longer.
            Dim sSupp As String = "" : If (sTexte.Length > 50) Then sSupp = "[...]"
            Kernel.Log("--- " & "OK : sTexte.length={0}, ""{1}{2}""", sTexte.Length, Left(sTexte, 50), sSupp)
            Return sTexte
        Else
            Kernel.Log("*** " & "FullText Erreur : {0}", sMotif)
            Return "erreur # (a)" & sMotif
        End If

Err_L0:
        Kernel.Log("*** " & "FullText Exception #{0}: {1}", Err.Number, Err.Description)
        Return "erreur # (b)" & Err.Number & ":" & Err.Description
    End Function
    '
    Public Function Text(ByVal sFileName As String) As String
        On Error GoTo Err_L0

        Dim sTexte As String, sMotif As String, xKeys As List(Of String)

        Kernel.Log("[DATETIME] " & "SdTi.Text(""{0}""", sFileName)

        sTexte = ""
        sMotif = ""
        xKeys = New List(Of String)

        If SdIFilter("", sFileName, sTexte, xKeys, sMotif, True) Then
            Dim sSupp As String = "" : If (sTexte.Length > 50) Then sSupp = "[...]"
            Kernel.Log("--- " & "OK : sTexte.length={0}, ""{1}{2}""", sTexte.Length, Left(sTexte, 50), sSupp)
            Return sTexte
        Else
            Kernel.Log("*** " & "Text Erreur : {0}", sMotif)
            Return "erreur # (c)" & sMotif
        End If

Err_L0:
        Kernel.Log("*** " & "Text Exception #{0}: {1}", Err.Number, Err.Description)
        Return "erreur # (d)" & Err.Number & ":" & Err.Description
    End Function

    ' sFilter, exemple: "Acrobat (*.pdf)|*.pdf"
    ' avec 2 filters: "Acrobat (*.pdf)|*.pdf|Word (*.doc)|*.doc"
    Public Function SelectFile(Optional sFilter As String = "") As String
        On Error GoTo Err_L0

        Dim ofd As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        ofd.InitialDirectory = ""
        ' An empty filter falls back to PDF, Word, Excel and all files, and FilterIndex 1
        ' preselects the first pair.
        If sFilter = "" Then sFilter = "Acrobat (*.pdf)|*.pdf|Word (*.doc)|*.doc|Excel (*.xls)|*.xls|All files (*.*)|*.*"
        ofd.Filter = sFilter
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True

        If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return ofd.FileName
        End If

        ' Cancelling the dialog yields an empty string, which differs from the "erreur #" text
        ' produced by the handler.
        Return ""

Err_L0:
        Return "erreur #" & Err.Number & ":" & Err.Description
    End Function
    '
    Public Function Version() As String
        Dim xVersion As PelderenVersion = New PelderenVersion
        Return xVersion.version

    End Function
    '
    Public Function SetLogName(ByVal sLogName As String) As String
        Kernel.SetLogName(sLogName, False)
        Return ""
    End Function

End Class
