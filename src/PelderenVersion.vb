Option Explicit On
Option Strict On


''' <summary>
''' Reports the version of this library's assembly as a string.
''' </summary>
Public Class PelderenVersion


    '
    '   Get the version of this executable
    '
    Public ReadOnly Property version() As String
        Get
            Dim ex As Exception

            Try
                '
                '  First get the assembly version
                '
                Dim a As System.Reflection.Assembly

                ' The executing assembly is this library, not the COM host that loaded it.
                a = System.Reflection.Assembly.GetExecutingAssembly()

                '
                '  Now get the assembly name
                '
                Dim assblyNm As System.Reflection.AssemblyName
                assblyNm = a.GetName

                '
                '  Now get the assembly version
                '
                Dim ver As System.Version
                ver = assblyNm.Version

                '
                '  Now send it
                '
                Return ver.ToString

            Catch ex
                Return "0.0.0.0, " & ex.ToString

            End Try

        End Get

    End Property


End Class
