Imports Microsoft.Win32
Imports System.Text.RegularExpressions

''' <summary>
''' Each test writes its input files to its own temp directory, which Dispose removes.
''' </summary>
Public Class TextTests
    Implements IDisposable

    Private ReadOnly m_sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sDir, True)
    End Sub

    ''' <summary>
    ''' The text is written with the File.WriteAllText default, UTF-8 without a BOM, so accented
    ''' letters reach the filter as they are.
    ''' </summary>
    Private Function Fichier(sName As String, sText As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    <Fact>
    Public Sub FullTextAndTextGiveTheFilteredText()
        Dim oTi As New SdTi
        Dim sFile As String = Fichier("doc.txt", "Première ligne : « été », déjà!" & vbLf & "Deuxième   ligne;" & vbTab & " ça marche?" & vbLf)
        ' FullText collapses the run of spaces and the tab-plus-space into single spaces, but
        ' keeps line feeds and punctuation.
        Assert.Equal("Première ligne : « été », déjà!" & vbLf & "Deuxième ligne; ça marche?" & vbLf, oTi.FullText(sFile))
        ' Text keeps only words. Punctuation and guillemets go, each line feed becomes a space,
        ' and the result ends with one.
        Assert.Equal("Première ligne été déjà Deuxième ligne ça marche ", oTi.Text(sFile))
        ' Two thousand words make a text far longer than one 4096-character GetText, so FullText
        ' must join several reads.
        Dim sLong As String = String.Join(" ", Enumerable.Range(1, 2000).Select(Function(i) "mot" & i))
        Assert.Equal(sLong, oTi.FullText(Fichier("long.txt", sLong)))
        Assert.Equal(GetType(SdTi).Assembly.GetName().Version.ToString(), oTi.Version())
    End Sub

    <Fact>
    Public Sub LoaderGivesTheReasonOfAFailure()
        Dim sHandler As String = "{0B5F1F5E-7A2C-4C1B-9D0E-5E1D2C3B4AF1}"
        Dim sFilter As String = "{0B5F1F5E-7A2C-4C1B-9D0E-5E1D2C3B4AF2}"
        ' The ".bad" extension is registered under HKLM through a persistent handler and a filter
        ' whose InprocServer32 names a missing file, so creating these keys needs administrator
        ' rights.
        Registry.LocalMachine.CreateSubKey("Software\Classes\.bad\PersistentHandler").SetValue("", sHandler)
        Registry.LocalMachine.CreateSubKey("Software\Classes\CLSID\" & sHandler & "\PersistentAddinsRegistered\{89BCB740-6119-101A-BCB7-00DD010655AF}").SetValue("", sFilter)
        Registry.LocalMachine.CreateSubKey("Software\Classes\CLSID\" & sFilter & "\InprocServer32").SetValue("", Path.Combine(m_sDir, "absent.so"))
        Dim oLoader As New IFilterLoader
        ' Each failure leaves its code in Motif: {3} for a missing file, {4} for no extension, {5}
        ' for an unregistered extension, and {8} for a filter whose server file cannot be loaded.
        Assert.Null(oLoader.LoadIFilter(Path.Combine(m_sDir, "absent.txt")))
        Assert.StartsWith("{3} ", oLoader.Motif)
        Assert.Null(oLoader.LoadIFilter(Fichier("sans", "x")))
        Assert.StartsWith("{4} ", oLoader.Motif)
        Assert.Null(oLoader.LoadIFilter(Fichier("a.zzz", "x")))
        Assert.StartsWith("{5} ", oLoader.Motif)
        Assert.Null(oLoader.LoadIFilter(Fichier("a.bad", "x")))
        Assert.StartsWith("{8} ", oLoader.Motif)
        ' RegKey records the registry path and value the loader read last.
        Assert.Contains("InprocServer, Software\Classes\CLSID\" & sFilter & "\InprocServer32#default : " & Path.Combine(m_sDir, "absent.so"), oLoader.RegKey)

        Dim oTi As New SdTi
        Dim sLog As String = Path.GetTempFileName()
        oTi.SetLogName(sLog)
        ' Errors reach SdTi callers as "erreur #" texts with a letter per method and the loader's
        ' Motif code.
        Assert.StartsWith("erreur # (a){5} l'extension .zzz", oTi.FullText(Path.Combine(m_sDir, "a.zzz")))
        Assert.StartsWith("erreur # (c){3} Le fichier", oTi.Text(Path.Combine(m_sDir, "absent.txt")))
        ' The log gets the call with its argument, the registry key that failed, and a "***" line
        ' for the Text error.
        Dim sLines As String = File.ReadAllText(sLog)
        Assert.Contains("SdTi.FullText(""" & Path.Combine(m_sDir, "a.zzz") & """", sLines)
        Assert.Contains("* sRegKey ""PersistentHandler[1], Software\Classes\.zzz\PersistentHandler : clé inconnue""", sLines)
        Assert.Contains("*** Text Erreur : {3}", sLines)
    End Sub

    ''' <summary>
    ''' Reads the file through an IFilterReader, 10 characters a call, and adds each call's count
    ''' to aCounts.
    ''' </summary>
    Private Function LireParDix(sFile As String, aCounts As List(Of Integer)) As String
        Dim oReader As New IFilterReader(sFile)
        Dim aBuffer(9) As Char
        Dim sRead As String = ""
        Do
            ' Each call asks for at most 10 characters, and 0 means the end of the text.
            Dim n As Integer = oReader.Read(aBuffer, 0, 10)
            If n = 0 Then Exit Do
            aCounts.Add(n)
            sRead &= New String(aBuffer, 0, n)
        Loop
        oReader.Close()
        Return sRead
    End Function

    <Fact>
    Public Sub ReaderServesASmallBufferAcrossCalls()
        Dim sText As String = "abcdefghij klmnopqrst uvwxyz 0123"
        Dim aCounts As New List(Of Integer)
        Assert.Equal(sText, LireParDix(Fichier("court.txt", sText), aCounts))
        ' The 33 characters come back as three full buffers and a last call of 3.
        Assert.Equal({10, 10, 10, 3}, aCounts.ToArray())
        ' Past the 4096 characters of one GetText, the tail kept between calls is served whole.
        Dim sLong As String = String.Join(" ", Enumerable.Range(1, 1000).Select(Function(i) "mot" & i))
        Assert.Equal(sLong, LireParDix(Fichier("long.txt", sLong), New List(Of Integer)))
    End Sub

    ''' <summary>
    ''' A filter whose GetChunk gives the codes of m_aChunks in turn, with a text chunk, and whose
    ''' GetText gives m_iTexte, with the text "a" when that is the last text.
    ''' </summary>
    Private Class FiltreEssai
        Implements IFilter
        ''' <summary>
        ''' The fields are public so LireAvec can set them in an object initializer.
        ''' </summary>
        Public m_aChunks As New Queue(Of Integer)
        Public m_iTexte As Integer = IFilterReturnCodes.FILTER_S_LAST_TEXT

        Public Function Init(grfFlags As IFILTER_INIT, cAttributes As Integer, aAttributes As IntPtr, ByRef pdwFlags As IFILTER_FLAGS) As IFilterReturnCodes Implements IFilter.Init
            Return IFilterReturnCodes.S_OK
        End Function
        Public Function GetChunk(ByRef pStat As STAT_CHUNK) As IFilterReturnCodes Implements IFilter.GetChunk
            ' Every chunk is reported as text, so the reader always moves on to GetText.
            pStat.flags = CHUNKSTATE.CHUNK_TEXT
            ' Once the queued codes run out, the chunks end, which stops the reader.
            Return If(m_aChunks.Count > 0, m_aChunks.Dequeue(), IFilterReturnCodes.FILTER_E_END_OF_CHUNKS)
        End Function
        Public Function GetText(ByRef pcwcBuffer As Integer, awcBuffer() As Char) As IFilterReturnCodes Implements IFilter.GetText
            awcBuffer(0) = "a"c
            ' Only FILTER_S_LAST_TEXT returns the "a" with count 1. Every other code returns 0
            ' characters, so no text leaks out of a failed call.
            pcwcBuffer = If(m_iTexte = IFilterReturnCodes.FILTER_S_LAST_TEXT, 1, 0)
            Return m_iTexte
        End Function
        Public Function GetValue(ByRef PropVal As IntPtr) As IFilterReturnCodes Implements IFilter.GetValue
            Return IFilterReturnCodes.S_OK
        End Function
        Public Function BindRegion(ByRef origPos As FILTERREGION, ByRef riid As Guid, ByRef ppunk As Object) As IFilterReturnCodes Implements IFilter.BindRegion
            Return IFilterReturnCodes.S_OK
        End Function
    End Class

    ''' <summary>
    ''' Reads to the end, within 5 seconds, with the reader given a FiltreEssai in place of the
    ''' filter it found for no file.
    ''' </summary>
    Private Function LireAvec(aChunks As Integer(), iTexte As Integer) As String
        Dim oFiltre As New FiltreEssai With {.m_aChunks = New Queue(Of Integer)(aChunks), .m_iTexte = iTexte}
        Dim oReader As New IFilterReader(Path.Combine(m_sDir, "absent.txt"))
        ' The reader built for a missing file is given this filter through its private m_filter
        ' field, so no registered filter is needed.
        GetType(IFilterReader).GetField("m_filter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(oReader, oFiltre)
        ' Reading on another task with a 5-second Wait turns an endless loop in the reader into a
        ' failed assertion instead of a hung run.
        Dim oLecture As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(Function() oReader.ReadToEnd())
        Assert.True(oLecture.Wait(5000))
        Return oLecture.Result
    End Function

    <Fact>
    Public Sub ReaderEndsOnAFailureOfTheFilter()
        ' As a VB hex literal, &H80004005 becomes a negative Integer, which matches the failure
        ' HRESULT the filter returns.
        Const E_FAIL As Integer = &H80004005
        ' A failed GetChunk ends the text, a failed GetText ends its chunk, and an embedding that
        ' cannot be read is skipped.
        Assert.Equal("", LireAvec({E_FAIL}, IFilterReturnCodes.FILTER_S_LAST_TEXT))
        ' Both chunks succeed with code 0, but GetText fails each time, so each chunk is empty and
        ' the text is "".
        Assert.Equal("", LireAvec({0, 0}, E_FAIL))
        Assert.Equal("a", LireAvec({IFilterReturnCodes.FILTER_E_EMBEDDING_UNAVAILABLE, 0}, IFilterReturnCodes.FILTER_S_LAST_TEXT))
    End Sub

    <Fact>
    Public Sub LogBookStopwatchesTimeBetweenTags()
        Dim sLog As String = Path.Combine(m_sDir, "chrono.txt")
        Dim oLog As New LogBook
        oLog.SetLogName(sLog)
        oLog.Log("[START2]")
        Threading.Thread.Sleep(300)
        ' [DELAY2] is replaced by the seconds since [START2] with two decimals, at least 0.30
        ' after the sleep, and the test expects [START5] to stay in the written text.
        oLog.Log("etape [DELAY2] s [START5]")
        ' A line made only of tags, like "[START2]" and "[STOP]", writes nothing, which is why the
        ' file has two lines.
        oLog.Log("[STOP]")
        ' {0} is filled from the argument. [DELAY] gives its own time, and the test expects
        ' [DELAY2] to repeat the hundredths written on the first line.
        oLog.Log("fin {0} [DELAY] [DELAY2]", 1)
        Dim aLines() As String = File.ReadAllLines(sLog)
        Assert.Equal(2, aLines.Length)
        Assert.Matches("^etape 0\.[3-9]\d s \[START5\]$", aLines(0))
        Assert.Matches("^fin 1 \d+\.\d\d 0\.[3-9]\d$", aLines(1))
        Assert.Equal(Regex.Match(aLines(0), "0\.\d\d").Value, Regex.Match(aLines(1), "0\.\d\d$").Value)
    End Sub

    <Fact>
    Public Sub LogBookWritesTheBaseHeaderOncePerBase()
        Dim sLog As String = Path.Combine(m_sDir, "base.txt")
        Dim oLog As New LogBook
        oLog.SetLogName(sLog)
        oLog.SetLogBase("B1")
        oLog.Log("un")
        oLog.SetLogBase("B1")
        oLog.Log("deux")
        oLog.SetLogBase("B2")
        oLog.Log("trois")
        oLog.SetLogBase("")
        oLog.Log("quatre")
        Dim aLines() As String = File.ReadAllLines(sLog)
        ' Expected lines: a blank and a B1 header, "un", "deux", then a blank and a B2 header,
        ' "trois", "quatre". Setting B1 again adds no header, and clearing the base adds none.
        Assert.Equal(8, aLines.Length)
        Assert.Equal("", aLines(0))
        Assert.Matches(" BASE : B1 =+$", aLines(1))
        Assert.Equal({"un", "deux", ""}, aLines.Skip(2).Take(3).ToArray())
        Assert.Matches(" BASE : B2 =+$", aLines(5))
        Assert.Equal({"trois", "quatre"}, aLines.Skip(6).ToArray())
    End Sub

    <Fact>
    Public Sub LogIfOlderThanSkipsARecentLog()
        Dim sLog As String = Path.Combine(m_sDir, "vieux.txt")
        Dim oLog As New LogBook
        oLog.SetLogName(sLog)
        ' The first call always writes, because nothing has been logged yet.
        oLog.LogIfOlderThan(5, "premier")
        ' A second call within the 5 limit is skipped, while a limit of -1 on the next line always
        ' writes.
        oLog.LogIfOlderThan(5, "trop tôt")
        oLog.LogIfOlderThan(-1, "toujours")
        Assert.Equal({"premier", "toujours"}, File.ReadAllLines(sLog))
    End Sub
End Class
