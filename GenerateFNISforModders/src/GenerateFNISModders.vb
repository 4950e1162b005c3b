' Drives a form that turns one animation list file into a binary behavior file. On load it works
' out which edition to target from marker files near the startup folder, picks converter
' parameters and colors, and loads language texts. Main then reads the list and derives the mod
' name and behavior subfolder from the list's path. It generates an XML behavior from a template,
' converts it with an external process and copies the result into the behavior folder. Main runs
' from Button1 or, when a valid list path is given on the command line, straight from the load
' handler, and most of its state lives in shared modules that Main resets on each run.
Imports System.IO
Imports GenerateFNISforModders.FNIScommon1.FNIScommon
Imports GenerateFNISforModders.FNISaa1.FNISaa

Public Class GenerateFNISModders

    Const FNISBehaviorVersion As String = "V7.5"          ' should be in sync with FNIS.exe
    Const FNISBehaviorVersExt As String = ""              ' should be in sync with FNIS.exe
    Dim FNISVersionText As String                           ' is set in GenFNISModderForm_Load()
    Dim SkyrimName As String                                ' is set in GenFNISModderForm_Load()
    Dim GeneratorName As String                             ' is set in GenFNISModderForm_Load()
    Dim CommandLineFile As String = ""                      ' set if started from command line
    Dim CLWarningIgnore As Boolean = False                  ' set of command line has warningIgnore parameter
    ''' <summary>
    ''' Declared with upper bound 10000, so it holds 10001 entries; being Shared, all instances see
    ''' one table.
    ''' </summary>
    Public Shared AnimEnforcedDuration(10000) As String ' size = maximum_number_of_EnforcedDuration_objects


    ''' <summary>
    ''' The edition is settled before any UI text is set, because the window title and version text
    ''' depend on it; the missing-file warning waits until Get_LanguageFiles has loaded the texts.
    ''' </summary>
    Private Sub GenFNISModderForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        FNIS_for_Users = False
        Textbox = TextBox1
        LogOpen = False
        called_from_Projects = False
        SkyrimEdition = 0
        GeneratorName = "GenerateFNISforModders"
        Dim aarg() As String = System.Environment.GetCommandLineArgs()
        Dim aargLen As Integer = aarg.Length
        Dim MissingFile As String = ""                          ' warned of once the language texts are in place
        ' Accepts one or two arguments after the program path: the list file and an optional
        ' case-insensitive "warningignore"; with more arguments the command line is ignored and
        ' the form runs interactively.
        If aargLen >= 2 And aargLen <= 3 Then
            If aargLen = 3 AndAlso LCase(aarg(2)) = "warningignore" Then
                CLWarningIgnore = True
            End If
            CommandLineFile = aarg(1)
            ' A nonexistent path clears CommandLineFile so Main is not started automatically; an
            ' existing one makes its folder current, although the next block changes the directory
            ' again.
            If Not My.Computer.FileSystem.FileExists(CommandLineFile) Then
                MissingFile = CommandLineFile
                CommandLineFile = ""
            Else
                ChDir(Path.GetDirectoryName(CommandLineFile))
            End If
        End If


        ' When the working directory starts with a fixed 14-character prefix, edition 2 is forced
        ' and a fixed install folder becomes current instead of probing.
        If LCase(Microsoft.VisualBasic.Left(System.Environment.CurrentDirectory, 14)) = "c:\users\dev01" Then
            called_from_Projects = True
            SkyrimEdition = 2        ' for the moment generate SE only
            ChDir("c:\GAMES\Steam\SteamApps\common\Skyrim Special Edition\Data\tools\GenerateFNIS_for_Modders")
        Else

            ' The probes below use relative paths, so the startup folder must be current; the
            ' comparison ignores case.
            If LCase(System.Environment.CurrentDirectory) <> LCase(Application.StartupPath) Then
                ChDir(Application.StartupPath)
            End If

            ' SkyrimEdition is summed: 2 if the SE patch list exists, 1 if the other one does, so
            ' both give 3 and neither gives 0.
            If My.Computer.FileSystem.FileExists(("..\GenerateFNIS_for_Users\PatchListSE.txt").ToUpperInvariant) Then
                SkyrimEdition += 2
            End If

            If My.Computer.FileSystem.FileExists(("..\GenerateFNIS_for_Users\PatchList.txt").ToUpperInvariant) Then
                SkyrimEdition += 1
            End If

            ' With both lists present, the 64-bit executable three levels up decides: found gives
            ' 2, absent gives 1.
            If SkyrimEdition = 3 Then
                If My.Computer.FileSystem.FileExists(("..\..\..\" & "SkyrimSE.exe").ToUpperInvariant) Then
                    SkyrimEdition = 2
                Else
                    SkyrimEdition = 1
                End If
            End If
        End If

        ' Only edition 2 selects AMD64 conversion and a blue form; every other value, including a
        ' still unresolved 0, gets the WIN32 settings.
        If SkyrimEdition = 2 Then
            SkyrimName = "Skyrim SE 64bit"
            hkxcmd_Params = "-v:AMD64"
            FNISVersionText = "V7.5" & " (" & SkyrimName & ")"
            GeneratorName = GeneratorName & " SE"
            BackColor = System.Drawing.Color.CornflowerBlue
        Else
            SkyrimName = "Skyrim 32bit"
            hkxcmd_Params = "-v:WIN32"
            FNISVersionText = "V7.5" & " (" & SkyrimName & ")"
        End If

        Text = Text & " " & FNISVersionText
        Get_LanguageFiles(LanguageBox)
        TextBox1.Text = Replace(TextBox1.Text, "<v>", FNISVersionText)
        If MissingFile <> "" Then WriteWarning("File doesn't exist: " & MissingFile)

        ' Edition 0 is reported only now that language texts exist, then set to 1, matching the
        ' WIN32 settings already chosen.
        If SkyrimEdition = 0 Then
            WriteWarning("Could neither PatchList.txt nor PatchListSE.txt nor a Skyrim executable. Generating for Skyrim 32bit.")
            SkyrimEdition = 1
        End If

        ' A valid command-line file starts generation at once, without user interaction.
        If CommandLineFile <> "" Then
            Main()                                              ' then start the processing
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Main()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' The shortcut name carries the " SE" suffix for edition 2; the form closes afterwards.
        GenFNISModderForm.CreateShortCut(GeneratorName)
        Close()
    End Sub


    ''' <summary>
    ''' Rebuilds button captions and help text from tUIm entries 1 to 6 of the newly read language,
    ''' with the version text put in for &lt;v&gt;.
    ''' </summary>
    Private Sub LanguageBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LanguageBox.SelectedIndexChanged

        Read_LanguagFile(LanguageBox)
        Button1.Text = tUIm(1)
        Button2.Text = tUIm(2)
        TextBox1.Text = Replace(tUIm(3), "<v>", FNISVersionText)
        TextBox1.Text = TextBox1.Text & vbCrLf & tUIm(4) & vbCrLf & vbCrLf & tUIm(5) & vbCrLf & tUIm(6) & vbCrLf
    End Sub

    ''' <summary>
    ''' Runs one generation pass; any runtime error or Err.Raise jumps to MyErrorHandler, which
    ''' reports it and ends command-line runs.
    ''' </summary>
    Public Sub Main()
        On Error GoTo MyErrorHandler

        Dim LogFileName, BehaviorFileName, MyBehaviorfile, XMLFileName, XMLTemplate, cBnam, cBFolder, MyMDefaultAE, cBOFolder, MFile As String
        Dim MyXMLAO, ff(), BOline As String
        Dim _FNIS As Microsoft.VisualBasic.MyServices.FileSystemProxy

        ' Shared lists, arrays and counters are reset first so a second click starts from a clean
        ' state.
        Initialize_Globals()
        AAInitialize()

        AEList = New List(Of AEcc)
        AnimFileList = New List(Of AnimFilecc)
        MRD_DataListALL = New List(Of MRD_Data)
        ' Clearing UBound + 1 elements zeroes the whole array.
        Array.Clear(MRD_BO_nAnims, 0, UBound(MRD_BO_nAnims) + 1)
        Array.Clear(MRD_BO_nMRD, 0, UBound(MRD_BO_nMRD) + 1)
        MRD_LastAnim = -1
        AnzMod = 1

        TextBox1.Text = ""
        '            Open the Log-file
        _FNIS = My.Computer.FileSystem
        ' The log is recreated on each run; the temporary_logs folder must already exist,
        ' otherwise error 2019 is raised.
        If (_FNIS.FileExists("temporary_logs\GenerateFNIS_LogFile.txt")) Then
            _FNIS.DeleteFile("temporary_logs\GenerateFNIS_LogFile.txt")
        End If
        If (Not _FNIS.DirectoryExists("temporary_logs\")) Then
            Err.Raise(2019)                     'internal file error.
        End If

        LogFile = New System.IO.StreamWriter("temporary_logs\GenerateFNIS_LogFile.txt")
        LogOpen = True
        If CommandLineFile <> "" Then LogOutput("Commandline Invocation: " & CommandLineFile & " WarningIgnore:" & Str(CLWarningIgnore), False, True)

        WriteDebug("", 99, "Start Debug")

        ' Higher debug levels flush after every write so the log survives a crash.
        If DebugOutput > 1 Then LogFile.AutoFlush = True   ' used for intel-D/F and crashes

        'Check for important files
        tErr(1) = "Important files and/or folders missing. RE-INSTALL FNIS."
        If (Not _FNIS.FileExists("hkxcmd.exe")) Then Err.Raise(2023)

        'Get language file
        tErr(2) = "Language file(s) missing in Data\Tools\GenerateFNIS_for_Users\languages. RE-INSTALL FNIS."
        If (LanguageBox.Items.Count = 0) Then
            Err.Raise(2021)                 'language file missing
        End If

        'Now get the animations list file to be used
        Dim RunDir As String = System.Environment.CurrentDirectory          ' should be <SKyrim>\Data\tools\GenerateFNIS_for_Modders
        ' Interactive runs ask for an FNIS_*_List.txt file; cancelling empties FileName, which
        ' ends Main through FinishSub without an error.
        If CommandLineFile = "" Then
            With OpenFileDialog1
                .Filter = tMsgm(1) & "|FNIS_*_List.txt"
                .FilterIndex = 1
                .InitialDirectory = "..\..\meshes\actors\character\animations\"
                .Title = tMsgm(3)
                If .ShowDialog() <> DialogResult.OK Then .FileName = ""
                AnimListFile = Replace(.FileName.ToString(), "/", "\")
                If AnimListFile = "" Then FinishSub() : Exit Sub
            End With
        Else
            AnimListFile = Replace(CommandLineFile, "/", "\")
        End If
        ' Restores the folder current before the file choice, since the relative paths below
        ' depend on it.
        ChDir(RunDir)

        Dim cc() As String = Split(AnimListFile, "\")
        ' The list's parent folder becomes the mod name, e.g.
        ' ...\animations\MyMod\FNIS_MyMod_List.txt gives MyMod(1) = "MyMod".
        MyMod(1) = cc(UBound(cc) - 1)                         'mod generated from Action file
        cBFolder = ""
        If UBound(cc) >= 3 Then
            Dim ccc() As String
            ccc = Split(LCase(cc(UBound(cc))), "_")           'last item 
            cBnam = LCase(cc(UBound(cc)))                     ' for behavior file names
            ' For a "character" folder MFile is the text between "fnis_" and "_list.txt":
            ' "fnis_mymod_list.txt" has 19 characters, so Mid from 6 for 5 gives "mymod".
            ' Otherwise the subfolder is the "_" token before "list.txt"
            ' ("fnis_mymod_wolf_list.txt" gives "wolf") and MFile takes the mod name's length from
            ' position 6.
            If LCase(cc(UBound(cc) - 2)) = "animations" And Microsoft.VisualBasic.Left(cBnam, 5) = "fnis_" And Microsoft.VisualBasic.Right(cBnam, 9) = "_list.txt" Then
                cBFolder = LCase(cc(UBound(cc) - 3))             ' for behavior subfolder, calculated from folder of ModActions file
                If cBFolder = "character" Then
                    MFile = Mid(cBnam, 6, Len(cBnam) - 14)
                Else
                    cBFolder = LCase(ccc(UBound(ccc) - 1))            ' for behavior subfolder, calculated from folder of ModActions file
                    MFile = Mid(cBnam, 6, Len(MyMod(1)))
                End If
                ' The name inside the file must match its folder name, ignoring case, or cBFolder
                ' is cleared and error 2020 follows; paths with fewer than four parts fail the
                ' same way.
                If MFile = LCase(MyMod(1)) Then
                    LogOutput(tMsgm(4) & ": " & AnimListFile, True)
                Else
                    cBFolder = ""
                End If
            End If
        End If
        If cBFolder = "" Then
            ErrString = MyMod(1) & "/" & cc(UBound(cc))
            Err.Raise(2020)                 ' syntax error in animations file(s)
        End If

        ' Blanking the last element and rejoining leaves the folder path with a trailing
        ' backslash.
        cc(UBound(cc)) = ""                                   ' Remove file name from file path
        Dim RunPath As String = Join(cc, "\")                 'normally ..\<skyrim>\Data\tools\GenerateFNIS_for_Modders\

        'Read the animation list file and do the analysis 
        LogOutput(tMsgm(5), True)
        ReadAnimationFile(AnimListFile, 1)                  ' read ModActions file
        DumpAnimList_Result()

        'Generates FNIS mod's behavior hkx file
        MyAOUnequip = "AnimObjectUnequip"
        ' Character lists use index 0 and the character behaviors folder; other folders are looked
        ' up in the combined BO list.
        If cBFolder = "character" Then
            MyBO = 0
            BO_List(MyBO) = "character"
            MyBOFolder = "behaviors"
            cBOFolder = "..\..\meshes\actors\character\behaviors\"
            MyDefaultAE = "IdleForceDefaultState"
        Else
            MyDefaultAE = ""
            ' Each line not starting with ' is split on ";": field 0 is the folder name (spaces
            ' removed, lowercased), field 8 its BO_List index, field 3 a path whose first segment
            ' is the behavior folder, field 4 the default event and field 5 the unequip event;
            ' only lines with at least ten fields can select the current folder.
            For Each BOline In Combined_BOlist()
                If Microsoft.VisualBasic.Left(BOline, 1) <> "'" Then
                    ff = Split(BOline, ";")
                    ff(0) = LCase(Replace(ff(0), " ", ""))
                    BO_List(ff(8)) = ff(0)
                    If cBFolder = ff(0) AndAlso UBound(ff) >= 9 Then
                        MyBO = ff(8)
                        MyBOFolder = Split(ff(3), "\")(0)
                        ff(4) = Replace(ff(4), " ", "")
                        If ff(4) <> "" Then MyDefaultAE = ff(4)
                        ff(6) = Replace(ff(5), " ", "")
                        If ff(6) <> "" Then MyAOUnequip = ff(6)
                    End If
                End If
            Next
            ' Without a default event in the list, returnToDefault is used after a warning.
            If MyDefaultAE = "" Then
                WriteWarning(Replace(tWarn(14), "<1>", BO_List(MyBO)))     ' creature has no DefaultAnimationEvent assigned - using returnToDefault
                MyDefaultAE = "returnToDefault"
            End If
            ' Creature behavior folders resolve relative to the list's folder, two levels up.
            cBOFolder = RunPath & "..\..\" & MyBOFolder & "\"
        End If
        If Not _FNIS.DirectoryExists(cBOFolder) Then _FNIS.CreateDirectory(cBOFolder)

        LogOutput(tMsgm(6), True)


        ' create FNIS_<mod>_Behavior.hkx, stored first in ..\GF4frun, then copied to ..\<skyrim>\data\meshes\character\behaviors

        If MyBO = 0 Then
            ' Character gives FNIS_<mod>_Behavior.hkx, others FNIS_<mod>_<folder>_Behavior.hkx,
            ' e.g. FNIS_MyMod_wolf_Behavior.hkx.
            BehaviorFileName = Replace("FNIS_*_Behavior.hkx", "*", MyMod(1))
            MyBehaviorfile = "..\..\meshes\actors\character\behaviors\" & BehaviorFileName
        Else
            BehaviorFileName = Replace("FNIS_*_Behavior.hkx", "*", MyMod(1) & "_" & cBFolder)
            MyBehaviorfile = cBOFolder & BehaviorFileName
        End If
        XMLFileName = Replace(BehaviorFileName, ".hkx", ".xml")
        ' The XML is rebuilt from the template in temporary_logs, after removing any older copy.
        If _FNIS.FileExists("temporary_logs\" & XMLFileName) Then _FNIS.DeleteFile("temporary_logs\" & XMLFileName)
        XMLTemplate = "templates\" & "FNIS_Behavior_Template.txt"          ' create behavior files
        GenerateBehavior(XMLTemplate, "temporary_logs\" & XMLFileName, 0, False, Nothing, 0)
        ' Adds this run's Anz_b and Anz_s counts to the running total in slot 0.
        AllAEnum(0) = AllAEnum(0) + (Anz_b + Anz_s)

        LogOutput(tMsgm(7), True)                                               ' actually only 1 anim behavior file is stored in ..\GF4frun

        ' A stale binary is removed so the existence check after conversion succeeds only if this
        ' run produced the file.
        If _FNIS.FileExists(BehaviorFileName) Then _FNIS.DeleteFile(BehaviorFileName)

        ' Arguments are convert, the edition's platform flag, then the quoted XML and output
        ' paths; WaitForExit makes the next check see the finished file.
        hkxcmdProcess.StartInfo.Arguments = "convert " & hkxcmd_Params & " ""temporary_logs\" & XMLFileName & """ """ & BehaviorFileName & """"    ' generate the binary file
        hkxcmdProcess.Start()
        hkxcmdProcess.WaitForExit()

        'Checks if the binary file exist
        ErrString = ""
        If (Not _FNIS.FileExists(BehaviorFileName)) Then
            ErrString = BehaviorFileName
            Err.Raise(2012)                                               'Cannot generate file
        End If

        LogOutput(tMsgm(9), True)

        ' Overwrites any existing behavior at the destination, then removes the working copy.
        _FNIS.CopyFile(BehaviorFileName, MyBehaviorfile, True)                          'copy to data\meshes\character\behaviors
        _FNIS.DeleteFile(BehaviorFileName)                                  'erase file in ..\GF4frun


        _FNIS = Nothing

        ' The reported count is AnzAnim + Anz_aa - Anz_sG - Anz_fuG, with "1" filled in for <2>.
        LogOutput(Replace(Replace(Replace(tMsgu(11), "<1>", Str(AnzAnim + Anz_aa - Anz_sG - Anz_fuG)), "<2>", "1"), "<3>", ""), True)

        LogOutput(vbCrLf & BehaviorFileName & " " & tMsgm(10) & ".", True)
        If WarningCount > 0 Then LogOutput(Str(WarningCount) & " " & tWarn(8) & ".", True)
        FinishSub()
        ' Command-line runs exit with RetCode only when there were no warnings or warnings are to
        ' be ignored; otherwise the form stays open to show them.
        If CommandLineFile <> "" And (CLWarningIgnore Or WarningCount = 0) Then     ' was called per commandline
            Environment.Exit(RetCode)
        End If
        Exit Sub

' Reached from any error in Main; command-line runs exit here whatever the warning count.
MyErrorHandler:
        WriteError()
        FinishSub()
        If My.Computer.FileSystem.FileExists(BehaviorFileName) Then
            BehaviorFile.Close()
        End If
        If CommandLineFile <> "" Then Environment.Exit(RetCode)

    End Sub

End Class
