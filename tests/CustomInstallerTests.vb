' CustomInstaller called as the Windows Installer calls it
Public Class CustomInstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Every test instance gets its own root through the GUID, so Dispose removes only that test's
    ''' files.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "CGData.Tests." & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Commit is expected to put the uninstall shortcut in the target dir and the other one in a
    ''' subfolder of the menu folder.
    ''' </summary>
    Private ReadOnly uninstallShortcut As String = Path.Combine(root, "target", "Disinstalla.lnk")
    Private ReadOnly menuShortcut As String = Path.Combine(root, "menu", "ContoGiusto", "Rimuovi ContoGiusto.lnk")

    Private Shared Function NewInstaller(ByVal targetInfo As String) As CustomInstaller
        Dim installer As New CustomInstaller()
        installer.Context = New InstallContext()
        ' Passing Nothing leaves DP_TargetInfo unset. This makes Install fail, while Rollback and
        ' Uninstall work from the saved state alone.
        If targetInfo IsNot Nothing Then installer.Context.Parameters("DP_TargetInfo") = targetInfo
        Return installer
    End Function

    ' Runs the call, closing the message boxes that it opens; returns the last box's caption
    Private Shared Function ClosingBoxes(ByVal action As Action) As String
        Dim caption As String = Nothing
        ' The tick only runs while a message loop is pumping, such as a modal box's loop. A call
        ' that opens no box therefore returns Nothing.
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           caption = box.Text
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return caption
    End Function

    ' Install and Commit into a new menu folder and target dir, as the host does
    Private Function Installed() As Hashtable
        Dim menu As String = Path.Combine(root, "menu") & "\"
        Dim target As String = Path.Combine(root, "target") & "\"
        Directory.CreateDirectory(menu & "ContoGiusto")
        Directory.CreateDirectory(target)
        Dim state As New Hashtable()
        ' The target ends in a double backslash; the install test below shows Install saves
        ' TargetDir with just one.
        Dim installer As CustomInstaller = NewInstaller(menu & "&{1234}&" & target & "\")
        installer.Install(state)
        ' Under Mono, Commit's last step (the folder's access rules) fails with a message box
        ClosingBoxes(Sub()
                         Try
                             installer.Commit(state)
                         Catch ex As ApplicationException
                         End Try
                     End Sub)
        Assert.True(File.Exists(uninstallShortcut))
        Assert.True(File.Exists(menuShortcut))
        Return state
    End Function

    <Fact>
    Public Sub InstallSavesMenuFolderProductCodeAndTargetDir()
        Dim state As New Hashtable()
        ' "C:\Programmi\ContoGiusto\\" is split off after the second ampersand and saved with a
        ' single trailing backslash.
        NewInstaller("C:\Menu\&{1234}&C:\Programmi\ContoGiusto\\").Install(state)
        Assert.Equal("C:\Menu\", state("MenuFolder"))
        Assert.Equal("{1234}", state("ProductCode"))
        Assert.Equal("C:\Programmi\ContoGiusto\", state("TargetDir"))
    End Sub

    <Fact>
    Public Sub InstallWithoutTargetInfoShowsItsBoxAndFails()
        ' Assert.Throws runs inside ClosingBoxes so that the box Install shows before failing gets
        ' closed and its caption recorded.
        Dim caption As String = ClosingBoxes(Sub() Assert.Throws(Of ApplicationException)(Sub() NewInstaller(Nothing).Install(New Hashtable())))
        Assert.Equal("Setup", caption)
    End Sub

    <Fact>
    Public Sub CommitMakesTheKeyAndBothShortcuts()
        ' The key is deleted first, with no error if it is absent, so the NotNull check proves
        ' Commit created it.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\ContoGiusto", False)
        Installed()
        Assert.NotNull(Registry.LocalMachine.OpenSubKey("SOFTWARE\ContoGiusto"))
        ' Save writes one Name=value line per property, so this checks the uninstall shortcut runs
        ' with /i and the product code.
        Assert.Contains("Arguments=/i {1234}", File.ReadAllLines(uninstallShortcut))
    End Sub

    <Fact>
    Public Sub RollbackRemovesBothShortcuts()
        ' A fresh installer with no parameters must undo everything from the Hashtable that
        ' Installed returns.
        NewInstaller(Nothing).Rollback(Installed())
        Assert.False(File.Exists(uninstallShortcut))
        Assert.False(File.Exists(menuShortcut))
    End Sub

    <Fact>
    Public Sub UninstallRemovesBothShortcuts()
        NewInstaller(Nothing).Uninstall(Installed())
        Assert.False(File.Exists(uninstallShortcut))
        Assert.False(File.Exists(menuShortcut))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also clears the menu and target folders that Installed created
        ' under root.
        If Directory.Exists(root) Then Directory.Delete(root, True)
    End Sub

End Class
