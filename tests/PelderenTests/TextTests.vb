Imports Microsoft.Win32
Imports System.Text.RegularExpressions

Public Class TextTests
    Implements IDisposable

    Private ReadOnly m_sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sDir, True)
    End Sub

    Private Function Fichier(sName As String, sText As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    <Fact>
    Public Sub FullTextAndTextGiveTheFilteredText()
        Dim oTi As New SdTi
        Dim sFile As String = Fichier("doc.txt", "Première ligne : « été », déjà!" & vbLf & "Deuxième   ligne;" & vbTab & " ça marche?" & vbLf)
        Assert.Equal("Première ligne : « été », déjà!" & vbLf & "Deuxième ligne; ça marche?" & vbLf, oTi.FullText(sFile))
        Assert.Equal("Première ligne été déjà Deuxième ligne ça marche ", oTi.Text(sFile))
        Dim sLong As String = String.Join(" ", Enumerable.Range(1, 2000).Select(Function(i) "mot" & i))
        Assert.Equal(sLong, oTi.FullText(Fichier("long.txt", sLong)))
        Assert.Equal(GetType(SdTi).Assembly.GetName().Version.ToString(), oTi.Version())
    End Sub

    <Fact>
    Public Sub LoaderGivesTheReasonOfAFailure()
        Dim sHandler As String = "{0B5F1F5E-7A2C-4C1B-9D0E-5E1D2C3B4AF1}"
        Dim sFilter As String = "{0B5F1F5E-7A2C-4C1B-9D0E-5E1D2C3B4AF2}"
        Registry.LocalMachine.CreateSubKey("Software\Classes\.bad\PersistentHandler").SetValue("", sHandler)
        Registry.LocalMachine.CreateSubKey("Software\Classes\CLSID\" & sHandler & "\PersistentAddinsRegistered\{89BCB740-6119-101A-BCB7-00DD010655AF}").SetValue("", sFilter)
        Registry.LocalMachine.CreateSubKey("Software\Classes\CLSID\" & sFilter & "\InprocServer32").SetValue("", Path.Combine(m_sDir, "absent.so"))
        Dim oLoader As New IFilterLoader
        Assert.Null(oLoader.LoadIFilter(Path.Combine(m_sDir, "absent.txt")))
        Assert.StartsWith("{3} ", oLoader.Motif)
        Assert.Null(oLoader.LoadIFilter(Fichier("sans", "x")))
        Assert.StartsWith("{4} ", oLoader.Motif)
        Assert.Null(oLoader.LoadIFilter(Fichier("a.zzz", "x")))
        Assert.StartsWith("{5} ", oLoader.Motif)
        Assert.Null(oLoader.LoadIFilter(Fichier("a.bad", "x")))
        Assert.StartsWith("{8} ", oLoader.Motif)
        Assert.Contains("InprocServer, Software\Classes\CLSID\" & sFilter & "\InprocServer32#default : " & Path.Combine(m_sDir, "absent.so"), oLoader.RegKey)

        Dim oTi As New SdTi
        Dim sLog As String = Path.GetTempFileName()
        oTi.SetLogName(sLog)
        Assert.StartsWith("erreur # (a){5} l'extension .zzz", oTi.FullText(Path.Combine(m_sDir, "a.zzz")))
        Assert.StartsWith("erreur # (c){3} Le fichier", oTi.Text(Path.Combine(m_sDir, "absent.txt")))
        Dim sLines As String = File.ReadAllText(sLog)
        Assert.Contains("SdTi.FullText(""" & Path.Combine(m_sDir, "a.zzz") & """", sLines)
        Assert.Contains("* sRegKey ""PersistentHandler[1], Software\Classes\.zzz\PersistentHandler : clé inconnue""", sLines)
        Assert.Contains("*** Text Erreur : {3}", sLines)
    End Sub

    <Fact>
    Public Sub ReaderServesASmallBufferAcrossCalls()
        Dim sText As String = "abcdefghij klmnopqrst uvwxyz 0123"
        Dim oReader As New IFilterReader(Fichier("court.txt", sText))
        Dim aBuffer(9) As Char
        Dim sRead As String = ""
        Dim aCounts As New List(Of Integer)
        Do
            Dim n As Integer = oReader.Read(aBuffer, 0, 10)
            If n = 0 Then Exit Do
            aCounts.Add(n)
            sRead &= New String(aBuffer, 0, n)
        Loop
        oReader.Close()
        Assert.Equal(sText, sRead)
        Assert.Equal({10, 10, 10, 3}, aCounts.ToArray())
    End Sub

    <Fact>
    Public Sub LogBookStopwatchesTimeBetweenTags()
        Dim sLog As String = Path.Combine(m_sDir, "chrono.txt")
        Dim oLog As New LogBook
        oLog.SetLogName(sLog)
        oLog.Log("[START2]")
        Threading.Thread.Sleep(300)
        oLog.Log("etape [DELAY2] s [START5]")
        oLog.Log("[STOP]")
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
        oLog.LogIfOlderThan(5, "premier")
        oLog.LogIfOlderThan(5, "trop tôt")
        oLog.LogIfOlderThan(-1, "toujours")
        Assert.Equal({"premier", "toujours"}, File.ReadAllLines(sLog))
    End Sub
End Class
