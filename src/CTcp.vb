Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Public Class StateObject
    Public workSocket As Socket = Nothing
    Public Const BufferSize As Integer = 1024
    Public buffer() As Byte = New Byte(BufferSize) {}
    Public sb As New StringBuilder
End Class

Public Class CTcp
    Public allDone As New ManualResetEvent(False)
    Public m_qMessage As Queue = New Queue
    Private Const g_iMaxMessage = 100
    Public m_qTrame As Queue = New Queue
    Private Const g_iMaxTrame = 101
    Private m_oSip As New CSip
    Private m_skListener As Socket
    Private m_bStop As Boolean = False

    Public Function FreeConnection() As Boolean
        m_oSip.Free()
        GC.Collect()
        m_bStop = True
        allDone.Set()
        CloseConnection()
        Return True

    End Function

    Public Function GetMessages() As String
        Dim s As String = ""
        ' The socket callbacks add to the queues from other threads.
        SyncLock m_qMessage
            For Each vEntry As Object In m_qMessage
                Dim sEntry As String = vEntry.ToString

                Dim sClass As String = IIf(sEntry.StartsWith("* "), "grand", "petit")
                s &= "<div class=""" & sClass & """>" & sEntry & "</div>"
            Next
        End SyncLock
        If s = "" Then Return "Pas de message" & vbNewLine
        Return s
    End Function

    Public Function GetTrames() As String
        Dim s As String = ""
        SyncLock m_qTrame
            For Each vEntry As Object In m_qTrame
                s &= vEntry.ToString
            Next
        End SyncLock
        If s = "" Then Return "Pas de trame" & vbNewLine
        Return s
    End Function

    Public Function CloseConnection() As Boolean
        If m_skListener Is Nothing Then
            Return True
        End If
        Try
            m_skListener.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        Try
            m_skListener.Close()

        Catch ex2 As Exception
        End Try
        Return True

    End Function

    Public Function InitConnection(ByVal iPort As Integer, ByVal sPath As String, app As Object, sInstitutionId As String, sCentre As String) As Boolean
        m_oSip.Init(sPath, app, sInstitutionId, sCentre)
        Dim ipHostInfo As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
        Dim ipAddr As IPAddress = ipHostInfo.AddressList(0)
        Dim localEndPoint As New IPEndPoint(ipAddr, iPort)

        Dim sStep As String = ""
        Try
            sStep = "new socket"
            Trace.WriteLine(sStep)
            m_skListener = New Socket(ipAddr.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

            sStep = "bind"
            Trace.WriteLine(sStep)
            m_skListener.Bind(localEndPoint)

            sStep = "listen"
            Trace.WriteLine(sStep)
            m_skListener.Listen(5)

            sStep = "begin accept"
            Trace.WriteLine(sStep)
            m_skListener.BeginAccept(AddressOf AcceptCallback, m_skListener)
            Trace.WriteLine("FIN " & sStep)
        Catch ex As Exception
            Trace.WriteLine("EXCEPTION InitConnection")
            m_qMessage.Enqueue(sStep & vbNewLine)
            Return False
        End Try

        Return True

    End Function

    Public Sub AcceptCallback(ByVal ar As IAsyncResult)
        Try
            Trace.WriteLine("AcceptCallBack 1")
            Dim listener As Socket = CType(ar.AsyncState, Socket)
            Trace.WriteLine("AcceptCallBack 2")
            Dim handler As Socket = listener.EndAccept(ar)
            Trace.WriteLine("AcceptCallBack 3")

            ' One client at a time: ReadCallback closes its socket when it leaves.
            Do Until m_bStop Or Not handler.Connected
                allDone.Reset()
                Dim state As New StateObject
                state.workSocket = handler
                handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, _
                                     New AsyncCallback(AddressOf ReadCallback), state)

                allDone.WaitOne()
            Loop
            handler.Close()
            ' Then the next client is accepted, unless the server stops.
            If Not m_bStop Then listener.BeginAccept(AddressOf AcceptCallback, listener)
        Catch ex As Exception
            Trace.WriteLine("EXCEPTION AcceptCallback")
        End Try
    End Sub

    Public Sub ReadCallback(ByVal ar As IAsyncResult)
        Dim content As String = String.Empty

        Dim state As StateObject = CType(ar.AsyncState, StateObject)

        Dim handler As Socket = state.workSocket

        ' Read data from the client socket. 
        Dim bytesRead As Integer = 0
        Try
            bytesRead = handler.EndReceive(ar)
        Catch ex As Exception
            ' A reset connection is ended like a closed one, below.
        End Try

        If bytesRead > 0 Then
            ' There  might be more data, so store the data received so far.
            state.sb.Append(Encoding.ASCII.GetString(state.buffer, 0, bytesRead))

            ' Check for end-of-file tag. If it is not there, read 
            ' more data.
            content = state.sb.ToString
            If content.IndexOf(vbCr) > -1 Then
                ' All the data has been read from the 
                ' client.

                SyncLock m_qTrame
                    m_qTrame.Enqueue("    " & Format(Now, "hh:mm:ss") & " Reçu : " & content & vbNewLine)
                    Do While m_qTrame.Count > g_iMaxTrame
                        m_qTrame.Dequeue()
                    Loop
                End SyncLock

                Dim sData As String = m_oSip.TraiteMessage(content)
                If sData <> "" Then
                    Send(handler, sData)
                Else
                    ' No answer to send: the next request is awaited at once.
                    allDone.Set()
                End If
                SyncLock m_qMessage
                    m_qMessage.Enqueue(m_oSip.GetMessage)
                    Do While m_qMessage.Count > g_iMaxMessage
                        m_qMessage.Dequeue()
                    Loop
                End SyncLock

            Else
                ' Not all data received. Get more.
                handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, _
                                     New AsyncCallback(AddressOf ReadCallback), state)
            End If
        Else
            ' The client has closed or reset the connection: its socket is released and
            ' AcceptCallback waits for the next client.
            handler.Close()
            allDone.Set()
        End If
    End Sub

    Private Sub Send(ByVal skTalk As Socket, ByVal sData As String)
        ' Convert the string data to byte data using ASCII encoding.
        Dim byteData As Byte() = System.Text.Encoding.ASCII.GetBytes(sData)
        ' Begin sending the data to the remote device.
        skTalk.BeginSend(byteData, 0, byteData.Length, 0, _
                         New AsyncCallback(AddressOf SendCallback), skTalk)
        SyncLock m_qTrame
            m_qTrame.Enqueue("    " & Format(Now, "hh:mm:ss") & " Envoyé : " & sData & vbNewLine)
            Do While m_qTrame.Count > g_iMaxTrame
                m_qTrame.Dequeue()
            Loop
        End SyncLock

    End Sub

    Private Sub SendCallback(ByVal ar As IAsyncResult)
        ' Retrieve the socket from the state object.
        Dim handler As Socket = CType(ar.AsyncState, Socket)
        ' Complete sending the data to the remote device. A connection reset meanwhile closes the
        ' socket, so AcceptCallback moves on to the next client.
        Try
            handler.EndSend(ar)
        Catch ex As Exception
            handler.Close()
        End Try

        allDone.Set()
    End Sub 'SendCallback 
End Class
