' Stand-in for the host application that loads Pelderen and owns its database. It is not the
' host: it keeps only what Pelderen calls (currentMenuPath and newRecordset), over table files in
' one folder.
Public Class SdpApplication
    Public currentMenuPath As String

    Public Sub New(sPath As String)
        currentMenuPath = sPath
    End Sub

    ''' <summary>
    ''' The table sName is the file sPath/sName.txt; sPass is not used.
    ''' </summary>
    Public Function newRecordset(sName As String, sPath As String, sPass As String) As SdpRecordset
        Return New SdpRecordset(IO.Path.Combine(sPath, sName & ".txt"))
    End Function
End Class
