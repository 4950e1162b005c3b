Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

' The forms run in the test output folder, which is laid out as Data\tools\GenerateFNIS_for_Users
' of a Data folder, so that their relative paths reach the files that Reset lays out around it.
Module Layout

    Public ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly DataFolder As String = Path.GetFullPath(Path.Combine(ProgramFolder, "..", ".."))
    ReadOnly Repository As String = Path.GetFullPath(Path.Combine(DataFolder, "..", "..", ".."))

    ' A fresh Data folder: the data files that ship in the repository and the built hkxcmd.exe.
    Sub Reset()
        Directory.SetCurrentDirectory(ProgramFolder)
        For Each folder In {Path.Combine(DataFolder, "meshes"), Path.Combine(DataFolder, "scripts"), Path.Combine(DataFolder, "redirected"), "languages", "templates", "temporary_logs"}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        File.Delete(Path.Combine(DataFolder, "FNIS.ini"))
        For Each f In Directory.GetFiles(ProgramFolder, "*.txt")
            File.Delete(f)
        Next
        CopyFolder(Path.Combine(Repository, "GenerateFNISforModders", "data"), ProgramFolder)
        CopyFolder(Path.Combine(Repository, "GenerateFNISforUsers", "data"), ProgramFolder)
        CopyFolder(Path.Combine(Repository, "GenerateFNISforUsers", "meshes"), Path.Combine(DataFolder, "meshes"))
        File.Copy(Path.Combine(Repository, "run", "Data", "tools", "GenerateFNIS_for_Users", "hkxcmd.exe"), "hkxcmd.exe", True)
        Directory.CreateDirectory("temporary_logs")
        Directory.CreateDirectory(Path.Combine(DataFolder, "meshes", "actors", "character", "animations"))
        Directory.CreateDirectory(Path.Combine(DataFolder, "scripts"))
    End Sub

    Private Sub CopyFolder(source As String, target As String)
        For Each f In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim copy As String = Path.Combine(target, f.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            File.Copy(f, copy, True)
        Next
    End Sub

    ' Writes a file below the Data folder, e.g. "meshes\actors\character\animations\A\FNIS_A_List.txt".
    Function WriteData(relative As String, ParamArray lines() As String) As String
        Dim full As String = Path.Combine(DataFolder, relative.Replace("\", "/"))
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllLines(full, lines)
        Return full
    End Function

    ' Starts a program of the test folder as a user would, with its command line; returns its exit
    ' code (on Linux the low 8 bits of the program's return code).
    Function RunProgram(exe As String, ParamArray args() As String) As Integer
        Dim info As New ProcessStartInfo("mono", exe & " " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(60000) Then p.Kill() : Return -1
            Return p.ExitCode
        End Using
    End Function

    <DllImport("__Internal")>
    Private Function mono_runtime_set_main_args(argc As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> argv As String()) As Integer
    End Function
    ReadOnly TestArgs As String() = Environment.GetCommandLineArgs()

    ' Runs action while this process's command line (which Load reads) is the program's with args.
    Sub WithCommandLine(action As Action, ParamArray args() As String)
        Dim argv As String() = {TestArgs(0)}.Concat(args).ToArray()
        mono_runtime_set_main_args(argv.Length, argv)
        Try
            action()
        Finally
            mono_runtime_set_main_args(TestArgs.Length, TestArgs)
        End Try
    End Sub

    Function ReadLog() As String
        Return File.ReadAllText("temporary_logs/GenerateFNIS_LogFile.txt")
    End Function

    Function ReadData(relative As String) As String
        Return File.ReadAllText(Path.Combine(DataFolder, relative.Replace("\", "/")))
    End Function

    ' Answers the next modal dialog that opens while action runs: a file dialog gets fileName and
    ' its open button, a message box the button given.
    Sub AnswerDialog(action As Action, answer As DialogResult, Optional fileName As String = "")
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each form As Form In Application.OpenForms
                    If Not form.Modal Then Continue For
                    timer.Stop()
                    If fileName = "" Then form.DialogResult = answer : Return
                    FindControl(form, Function(c) TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                    CType(FindControl(form, Function(c) TypeOf c Is Button AndAlso c.Text = "Open"), Button).PerformClick()
                    Return
                Next
            End Sub
        timer.Start()
        action()
        timer.Dispose()
    End Sub

    Private Function FindControl(parent As Control, wanted As Func(Of Control, Boolean)) As Control
        For Each c As Control In parent.Controls
            If wanted(c) Then Return c
            Dim inner As Control = FindControl(c, wanted)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

End Module
