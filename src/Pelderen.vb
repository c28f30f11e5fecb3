' Writes timestamped log lines to a file, and pulls plain text out of documents through the
' Windows IFilter COM components registered for their extension. LogBook formats each line,
' expands date and stopwatch tokens and appends the result to the file named by SetLogName.
' IFilterLoader follows the registry from the file extension to a persistent handler, then to a
' filter CLSID and its DLL, and builds an initialised IFilter bound to the file. Along the way it
' records every registry read and the reason for any failure. IFilterReader presents that filter
' as a TextReader and keeps any text that overflows a caller's request. Misc wraps two Windows
' helpers.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text

''' <summary>
''' Each instance writes to its own file, reopened in append mode for every line.
''' </summary>
Public Class LogBook
Dim m_sLogName As String = ""
Dim m_bDebug As Boolean = false
''' <summary>
''' When True, a header naming m_sLogBase goes before the next written line if that base differs
''' from the last one logged.
''' </summary>
Public m_bLogBase As Boolean = false
Dim m_sLogBase As String = ""
Dim m_sLogBaseLogged As String = ""
''' <summary>
''' Holds the Date default until the first line is written, so the first LogIfOlderThan call sees a
''' very large gap and logs.
''' </summary>
Dim m_dLastLog As Date
''' <summary>
''' Five stopwatch slots, numbered 0 to 4. In m_dFin, 1/1/1900 means the slot has not been stopped
''' since its last START.
''' </summary>
Dim m_dDeb() As Date = {#1/1/1900#, #1/1/1900#, #1/1/1900#, #1/1/1900#, #1/1/1900#}
Dim m_dFin() As Date = {#1/1/1900#, #1/1/1900#, #1/1/1900#, #1/1/1900#, #1/1/1900#}
''' <summary>
''' Matches tokens such as [START], [STOP3] or [DELAY2]; a token with no number uses slot 0.
''' </summary>
Dim m_reChrono As New System.Text.RegularExpressions.Regex("\[(?<verb>START|STOP|DELAY)(?<n>\d*)\]")

    Sub New()
    End Sub
    ''' <summary>
    ''' An empty name keeps the current file, but bDebug is overwritten on every call, so
    ''' SetLogName("", True) only turns on debug echo.
    ''' </summary>
    Public Sub SetLogName(Optional sLogName As String = "", Optional bDebug As Boolean = False)
        m_bDebug = bDebug
        If sLogName = "" Then
        Else 
            m_sLogName = sLogName
        End If
    End Sub
    ''' <summary>
    ''' An empty base only turns headers off and keeps both stored bases, so re-enabling with the
    ''' base last logged writes no new header.
    ''' </summary>
    Public Sub SetLogBase(Optional ByVal sLogBase As String = "")
        If sLogBase = "" Then
            m_bLogBase = False
        Else
            m_bLogBase = true
            m_sLogBase = sLogBase
        End If
    End Sub
    Public Sub Log(ByVal sFmt As String, ByVal ParamArray xArg() As Object)
        ' Calling with defaults leaves an empty name empty and clears debug echo, so with no file
        ' configured the line is dropped.
        If m_sLogName = "" Then SetLogName()
        If m_sLogName = "" Then Exit Sub
        ' A Static local in an instance method, so each LogBook keeps its own last line across
        ' calls.
        Static s_sLastLine As String = "xxx"

        ' Arguments are formatted first, so tokens inside arguments are expanded too, and literal
        ' braces in sFmt must be doubled for String.Format.
        Dim sLine As String = String.Format(sFmt, xArg)
        ' Each token uses the current culture's general, short-date or short-time pattern and
        ' reads the clock separately.
        sLine = sLine.Replace("[DATETIME]", Date.Now.ToString("G") )
        sLine = sLine.Replace("[DATE]", Date.Now.ToString("d") )
        sLine = sLine.Replace("[TIME]", Date.Now.ToString("t") )

        ' chronos
        Dim mc As System.Text.RegularExpressions.MatchCollection = m_reChrono.Matches(sLine)
        ' Tokens are handled in order of appearance. Example: "[START1]load", then "took [DELAY1]
        ' s" 2.5 seconds later, store slot 1's start and write "load", then "took 2.50 s".
        For Each m As System.Text.RegularExpressions.Match In mc
            Dim sChrono As String = m.Groups("n").Value
            Dim n As Integer = 0
            If sChrono <> "" Then n = CInt(sChrono)
            ' A token for a slot above 4 is skipped and stays in the line as typed.
            If n > 4 Then Continue For
            Dim sVerb As String = m.Groups("verb").Value
            If sVerb = "START" Then
                m_dDeb(n) = Now
                ' Restarting clears the stop time, so a DELAY before the next STOP measures up to
                ' the moment of that DELAY.
                m_dFin(n) = #1/1/1900#
                sLine = sLine.Replace(m.Value, "" )
            ElseIf sVerb = "STOP" Then
                m_dFin(n) = Now
                sLine = sLine.Replace(m.Value, "" )
            ElseIf sVerb = "DELAY" Then
                ' Without a STOP, the current time is stored as the stop, so later DELAYs on this
                ' slot give the same figure until a new START or STOP.
                If m_dFin(n) = #1/1/1900# Then m_dFin(n) = Now
                ' Seconds with two decimals; a slot never started counts from 1/1/1900.
                sLine = sLine.Replace(m.Value, (m_dFin(n)- m_dDeb(n)).TotalSeconds.ToString("0.00") )
            End If
            ' A line made only of chronometer tokens becomes empty and is not written, so a clock
            ' can be started or stopped silently.
            If sLine = "" Then Exit Sub
        Next m
        If sLine = s_sLastLine and sLine = "" Then Exit Sub
        s_sLastLine = sLine
        Dim sBase As String = ""
        ' The header is written once for each change of base, preceded by a blank line.
        If m_bLogBase and m_sLogBase <> m_sLogBaseLogged Then
            sBase = Date.Now.ToString("G") & " BASE : " & m_sLogBase & " ================================================================"
            m_sLogBaseLogged = m_sLogBase
        End If
        ' Creates the file if needed; it is opened and closed for every line.
        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(m_sLogName, True)
        If sBase <> "" Then
            sw.WriteLine("")
            sw.WriteLine(sBase)
        End If
        sw.WriteLine(sLine)
        sw.Close()
        ' The echo goes to debugger output and is not a substitute for the file.
        If m_bDebug Then Debug.Write(sLine & vbNewLine)
        ' Only written lines move this time, so dropped lines do not restart the LogIfOlderThan
        ' interval.
        m_dLastLog = Date.Now
    End Sub
    Public Sub LogIfOlderThan(ByVal iMinutes As Integer, ByVal sFmt As String, ByVal ParamArray xArg() As Object)
    ' Log si la dernière ligne logguée date de plus de iMinutes
        If Now.Subtract(m_dLastLog).TotalMinutes > iMinutes Then
            Log(sFmt, xArg)
        End If
    End Sub

End Class


''' <summary>
''' Motif holds the latest failure text, and RegKey gathers one entry per registry read; both
''' persist from one LoadIFilter call to the next.
''' </summary>
Public Class IFilterLoader
    'Voir article ici : http://www.codeproject.com/Articles/31149/IFilter-Reader-for-NET

    Dim m_sFileName As String
    Dim m_sExtension As String
    Dim m_sDocType As String
    Dim m_sDocTypeClass As String
    Dim m_sContentType As String
    Dim m_sContentTypeExt As String
    Dim m_sPhandler As String
    Dim m_sDll As String
    Dim m_sPeradreg As String
    ''' <summary>
    ''' A successful load leaves this untouched, so an earlier failure text remains readable.
    ''' </summary>
    Dim m_sMotifErr As String = ""
    Dim m_iFilter As IFilter
    ''' <summary>
    ''' Entries read "reason, key#value-name : value" or end in the unknown-key marker; no method of
    ''' this class clears the list.
    ''' </summary>
    Dim m_sRegKey As New List(Of string)

    Public ReadOnly Property Motif As String
        Get
            Return m_sMotifErr
        End Get
    End Property
    Public ReadOnly Property RegKey As List(Of String)
        Get
            Return m_sRegKey
        End Get
    End Property

    ''' <summary>
    ''' Win32 entry points used to load the filter DLL straight into this process rather than
    ''' through ordinary COM activation.
    ''' </summary>
    Private Declare Function LoadLibrary Lib "kernel32.dll" Alias "LoadLibrary" (ByVal lpFileName As String) As IntPtr
    Private Declare Function FreeLibrary Lib "kernel32.dll" (ByVal hModule As IntPtr) As Boolean
    ''' <summary>
    ''' Ansi because GetProcAddress accepts export names only as 8-bit strings.
    ''' </summary>
    Private Declare Ansi Function GetProcAddress Lib "kernel32.dll" Alias "GetProcAddress" (ByVal hModule As IntPtr, ByVal procName As String) As IntPtr

    ''' <summary>
    ''' Matches the DLL's exported DllGetClassObject, called through a function pointer with the
    ''' stdcall convention.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)> _
    Public Delegate Function DllGetClassObject (ByRef ClassId As Guid, ByRef InterfaceId As Guid,
                    <MarshalAs(UnmanagedType.Interface)> <Out()> ByRef ppunk As IClassFactory) As Integer

    ''' <summary>
    ''' Reads one value under HKEY_LOCAL_MACHINE, where an empty sName means the key's default
    ''' value, and records the outcome tagged with sReason. A missing key or value returns "", so
    ''' callers test for empty rather than Nothing.
    ''' </summary>
    Private Function ReadHKLM(ByVal sReason As String,  ByVal sKey As String,  ByVal sName As String) As String
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKey)
        If rk is Nothing Then
            m_sRegKey.Add(sReason & ", " & sKey & " : clé inconnue")
            Return ""
        End If
        Dim oReg As Object = rk.GetValue(sName)
        If oReg is Nothing Then
            If sName = "" Then
                m_sRegKey.Add( sReason & ", " & sKey & "#default : clé inconnue")
            Else
                m_sRegKey.Add( sReason & ", " & sKey & "#" & sName & " : clé inconnue")
            End If
            Return ""
        End If
        ' Values of any registry type come back as their ToString form.
        Dim sRet As String = oReg.ToString()
        If sName = "" Then
            m_sRegKey.Add(sReason & ", " & sKey & "#default : " & sRet)
        Else
            m_sRegKey.Add( sReason & ", " & sKey & "#" & sName & " : " & sRet)
        End If
        Return sRet
    End Function

    ''' <summary>
    ''' Returns Nothing so each failure point can store its reason and end LoadIFilter in one
    ''' Return.
    ''' </summary>
    Public Function SetMotif(ByVal sMotif As String) As IFilter
        m_sMotifErr = sMotif
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an initialised filter bound to the file, or Nothing with Motif set; the codes {1} to
    ''' {14} in the text show which step failed.
    ''' </summary>
    Public Function LoadIFilter(ByVal sFileName As String) As IFilter
        ' Names the stage reported by the Catch block; it changes only just before Init, so
        ' earlier exceptions are reported as INIT.
        Dim sPos As String = "LoadIFIlter.INIT"
        Dim iflags As IFILTER_FLAGS
        Try
            m_sFileName = sFileName
            If m_sFileName Is Nothing Then Return SetMotif("{1} le nom du fichier reçu n'est pas initialié.")
            ' Text after an embedded NUL is dropped: "a.doc" followed by NUL and "xyz" becomes
            ' "a.doc".
            Dim indexOf0 As Integer = m_sFileName.IndexOf(ChrW(0))
            If indexOf0 <> -1 Then
                m_sFileName = m_sFileName.Substring(0, indexOf0)
            End If
            If m_sFileName.Length = 0 Then Return SetMotif("{2} le nom du fichier reçu est vide.")
            If Not File.Exists(m_sFileName) Then Return SetMotif("{3} Le fichier " & m_sFileName & " n'existe pas[éç°ä].")
            ' The extension keeps its leading dot, such as ".docx", which is how keys under
            ' Software\Classes are named.
            m_sExtension = Path.GetExtension(m_sFileName)
            If m_sExtension.Length = 0 Then Return SetMotif("{4} Le fichier " & m_sFileName & " n'a pas d'extension.")

            'l'extension en premier dans le registre
            m_sPhandler = ReadHKLM("PersistentHandler[1]", "Software\Classes\" & m_sExtension & "\PersistentHandler", "")
            If m_sPhandler = "" Then
                'si le persistentHandler via l'extension ne marche pas on va aller vers le DOC / HKCR\.[ext] (Default) & "\CLSID" (Default) = m_sDocTypeClass
                m_sDocType = ReadHKLM("DocType", "Software\Classes\" & m_sExtension, "")
                If m_sDocType <> "" Then
                    m_sDocTypeClass = ReadHKLM("DocType/CLSID", "Software\Classes\" & m_sDocType & "\CLSID", "")
                    If m_sDocTypeClass <> "" Then
                        m_sPhandler = ReadHKLM("PersistentHandler[2]", "Software\Classes\" & m_sDocTypeClass & "\PersistentHandler", "")
                    End If
                End If
            End If
            
            If m_sPhandler = "" Then
                ' Third route: the extension's Content Type leads to the MIME database's preferred
                ' extension. Its handler is tried only when that extension differs from the
                ' file's, ignoring case, because the file's own extension was already tried.
                m_sContentType = ReadHKLM("ContentType", "Software\Classes\" & m_sExtension, "Content Type")
                If m_sContentType <> "" Then
                    m_sContentTypeExt = ReadHKLM("Extension", "Software\Classes\MIME\Database\Content Type\" & m_sContentType, "Extension")
                    If m_sContentTypeExt.ToLower <> m_sExtension.ToLower then
                        m_sPhandler = ReadHKLM("PersistentHandler[3]", "Software\Classes\" & m_sContentTypeExt & "\PersistentHandler", "")
                    End If
                End If
            End If
            If m_sPhandler = "" Then
                Return SetMotif("{5} l'extension " & m_sExtension & " est inconnue dans la base de registre")
            End If
            ' The handler lists its filter CLSID under a subkey named after the IFilter interface
            ' ID. The Wow6432Node retry finds entries written in the 32-bit registry view of
            ' 64-bit Windows.
            m_sPeradreg = ReadHKLM("iFilter", "Software\Classes\CLSID\" & m_sPhandler & "\PersistentAddinsRegistered\{89BCB740-6119-101A-BCB7-00DD010655AF}", "")
            If m_sPeradreg = "" Then m_sPeradreg = ReadHKLM("iFilter 32 si 64", "Software\Wow6432Node\Classes\CLSID\" & m_sPhandler & "\PersistentAddinsRegistered\{89BCB740-6119-101A-BCB7-00DD010655AF}", "")
            If m_sPeradreg = "" Then
                Return SetMotif("{6} le ""PersistentAddinsRegistered"" IFilter est inconnue dans la base de registre")
            End If
            ' The default value of InprocServer32 is the DLL path loaded below.
            m_sDll = ReadHKLM("InprocServer", "Software\Classes\CLSID\" & m_sPeradreg & "\InprocServer32", "")
            If m_sDll = "" Then m_sDll = ReadHKLM("InprocServer 32 si 64", "Software\Wow6432Node\Classes\CLSID\" & m_sPeradreg & "\InprocServer32", "")
            If m_sDll = "" Then
                Return SetMotif("{7} Impossible de localiser le DLL IFILTER pour l'extension " & m_sExtension & " dans la base de registre")
            End If

            ' The DLL is mapped into this process, so its bitness must match the process or
            ' LoadLibrary fails with code {8}.
            Dim hDll As IntPtr = LoadLibrary(m_sDll)
            If hDll = IntPtr.Zero Then
                Return SetMotif("{8} Impossible de charger la dll """ & m_sDll & """")
            End If
            Dim hSym As IntPtr = GetProcAddress(hDll, "DllGetClassObject")
            If hSym = IntPtr.Zero Then
                Return SetMotif("{9} Impossible de trouver l'adresse de la fonction ""DllGetClassObject()"" dans la dll """ & m_sDll & """")
            End If
            ' Wraps the raw export so it can be called like a .NET method.
            Dim oDllGetClassObject As DllGetClassObject = DirectCast(Marshal.GetDelegateForFunctionPointer(hSym, GetType(DllGetClassObject)), DllGetClassObject)
            ' New Guid throws FormatException if the registry value is not GUID text; the Catch
            ' block then reports it.
            Dim iClsId As New Guid(m_sPeradreg)
            Dim iClassFactoryId As New Guid("00000001-0000-0000-C000-000000000046")
            Dim iclassFactory As IClassFactory = Nothing
            ' The returned HRESULT is ignored; success is judged only by whether the factory came
            ' back set.
            oDllGetClassObject(iClsId, iClassFactoryId, iclassFactory)
            If iclassFactory Is Nothing Then
                Return SetMotif("{10} Impossible de charger la classFactory avec la """ & m_sDll & """")
            End If
            Dim iIFilterId As New Guid("89BCB740-6119-101A-BCB7-00DD010655AF")
            Dim iFilterObject As Object = Nothing
            iclassFactory.CreateInstance(Nothing, iIFilterId, iFilterObject)
            If iFilterObject Is Nothing Then
                Return SetMotif("{11} Impossible d'instancier le OIFILTER avec la """ & m_sDll & """")
            End If
            m_iFilter = CType(iFilterObject, IFilter)
            If m_iFilter Is Nothing Then
                Return SetMotif("{12} Impossible d'instancier le m_IFILTER avec la """ & m_sDll & """")
            End If
            ' Loading the file through IPersistFile binds the filter to it; mode 0 asks for read
            ' access.
            Dim iPersistFile As IPersistFile = CType(m_iFilter, IPersistFile)
            If iPersistFile Is Nothing Then
                Marshal.ReleaseComObject(m_iFilter)
                Return SetMotif("{13} Impossible d'instancier le m_PERSISTFILE avec la """ & m_sDll & """")
            End If
            iPersistFile.Load(m_sFileName, 0)

            ' Asks the filter to normalise paragraph marks, hyphens and spaces, keep hard line
            ' breaks, apply index attributes and allow values it owns.
            Dim iInit As IFILTER_INIT = IFILTER_INIT.CANON_PARAGRAPHS Or
                    IFILTER_INIT.HARD_LINE_BREAKS Or
                    IFILTER_INIT.CANON_HYPHENS Or
                    IFILTER_INIT.CANON_SPACES Or
                    IFILTER_INIT.APPLY_INDEX_ATTRIBUTES Or
                    IFILTER_INIT.FILTER_OWNED_VALUE_OK
            sPos = "LoadIFilter.m_iFilter.Init"
            ' Only S_OK counts as success; any other result releases the COM object instead of
            ' returning it half-initialised.
            If m_iFilter.Init(iInit, 0, IntPtr.Zero, iflags) = IFilterReturnCodes.S_OK Then Return m_iFilter
            Marshal.ReleaseComObject(m_iFilter)
            Return SetMotif("{14} Impossible d'initialiser le IFILTER avec la """ & m_sDll & """")
        Catch ex As Exception
            ' Any exception from registry access, COM calls or file loading becomes failure text
            ' with the stage and is not rethrown.
            Return SetMotif(sPos & vbNewLine & "Message=" & ex.Message  )
        End Try
    End Function


    ''' <summary>
    ''' The methods must stay in this order, because COM calls them by vtable position after the
    ''' three IUnknown methods.
    ''' </summary>
    <ComImport()> _
    <Guid("00000001-0000-0000-C000-000000000046")> _
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    <ComVisible(False)> _
    Public Interface IClassFactory
        ''' <summary>
        ''' pUnkOuter Nothing means no aggregation; riid chooses which interface comes back in
        ''' ppunk.
        ''' </summary>
        Sub CreateInstance(<MarshalAs(UnmanagedType.Interface)> pUnkOuter As Object,
                                ByRef riid As Guid,
                                <MarshalAs(UnmanagedType.Interface)> <Out()> ByRef ppunk As Object)
        Sub LockServer(ByVal fLock As Boolean)
    End Interface
End Class

''' <summary>
''' If loading failed in the constructor, Read returns 0 at once, and Motif and RegKey explain why.
''' </summary>
Public Class IFilterReader
    Inherits TextReader

    Dim m_filter As IFilter
    Dim m_loader As New IFilterLoader
    Dim m_bDone As Boolean
    Dim m_currentChunk As STAT_CHUNK
    ''' <summary>
    ''' True while m_currentChunk is a text chunk whose text may still be read.
    ''' </summary>
    Dim m_bCurrentChunkValid As Boolean
    ''' <summary>
    ''' Text fetched beyond what a Read call asked for; the next call returns it first.
    ''' </summary>
    Dim m_charsLeftFromLastRead As Char() = Nothing

    Public Sub New(ByVal sFileName As String)
        ' NET 4 requis : Une simple chaine, le nom d'un fichier surement car Adode ifilter ne marche pas. Le loader appelle directement l'IFilter du driver PHANDLER
        m_filter = m_loader.LoadIFilter(sFileName)
    End Sub

    ''' <summary>
    ''' Closing releases the COM filter through Dispose.
    ''' </summary>
    Public Overrides Sub Close()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_filter Is Nothing Then
            Marshal.ReleaseComObject(m_filter)
        End If
    End Sub

    Public ReadOnly Property Motif As String
        get
            return m_loader.Motif
        End Get
    End Property
    
    Public ReadOnly Property RegKey As List(Of String)
        get
            return m_loader.RegKey
        End Get
    End Property


    ''' <summary>
    ''' Fills buffer from iIndex with up to iCount characters and returns how many were written.
    ''' Leftovers come first, then text chunks in document order, and chunks carrying values rather
    ''' than text are skipped.
    ''' </summary>
    Public Overrides Function Read(ByVal buffer As Char(), ByVal iIndex As Integer, ByVal iCount As Integer) As Integer
        If m_filter Is Nothing Then Return 0
        Dim iRead As Integer
        Dim nDone As Integer = 0
        Dim charsRead As Integer = 0
        ' One call may span several chunks, ending when the request is full or the document is
        ' done.
        While Not m_bDone And charsRead < iCount
            ' Read chars left from last read, if any.
            If Not m_charsLeftFromLastRead Is Nothing Then
                ' Example: 50 leftover characters with 20 still wanted copies 20 and keeps the
                ' other 30.
                If m_charsLeftFromLastRead.Length < iCount - charsRead Then
                    iRead = m_charsLeftFromLastRead.Length
                Else
                    iRead = iCount - charsRead
                End If

                Array.Copy(m_charsLeftFromLastRead, 0, buffer, iIndex + charsRead, iRead)
                charsRead += iRead
                If iRead < m_charsLeftFromLastRead.Length Then
                    Dim newChars As Char() = New Char(m_charsLeftFromLastRead.Length - iRead - 1) {}
                    Array.Copy(m_charsLeftFromLastRead, iRead, newChars, 0, newChars.Length)
                    m_charsLeftFromLastRead = newChars
                Else
                    m_charsLeftFromLastRead = Nothing
                End If
                ' Loops again instead of fetching a chunk, because the leftovers may not have
                ' filled the request, and new text must not replace a tail kept for later.
                Continue While
            End If

            If Not m_bCurrentChunkValid Then
                Dim scResult As IFilterReturnCodes = m_filter.GetChunk(m_currentChunk)
                ' A chunk is read only if GetChunk succeeded and the chunk carries text; otherwise
                ' the next pass asks for another chunk.
                m_bCurrentChunkValid = ((scResult = IFilterReturnCodes.S_OK) And ((m_currentChunk.flags And CHUNKSTATE.CHUNK_TEXT) <> 0))
                If scResult = IFilterReturnCodes.FILTER_E_END_OF_CHUNKS Then
                    nDone = nDone + 1
                ElseIf scResult < 0 And scResult <> IFilterReturnCodes.FILTER_E_EMBEDDING_UNAVAILABLE And scResult <> IFilterReturnCodes.FILTER_E_LINK_UNAVAILABLE Then
                    ' Any other failure, such as a damaged file, ends the text; an embedding or a
                    ' link that cannot be read is only skipped.
                    m_bDone = True
                End If
                ' nDone counts end-of-chunks results within this call, and the reader is marked
                ' done at the second one.
                If nDone > 1 Then
                    m_bDone = True
                End If
            End If

            If m_bCurrentChunkValid Then
                ' At least 4096 characters are requested even for a small read; the surplus is
                ' kept for later calls.
                iRead = iCount - charsRead
                If iRead < 4096 Then
                    iRead = 4096
                End If

                ' New Char(iRead) allocates iRead + 1 elements, one more than the count passed to
                ' GetText.
                Dim tempBuffer As Char() = New Char(iRead) {}
                Dim sc As IFilterReturnCodes = m_filter.GetText(iRead, tempBuffer)
                If sc = IFilterReturnCodes.S_OK Or sc = IFilterReturnCodes.FILTER_S_LAST_TEXT Then
                    ' cch takes iRead as it stands after GetText.
                    Dim cch As Integer = iRead
                    ' Example: charsRead 20, iCount 100 and cch 300 give ichExtra 220. The last
                    ' 220 characters, from index 80, are kept, and the first 80 bring charsRead to
                    ' 100.
                    If cch + charsRead > iCount Then
                        Dim ichExtra As Integer = cch + charsRead - iCount
                        m_charsLeftFromLastRead = New Char(ichExtra - 1) {}

                        ' copy extra chars for later reads
                        Array.Copy(tempBuffer, cch - ichExtra, m_charsLeftFromLastRead, 0, ichExtra)
                        cch -= ichExtra
                    Else
                        m_charsLeftFromLastRead = Nothing
                    End If

                    Array.Copy(tempBuffer, 0, buffer, iIndex + charsRead, cch)
                    charsRead += cch
                End If

                ' After the last text of a chunk, or a failure to read it, the next pass fetches a
                ' new chunk.
                If sc = IFilterReturnCodes.FILTER_S_LAST_TEXT Or sc < 0 Then
                    m_bCurrentChunkValid = False
                End If
            End If
        End While

        ' Less than iCount only when the document has ended, the filter failed or no filter was
        ' loaded.
        Return charsRead
    End Function
End Class

''' <summary>
''' Two stateless helpers over Windows Forms and the process environment.
''' </summary>
Public Class Misc

    ''' <summary>
    ''' Keeps a long loop on the UI thread responsive; event handlers may run re-entrantly during
    ''' this call.
    ''' </summary>
    Public Sub DoEvents()
        ' Process Windows messages that are occurring in the message queue.
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' The account name only, without its domain.
    ''' </summary>
    Public Function GetUser() As string
    ' retourne le user retourné par windows.
        Return System.Environment.UserName
    End Function
End Class
