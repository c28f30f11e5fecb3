''' <summary>
''' Modal popup exposed to COM. Navigate passes the caller's app, box and win objects, with the
''' form, to an ObjFromSdp that becomes wb's ObjectForScripting, then blocks in ShowDialog. On
''' closing, wb goes to about:blank and Free is called.
''' </summary>
<ComClass()> _
Public Class SdPopup

    Public oFromSdp As New ObjFromSdp

    ''' <summary>
    ''' An iBorderStyle of -1, the default, keeps the current border; other values are cast to
    ''' FormBorderStyle.
    ''' </summary>
    Sub Dimension(ByVal iHeight As Integer, ByVal iWidth As Integer, Optional ByVal iBorderStyle As Integer = (-1))
        Try
            Me.Height = iHeight
            Me.Width = iWidth
            If iBorderStyle <> (-1) Then Me.FormBorderStyle = CType(iBorderStyle, System.Windows.Forms.FormBorderStyle)
        Catch ex As Exception
            MsgBox("Erreur D: " & ex.ToString, MsgBoxStyle.Information, "Information")
        End Try
    End Sub

    Sub Navigate(ByVal sUrl As String, ByVal sTitle As String, ByVal app As Object, ByVal box As Object, ByVal win As Object)
        Try
            Me.Text = sTitle
            oFromSdp.Init(app, box, win, Me)
            wb.ObjectForScripting = oFromSdp
            wb.Navigate(sUrl)
            Me.ShowDialog()
        Catch ex As Exception
            MsgBox("Erreur N: " & ex.ToString, MsgBoxStyle.Information, "Information")
        End Try
    End Sub

    Public Sub ClosePopup()
        Me.Close()
    End Sub

    Private Sub SdPopup_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        wb.Navigate("about:blank")
        oFromSdp.Free()
    End Sub

End Class
