' Stores late-bound references to a host application, a box object, a window and the calling form,
' which Init sets together and Free sets back to Nothing.
Imports System.Runtime.InteropServices

<ComVisible(True)> Public Class ObjFromSdp
    ' Variables objFromScp 
    Public Application As Object = Nothing
    Public Boxes As Object = Nothing
    Public Window As Object = Nothing
    Public FormCaller As Form = Nothing
    Public sPath As String = ""

    Public Sub Init(SdpApp As Object, SdpBox As Object, SdpWin As Object, MyFormCaller As Form)
        ' Init datas objFromScp 
        Me.Application = SdpApp
        Me.Boxes = SdpBox
        Me.Window = SdpWin
        Me.FormCaller = MyFormCaller
        ' Read late-bound from the host at Init time. Free leaves it as it is, so it keeps the
        ' last path.
        Me.sPath = Me.Application.currentMenuPath

    End Sub

    Public Sub Free()
        ' Free datas objFromScp 
        Me.Application = Nothing
        Me.Boxes = Nothing
        Me.Window = Nothing
        Me.FormCaller = Nothing
    End Sub

End Class
