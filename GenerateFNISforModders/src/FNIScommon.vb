' Declares the shared state of FNIScommon: size limits, relative folder and file paths, counters
' and parallel arrays for animations, mods, patches and templates, and the handle of the external
' hkxcmd process. It also supplies a few helpers. Every field is Shared, so all callers read and
' write one copy, and values set by one routine stay visible to the next. Initialize_Globals
' resets the per-run counters and arrays, builds the CRC table, sets up the process and fetches
' the option values, so only code that runs after it sees those values. ReadAFile and WriteAFile
' move whole text files to and from string arrays, and Combined_BOlist uses ReadAFile to join the
' main behaviored-objects list with any add-on lists beside it.
Imports System.IO
Imports System.Text

Partial Module FNIScommon1
Partial Public Class FNIScommon
    ''' <summary>
    ''' These limits size the arrays below; a VB array declared as X(N) has N+1 slots, indexed 0 to
    ''' N, so AnimType(MAXANIMALL) holds 10001 entries.
    ''' </summary>
    Public Const MAXANIMALL As Integer = 10000
    Public Const MAXANIM As Integer = 2000, MAXMODS As Integer = 200, MAXBLOCKLEN As Integer = 600
    Public Const MAXDEFAULT = 16000
    Public Const MAXPATCHES As Integer = 20
    Public Const MAXANIMVARS As Integer = 1001
    Public Shared SkyrimEdition As Integer
    Public Shared DebugOutput As Integer
    Public Shared DebugDataRead As Boolean
    Public Const DebugDataFile As String = "..\GenerateFNIS_for_Users\DebugData.txt"
    Public Shared InputLineDeb As Integer, OutputLineDeb As Integer
    Public Shared FromTemplate As Integer, ToTemplate As Integer
    Public Shared PreCache As Integer
    Public Shared TestGeneration As Short
    ''' <summary>
    ''' The paths are relative to the working directory, and "..\..\meshes\" reaches a meshes folder
    ''' two levels up. Each ends in a backslash so a file name can be appended with &amp;, as
    ''' FNISTemplateFile and Combined_BOlist do.
    ''' </summary>
    Public Const PathToMeshes As String = "..\..\meshes\", PathToActors As String = "..\..\meshes\actors\"
    Public Const PathToCharacter As String = "..\..\meshes\actors\character\", PathToBehavior As String = "..\..\meshes\actors\character\behaviors\"
    Public Const PathToMale As String = "..\..\meshes\actors\character\characters\", PathToFemale As String = "..\..\meshes\actors\character\characters female\"
    Public Const PathToAnimation As String = "..\..\meshes\actors\character\animations\"
    Public Const PathToSkeletonF As String = "..\..\meshes\actors\character\character assets female\"
    Public Const PathToSkeletonM As String = "..\..\meshes\actors\character\character assets\"
    Public Const PathToTemplate As String = "templates\", PathToTempLog As String = "temporary_logs\", PathToFNISforUsers As String = "..\GenerateFNIS_for_Users\"
    Public Const PathToLanguages As String = "..\GenerateFNIS_for_Users\languages\", PathToScripts As String = "..\..\scripts\"
    Public Const GFUDir As String = "\data\tools\GenerateFNIS_for_Users"
    Public Const FNISTemplateFile As String = PathToTemplate & "FNIS_Behavior_Template.txt"
    Public Const DefaultMaleTemplateFile As String = PathToTemplate & "defaultmale_Template.txt", DefaultFeMaleTemplateFile As String = PathToTemplate & "defaultfemale_Template.txt"
    Public Const FNISUserLog As String = PathToTempLog & "GenerateFNIS_LogFile.txt", DummyStartFile As String = PathToTempLog & "DummyStart.txt", PatchFile As String = "PatchList.txt", PatchFileSE As String = "PatchListSE.txt", PatchFileVR As String = "PatchListVR.txt"
    Public Const MyPatches As String = "MyPatches.txt", CPCFileName As String = "CustomPreCacheFiles.txt"
    Public Const FNISBehaviorName As String = "FNIS_*_Behavior.hkx"
    Public Const DontAskFile As String = "DontAskAgainForLink.txt"
    Public Const DontAskText As String = "This file prevents being asked again, if you want a link on your desktop."
    ''' <summary>
    ''' Only declared here. The constants that follow give fixed hkxcmd argument strings for 32-bit,
    ''' 64-bit and XML output.
    ''' </summary>
    Public Shared hkxcmd_Params As String
    Public Const hkxcmd_Params32 As String = "-v:WIN32", hkxcmd_Params64 As String = "-v:AMD64"
    Public Const hkxcmd_ParamsSkel As String = "-v:xml"
    Public Const hkxcmdFile As String = "hkxcmd.exe"
    Public Shared InstallDir As String
    Public Shared IsSteam As Boolean

    ''' <summary>
    ''' One Process object is shared by every caller. Initialize_Globals sets it to run .\hkxcmd.exe
    ''' from the working directory, without the shell and without a window.
    ''' </summary>
    Public Shared hkxcmdProcess As New System.Diagnostics.Process()

    Public Shared LogFile As StreamWriter, BehaviorFile As StreamWriter
    Public Shared iAnimAEET As Integer, iAnimAV As Integer, iSline As Integer, AnimFileAA() As String
    Public Shared AnimListFile As String, AnzAnim As Integer, AnzAnimChar As Integer, TotalAnimations As Integer, AnzMod As Integer, AnzModChar As Integer, Anz_b As Integer, Anz_s As Integer, Anz_sG As Integer, Anz_fu As Integer
    Public Shared Anz_fuG As Integer, Anz_ofa As Integer, Anz_aa As Integer, Anz_pa As Integer, Anz_km As Integer, Anz_ch As Integer, Anz_chG As Integer
    Public Shared AE1_b As Integer, AE1_c As Integer, AE1_s As Integer, AE1_sgf As Integer, AE1_sgl As Integer, AE1_fu As Integer, AE1_fuG As Integer
    Public Shared AE1_ofa As Integer, AE1_aa As Integer, AE1_pa As Integer, AE1_km As Integer, AE1_chG As Integer, AE1_trigger As Integer
    ''' <summary>
    ''' These are parallel arrays indexed by animation number: slot i of AnimType, AnimOption,
    ''' AnimEvent, AnimFile, AnimMod and the rest all describe the same animation.
    ''' </summary>
    Public Shared AnimType(MAXANIMALL) As String, AnimOption(MAXANIMALL) As ULong, AnimBlend(MAXANIMALL) As Integer, AnimEvent(MAXANIMALL) As String, AnimBehavior(MAXANIMALL) As Integer
    Public Shared AnimAE(MAXANIMALL) As Integer, AnimNumAE(MAXANIMALL) As Integer, AnimAEEvent(6000) As Integer, AnimAETime(6000) As String
    Public Shared AnimAV(MAXANIMALL) As Integer, AnimNumAV(MAXANIMALL) As Integer, AnimAVid(20000) As Integer, AnimAVinvers(20000) As Boolean
    Public Shared AnimObject(3, 1000) As String, AnimSfirst(6000) As Integer, AnimFufirst(4000) As Integer, AnimChfirst(1000) As Integer
    Public Shared PatchFilePath(MAXANIMALL) As String
    Public Shared AnimFile(MAXANIMALL) As String, AnimMod(MAXANIMALL) As Integer, AnimKoption(MAXANIMALL) As Boolean
    Public Shared MyMod(MAXMODS) As String, MyModVers(MAXMODS) As String, BehaviorTemplate(MAXBLOCKLEN) As String
    Public Shared Anz_AO(16) As Integer
    Public Shared CurrentTemplate As String, TemplateLine As Integer, CurrentLine As Integer, BlockStartInTemplate As Integer, InputLine As Integer, OutputLine As Integer, RecIndex As Integer
    Public Shared FurnitureID(7000) As Integer
    Public Shared ErrString As String, ErrInt As Integer, WarningCount As Integer, TotalWarnings As Integer, RetCode As Integer, LogOpen As Boolean, FullLog As Boolean, Textbox As TextBox
    Public Shared PatchID(MAXPATCHES) As String, isPatch(MAXPATCHES) As Boolean, PatchText(MAXPATCHES) As String, PatchCount As Integer, Patch_NumElement As Integer, PatchCheckFile(MAXPATCHES) As String
    Public Shared PatchHidden(MAXPATCHES) As Boolean, PatchReqBehaviors(MAXPATCHES) As UInteger, iFirstPatchanim As Integer, iLastPatchanim As Integer, bPatchInADSF As Boolean, bPatchInASDSF As Boolean
    Public Const SkeletonName As String = "SKELETON"
    Public Shared isSKELETON As Boolean = False
    Public Shared SkeletonCount As Integer
    Public Const SkeletonDefaultBones As Integer = 99
    Public Shared SkeletonID(MAXPATCHES) As String, nBonesSkeleton(MAXPATCHES) As Integer, PatchSkeletonSize(MAXPATCHES) As Integer
    Public Shared currBones As Integer
    Public Const TEXTPERCATEGORY As Integer = 33
    Public Shared iArrDefaultF As Integer, iArrDefaultM As Integer
    Public Const PCEA2Name As String = "PCEA2", PCEAName As String = "PCEA"
    Public Const GENDERname As String = "GENDER", HKX_COMPATname As String = "HKX_COMPAT", FILE_REDIRname As String = "FILE_REDIR"
    Public Shared isPCEA2 As Boolean = False, isPCEA As Boolean = False, PCEAdirFound As Boolean
    Public Shared isGENDER As Boolean = False, isHKX_COMPAT As Boolean = False, isFILE_REDIR As Boolean = False
    Public Shared tUIu(TEXTPERCATEGORY) As String, tUIm(TEXTPERCATEGORY) As String, tMsgu(TEXTPERCATEGORY) As String, tMsgm(TEXTPERCATEGORY) As String, tWarn(TEXTPERCATEGORY) As String, tErr(TEXTPERCATEGORY) As String, tPatch(TEXTPERCATEGORY) As String
    Public Shared lastLanguage As String
    Public Shared RecIncrement As Integer, SymAddrInd As Integer, nextAO As Integer, lastBlend As Integer, IsOptimizedBlock As Integer, OptimizedCount As Integer, MtBehaviorRI As Integer, B0_masterRI As Integer, MtBehaviorAA As Integer, B0_masterAA As Integer, FirstSubBlockLine As Integer, SubBlockMult As Integer
    ''' <summary>
    ''' AnzAnimVars and the AnimVar* tables take a second index of 0 to 16, which is the same range
    ''' as the nTEMPLATE-sized arrays below.
    ''' </summary>
    Public Shared SymAddrVal(30) As Integer, SymAddr(30) As String, AnzAnimVars(16) As Integer, AnimVarName(MAXANIMVARS, 16) As String, AnimVarType(MAXANIMVARS, 16) As String, AnimVarValue(MAXANIMVARS, 16) As String
    Public Const BOFile As String = "..\GenerateFNIS_for_Users\BehavioredObjects.txt"
    Public Shared MyBO As Integer, MyBOFolder As String, MyDefaultAE As String, MyAOUnequip As String, No_BO As Integer, No_BOmods As Integer, ArrDefaultF(MAXDEFAULT) As String, ArrDefaultM(MAXDEFAULT) As String
    Public Shared firstAO(MAXANIMALL) As Integer, nAO(MAXANIMALL) As Integer, AOList(MAXANIMALL) As Integer, AOfirst(MAXANIMALL) As Boolean, BlendList(1000) As String
    Public Shared OptimizedIndex(20) As Integer
    ''' <summary>
    ''' The negative codes mark sources that are not behavior templates (data file, definition,
    ''' template). Codes 0 to 4 name template kinds, and nTEMPLATE = 16 sizes the per-template
    ''' arrays to 17 slots.
    ''' </summary>
    Public Const is_datafile = -3, is_definition = -2, is_template = -1, is_custom = 0, is_mt_behavior = 1, is_0_master = 2, is_default = 3, is_otherBehavior = 4, nTEMPLATE = 16
    Public Shared isAAbehavior As UInteger
    Public Shared h_option As ULong, hminus_option As ULong, hplus_option As ULong, F_option As ULong, L_option As ULong, AV_option As ULong, k_option As ULong, o_option As ULong, ominus_option As ULong, oplus_option As ULong, bsa_option As ULong, ac_option As ULong, ac0_option As ULong, ac1_option As ULong, mdz_option As ULong
    Public Shared CurrentTemplateType As Integer
    Public Shared BO_List(100) As String, BO_DefaultAnims(100) As Integer
    Public Shared AllAE() As String, AllAV() As String, nAllTemplates As Integer
    Public Shared OptionTime As String
    Public Shared FNIS_for_Users As Boolean, called_from_Projects As Boolean
    Public Shared AEList As List(Of AEcc)
    Public Shared AnimFileList As List(Of AnimFilecc)

    ''' <summary>
    ''' AllAEread and AllAVread start False and record whether these two files have been loaded into
    ''' AllAE and AllAV.
    ''' </summary>
    Public Shared AllAEfile As String = "..\GenerateFNIS_for_Users\AnimEvents.txt" ' file with all animation events
    Public Shared AllAEread As Boolean = False
    Public Shared AllAEbehavior(nTEMPLATE) As String, AllAEfirst(nTEMPLATE) As Integer, AllAEnum(nTEMPLATE) As Integer
    Public Shared CustomAEnum(nTEMPLATE) As Integer, CustomAE(nTEMPLATE, 1000) As String
    Public Shared AllAVfile As String = "..\GenerateFNIS_for_Users\AnimVars.txt" ' file with all animation variables
    Public Shared AllAVread As Boolean = False
    Public Shared AllAVfirst(nTEMPLATE) As Integer, AllAVnum(nTEMPLATE) As Integer
    Public Shared MRD_LastAnim As Integer
    Public Shared MRD_LastTime As Single
    Public Shared MRD_LastTimeS As String
    Public Shared MRD_LastIsMD As Boolean
    Public Shared MRD_DataListONE As List(Of MRD_Data)
    Public Shared MRD_DataListALL As List(Of MRD_Data)
#Region "Template structure"
    Public Shared AllTemplatesFile As String = "..\GenerateFNIS_for_Users\FNIS_Templates.txt" ' file with all Templates
    Public Shared AllTemplates(40) As AllTemplatesEntry
#End Region
    ''' <summary>
    ''' The table has 257 slots (0 to 256). CRC32_Tab_Init is called from Initialize_Globals on each
    ''' reset.
    ''' </summary>
    Public Shared crc_tab32(256) As UInteger
    Public Shared INI As INI_Data
    Public Shared DebugIndent As Integer = 0
    Public Shared MRD_BO_nAnims(100) As Integer, MRD_BO_nMRD(100) As Integer
#Region "Initialization"
    ''' <summary>
    ''' Resets the per-run state so that a second generation in the same process starts from zero.
    ''' Fields not listed here keep whatever value they last held.
    ''' </summary>
    Public Shared Sub Initialize_Globals()
        AnzAnim = 0
        AnzMod = 0
        Anz_b = 0
        Anz_s = 0
        Anz_sG = 0
        Anz_fu = 0
        Anz_fuG = 0
        Anz_aa = 0
        Anz_ch = 0
        Anz_chG = 0
        nextAO = 0
        ' Slot 0 of BlendList always holds "0.6", and lastBlend = 0 points at that slot.
        BlendList(0) = "0.6"
        lastBlend = 0
        WarningCount = 0
        BehaviorFile = Nothing
        MyBO = 0
        iAnimAEET = 0
        iAnimAV = 0
        InputLine = 0
        OutputLine = 0
        bPatchInADSF = False
        bPatchInASDSF = False
        ' Array.Clear zeroes every slot of each array, including the last index, because Length
        ' counts all N+1 elements.
        Array.Clear(Anz_AO, 0, Anz_AO.Length)
        Array.Clear(nAO, 0, nAO.Length)
        Array.Clear(CustomAEnum, 0, CustomAEnum.Length)
        Array.Clear(PatchFilePath, 0, PatchFilePath.Length)
        ' A fresh list is created on each call, so data collected in an earlier run is dropped.
        ' MRD_DataListALL is not touched here.
        MRD_DataListONE = New List(Of MRD_Data)
        CRC32_Tab_Init()
        ' The process settings are reapplied on each call. This is harmless because the same
        ' Process object is reused.
        hkxcmdProcess.StartInfo.UseShellExecute = False ' New process attributes
        hkxcmdProcess.StartInfo.FileName = ".\hkxcmd.exe"
        hkxcmdProcess.StartInfo.CreateNoWindow = True
        ' Each option name is looked up once through GetOptions, with AnimListFile and the
        ' is_definition source code. The ULong results are stored here for later comparison with
        ' the per-animation AnimOption values, which have the same type.
        h_option = GetOptions("h", AnimListFile, is_definition)
        hminus_option = GetOptions("h-", AnimListFile, is_definition)
        hplus_option = GetOptions("h+", AnimListFile, is_definition)
        F_option = GetOptions("F", AnimListFile, is_definition)
        L_option = GetOptions("L", AnimListFile, is_definition)
        AV_option = GetOptions("AV", AnimListFile, is_definition)
        k_option = GetOptions("k", AnimListFile, is_definition)
        o_option = GetOptions("o", AnimListFile, is_definition)
        ominus_option = GetOptions("o-", AnimListFile, is_definition)
        oplus_option = GetOptions("o+", AnimListFile, is_definition)
        bsa_option = GetOptions("bsa", AnimListFile, is_definition)
        ac_option = GetOptions("ac", AnimListFile, is_definition)
        ac0_option = GetOptions("ac0", AnimListFile, is_definition)
        ac1_option = GetOptions("ac1", AnimListFile, is_definition)
        mdz_option = GetOptions("mdz", AnimListFile, is_definition)
    End Sub
#End Region

    ''' <summary>
    ''' Returns every line of the file as an array, with line breaks removed. An empty file gives an
    ''' empty array, and a final newline does not add an empty last element.
    ''' </summary>
    Public Shared Function ReadAFile(FileName As String) As String()
        ' On Windows, file names are case-insensitive, so upper-casing the name does not change
        ' the result. When the file is missing, ErrString carries the file name to whatever
        ' handler catches error 2001, and nothing is read.
        If Not My.Computer.FileSystem.FileExists(FileName.ToUpperInvariant()) Then
            ErrString = FileName
            Err.Raise(2001)
        End If
        Dim fileStream As New FileStream(FileName, FileMode.Open)
        Dim reader As New StreamReader(fileStream, Encoding.UTF8)
        Dim lines As New List(Of String)
        ' Peek returns -1 at end of stream, so the loop stops after the last line. Text is decoded
        ' as UTF-8.
        While reader.Peek() >= 0
            lines.Add(reader.ReadLine())
        End While
        fileStream.Close()
        reader.Close()
        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Writes only the first Elements strings, one per line, and replaces any existing file. When
    ''' Elements is 0 an empty file is created, and an Elements value larger than the array raises
    ''' an index error partway through the write.
    ''' </summary>
    Public Shared Sub WriteAFile(FileName As String, ByRef StringArray() As String, Elements As Integer)
        Dim i As Integer
        Using writer As New StreamWriter(FileName)
            For i = 0 To Elements - 1
                writer.WriteLine(StringArray(i))
            Next
            writer.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the lines of BehavioredObjects.txt followed by the lines of each file in the same
    ''' folder whose name starts with "BehavioredObjects_" (case-insensitive), in the order the
    ''' directory listing returns them.
    ''' </summary>
    Public Shared Function Combined_BOlist() As List(Of String)
        Dim pathParts As String() = Split(BOFile, "\")
        ' The file name is the part after the last backslash, so here it is
        ' "BehavioredObjects.txt", which is 21 characters long.
        Dim boFileName As String = pathParts(UBound(pathParts))
        Dim combinedList As List(Of String) = ReadAFile(BOFile).ToList()
        Dim txtFiles As List(Of String) = Read_Directory(PathToFNISforUsers, ".txt")
        For Each txtFile As String In txtFiles
            ' Both sides come to 18 characters. Left(txtFile, 18) is compared with the first 17
            ' characters "BehavioredObjects" plus "_". So "BehavioredObjects_MyMod.txt" matches,
            ' while the main file itself does not, because its 18th character is ".".
            If LCase(Left(txtFile, Len(boFileName) - 3)) = LCase(Left(boFileName, Len(boFileName) - 4)) & "_" Then
                ' Each matching file is read through ReadAFile. A name listed but missing at read
                ' time raises error 2001 and ends the whole merge.
                combinedList.AddRange(ReadAFile(PathToFNISforUsers & txtFile).ToList())
            End If
        Next
        Return combinedList
    End Function
End Class
End Module
