' The Windows Installer's part: calls CustomInstaller as the host does, keeping the state
' between install and rollback or uninstall in the target dir
Module Program

    Private Const STATEFILE As String = "CGData.InstallState"
    Private Const USAGE As String = "usage: install ""menu folder&product code&target dir"" | rollback <target dir> | uninstall <target dir>"

    ''' <summary>
    ''' Exit code 2 means there were not exactly two arguments or the verb is unknown. Exit code 1
    ''' means any exception was thrown, and 0 means success.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine(USAGE)
            Return 2
        End If
        Try
            Dim installer As New CustomInstaller()
            installer.Context = New InstallContext()
            Select Case args(0)
                Case "install"
                    ' The install argument is passed whole as DP_TargetInfo, and CustomInstaller
                    ' fills state from it, including the TargetDir key used below.
                    installer.Context.Parameters("DP_TargetInfo") = args(1)
                    Dim state As New Hashtable()
                    ' If Install throws, Rollback gets the partly filled state to undo what was
                    ' done. The rethrow then makes Main return 1 without writing any state file.
                    Try
                        installer.Install(state)
                    Catch
                        installer.Rollback(state)
                        Throw
                    End Try
                    ' The state is saved before Commit so that a later rollback or uninstall run
                    ' can load it from the target dir. CreateDirectory does nothing if the dir
                    ' already exists.
                    Directory.CreateDirectory(state("TargetDir").ToString)
                    Using file As Stream = IO.File.Create(Path.Combine(state("TargetDir").ToString, STATEFILE))
                        Dim formatter As New BinaryFormatter()
                        formatter.Serialize(file, state)
                    End Using
                    ' If Commit throws, Main returns 1 but the state file is already written, so
                    ' rollback can still use it.
                    installer.Commit(state)
                Case "rollback"
                    installer.Rollback(Load(args(1)))
                Case "uninstall"
                    installer.Uninstall(Load(args(1)))
                Case Else
                    Console.Error.WriteLine(USAGE)
                    Return 2
            End Select
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Reads back the Hashtable that install serialized into targetDir. A missing file throws, and
    ''' Main turns that into exit code 1.
    ''' </summary>
    Private Function Load(ByVal targetDir As String) As Hashtable
        Using file As Stream = IO.File.OpenRead(Path.Combine(targetDir, STATEFILE))
            Dim formatter As New BinaryFormatter()
            Return formatter.Deserialize(file)
        End Using
    End Function

End Module
