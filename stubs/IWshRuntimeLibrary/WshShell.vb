' Stand-in for Windows Script Host (IWshRuntimeLibrary), which has no COM server here: only the members
' that the program calls. CreateObject("WScript.Shell") makes WshShellClass through its ProgId; a
' shortcut's Save writes a plain text file at the shortcut path holding target, icon and description.
Imports System.IO
Imports System.Runtime.InteropServices

Public Interface WshShell
    Function CreateShortcut(PathLink As String) As Object
End Interface

Public Interface WshShortcut
    Property TargetPath As String
    Property IconLocation As String
    Property Description As String
    Sub Save()
End Interface

<ProgId("WScript.Shell")>
Public Class WshShellClass
    Implements WshShell

    Public Function CreateShortcut(PathLink As String) As Object Implements WshShell.CreateShortcut
        Return New WshShortcutClass With {.FullName = PathLink}
    End Function
End Class

Public Class WshShortcutClass
    Implements WshShortcut

    Public FullName As String
    Public Property TargetPath As String Implements WshShortcut.TargetPath
    Public Property IconLocation As String Implements WshShortcut.IconLocation
    Public Property Description As String Implements WshShortcut.Description

    Public Sub Save() Implements WshShortcut.Save
        File.WriteAllLines(FullName, {TargetPath, IconLocation, Description})
    End Sub
End Class
