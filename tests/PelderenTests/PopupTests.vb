Imports System.Windows.Forms

''' <summary>
''' The tests run modal dialogs and drive them through WinForms timers, so they need a thread that
''' can pump messages.
''' </summary>
Public Class PopupTests

    ''' <summary>
    ''' Runs onShown once the modal dialog is up: a Timer started before the call ticks inside
    ''' the dialog's message loop.
    ''' </summary>
    Private Sub WhenShown(onShown As Action)
        ' A WinForms Timer ticks on the thread's message loop, and ShowDialog pumps that loop. The
        ' tick therefore fires while the modal dialog is up, about 300 ms after it is started.
        Dim oTimer As New Timer With {.Interval = 300}
        AddHandler oTimer.Tick, Sub()
                                    ' Stopping the timer first keeps onShown from running a second
                                    ' time if it pumps messages itself.
                                    oTimer.Stop()
                                    onShown()
                                End Sub
        oTimer.Start()
    End Sub

    <Fact>
    Public Sub NavigateShowsTheDialogUntilClosePopup()
        Dim oPopup As New SdPopup
        Dim oApp As New SdpHost.SdpApplication("/base/sdp")
        Dim oBox As New Object
        Dim sSeen As String = ""
        ' Dimension takes the height first: (300, 400) yields a 400-wide, 300-high window, as the
        ' asserted "400x300" shows.
        oPopup.Dimension(300, 400)
        WhenShown(Sub()
                      sSeen = oPopup.Visible & " " & oPopup.Text & " " & oPopup.Width & "x" & oPopup.Height & " " & oPopup.FormBorderStyle.ToString() & " " &
                              (oPopup.wb.ObjectForScripting Is oPopup.oFromSdp) & " " & (oPopup.oFromSdp.Application Is oApp) & " " & (oPopup.oFromSdp.Boxes Is oBox)
                      oPopup.ClosePopup()
                  End Sub)
        ' Navigate blocks while the dialog is shown, so sSeen is only read after ClosePopup has
        ' run inside the tick.
        oPopup.Navigate("about:blank", "Catalogue", oApp, oBox, "fenêtre")
        Assert.Equal("True Catalogue 400x300 SizableToolWindow True True True", sSeen)
        ' After closing, the scripting object keeps its path but has dropped the application,
        ' boxes, window and caller references.
        Assert.Equal("/base/sdp", oPopup.oFromSdp.sPath)
        Assert.Null(oPopup.oFromSdp.Application)
        Assert.Null(oPopup.oFromSdp.Boxes)
        Assert.Null(oPopup.oFromSdp.Window)
        Assert.Null(oPopup.oFromSdp.FormCaller)
    End Sub

    <Fact>
    Public Sub DimensionSetsTheBorderStyle()
        Dim oPopup As New SdPopup
        oPopup.Dimension(200, 250, FormBorderStyle.FixedDialog)
        Assert.Equal(FormBorderStyle.FixedDialog, oPopup.FormBorderStyle)
        oPopup.Dimension(200, 250)
        ' Calling Dimension again without a style keeps the style set earlier instead of restoring
        ' the default SizableToolWindow.
        Assert.Equal(FormBorderStyle.FixedDialog, oPopup.FormBorderStyle)
        Assert.Equal(250, oPopup.Width)
    End Sub

    <Fact>
    Public Sub SelectFileCancelledGivesEmpty()
        Dim sTitle As String = ""
        WhenShown(Sub()
                      ' The most recently opened form is taken as the file dialog, and closing it
                      ' counts as a cancel.
                      Dim oDialog As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                      sTitle = oDialog.Text
                      oDialog.Close()
                  End Sub)
        Assert.Equal("", New SdTi().SelectFile("Texte (*.txt)|*.txt"))
        Assert.Equal("Open", sTitle)
    End Sub
End Class
