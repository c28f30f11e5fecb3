''' <summary>
''' Gives the whole process one shared LogBook, forwarding each call unchanged. LogFalse and LogTrue
''' write the line and then return a fixed Boolean, so a caller can log and return in one statement.
''' Nothing reaches a file until SetLogName has supplied a non-empty name.
''' </summary>
Module Kernel
Dim m_KernelLog As New LogBook

    Public Sub SetLogName(Optional sLogName As String = "", Optional bDebug As Boolean = False)
        m_KernelLog.SetLogName(sLogName, bDebug)
    End Sub
    Public Sub Log(ByVal sFmt As String, ByVal ParamArray xArg() As Object)
        m_KernelLog.Log(sFmt, xArg)
    End Sub
    Public Function LogFalse(ByVal sFmt As String, ByVal ParamArray xArg() As Object) As Boolean
        m_KernelLog.Log(sFmt, xArg)
        Return False
    End Function
    Public Function LogTrue(ByVal sFmt As String, ByVal ParamArray xArg() As Object) As Boolean
        m_KernelLog.Log(sFmt, xArg)
        Return True
    End Function
    Public Sub LogIfOlderThan(ByVal iMinutes As Integer, ByVal sFmt As String, ByVal ParamArray xArg() As Object)
        m_KernelLog.LogIfOlderThan(iMinutes, sFmt, xArg)
    End Sub
    Public Sub SetLogBase(ByVal sLogBase As String)
        m_KernelLog.SetLogBase(sLogBase)
    End Sub


End Module
