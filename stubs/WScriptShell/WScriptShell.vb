' A stand-in for the Windows shell's "WScript.Shell" COM object, which can't be had here: there is
' no COM, and CreateObject("WScript.Shell") makes this class when its DLL lies beside the program.
' It has only the members that Setup.Create_ShortCut calls; Save writes the shortcut as plain text.

<System.Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class WshShell
    Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
        Return New WshShortcut(PathLink)
    End Function
End Class

Public Class WshShortcut
    Private ReadOnly PathLink As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property WindowStyle As Integer
    Public Property IconLocation As String

    Public Sub New(ByVal PathLink As String)
        Me.PathLink = PathLink
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(PathLink, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "WindowStyle=" & WindowStyle, "IconLocation=" & IconLocation})
    End Sub
End Class
