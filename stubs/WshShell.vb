' Stands in for Windows' WScript.Shell where there is no COM. CreateObject("WScript.Shell") finds
' this class by its ProgId, and its shortcuts are written as plain text, one Name=value line each.
<ProgId("WScript.Shell")>
Public Class WshShell

    Public Function CreateShortcut(shortcutPath As String) As WshShortcut
        Return New WshShortcut(shortcutPath)
    End Function

End Class

Public Class WshShortcut

    Private ReadOnly ShortcutPath As String

    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property Description As String
    Public Property IconLocation As String

    Public Sub New(shortcutPath As String)
        Me.ShortcutPath = shortcutPath
    End Sub

    Public Sub Save()
        File.WriteAllLines(ShortcutPath, {
            "TargetPath=" & TargetPath,
            "WorkingDirectory=" & WorkingDirectory,
            "Description=" & Description,
            "IconLocation=" & IconLocation
        })
    End Sub

End Class
