' The host's part, as one short example: it creates Pelderen's classes by name, as the host
' application does through COM, and calls them, one command per job.
Module Program
    <STAThread()>
    Function Main(aArgs() As String) As Integer
        ' With no arguments sCommand is "", which falls to Case Else, prints the usage and returns
        ' 2.
        Dim sCommand As String = If(aArgs.Length > 0, aArgs(0), "")
        Select Case sCommand
            Case "marc"
                Dim oFichier As Object = CreateObject("Pelderen.MarcFichier")
                ' The reader is chosen by the input file's extension, lowered so ".TXT" matches
                ' too, and any other extension such as ".mrc" goes to Load; both aArgs(1) and
                ' aArgs(2) must be given.
                Select Case IO.Path.GetExtension(aArgs(1)).ToLower()
                    Case ".txt" : oFichier.LoadTxt(aArgs(1))
                    Case ".xml" : oFichier.LoadXml(aArgs(1))
                    Case Else : oFichier.Load(aArgs(1))
                End Select
                Select Case IO.Path.GetExtension(aArgs(2)).ToLower()
                    Case ".txt" : oFichier.SaveTxt(aArgs(2))
                    Case ".xml" : oFichier.SaveXml(aArgs(2))
                    Case ".htm" : oFichier.SaveHtm(aArgs(2))
                    Case Else : oFichier.Save(aArgs(2))
                End Select
                ' Count is read after saving, so it reports the records that were loaded from the
                ' input.
                Console.WriteLine(oFichier.Count & " notice(s) : " & aArgs(1) & " -> " & aArgs(2))
            Case "sip"
                Dim oTcp As Object = CreateObject("Pelderen.CTcp")
                ' aArgs(2) serves both as the base and as the folder where the SdpApplication
                ' keeps its table files; when InitConnection returns False, its messages are
                ' printed and the exit code is 1.
                If Not oTcp.InitConnection(CInt(aArgs(1)), aArgs(2), New SdpHost.SdpApplication(aArgs(2)), aArgs(3), aArgs(4)) Then
                    Console.WriteLine(oTcp.GetMessages())
                    Return 1
                End If
                Console.WriteLine("SIP2 sur le port " & aArgs(1) & " ; Entrée affiche les trames, q arrête")
                ' Frames and messages are printed before the quit test, so "q" or end of input
                ' (ReadLine gives Nothing) shows them once more before FreeConnection.
                Do
                    Dim sLine As String = Console.ReadLine()
                    Console.WriteLine(oTcp.GetTrames())
                    Console.WriteLine(oTcp.GetMessages())
                    If sLine Is Nothing OrElse sLine = "q" Then Exit Do
                Loop
                oTcp.FreeConnection()
            Case "fulltext", "text"
                Dim oTi As Object = CreateObject("Pelderen.SdTi")
                If aArgs.Length > 2 Then oTi.SetLogName(aArgs(2))
                ' The optional third argument names the log; "text" calls Text and "fulltext"
                ' calls FullText.
                Console.WriteLine(If(sCommand = "text", oTi.Text(aArgs(1)), oTi.FullText(aArgs(1))))
            Case "version"
                Console.WriteLine(CreateObject("Pelderen.SdTi").Version())
            Case "user"
                Console.WriteLine(CreateObject("Pelderen.Misc").GetUser())
            Case "pdf"
                Dim oXfa As Object = CreateObject("Pelderen.SdXfaCom")
                ' An unknown pdf sub-command prints nothing and still returns 0.
                Select Case aArgs(1)
                    Case "field" : Console.WriteLine(oXfa.GetField(aArgs(2), aArgs(3)))
                    Case "xfa" : Console.WriteLine(oXfa.GetFieldXfa(aArgs(2), aArgs(3)))
                    Case "xml" : Console.WriteLine(oXfa.GetXfaWithoutImage(aArgs(2)))
                    Case "status" : Console.WriteLine(oXfa.PsiFormStatus(aArgs(2)))
                    Case "po" : Console.WriteLine(oXfa.PsiFormAlonePO(aArgs(2)))
                    Case "version" : Console.WriteLine(oXfa.Version())
                End Select
            Case "popup"
                Dim oPopup As Object = CreateObject("Pelderen.SdPopup")
                ' Dimension is called only when both height and width are given, and the border
                ' defaults to -1 when it is absent.
                If aArgs.Length > 4 Then oPopup.Dimension(CInt(aArgs(3)), CInt(aArgs(4)), If(aArgs.Length > 5, CInt(aArgs(5)), -1))
                oPopup.Navigate(aArgs(1), aArgs(2), New SdpHost.SdpApplication(Environment.CurrentDirectory), Nothing, Nothing)
                Console.WriteLine(oPopup.oFromSdp.sPath)
            Case "selectfile"
                Console.WriteLine(CreateObject("Pelderen.SdTi").SelectFile(If(aArgs.Length > 1, aArgs(1), "")))
            Case Else
                ' Exit codes: 0 when the command ran, 1 when the SIP2 connection could not be
                ' opened, 2 for an unknown command.
                Console.Error.WriteLine("commandes : marc <entrée> <sortie> | sip <port> <base> <institution> <centre> | fulltext|text <fichier> [journal] | version | user" & _
                                        " | pdf field|xfa|xml|status|po|version <fichier> [nom ou xpath] | popup <url> <titre> [hauteur largeur [bordure]] | selectfile [filtre]")
                Return 2
        End Select
        Return 0
    End Function
End Module
