' Stand-in for the Windows Script Host Object Model (COM library IWshRuntimeLibrary), which
' this machine cannot load. Only the members that CreateShortCut calls are here. Save writes the
' shortcut as a text file: one "field=value" line for each field that was set.
Namespace Global.IWshRuntimeLibrary

    Public Interface IWshShortcut
        Property TargetPath As String
        Property WindowStyle As Integer
        Property Description As String
        Property WorkingDirectory As String
        Property IconLocation As String
        Property Arguments As String
        Sub Save()
    End Interface

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As Object
            Return New WshShortcut(PathLink)
        End Function
    End Class

    Public Class WshShortcut
        Implements IWshShortcut
        Private ReadOnly FullName As String
        Public Property TargetPath As String Implements IWshShortcut.TargetPath
        Public Property WindowStyle As Integer Implements IWshShortcut.WindowStyle
        Public Property Description As String Implements IWshShortcut.Description
        Public Property WorkingDirectory As String Implements IWshShortcut.WorkingDirectory
        Public Property IconLocation As String Implements IWshShortcut.IconLocation
        Public Property Arguments As String Implements IWshShortcut.Arguments

        Public Sub New(ByVal PathLink As String)
            FullName = PathLink
        End Sub

        Public Sub Save() Implements IWshShortcut.Save
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FullName))
            System.IO.File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "WindowStyle=" & WindowStyle,
                "Description=" & Description, "WorkingDirectory=" & WorkingDirectory,
                "IconLocation=" & IconLocation, "Arguments=" & Arguments})
        End Sub
    End Class

End Namespace
