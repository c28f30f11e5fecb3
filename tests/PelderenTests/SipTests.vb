Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' A fresh copy of the "base" fixture tables is made for each test, so checkouts and renewals
''' written to disk never reach another test.
''' </summary>
Public Class SipTests
    Implements IDisposable

    ''' <summary>
    ''' A SIP2 date field, with 8 date digits, 4 spaces and 6 time digits, in the same shape the
    ''' regex in Sip replaces.
    ''' </summary>
    Private Const g_sDate As String = "20261216    101500"
    Private ReadOnly m_sBase As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly m_oSip As New CSip
    ''' <summary>
    ''' This is the due date the tests expect for a new loan or renewal: today plus 21 days, as
    ''' yyyyMMdd.
    ''' </summary>
    Private ReadOnly m_sRetour As String = Format(Now.AddDays(21), "yyyyMMdd")

    Public Sub New()
        ' "base" is resolved against the test's working directory, and its files are copied flat.
        For Each sFile As String In Directory.GetFiles("base")
            File.Copy(sFile, Path.Combine(m_sBase, Path.GetFileName(sFile)))
        Next
        ' "UL" comes back as the AO institution in answers, and "BUC" is the CP location the login
        ' tests send.
        m_oSip.Init(m_sBase, New SdpHost.SdpApplication(m_sBase), "UL", "BUC")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Free runs before the delete so the tables are released before their files are removed.
        m_oSip.Free()
        Directory.Delete(m_sBase, True)
    End Sub

    ''' <summary>
    ''' Sends a request with sequence 1 and its checksum; gives the answer with its date as
    ''' &lt;date&gt; and without its checksum and CR.
    ''' </summary>
    Private Function Sip(sRequest As String) As String
        ' Sequence 1 is always sent, and the AZ tag is appended before the checksum is computed,
        ' so the checksum covers "AZ" too.
        sRequest &= "AY1AZ"
        Dim sAnswer As String = m_oSip.TraiteMessage(sRequest & m_oSip.BuildChecksum(sRequest) & vbCr)
        ' Only answers ending in CR carry a checksum, which is 4 characters before the CR. The
        ' error texts tested in ChecksumAndSequenceErrorsAreRefused have neither and are returned
        ' unchanged.
        If sAnswer.EndsWith(vbCr) Then
            ' The answer's own checksum is checked against BuildChecksum over everything before
            ' it, so a wrong checksum fails the test here.
            Assert.Equal(m_oSip.BuildChecksum(sAnswer.Substring(0, sAnswer.Length - 5)), sAnswer.Substring(sAnswer.Length - 5, 4))
            sAnswer = sAnswer.Substring(0, sAnswer.Length - 5)
        End If
        ' Every date in the answer is masked, so expectations do not depend on the clock.
        Return Regex.Replace(sAnswer, "\d{8} {4}\d{6}", "<date>")
    End Function

    Private Function Row(sTable As String, sKey As String) As String
        ' Tables are tab-separated text files whose first column is the key. Without the trailing
        ' tab, key "200" would also match row "2001". The result is Nothing when no row matches.
        Return Array.Find(File.ReadAllLines(Path.Combine(m_sBase, sTable & ".txt")), Function(s) s.StartsWith(sKey & vbTab))
    End Function

    <Fact>
    Public Sub Login93ChecksThePassword()
        ' A right password gives "941", and a wrong one gives "940" plus a status message starting
        ' with "* ". The next line expects an unknown user to get "940" too.
        Assert.Equal("941AY1AZ", Sip("9300CNautomate|COsecret|CPBUC|"))
        Assert.Equal("940AY1AZ", Sip("9300CNautomate|COfaux|CPBUC|"))
        Assert.StartsWith("* ", m_oSip.GetMessage())
        Assert.Equal("940AY1AZ", Sip("9300CNpersonne|COsecret|CPBUC|"))
    End Sub

    <Fact>
    Public Sub AcsStatus99()
        Assert.Equal("98YYYYNN030003<date>2.00AOUL|BXYYYYYYYYYYYYYYYY|AY1AZ", Sip("9900302.00"))
    End Sub

    <Fact>
    Public Sub PatronStatus23GivesFlagsNameAndFine()
        ' Patron 1003 gets Y flags at status positions 1, 2 and 4. Patron 1004 also gets one at
        ' position 11 and owes 2.50, and its AO "BU" is echoed. Unknown patron 9999 gets BLN and
        ' empty AE and BV, and its empty AO is filled with "UL".
        Assert.Equal("24" & Space(14) & "001<date>AOUL|AA1001|AEMartin Claire|BLY|BV0.00|AY1AZ", Sip("23001" & g_sDate & "AOUL|AA1001|AC|AD1234|"))
        Assert.Equal("24YY Y" & Space(10) & "001<date>AOUL|AA1003|AEPetit Anne|BLY|BV0.00|AY1AZ", Sip("23001" & g_sDate & "AOUL|AA1003|AC|"))
        Assert.Equal("24YY Y      Y   001<date>AOBU|AA1004|AEDurand Marc|BLY|BV2.50|AY1AZ", Sip("23001" & g_sDate & "AOBU|AA1004|AC|"))
        Assert.Equal("24YY Y" & Space(10) & "001<date>AOUL|AA9999|AE|BLN|BV|AY1AZ", Sip("23001" & g_sDate & "AO|AA9999|AC|"))
    End Sub

    <Fact>
    Public Sub PatronInformation63CountsAndListsTheItems()
        ' The counts are 4 digits each: 0001 hold, 0001 overdue, 0002 charged, then zeros. The
        ' "YYY" summary asks for the AS, AT and AU item lists. With a blank summary on the next
        ' line, the same counts come back without lists.
        Assert.Equal("64" & Space(14) & "001<date>000100010002000000000000AOUL|AA1001|AEMartin Claire|BLY|BV0.00|AS2005|AT2003|AU2003|AU2004|AY1AZ",
                     Sip("63001" & g_sDate & "YYY       AOUL|AA1001|"))
        Assert.Equal("64" & Space(14) & "001<date>000100010002000000000000AOUL|AA1001|AEMartin Claire|BLY|BV0.00|AY1AZ", Sip("63001" & g_sDate & Space(10) & "AOUL|AA1001|"))
    End Sub

    <Fact>
    Public Sub Checkout11LendsTheCopy()
        ' "121NNY" means ok 1, renewal N, magnetic N, desensitize Y. The item row then reads "En
        ' prêt" with borrower 1005 and the due date.
        Assert.Equal("121NNY<date>AOUL|AA1005|AB2001|AJLes Misérables|AH" & m_sRetour & "|AF|AY1AZ", Sip("11YN" & g_sDate & g_sDate & "AOUL|AA1005|AB2001|AC|"))
        Assert.Equal("2001" & vbTab & "Les Misérables" & vbTab & "2001 : 843 HUG : A" & vbTab & "En prêt" & vbTab & "1005" & vbTab & m_sRetour & vbTab, Row("RsExemplaire", "2001"))
        ' A successful loan leaves a message that does not start with "* ", unlike the refusals.
        Assert.False(m_oSip.GetMessage().StartsWith("* "))
    End Sub

    <Theory>
    <InlineData("9999", "2001", "NO RESULT")>
    <InlineData("1002", "2001", "BLOCKED")>
    <InlineData("1003", "2001", "ACCOUNT EXPIRED")>
    <InlineData("1004", "2001", "NO LOAN")>
    <InlineData("1005", "2009", "NO RESULT")>
    <InlineData("1005", "2002", "NOT LOANABLE")>
    <InlineData("1005", "2003", "ON LOAN")>
    Public Sub Checkout11Refusals(sPatronId As String, sItemId As String, sScreen As String)
        Dim sBefore As String = File.ReadAllText(Path.Combine(m_sBase, "RsExemplaire.txt"))
        ' Every refusal has the same shape, "120NNN", an empty AH and the reason in AF. The next
        ' line expects the "* " message, and the line after that expects the items file to be
        ' unchanged.
        Assert.Matches("^120NNN<date>AOUL\|AA" & sPatronId & "\|AB" & sItemId & "\|AJ[^|]*\|AH\|AF" & sScreen & "\|AY1AZ$", Sip("11YN" & g_sDate & g_sDate & "AOUL|AA" & sPatronId & "|AB" & sItemId & "|AC|"))
        Assert.StartsWith("* ", m_oSip.GetMessage())
        Assert.Equal(sBefore, File.ReadAllText(Path.Combine(m_sBase, "RsExemplaire.txt")))
    End Sub

    <Fact>
    Public Sub Checkin09ClearsTheLoanAndAlertsOnAHold()
        ' Item 2004 holds a reservation by 1004 in its last column. The return sets alert Y,
        ' clears the loan and keeps the reservation, and AA names the borrower who had the item.
        Assert.Equal("101YNY<date>AOUL|AB2004|AQ843 SAI|AJLe Petit Prince|AA1001|AF|AY1AZ", Sip("09N" & g_sDate & g_sDate & "APBUC|AOUL|AB2004|AC|"))
        Assert.Equal("2004" & vbTab & "Le Petit Prince" & vbTab & "2004 : 843 SAI : A" & vbTab & "En rayon" & vbTab & vbTab & vbTab & "1004", Row("RsExemplaire", "2004"))
        Assert.Equal("101YNN<date>AOUL|AB2003|AQ843 ZOL|AJGerminal|AA1001|AF|AY1AZ", Sip("09N" & g_sDate & g_sDate & "AOUL|AB2003|AC|"))
        ' Returning 2003 a second time finds no loan, so the answer is "100NNN" with an empty AA
        ' and NO RESULT.
        Assert.Equal("100NNN<date>AOUL|AB2003|AQ843 ZOL|AJGerminal|AA|AFNO RESULT|AY1AZ", Sip("09N" & g_sDate & g_sDate & "AOUL|AB2003|AC|"))
        Assert.StartsWith("* ", m_oSip.GetMessage())
    End Sub

    <Fact>
    Public Sub Renew29MovesTheReturnDateOfTheBorrowersLoan()
        ' Item 2003 is lent to 1001, so renewing moves its due date to the expected date. Item
        ' 2004 is on loan to someone other than 1005, so it is refused with OTHER PATRON and keeps
        ' 20991231.
        Assert.Equal("301YNY<date>AOUL|AA1001|AB2003|AJGerminal|AH" & m_sRetour & "|AF|AY1AZ", Sip("29NN" & g_sDate & g_sDate & "AOUL|AA1001|AB2003|"))
        Assert.Contains(vbTab & "1001" & vbTab & m_sRetour & vbTab, Row("RsExemplaire", "2003"))
        Assert.Equal("300NNN<date>AOUL|AA1005|AB2004|AJLe Petit Prince|AH|AFOTHER PATRON|AY1AZ", Sip("29NN" & g_sDate & g_sDate & "AOUL|AA1005|AB2004|"))
        Assert.Contains(vbTab & "20991231" & vbTab, Row("RsExemplaire", "2004"))
    End Sub

    <Fact>
    Public Sub RenewAll65RenewsEveryLoanOfAnAllowedBorrower()
        ' "66100020000" means ok 1, renewed 0002, not renewed 0000, and BM lists the renewed
        ' items.
        Assert.Equal("66100020000<date>AOUL|BM2003|BM2004|AY1AZ", Sip("65" & g_sDate & "AOUL|AA1001|AC|"))
        Assert.Contains(vbTab & m_sRetour & vbTab, Row("RsExemplaire", "2004"))
        ' Blocking 1001 with an 01 message makes the next renew-all fail, "66000000002", and the
        ' same items move to the BN list.
        Sip("01N" & g_sDate & "AOUL|AA1001|AC|")
        Assert.Equal("66000000002<date>AOUL|BN2003|BN2004|AY1AZ", Sip("65" & g_sDate & "AOUL|AA1001|AC|"))
    End Sub

    <Fact>
    Public Sub Hold15WritesTheReservation()
        ' The reservation is written as the last column of the item's row. Borrower 1002, who is
        ' refused as BLOCKED in Checkout11Refusals, gets "160N".
        Assert.Equal("161Y<date>AOUL|AA1005|AB2001|AJLes Misérables|AY1AZ", Sip("15+" & g_sDate & "AOUL|AA1005|AB2001|"))
        Assert.EndsWith(vbTab & "1005", Row("RsExemplaire", "2001"))
        Assert.Equal("160N<date>AOUL|AA1002|AB2003|AJGerminal|AY1AZ", Sip("15+" & g_sDate & "AOUL|AA1002|AB2003|"))
    End Sub

    <Fact>
    Public Sub ItemInformation17GivesTheCirculationStatus()
        ' The circulation status is 03 for item 2001, 04 for item 2003 (which also has a due
        ' date), 08 for item 2005 and 01 for unknown item 2009, whose AJ, AH and AQ fields are
        ' empty.
        Assert.Equal("18030001<date>AB2001|AJLes Misérables|AH|AQ843 HUG|AY1AZ", Sip("17" & g_sDate & "AOUL|AB2001|"))
        Assert.Equal("18040001<date>AB2003|AJGerminal|AH20240115|AQ843 ZOL|AY1AZ", Sip("17" & g_sDate & "AOUL|AB2003|"))
        Assert.Equal("18080001<date>AB2005|AJMadame Bovary|AH|AQ843 FLA|AY1AZ", Sip("17" & g_sDate & "AOUL|AB2005|"))
        Assert.Equal("18010001<date>AB2009|AJ|AH|AQ|AY1AZ", Sip("17" & g_sDate & "AOUL|AB2009|AC|"))
    End Sub

    <Fact>
    Public Sub ItemStatusUpdate19()
        Assert.Equal("200<date>AB2001|AJLes Misérables|AY1AZ", Sip("19" & g_sDate & "AOUL|AB2001|AC|CHneuf|"))
    End Sub

    <Fact>
    Public Sub BlockPatron01ThenPatronEnable25()
        ' An 01 block is answered with a 24 patron status showing the Y flags of a blocked card,
        ' and the patron row gains the "O" column. The 25 enable answer on the next line clears
        ' both.
        Assert.Equal("24YY Y" & Space(10) & "000<date>AOUL|AA1001|AEMartin Claire|BLY|BV0.00|AY1AZ", Sip("01N" & g_sDate & "AOUL|ALcarte retenue|AA1001|AC|"))
        Assert.Contains(vbTab & "O" & vbTab, Row("RsEmprunteur", "1001"))
        Assert.Equal("26" & Space(14) & "000<date>AOUL|AA1001|AEMartin Claire|BLY|BV0.00|AY1AZ", Sip("25" & g_sDate & "AOUL|AA1001|AC|"))
        Assert.Contains(vbTab & vbTab & "0.00", Row("RsEmprunteur", "1001"))
    End Sub

    <Fact>
    Public Sub EndSession35()
        Assert.Equal("36Y<date>AOUL|AA1001|AY1AZ", Sip("35" & g_sDate & "AOUL|AA1001|"))
        Assert.Equal("36N<date>AOUL|AA9999|AY1AZ", Sip("35" & g_sDate & "AOUL|AA9999|"))
    End Sub

    <Fact>
    Public Sub FeePaid37ClearsTheFine()
        ' The BK transaction id is echoed, and the fine column is set to 0.00. For an unknown
        ' patron the answer is N with an empty BK.
        Assert.Equal("38Y<date>AOUL|AA1004|BKT42|AY1AZ", Sip("37" & g_sDate & "0100EURBV2.50|AOUL|AA1004|BKT42|"))
        Assert.EndsWith(vbTab & "0.00", Row("RsEmprunteur", "1004"))
        Assert.Equal("38N<date>AOUL|AA9999|BK|AY1AZ", Sip("37" & g_sDate & "0100EURBV2.50|AOUL|AA9999|"))
    End Sub

    <Fact>
    Public Sub AcsResend97GivesTheLastAnswerAgain()
        Dim sLast As String = m_oSip.TraiteMessage("9900302.00AY1AZ" & m_oSip.BuildChecksum("9900302.00AY1AZ") & vbCr)
        ' A 97 request returns the last answer again, checksum and CR included.
        Assert.Equal(sLast, m_oSip.TraiteMessage("97AZFEF5" & vbCr))
    End Sub

    <Fact>
    Public Sub ChecksumAndSequenceErrorsAreRefused()
        ' The error texts carry no checksum or CR, so Sip() would pass them through unchanged.
        Assert.Equal("Erreur : problème de checksum (lu 0000 calculé FCA4).", m_oSip.TraiteMessage("9900302.00AY2AZ0000" & vbCr))
        Assert.Equal("Erreur : impossible de lire le checksum.", m_oSip.TraiteMessage("9900302.00AY2" & vbCr))
        Assert.Equal("Erreur : impossible de déterminer le N° de séquence (lu x).", m_oSip.TraiteMessage("1720261216    101500AOUL|AB2001|AYxAZ0000" & vbCr))
    End Sub

    ''' <summary>
    ''' Writes the text to the stream as it is, or with its checksum and CR when it ends with AZ,
    ''' and gives the answer read.
    ''' </summary>
    Private Function Echange(oStream As NetworkStream, sRequest As String) As String
        ' Text without AZ, such as "XX" in CTcpAnswersOverTheLoopback, is written raw with no
        ' checksum or CR.
        If sRequest.EndsWith("AZ") Then sRequest &= m_oSip.BuildChecksum(sRequest) & vbCr
        ' The requests here are plain ASCII, so the string length equals the byte count.
        oStream.Write(Text.Encoding.ASCII.GetBytes(sRequest), 0, sRequest.Length)
        Dim aBuffer(1023) As Byte
        Return Text.Encoding.ASCII.GetString(aBuffer, 0, oStream.Read(aBuffer, 0, aBuffer.Length))
    End Function

    <Fact>
    Public Sub CTcpAnswersOverTheLoopback()
        Dim oTcp As New CTcp
        ' The server here is started on fixed port 16001, with the same base and the same "UL" and
        ' "BUC" values as CSip.Init.
        Assert.True(oTcp.InitConnection(16001, m_sBase, New SdpHost.SdpApplication(m_sBase), "UL", "BUC"))
        ' One client after another: the first closes its connection; the second sends a request
        ' of unknown type, which has no answer, then resets the connection; the third is served.
        For iClient As Integer = 1 To 3
            Using oClient As New TcpClient()
                oClient.Connect(IPAddress.Loopback, 16001)
                oClient.ReceiveTimeout = 10000
                Dim oStream As NetworkStream = oClient.GetStream()
                ' Sequence 0 is used here, and the trace later expects "Envoyé : 941AY0AZ".
                Assert.StartsWith("941", Echange(oStream, "9300CNautomate|COsecret|CPBUC|AY0AZ"))
                ' Borrower 1002 is refused (answer starting "120"), but the refusal still reaches
                ' the server's message log checked after the loop.
                If iClient = 1 Then Assert.StartsWith("120", Echange(oStream, "11YN" & g_sDate & g_sDate & "AOUL|AA1002|AB2001|AC|AY1AZ"))
                If iClient = 2 Then
                    oStream.Write(Text.Encoding.ASCII.GetBytes("XX" & vbCr), 0, 3)
                    ' The test waits until the server has logged the "XX" frame, so the next
                    ' request is not read in the same receive.
                    Threading.SpinWait.SpinUntil(Function() oTcp.GetTrames().Contains("Reçu : XX"), 10000)
                    Assert.StartsWith("98", Echange(oStream, "9900302.00AY1AZ"))
                    ' A zero linger timeout makes Dispose reset the connection instead of closing
                    ' it cleanly.
                    oClient.Client.LingerState = New LingerOption(True, 0)
                End If
            End Using
        Next
        Assert.Contains("Envoyé : 941AY0AZ", oTcp.GetTrames())
        Assert.Contains("<div class=""grand"">* Prêt 2001 à 1002", oTcp.GetMessages())
        oTcp.FreeConnection()
    End Sub

    <Fact>
    Public Sub EntriesKeepAValueGivenTwiceOnce()
        ' m_sEntrySeparator is shared state outside this class, so it is restored in Finally even
        ' when the assertion fails.
        m_sEntrySeparator = ";"
        Try
            ' The repeated "BUC" is dropped, and the first order of the values is kept.
            Assert.Equal({"BUC", "BUS"}, Entries("BUC;BUS;BUC").Cast(Of String)().ToArray())
        Finally
            m_sEntrySeparator = ""
        End Try
    End Sub

    <Fact>
    Public Sub SdpRsOnceWorksOnExactlyOneRecord()
        Dim oRs As New sdpRsOnce
        Assert.Equal("", oRs.Init(New SdpHost.SdpApplication(m_sBase), "RsExemplaire", m_sBase))
        Assert.True(IsNoResult(oRs.GetField("2009", "Titre")))
        ' A filter that matches several records is reported as too many results, not as the first
        ' match.
        Assert.True(IsToManyResult(oRs.GetField(F_CV("EtatDoc", "En rayon"), "Titre")))
        Assert.Equal("Germinal", oRs.GetField(F_prets_en_cours_par_code_barre("2003"), "Titre"))
        Dim sBefore As String = File.ReadAllText(Path.Combine(m_sBase, "RsExemplaire.txt"))
        ' SetField on record 2001 followed by UpdateClose on 2002 is refused with "¤-NOT ON THE
        ' RECORD". The change is not written, and the line after the next expects the file to be
        ' unchanged.
        Assert.Equal("", oRs.SetField("2001", "Titre", "Autre"))
        Assert.StartsWith("¤-NOT ON THE RECORD", oRs.UpdateClose("2002"))
        Assert.Equal("", oRs.SetField("2002", "Titre", "Autre"))
        Assert.Equal(sBefore, File.ReadAllText(Path.Combine(m_sBase, "RsExemplaire.txt")))
        ' "AddNew" stands in for a key to build a new record, which is only written by
        ' UpdateClose("AddNew") and can then be read back by its barcode.
        Assert.Equal("", oRs.SetField("AddNew", "Code barre objet", "2010"))
        Assert.Equal("", oRs.SetField("AddNew", "Titre", "Nouveau"))
        Assert.Equal("", oRs.UpdateClose("AddNew"))
        Assert.Equal("Nouveau", oRs.GetField("2010", "Titre"))
        Assert.True(oRs.Free())
    End Sub
End Class
