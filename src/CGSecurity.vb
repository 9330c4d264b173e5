Namespace CGSecurity

    Public Class Registry

        Private Const PROGRAMKEY As String = "SOFTWARE\ContoGiusto"

        ' Crea la chiave di registro del programma
        Public Shared Function OnSetup(ByRef errMsg As String) As Boolean
            Try
                ' CreateSubKey also opens an existing key, so repeat calls succeed. Any failure,
                ' such as no write rights under LocalMachine, comes back as False with errMsg set.
                Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PROGRAMKEY).Close()
                Return True
            Catch ex As Exception
                errMsg = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
