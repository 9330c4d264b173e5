Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Security.AccessControl
Imports System.Security.Permissions

<RunInstaller(True)> _
Public Class CustomInstaller
    Inherits Installer

    ''' <summary>
    ''' Container created by InitializeComponent and released in Dispose; nothing else in this class
    ''' adds components to it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Subfolder name appended to the saved menu folder when building the removal shortcut's
    ''' folder, and again when Rollback and Uninstall delete it.
    ''' </summary>
    Private Const MENUBASE As String = "ContoGiusto"

    ' Overrides dispose to clean up the component list.
    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base installer is disposed even if disposing the container
        ' throws.
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        ' DP_TargetInfo={0}&{1}&{2}",
        ' {0}=Menu folder (from TargetName property of ShortcutSyncAction + MENUBASE),
        ' {1}=ProductCode, 
        ' {2}=TargetDir
        Try
            ' The limit of 3 keeps any extra '&' inside the third token: "M\&P&C:\\App\\" gives
            ' "M\", "P" and "C:\\App\\". A missing parameter or fewer than three tokens throws,
            ' which lands in the Catch below.
            Dim tokens() As String = Split(Context.Parameters("DP_TargetInfo").ToString, "&", 3, CompareMethod.Text)

            ' save state information
            stateSaver.Add("MenuFolder", tokens(0))
            stateSaver.Add("ProductCode", tokens(1))
            ' Doubled backslashes are collapsed, so "C:\\App\\" is saved as "C:\App\". Later code
            ' appends file names directly, so the value must keep its trailing separator.
            stateSaver.Add("TargetDir", tokens(2).Replace("\\", "\"))

        Catch ex As Exception
            MsgBox("Eccezione durante setup (Install): " & ex.Message, MsgBoxStyle.Critical, "Setup")
            ' Throwing from Install makes the install fail, and the framework then calls Rollback
            ' with the saved state.
            Throw New ApplicationException
        End Try
    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        ' Commit reads only the three keys that Install saved, so the two must agree on key names.
        MyBase.Commit(savedState)

        Try
            Dim DirSecurity As DirectorySecurity

            ' Crea chiave di registro
            Dim errMsg As String = ""
            ' The registry step runs first. If it reports failure, the exception skips both the
            ' shortcuts and the folder permission change.
            If Not CGSecurity.Registry.OnSetup(errMsg) Then
                Throw New ApplicationException(errMsg)
            End If

            ' Create shortcuts (best effort)

            CreateShortCut("Disinstalla", _
                               savedState("TargetDir").ToString, _
                               Environment.GetFolderPath(Environment.SpecialFolder.System) & "\msiexec", _
                               "/i " & savedState("ProductCode").ToString, _
                               Environment.GetFolderPath(Environment.SpecialFolder.System), _
                               savedState("TargetDir").ToString & "CGService.dll", _
                               7)

            ' The folder is MenuFolder plus MENUBASE plus a separator, so "C:\Menu\" becomes
            ' "C:\Menu\ContoGiusto\". The Boolean result of both calls is ignored, so a shortcut
            ' that cannot be created does not abort Commit.
            CreateShortCut("Rimuovi ContoGiusto", _
                                savedState("MenuFolder").ToString & MENUBASE & "\", _
                                Environment.GetFolderPath(Environment.SpecialFolder.System) & "\msiexec", _
                                "/i " & savedState("ProductCode").ToString, _
                                Environment.GetFolderPath(Environment.SpecialFolder.System), _
                                savedState("TargetDir").ToString & "CGService.dll", _
                                7)

            ' Setup security for installation folder
            DirSecurity = IO.Directory.GetAccessControl(savedState("TargetDir").ToString)      ' Get current status
            ' With ContainerInherit, ObjectInherit and PropagationFlags.None, the rule covers the
            ' folder itself plus every subfolder and file beneath it.
            Dim rule As New FileSystemAccessRule("Everyone", FileSystemRights.ReadAndExecute, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
            DirSecurity.AddAccessRule(rule)
            ' AddAccessRule merges the new rule into the ACL that was read above, so existing
            ' entries are kept.
            IO.Directory.SetAccessControl(savedState("TargetDir").ToString, DirSecurity)    ' Set new status

        Catch ex As Exception
            ' Rethrowing after the dialog makes the commit fail instead of completing silently.
            MsgBox("Eccezione durante setup (Commit): " & ex.Message, MsgBoxStyle.Critical, "Setup")
            Throw New ApplicationException
        End Try
    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        MyBase.Rollback(savedState)

        Try
            ' The existence checks keep a shortcut that was never created, for example because its
            ' folder was missing, from raising an error.
            If My.Computer.FileSystem.FileExists(savedState("TargetDir").ToString & "Disinstalla.lnk") Then
                My.Computer.FileSystem.DeleteFile(savedState("TargetDir").ToString & "Disinstalla.lnk")
            End If

            If My.Computer.FileSystem.FileExists(savedState("MenuFolder").ToString & MENUBASE & "\Rimuovi ContoGiusto.lnk") Then
                My.Computer.FileSystem.DeleteFile(savedState("MenuFolder").ToString & MENUBASE & "\Rimuovi ContoGiusto.lnk")
            End If

        Catch ex As Exception
            ' Errors here are only shown, not rethrown, so a failed deletion does not stop the
            ' rollback.
            MsgBox("Eccezione durante setup (Rollback): " & ex.Message, MsgBoxStyle.Critical, "Setup")
        End Try
    End Sub

    <SecurityPermission(SecurityAction.Demand)> _
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' Uses the same paths as Rollback, so both must change together if the shortcut names or
        ' folders change.
        MyBase.Uninstall(savedState)

        Try
            If My.Computer.FileSystem.FileExists(savedState("TargetDir").ToString & "Disinstalla.lnk") Then
                My.Computer.FileSystem.DeleteFile(savedState("TargetDir").ToString & "Disinstalla.lnk")
            End If

            If My.Computer.FileSystem.FileExists(savedState("MenuFolder").ToString & MENUBASE & "\Rimuovi ContoGiusto.lnk") Then
                My.Computer.FileSystem.DeleteFile(savedState("MenuFolder").ToString & MENUBASE & "\Rimuovi ContoGiusto.lnk")
            End If

        Catch ex As Exception
            ' As in Rollback, the error is reported but not rethrown, so uninstall continues.
            MsgBox("Eccezione durante setup (Uninstall): " & ex.Message, MsgBoxStyle.Critical, "Setup")
        End Try
    End Sub

    ' Short-cut creation function
    Private Function CreateShortCut(ByVal shortcutName As String, _
                                    ByVal creationDir As String, _
                                    ByVal targetFullpath As String, _
                                    ByVal targetArguments As String, _
                                    ByVal workingDir As String, _
                                    ByVal iconFile As String, _
                                    ByVal iconNumber As Integer) As Boolean

        ' These are untyped and late-bound, so the COM member calls below are resolved at run
        ' time.
        Dim shortcut, wsh
        Try
            ' The shortcut folder is never created here; a missing folder simply yields False.
            If Not IO.Directory.Exists(creationDir) Then
                Return False
            End If

            wsh = CreateObject("WScript.Shell")

            ' creationDir must end with a separator, because the name is appended directly.
            shortcut = wsh.CreateShortcut(creationDir & shortcutName & ".lnk")

            shortcut.TargetPath = targetFullpath
            shortcut.Arguments = targetArguments
            shortcut.WindowStyle = 1
            shortcut.Description = shortcutName
            shortcut.WorkingDirectory = workingDir

            ' The icon location is "file, index", e.g. "C:\App\CGService.dll, 7" for the calls in
            ' Commit.
            shortcut.IconLocation = iconFile & ", " & iconNumber

            shortcut.Save()

            ' The references are cleared on success only; on the error path they are left as they
            ' were.
            shortcut = Nothing
            wsh = Nothing

            Return True

        Catch ex As Exception
            ' Any COM or file error is reduced to False, and the caller does not inspect it.
            Return False
        End Try
    End Function

End Class
