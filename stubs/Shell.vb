' Stand-in for the COM object WScript.Shell (there is no COM here): CreateObject("WScript.Shell")
' finds this class by its ProgId. Only the members that CGData calls; Save writes the shortcut
' as plain text, not in the Windows .lnk format.
<ProgId("WScript.Shell")> _
Public Class Shell

    Public Function CreateShortcut(ByVal path As String) As Shortcut
        Return New Shortcut(path)
    End Function

End Class

Public Class Shortcut

    Private ReadOnly fullName As String

    Public TargetPath As String
    Public Arguments As String
    Public WindowStyle As Integer
    Public Description As String
    Public WorkingDirectory As String
    Public IconLocation As String

    Public Sub New(ByVal path As String)
        fullName = path
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(fullName, New String() { _
            "TargetPath=" & TargetPath, _
            "Arguments=" & Arguments, _
            "WindowStyle=" & WindowStyle, _
            "Description=" & Description, _
            "WorkingDirectory=" & WorkingDirectory, _
            "IconLocation=" & IconLocation})
    End Sub

End Class
