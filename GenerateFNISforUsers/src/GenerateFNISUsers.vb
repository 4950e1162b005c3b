' Regenerates behavior files from the lists that installed mods provide, and keeps the patch
' options a user can tick. On load, the form picks edition 1 or 2 from the patch definition file
' that exists. It fills the checked list from that file, restores earlier ticks from
' MyPatches.txt, then applies FNIS.ini and the command-line parameters, and may run Main at once
' and exit. Main reads each mod's list, generates the default templates and then the others as xml
' in temporary_logs, converts each one through hkxcmdProcess, and moves the result into its output
' folder. The patch arrays (PatchID, isPatch, PatchHidden) are shared state: Initialize_PatchBox
' fills them, and GetStartParameter, Main and Store_Patches read them afterwards.
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices

Partial Public Class GenerateFNISUsers
    Inherits System.Windows.Forms.Form

    Friend WithEvents Patch_ListBox As System.Windows.Forms.CheckedListBox

    Dim optionChanged As Boolean
    ''' <summary>
    ''' Holds the first line of the patch definition file, whether or not that line is the template
    ''' header that the patch loop skips.
    ''' </summary>
    Public Shared FirstPatchLine As String
    Public Shared PatchDefFile As String

    ''' <summary>
    ''' Any error jumps to LoadError, so the steps after a failing one are skipped and only
    ''' WriteError runs.
    ''' </summary>
    Private Sub GenerateFNISUsers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo LoadError
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyHandler
        FNIS_for_Users = True
        ' All relative paths resolve against the program folder.
        If LCase(System.Environment.CurrentDirectory) <> LCase(Application.StartupPath) Then ChDir(Application.StartupPath)
        FNIScommon.Textbox = TextBox1

        ' Each patch list found adds its own value (SE 2, 32bit 1). With both, SkyrimSE.exe three
        ' folders up decides; with none, 32bit is used.
        With My.Computer.FileSystem
            SkyrimEdition = If(.FileExists(PatchFileSE.ToUpperInvariant), 2, 0) + If(.FileExists(PatchFile.ToUpperInvariant), 1, 0)
            If SkyrimEdition = 3 Then SkyrimEdition = If(.FileExists(("..\..\..\" & "SkyrimSE.exe").ToUpperInvariant), 2, 1)
        End With
        ' Only edition 2 selects the 64-bit parameters and the SE patch list; a count of 0 or 1 is
        ' normalized to 1.
        If SkyrimEdition = 2 Then
            hkxcmd_Params = hkxcmd_Params64
            PatchDefFile = PatchFileSE
        Else
            SkyrimEdition = 1
            hkxcmd_Params = hkxcmd_Params32
            PatchDefFile = PatchFile
        End If

        Get_LanguageFiles(LanguageBox)
        ' This must run before Read_FNISini and the command-line loop, because a pscd parameter
        ' only sets isPatch for patches already counted in PatchCount. It also reads lastLanguage
        ' from MyPatches.txt.
        Initialize_PatchBox()
        Read_FNISini()
        ' Command-line parameters come after the ini file, so for the same key the command-line
        ' value overwrites the ini value.
        For Each arg As String In My.Application.CommandLineArgs
            GetStartParameter(arg, False)
        Next
        ' With InstantExecute=1, the form is never used: the generation runs and the process ends
        ' with RetCode.
        If INI.isInstantExecute Then
            Main()
            Environment.Exit(RetCode)
        End If
        Exit Sub

LoadError:
        WriteError()
    End Sub

    Private Sub LanguageBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LanguageBox.SelectedIndexChanged
        ' Reloads the UI texts for the chosen language; the four buttons take entries 1 to 4 of
        ' tUIu.
        Read_LanguagFile(LanguageBox)
        Button1.Text = tUIu(1)
        Button2.Text = tUIu(2)
        Button3.Text = tUIu(3)
        Button4.Text = tUIu(4)
    End Sub

    ' The list shows the visible patches in PatchID order (hidden ones come last), so the item
    ' index is the patch index.
    Private Sub Patch_ListBox_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles Patch_ListBox.ItemCheck
        ' ItemCheck fires before the box changes state, so the new state is read from e.NewValue
        ' and not from the list.
        isPatch(e.Index) = (e.NewValue = CheckState.Checked)
        optionChanged = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Main()
    End Sub

    ' The check works on the lists of the last generation, which runs first if there is none.
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' AEList stays Nothing until Main has run once, because Main creates it.
        If AEList Is Nothing Then Main()
        ConsistenceCheck()
    End Sub

    ' Reads every installed mod's list and regenerates the behavior files, calling the pieces in
    ' the order that their inputs and outputs need.
    Public Sub Main()
        ' On any raised error, WriteError reports it and FinishSub still runs, but Store_Patches
        ' is skipped, so ticks are saved only after a successful run.
        On Error GoTo MyErrorHandler
        Dim ListFile As String, firstAnim, nBones As Integer, SkelName As String = ""

        TextBox1.Text = ""
        With My.Computer.FileSystem
            ' The log is recreated on each run. Error 2019 (no temporary_logs folder) is raised
            ' before the log is opened, so that error cannot be written to this log.
            If .FileExists(FNISUserLog) Then .DeleteFile(FNISUserLog)
            If Not .DirectoryExists(PathToTempLog) Then Err.Raise(2019)
            LogFile = New System.IO.StreamWriter(FNISUserLog)
            LogOpen = True
            WriteDebug("", 99, "Start Debug")
            If Not .FileExists(hkxcmdFile) Then Err.Raise(2023)

            AnimListFile = ""
            Initialize_Globals()
            ' The HKX_COMPAT tick checks the hkx files; the FILE_REDIR tick redirects when FNIS.ini or
            ' the command line gives a folder. RedirectFiles= on the command line redirects without it.
            Static isCmdLineRedirect As Boolean = isFILE_REDIR
            ' Get_Patch_ID returns -1 for an undefined patch, and AndAlso keeps isPatch from being
            ' indexed with -1.
            isHKX_COMPAT = Get_Patch_ID(HKX_COMPATname) >= 0 AndAlso isPatch(Get_Patch_ID(HKX_COMPATname))
            isFILE_REDIR = isCmdLineRedirect Or (Get_Patch_ID(FILE_REDIRname) >= 0 AndAlso isPatch(Get_Patch_ID(FILE_REDIRname)) AndAlso INI.FILE_REDIR_Root <> "")
            FNISaa.AAInitialize()
            AEList = New List(Of AEcc)
            AnimFileList = New List(Of AnimFilecc)
            MRD_DataListALL = New List(Of MRD_Data)
            ' These lists, arrays and counters are rebuilt on every run, so a second click on the
            ' button starts from a clean state.
            Array.Clear(MRD_BO_nAnims, 0, MRD_BO_nAnims.Length)
            Array.Clear(MRD_BO_nMRD, 0, MRD_BO_nMRD.Length)
            MRD_LastAnim = -1
            FNISModlist2L = New List(Of String)
            ReDim nGenderFiles(11)
            ReDim PCEAgenderFile(MAXANIM)
            iPCEAgenderFile = 0
            ReDim CustomPreCacheSet(MAXMODS)
            ' Initialize_Globals leaves these counts as they are.
            Anz_fu = 0 : Anz_ofa = 0 : Anz_pa = 0 : Anz_km = 0
            TotalAnimations = 0 : TotalWarnings = 0
            ' The bone count of the male skeleton is read before any mod list, and currBones holds
            ' it for the reading that follows.
            GetSkeletonBones(PathToSkeletonM & "skeleton.hkx", nBones, SkelName)
            currBones = nBones

            ' the character and its mods: Data\meshes\actors\character\animations\<mod>\FNIS_<mod>_List.txt
            MyBO = 0
            BO_List(MyBO) = "character"
            MyDefaultAE = "IdleForceDefaultState"
            MyAOUnequip = "AnimObjectUnequip"
            ' Only subfolders that contain their own list file count as mods. firstAnim holds
            ' AnzAnim from before the read, so the difference is this mod's animation count: 40
            ' before and 52 after passes 12 to CALcalc.
            For Each ModName As String In Read_Directory(PathToAnimation, "")
                ListFile = PathToAnimation & ModName & "\FNIS_" & ModName & "_List.txt"
                If Not .FileExists(ListFile) Then Continue For
                AnzMod += 1
                MyMod(AnzMod) = ModName
                firstAnim = AnzAnim
                LogOutput(tMsgu(2) & " " & ModName, True, False)
                ReadAnimationFile(ListFile, AnzMod)
                LogOutput(" " & MyModVers(AnzMod) & " ...", True, True)
                CALcalc(2, ModName, AnzAnim - firstAnim, CALanimPerType)
            Next
            ' AnzModChar keeps the count of character mods before the behaviored objects add their
            ' own.
            AnzModChar = AnzMod
            FNISaa.AA_PostProcessing()
            FNISaa.Patch_FNIS_aa_pex()
            Read_CustomPreCheckFile()

            ' The templates of FNIS_Templates.txt: first the default files, whose lines the
            ' gender and PCEA files are made from, then the others, which also list the patch files.
            Read_AllTemplates()
            Generate_Templates(True)
            ' Mode 1 reads the animations in the male default array, using the character animation
            ' folder as its base.
            If iArrDefaultM > 0 Then Read_AnimsInDefault(1, ArrDefaultM, iArrDefaultM, PathToAnimation, Nothing, Nothing)
            If Get_Patch_ID(GENDERname) >= 0 AndAlso isPatch(Get_Patch_ID(GENDERname)) Then
                ' False builds the female default first and True the male one; each writes into
                ' its own default array.
                Generate_GENDER_Default(False)
                Generate_GENDER_Default(True)
            End If
            If Get_Patch_ID(PCEAName) >= 0 AndAlso isPatch(Get_Patch_ID(PCEAName)) Then
                Generate_REA_PCEA_Default(PCEAName, False)
                Generate_REA_PCEA_Default(PCEAName, True)
            End If
            Read_PatchAFNames()
            Generate_Templates(False)
            ' Each generated xml is converted in temporary_logs. A missing output only adds its
            ' name to ErrString, so every template is still tried, and error 2012 is raised once
            ' after the loop. MoveFile overwrites any earlier file in the target.
            ErrString = ""
            For t As Integer = 0 To nAllTemplates - 1
                With AllTemplates(t)
                    hkxcmd_Process(PathToTempLog, Replace(.OutputFile, ".hkx", ".xml"), PathToTempLog, .OutputFile)
                    If Not My.Computer.FileSystem.FileExists(PathToTempLog & .OutputFile) Then ErrString &= .OutputFile & " " : Continue For
                    My.Computer.FileSystem.MoveFile(PathToTempLog & .OutputFile, OriginalOrRedirectFolder(.OutputFolder) & .OutputFile, True)
                End With
            Next
            If ErrString <> "" Then Err.Raise(2012)
            ' The message placeholders become: <1> the animation count, <2> the mod count, <3>
            ' nothing. For example, AnzAnim 100, Anz_aa 10, Anz_sG 5 and Anz_fuG 0 gives 105.
            LogOutput(Replace(Replace(Replace(tMsgu(11), "<1>", Str(AnzAnim + Anz_aa - Anz_sG - Anz_fuG)), "<2>", Str(AnzMod)), "<3>", ""), True)
            TotalAnimations += AnzAnim
            TotalWarnings += WarningCount
            ' The counters are cleared again, so the behaviored objects that follow are counted
            ' from zero.
            Anz_fu = 0 : Anz_ofa = 0 : Anz_pa = 0 : Anz_km = 0

            Execute_BehavioredObjects()
            If .FileExists(PathToMeshes & "animationsetdatasinglefile.txt") Then
                ' Redirected, the entries are added to a copy below the redirect folder.
                If isFILE_REDIR Then .CopyFile(PathToMeshes & "animationsetdatasinglefile.txt", OriginalOrRedirectFolder(PathToMeshes) & "animationsetdatasinglefile.txt", True)
                add_ASDSF_precache(OriginalOrRedirectFolder(PathToMeshes) & "animationsetdatasinglefile.txt")
            End If
        End With
        CALcalc(3, "", 0, CALanimPerTypeTotal)
        If TotalWarnings > 0 Then LogOutput(Str(TotalWarnings) & " " & tWarn(8) & ".", True)
        FinishSub()
        Store_Patches()
        Exit Sub

MyErrorHandler:
        WriteError()
        FinishSub()
    End Sub

    ' GenerateBehavior for the default templates of FNIS_Templates.txt (into ArrDefaultM and
    ' ArrDefaultF), or for all others, each into temporary_logs\<output file>.xml.
    Sub Generate_Templates(ByVal defaults As Boolean)
        ' defaults selects only the templates of type is_default (True) or only the other types
        ' (False). The xml name is the output name with .hkx replaced by .xml, which is the name
        ' Main later converts.
        For t As Integer = 0 To nAllTemplates - 1
            With AllTemplates(t)
                If (.TemplateType = is_default) <> defaults Then Continue For
                Dim xml As String = PathToTempLog & Replace(.OutputFile, ".hkx", ".xml")
                If Not defaults Then
                    GenerateBehavior(.TemplateFile, xml, .TemplateType, False, Nothing, Nothing)
                ElseIf LCase(.TemplateFile) = LCase(DefaultMaleTemplateFile) Then
                    GenerateBehavior(.TemplateFile, xml, .TemplateType, False, ArrDefaultM, iArrDefaultM)
                Else
                    GenerateBehavior(.TemplateFile, xml, .TemplateType, False, ArrDefaultF, iArrDefaultF)
                End If
            End With
        Next
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        DeInstall_BOs()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Ticks are saved before closing, so the next start restores them.
        Store_Patches()
        Close()
    End Sub

    ''' <summary>
    ''' Fills the patch arrays and the checked list from PatchDefFile. Fields are separated by '#'
    ''' as id#hidden#bones#size-or-hex#text#checkfile#ctd. A line with a '#' needs at least five
    ''' fields, or the indexing fails.
    ''' </summary>
    Sub Initialize_PatchBox()

        Dim Patches() As String = ReadAFile(PatchDefFile)
        Dim MyPatches() As String = Nothing
        Dim Patch As String
        Dim PatchLine As String
        Dim cc As String()
        Dim docreate As Boolean = False
        Dim charoneword As String

        ' The first line of MyPatches.txt may be "Language:<name>". lastLanguage is read from it
        ' only if the file has more than one line.
        If My.Computer.FileSystem.FileExists("MyPatches.txt") Then
            MyPatches = ReadAFile("MyPatches.txt")
            docreate = True
            If UBound(MyPatches) > 0 Then
                cc = Split(MyPatches(0), ":")
                If cc(0) = "Language" Then lastLanguage = LCase(RTrim(cc(1)))
            End If
        End If
        optionChanged = False
        PatchCount = 0
        SkeletonCount = 0
        isPCEA = False
        isGENDER = False
        isSKELETON = False
        Patch_ListBox.BeginUpdate()
        Dim firstline As Boolean = True
        For Each Patch In Patches
            If firstline Then
                FirstPatchLine = Patch
                firstline = False
                If Strings.Left(Patch, 18) = "<!-- FNIS template" Then Continue For
            End If
            charoneword = Strings.Left(Patch, 1)
            ' At most 20 patches are kept, matching the 0 to 19 range of Get_Patch_ID. Blank
            ' lines, lines starting with ' or a space, and lines without '#' are skipped. Skeleton
            ' lines do not use a patch slot.
            If (PatchCount < 20) And Len(Patch) > 0 And charoneword <> "'" And charoneword <> " " Then
                cc = Split(Patch, "#")
                If UBound(cc) > 0 Then
                    PatchHidden(PatchCount) = CInt(cc(1))
                    ' Empty bone and size fields become "0". A line with bones > 0 is a skeleton:
                    ' its fourth field is a decimal file size. Otherwise it is a patch, and that
                    ' field is parsed as hex: "ABC#0#0#1F#Text" gives PatchReqBehaviors 31.
                    If cc(2) = "" Then cc(2) = "0"
                    If cc(3) = "" Then cc(3) = "0"
                    If CInt(cc(2)) > 0 Then
                        SkeletonID(SkeletonCount) = cc(0)
                        nBonesSkeleton(SkeletonCount) = CInt(cc(2))
                        PatchSkeletonSize(SkeletonCount) = CInt(cc(3))
                        SkeletonCount = SkeletonCount + 1
                    Else
                        ' Hidden patches keep their data and a slot, but get no list item.
                        If PatchHidden(PatchCount) > 0 Then
                            PatchID(PatchCount) = cc(0)
                            isPatch(PatchCount) = False
                            PatchReqBehaviors(PatchCount) = CUInt(Convert.ToInt32(cc(3), 16))
                            PatchText(PatchCount) = Replace(Replace(cc(4), vbTab, " "), vbLf, " ")
                            PatchCount = PatchCount + 1
                        Else
                            PatchID(PatchCount) = cc(0)
                            PatchReqBehaviors(PatchCount) = CUInt(Convert.ToInt32(cc(3), 16))
                            PatchText(PatchCount) = Replace(Replace(cc(4), vbTab, " "), vbLf, " ")
                            PatchCheckFile(PatchCount) = ""
                            If UBound(cc) >= 5 Then
                                PatchCheckFile(PatchCount) = cc(5)
                                If UBound(cc) >= 6 Then
                                    If cc(6) <> "" Then PatchCTDcontribution(PatchCount) = CInt(cc(6))
                                End If
                            End If
                            ' isPatch is cleared first. SetItemChecked below raises ItemCheck,
                            ' which sets it back to True for each id listed in MyPatches.txt.
                            isPatch(PatchCount) = False
                            Patch_ListBox.Enabled = True
                            Patch_ListBox.Items.Add(PatchText(PatchCount))
                            If docreate = True Then
                                For Each PatchLine In MyPatches
                                    If PatchLine = PatchID(PatchCount) Then
                                        Patch_ListBox.SetItemChecked(PatchCount, True)
                                    End If
                                Next
                            End If
                            Patch_ListBox.SetSelected(PatchCount, True)
                            PatchCount = PatchCount + 1
                        End If
                    End If
                End If
            End If
        Next
        Patch_ListBox.EndUpdate()
        ' Each item was selected as it was added, so the list is scrolled back to the top.
        Patch_ListBox.TopIndex = 0

    End Sub

    ''' <summary>
    ''' Exact, case-sensitive search over all 20 slots; returns -1 when no patch has that id.
    ''' </summary>
    Function Get_Patch_ID(ByVal Patchname As String) As Integer

        For i As Integer = 0 To 19
            If PatchID(i) = Patchname Then Return i
        Next
        Return -1

    End Function

    ''' <summary>
    ''' Rewrites MyPatches.txt: a language line unless the language is english or empty, then each
    ''' visible ticked patch. HKX_COMPAT and FILE_REDIR are left out, so those two ticks are not
    ''' restored at the next start. When nothing is written, the file stays deleted.
    ''' </summary>
    Sub Store_Patches()

        Dim j As Integer
        ' 21 entries: the language line plus up to 20 patch ids.
        Dim MyPatches(20) As String
        Dim ptr As Integer
        If My.Computer.FileSystem.FileExists("MyPatches.txt") Then My.Computer.FileSystem.DeleteFile("MyPatches.txt")
        If (lastLanguage = "english") Or (lastLanguage = "") Then
            ptr = 0
        Else
            MyPatches(0) = "Language:" & lastLanguage
            ptr = 1
        End If
        For j = 0 To PatchCount - 1
            If isPatch(j) And PatchHidden(j) = 0 And PatchID(j) <> "HKX_COMPAT" And PatchID(j) <> "FILE_REDIR" Then
                MyPatches(ptr) = PatchID(j)
                ptr = ptr + 1
            End If
        Next
        If ptr > 0 Then    ' the language line alone is also written
            WriteAFile("MyPatches.txt", MyPatches, ptr)
        End If

    End Sub

    Sub Read_FNISini()

        Const iniFile As String = "..\..\FNIS.ini"
        Dim iniLines As String() = {}

        ' Cleared before reading, so it is True only when the ini or the command line sets it
        ' again.
        INI.isLoadCTDCalculation = False
        If My.Computer.FileSystem.FileExists(iniFile.ToUpperInvariant) Then iniLines = ReadAFile(iniFile.ToUpperInvariant)

        For Each Line As String In iniLines
            ' Tabs are removed and text after ' is dropped. "InstantExecute=1 ' run" becomes
            ' "InstantExecute=1", and only lines that still contain '=' are passed on.
            Line = Trim(Replace(Line, vbTab, ""))
            Dim k As Integer = InStr(Line, "'")
            If k > 0 Then Line = Trim(Strings.Left(Line, k - 1))
            If InStr(Line, "=") > 0 Then GetStartParameter(Line, True)
        Next

    End Sub

    Sub GetStartParameter(StartParameter As String, ByVal isIniParam As Boolean)

        ' Exactly one '=' is needed, so a value that itself contains '=' is ignored. Keys match
        ' without case; values must be exactly "1" to switch an option on.
        Dim arr As String() = Split(StartParameter, "=")
        Dim i As Integer

        If UBound(arr) = 1 Then
            If LCase(arr(0)) = "pscd" Then
                INI.isIniPSCD = True
                INI.isPSCD = (arr(1) = "1")
                ' PSCD is set in isPatch for every slot with that id, but the list box is not
                ' touched.
                For i = 0 To PatchCount - 1
                    If PatchID(i) = "PSCD" Then isPatch(i) = INI.isPSCD
                Next
            ElseIf LCase(arr(0)) = "redirectfiles" Then
                ' The command line switches FILE_REDIR on. The ini file only supplies the folder,
                ' which the FILE_REDIR tick uses (Main).
                If Not isIniParam Then
                    isFILE_REDIR = True
                End If
                ' Quotes around the folder are removed, so RedirectFiles="C:\A B" gives C:\A B. A
                ' folder that does not exist is stored with a leading '>'.
                If Strings.Left(arr(1), 1) = """" And Strings.Right(arr(1), 1) = """" Then arr(1) = Mid(arr(1), 2, Len(arr(1)) - 2)
                If My.Computer.FileSystem.DirectoryExists(arr(1)) Then
                    INI.isIniRedirectFolder = True
                    INI.FILE_REDIR_Root = arr(1)
                Else
                    INI.FILE_REDIR_Root = ">" & arr(1)   ' too much trouble at the moment to handle cancels in both GUI and com line 
                End If
            ElseIf LCase(arr(0)) = "instantexecute" Then
                INI.isIniInstantExecute = True
                INI.isInstantExecute = (arr(1) = "1")
            ElseIf LCase(arr(0)) = "loadctdcalculation" Then
                INI.isLoadCTDCalculation = ("r" = "l") And (arr(1) = "1")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the shared hkxcmdProcess and waits for it to finish, so the caller can check the output
    ''' file right away. Path and file are joined directly, so each path must end in a backslash.
    ''' Skeletons use a fixed xml conversion; everything else uses the edition's hkxcmd_Params.
    ''' </summary>
    Sub hkxcmd_Process(ByVal PathIn As String, ByVal FileIn As String, ByVal PathOut As String, ByVal FileOut As String, Optional ByVal isSkeleton As Boolean = False)

        If isSkeleton Then
            hkxcmdProcess.StartInfo.Arguments = "convert -v:xml " & PathIn & FileIn & " " & PathOut & FileOut
        Else
            hkxcmdProcess.StartInfo.Arguments = "Convert " & hkxcmd_Params & " " & PathIn & FileIn & " " & PathOut & FileOut
        End If
        hkxcmdProcess.Start()
        hkxcmdProcess.WaitForExit()

    End Sub

    ''' <summary>
    ''' Builds the male or female default for a REA or PCEA folder, creating that folder if needed
    ''' and deleting the earlier output first. Only the mode number, the folders and MyDefFile reach
    ''' Read_AnimsInDefault.
    ''' </summary>
    Sub Generate_REA_PCEA_Default(ByVal PCEAdir As String, ByVal isMale As Boolean)

        Dim CharDirectory As String
        Dim MyCharDirectory As String
        Dim FirstJoinLine() As String = New String(2000) {}
        Dim LastSecondLine() As String = New String(4000) {}
        Dim Xfile As String
        Dim MyDefFile As String
        Dim DefaultArray(10000) As String
        If isMale Then
            CharDirectory = "..\..\meshes\actors\character\animations\" & PCEAdir & "\male\"
            MyCharDirectory = PCEAdir & "\male"
            Xfile = "temporary_logs\defaultmale.xml"
            MyDefFile = "temporary_logs\" & PCEAdir & "defaultmale.xml"
        Else
            CharDirectory = "..\..\meshes\actors\character\animations\" & PCEAdir & "\female\"
            MyCharDirectory = PCEAdir & "\female"
            Xfile = "temporary_logs\defaultfemale.xml"
            MyDefFile = "temporary_logs\" & PCEAdir & "defaultfemale.xml"
        End If
        Dim i As Integer
        With My.Computer.FileSystem
            If Not .DirectoryExists(CharDirectory) Then .CreateDirectory(CharDirectory)
            If .FileExists(MyDefFile) Then .DeleteFile(MyDefFile)
        End With
        ' The mode is 6, plus 1 for male, plus 2 for FNIS_REA1 or 4 for FNIS_REA2. FNIS_REA1 male
        ' gives 9, FNIS_REA2 female gives 10, and any other folder gives 6 or 7.
        i = 6
        If isMale Then i = i + 1
        If PCEAdir = "FNIS_REA1" Then i = i + 2
        If PCEAdir = "FNIS_REA2" Then i = i + 4

        If isMale Then
            Read_AnimsInDefault(i, ArrDefaultM, iArrDefaultM, CharDirectory, MyCharDirectory, MyDefFile)
        Else
            Read_AnimsInDefault(i, ArrDefaultF, iArrDefaultF, CharDirectory, MyCharDirectory, MyDefFile)
        End If

    End Sub

    Sub Generate_GENDER_Default(ByVal isMale As Boolean)

        Dim CharDirectory As String
        Dim MyCharDirectory As String

        Dim FirstJoinLine() As String = New String(2000) {}
        Dim LastSecondLine() As String = New String(4000) {}
        Dim DefaultArray(10000) As String
        If isMale Then
            CharDirectory = "..\..\meshes\actors\character\animations\male\"
            MyCharDirectory = "male"
        Else
            CharDirectory = "..\..\meshes\actors\character\animations\female\"
            MyCharDirectory = "female"
        End If
        ' Without the gender folder, only a message is logged and the default array is left as it
        ' is. Otherwise mode 5 reads male animations and mode 4 female ones.
        If Not My.Computer.FileSystem.DirectoryExists(CharDirectory) Then
            LogOutput(tMsgu(15) & " " & MyCharDirectory, True, True)
        Else
            If isMale Then
                Read_AnimsInDefault(5, ArrDefaultM, iArrDefaultM, CharDirectory, MyCharDirectory, "temporary_logs\defaultmale.xml")
            Else
                Read_AnimsInDefault(4, ArrDefaultF, iArrDefaultF, CharDirectory, MyCharDirectory, "temporary_logs\defaultfemale.xml")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when SkyrimVers is at least MinVers, comparing the first three dot parts as
    ''' numbers; "??" as the first part always passes. Missing or non-numeric parts of SkyrimVers
    ''' count as 0, while MinVers needs three numeric parts. "1.9.32" against "1.8.151" gives True
    ''' at the second part; "1.5" against "1.5.97" gives False.
    ''' </summary>
    Function SkyrimMinVersOK(ByVal SkyrimVers As String, ByVal MinVers As String) As Boolean

        Dim PartShouldBe As String() = Split(SkyrimVers, ".")
        If PartShouldBe(0) = "??" Then Return True

        Dim WasVers As String() = Split(MinVers, ".")
        Dim i As Integer
        Dim j As Integer
        For i = 0 To 2
            j = 0
            If UBound(PartShouldBe) >= i Then
                If IsNumeric(PartShouldBe(i)) Then j = CInt(PartShouldBe(i))
            End If
            If j < CInt(WasVers(i)) Then Return False
            If j > CInt(WasVers(i)) Then Return True
        Next
        Return True

    End Function

    ''' <summary>
    ''' Returns SkeletonDefaultBones and "Default" when the skeleton file is missing. Otherwise it
    ''' tries to identify the skeleton and its bone count from the skeleton definitions.
    ''' </summary>
    Sub GetSkeletonBones(ByVal Skel As String, ByRef nBones As Integer, ByRef SkelName As String)

        Dim xDump As String()
        nBones = SkeletonDefaultBones
        SkelName = "Default"
        Dim i As Integer
        With My.Computer.FileSystem
            If Not .FileExists(Skel) Then
                ' unlikely
                Exit Sub
            End If
            SkelName = "Unknown"
            If .FileExists("temporary_logs\skeleton.hkx") Then .DeleteFile("temporary_logs\skeleton.hkx")
            nBones = 0
            ' For edition 2, the file size is compared with each skeleton definition, and the last
            ' match wins. Without a match, SkelName stays "Unknown" and the xml is read below.
            If SkyrimEdition > 1 Then
                Dim skelsize As Integer = Get_FileLength(Skel)
                For i = 0 To SkeletonCount - 1
                    If skelsize = PatchSkeletonSize(i) Then
                        nBones = nBonesSkeleton(i)
                        SkelName = SkeletonID(i)
                    End If
                Next
            End If
            If SkelName = "Unknown" Then
                Dim XFile As String = "temporary_logs\Skeleton.xml"
                ' Edition 1 converts a copy of the hkx to xml in temporary_logs. Edition 2 expects
                ' an xml next to the hkx with the same base name.
                If SkyrimEdition = 1 Then
                    If .FileExists(XFile) Then .DeleteFile(XFile)
                    .CopyFile(Skel, "temporary_logs\skeleton.hkx")
                    hkxcmd_Process("temporary_logs\", "skeleton.hkx", "temporary_logs\", "skeleton.xml", True)
                Else
                    XFile = Strings.Left(Skel, Skel.Length - 4) & ".xml"
                End If
                If .FileExists(XFile) Then
                    Dim xDump2 As String()
                    xDump = ReadAFile(XFile)
                    i = 0
                    nBones = 0
                    While i <= UBound(xDump)
                        ' Only the first parentIndices line counts, and setting i to the last
                        ' index ends the loop. Split on quotes, the fourth piece is the count:
                        ' name="parentIndices" numelements="99" gives 99.
                        If InStr(xDump(i), "parentIndices") > 0 Then
                            xDump2 = Split(xDump(i), Chr(34))
                            If UBound(xDump2) > 3 Then
                                nBones = CInt(xDump2(3))
                                i = UBound(xDump)
                            End If
                        End If
                        i = i + 1
                    End While
                End If
                Dim maxSkeletonBones As Integer = 0
                For i = 0 To SkeletonCount - 1
                    ' A count of 0 or the default count names no skeleton; otherwise the last
                    ' definition with the same count wins. When no count was found, the largest
                    ' count among the definitions is used.
                    If (Not nBones = SkeletonDefaultBones) And nBones <> 0 And nBones = nBonesSkeleton(i) Then
                        SkelName = SkeletonID(i)
                    End If
                    If maxSkeletonBones < nBonesSkeleton(i) Then maxSkeletonBones = nBonesSkeleton(i)
                Next
                If nBones = 0 Then nBones = maxSkeletonBones
            End If

        End With

    End Sub

End Class
