' Holds the generator's shared state and a few file helpers in one partial class. Most of it is
' shared fields: per-animation parallel arrays sized by the MAX constants, counters, option masks,
' and relative path and file-name constants. Initialize_Globals resets part of that state for a
' run, builds the CRC table, prepares the hkxcmd process and caches option values from GetOptions.
' ReadAFile loads a whole text file as lines and is reused by Combined_BOlist.
' OriginalOrRedirectFolder maps a "..\..\" data path to the redirect root when redirection is on.
' Option Strict Off allows implicit narrowing and late binding throughout.
Option Explicit On
Option Strict Off

Imports System.Windows
Imports System.IO


Partial Module FNIScommon1


    Partial  Class FNIScommon

        ''' <summary>
        ''' These lists are declared without New, so they are Nothing until assigned. Of them,
        ''' Initialize_Globals only recreates MRD_DataListONE.
        ''' </summary>
        Public Shared AEList As List(Of AEcc)
        Public Shared AnimFileList As List(Of AnimFilecc)
        Public Shared MRD_DataListONE As List(Of MRD_Data)
        Public Shared MRD_DataListALL As List(Of MRD_Data)
        Public Shared MRD_LastAnim As Integer
        Public Shared MRD_LastTime As Single
        Public Shared MRD_LastTimeS As String
        Public Shared MRD_LastIsMD As Boolean

        Public Shared INI As INI_Data
        Public Shared DebugIndent As Integer = 0

        ''' <summary>
        ''' Arrays declared with (MAXANIMALL) have 10001 slots, indexes 0 to 10000. The AE and AV
        ''' detail arrays below use MAXANIMALL * 2, which gives 20001 slots.
        ''' </summary>
        Public Const MAXANIMALL As Integer = 10000
        Public Const MAXDEFAULT As Integer = 16000
        ''' <summary>
        ''' Because this is a constant, any If on isXXL is fixed when the program is built.
        ''' </summary>
        Public Const isXXL As Boolean = False


        Public Shared SkyrimEdition As Integer
        Public Shared DebugOutput As Integer
        Public Shared DebugDataRead As Boolean
        Public Const DebugDataFile As String = "..\GenerateFNIS_for_Users\DebugData.txt"
        Public Shared InputLineDeb As Integer
        Public Shared OutputLineDeb As Integer
        Public Shared FromTemplate As Integer
        Public Shared ToTemplate As Integer
        Public Shared PreCache As Integer
        Public Shared TestGeneration As Short

        Public Const MAXANIM As Integer = 2000
        Public Const MAXMODS As Integer = 200
        Public Const MAXBLOCKLEN As Integer = 600
        Public Const MAXPATCHES As Integer = 20
        Public Const MAXANIMVARS As Integer = 1000

        ''' <summary>
        ''' These paths are relative to the process's current directory, and each one starts with
        ''' the six characters "..\..\". OriginalOrRedirectFolder depends on that prefix when it
        ''' strips it with Mid(folder, 7).
        ''' </summary>
        Public Const PathToMeshes As String = "..\..\meshes\"
        Public Const PathToActors As String = "..\..\meshes\actors\"
        Public Const PathToCharacter As String = "..\..\meshes\actors\character\"
        Public Const PathToBehavior As String = "..\..\meshes\actors\character\behaviors\"
        Public Const PathToMale As String = "..\..\meshes\actors\character\characters\"
        Public Const PathToFemale As String = "..\..\meshes\actors\character\characters female\"
        Public Const PathToAnimation As String = "..\..\meshes\actors\character\animations\"
        Public Const PathToSkeletonF As String = "..\..\meshes\actors\character\character assets female\"
        Public Const PathToSkeletonM As String = "..\..\meshes\actors\character\character assets\"
        ''' <summary>
        ''' Unlike the data paths, the template and log folders sit directly under the current
        ''' directory. The file constants that follow are built on them.
        ''' </summary>
        Public Const PathToTemplate As String = "templates\"
        Public Const PathToTempLog As String = "temporary_logs\"
        Public Const PathToFNISforUsers As String = "..\GenerateFNIS_for_Users\"
        Public Const PathToLanguages As String = "..\GenerateFNIS_for_Users\languages\"
        Public Const PathToScripts As String = "..\..\scripts\"


        ''' <summary>
        ''' The leading backslash means this is meant to be appended to another directory string,
        ''' not used alone.
        ''' </summary>
        Public Const GFUDir As String = "\data\tools\GenerateFNIS_for_Users"

        Public Const FNISTemplateFile As String = "templates\FNIS_Behavior_Template.txt"
        Public Const DefaultMaleTemplateFile As String = "templates\defaultmale_Template.txt"
        Public Const DefaultFeMaleTemplateFile As String = "templates\defaultfemale_Template.txt"
        Public Const FNISUserLog As String = "temporary_logs\GenerateFNIS_LogFile.txt"
        Public Const DummyStartFile As String = "temporary_logs\DummyStart.txt"
        Public Const FNISListCollect As String = "temporary_logs\FNISListCollect.txt"
        ''' <summary>
        ''' The open state of CALfile is tracked separately in isCALfileOpen. Nothing in this file
        ''' sets either one.
        ''' </summary>
        Public Shared CALfile As StreamWriter
        Public Shared isCALfileOpen As Boolean
        Public Shared CALisFNISmod As Boolean
        Public Shared CALcountPatch As Single
        Public Shared CALcountAA As Integer
        Public Shared CALcountEmptyMod As Single
        Public Shared CALcountSAMod As Integer
        Public Shared CALcountTotal As Single

        Public Shared CALmagmtAA As Integer
        Public Shared CALmagcastmtAA As Integer
        ''' <summary>
        ''' These indexes select slots in CALanimPerType and CALanimPerTypeTotal, 0 to 16. Indexes 0
        ''' to 15 match positions in CALType, for example CALxaa = 10 gives "aa" and CALxxsplus = 15
        ''' gives "s+". 16 and 17 have no CALType entry.
        ''' </summary>
        Public Const CALx_magmt As Integer = 16
        Public Const CALx_magcastmt As Integer = 17
        Public Const CALxb As Integer = 0
        Public Const CALxs As Integer = 1
        Public Const CALxso As Integer = 2
        Public Const CALxofa As Integer = 9
        Public Const CALxaa As Integer = 10
        Public Const CALxaa_clip As Integer = 11
        Public Const CALxxmd As Integer = 12
        Public Const CALxxav As Integer = 13
        Public Const CALxxavopt As Integer = 14
        Public Const CALxxsplus As Integer = 15
        ''' <summary>
        ''' A VB array declared with (N) has N + 1 elements, so this one has indexes 0 to 16.
        ''' </summary>
        Public Shared CALanimPerType(16) As Integer
        Public Shared CALanimPerTypeTotal(16) As Integer
        ''' <summary>
        ''' This array has 16 entries, indexes 0 to 15, in the same order as the CALx index
        ''' constants above. CALCTDc below is parallel to it, also with 16 entries.
        ''' </summary>
        Public Shared CALType() As String = {"b", "s", "so", "fu", "fuo", "ch", "+", "pa", "km", "ofa", "aa", "aaclip", "!md", "av", "av+", "s+"}
        Public Shared CALCTDc() As Single = {1, 2, 2, 2, 2, 6, 1, 8, 11, 2, 0, 0, 2, 2, 0, 0} 'mult contribution per CTD value
        ''' <summary>
        ''' This array has only 10 entries, so it is not parallel to CALType.
        ''' </summary>
        Public Shared CALCTDc2() As Single = {9, 5, 3, -31, -32, 9, 2, 10, -1, 11} 'add contribution per CTD value

        Public Const CALMaxAnimsWithoutCTD As Integer = 26162

        Public Const PatchFile As String = "PatchList.txt"
        Public Const PatchFileSE As String = "PatchListSE.txt"
        Public Const PatchFileVR As String = "PatchListVR.txt"


        Public Const MyPatches As String = "MyPatches.txt"

        Public Const CPCFileName As String = "CustomPreCacheFiles.txt"
        Public Const FNISBehaviorName As String = "FNIS_*_Behavior.hkx"
        Public Const DontAskFile As String = "DontAskAgainForLink.txt"
        Public Const DontAskText As String = "This file prevents being asked again, if you want a link on your desktop."
        ''' <summary>
        ''' The three argument strings are constants. hkxcmd_Params is a separate shared field that
        ''' this file never assigns.
        ''' </summary>
        Public Const hkxcmd_Params32 As String = "-v:WIN32"
        Public Const hkxcmd_Params64 As String = "-v:AMD64"
        Public Const hkxcmd_ParamsSkel As String = "-v:xml"
        Public Shared hkxcmd_Params As String
        Public Const hkxcmdFile As String = "hkxcmd.exe"
        ''' <summary>
        ''' One Process object is created when the type is first used and is reused for every run.
        ''' Initialize_Globals sets its StartInfo, so that must happen before the process is
        ''' started.
        ''' </summary>
        Public Shared hkxcmdProcess As New Process
        Public Shared InstallDir As String
        Public Shared IsSteam As Boolean
        Public Shared LogFile As StreamWriter
        Public Shared BehaviorFile As StreamWriter


        Public Shared iAnimAEET As Integer
        Public Shared iAnimAV As Integer
        Public Shared iSline As Integer

        Public Shared AnimFileAA() As String

        Public Shared AnimListFile As String
        ''' <summary>
        ''' Every array from here to AnimKoption, apart from the fixed-size ones, is indexed by the
        ''' same animation number. One index therefore describes one animation across all of them.
        ''' </summary>
        Public Shared AnimType(MAXANIMALL) As String
        Public Shared AnimOption(MAXANIMALL) As ULong
        Public Shared AnimBlend(MAXANIMALL) As Integer
        Public Shared AnimEvent(MAXANIMALL) As String
        Public Shared AnimBehavior(MAXANIMALL) As Integer
        Public Shared AnimAE(MAXANIMALL) As Integer
        Public Shared AnimNumAE(MAXANIMALL) As Integer
        Public Shared AnimAEEvent(MAXANIMALL * 2) As Integer
        Public Shared AnimAETime(MAXANIMALL * 2) As String
        Public Shared AnimAV(MAXANIMALL) As Integer
        Public Shared AnimNumAV(MAXANIMALL) As Integer
        Public Shared AnimAVid(MAXANIMALL * 2) As Integer
        Public Shared AnimAVinvers(MAXANIMALL * 2) As Boolean

        ''' <summary>
        ''' AnimObject is two-dimensional, 4 rows (0 to 3) by 1001 columns.
        ''' </summary>
        Public Shared AnimObject(3, 1000) As String
        Public Shared AnimSfirst(12000) As Integer
        Public Shared AnimFufirst(4000) As Integer
        Public Shared AnimChfirst(1000) As Integer

        Public Shared AnimFile(MAXANIMALL) As String
        Public Shared AnimMod(MAXANIMALL) As Integer
        Public Shared AnimKoption(MAXANIMALL) As Boolean


        ''' <summary>
        ''' Initialize_Globals resets AnzAnim, AnzMod, Anz_b, Anz_s, Anz_sG, Anz_fuG, Anz_aa, Anz_ch
        ''' and Anz_chG. It does not reset the other counters here, such as AnzAnimChar,
        ''' TotalAnimations, Anz_fu, Anz_ofa, Anz_pa and Anz_km, so those keep their values between
        ''' calls unless set elsewhere.
        ''' </summary>
        Public Shared AnzAnim As Integer
        Public Shared AnzAnimChar As Integer
        Public Shared AnzAnimCharLast As Integer
        Public Shared TotalAnimations As Integer
        Public Shared AnzMod As Integer
        Public Shared AnzModChar As Integer

        ''' <summary>
        ''' MAXMODS = 200 gives 201 slots, and MyModVers is parallel to MyMod.
        ''' </summary>
        Public Shared MyMod(MAXMODS) As String
        Public Shared MyModVers(MAXMODS) As String

        Public Shared Anz_b As Integer
        Public Shared Anz_s As Integer
        Public Shared Anz_sG As Integer
        Public Shared Anz_fu As Integer
        Public Shared Anz_fuG As Integer
        Public Shared Anz_ofa As Integer
        Public Shared Anz_aa As Integer
        Public Shared Anz_aaLast As Integer
        Public Shared Anz_pa As Integer
        Public Shared Anz_km As Integer
        Public Shared Anz_ch As Integer
        Public Shared Anz_chG As Integer


        Public Shared AE1_b As Integer
        Public Shared AE1_c As Integer
        Public Shared AE1_s As Integer
        Public Shared AE1_sgf As Integer
        Public Shared AE1_sgl As Integer
        Public Shared AE1_fu As Integer
        Public Shared AE1_fuG As Integer
        Public Shared AE1_ofa As Integer
        Public Shared AE1_aa As Integer
        Public Shared AE1_pa As Integer
        Public Shared AE1_km As Integer
        Public Shared AE1_chG As Integer
        Public Shared AE1_trigger As Integer

        Public Shared CurrentTemplate As String
        Public Shared TemplateLine As Integer

        ''' <summary>
        ''' Holds one template block of up to MAXBLOCKLEN + 1 = 601 lines.
        ''' </summary>
        Public Shared BehaviorTemplate(MAXBLOCKLEN) As String
        Public Shared CurrentLine As Integer
        Public Shared BlockStartInTemplate As Integer

        ''' <summary>
        ''' The text tables tUIu through tPatch are sized by this constant, so each has 34 entries,
        ''' indexes 0 to 33.
        ''' </summary>
        Public Const TEXTPERCATEGORY As Integer = 33
        Public Shared InputLine As Integer
        Public Shared OutputLine As Integer
        Public Shared RecIndex As Integer
        ''' <summary>
        ''' Set before Err.Raise so the error handler can report what failed. ReadAFile puts the
        ''' missing file name here before raising 2001.
        ''' </summary>
        Public Shared ErrString As String
        Public Shared ErrInt As Integer
        Public Shared WarningCount As Integer
        Public Shared TotalWarnings As Integer
        Public Shared RetCode As Integer
        Public Shared LogOpen As Boolean
        Public Shared FullLog As Boolean
        Public Shared Textbox As System.Windows.Forms.TextBox
        ''' <summary>
        ''' Initialize_Globals clears all 17 entries at the start of each run.
        ''' </summary>
        Public Shared Anz_AO(16) As Integer
        '' Furniture
        Public Shared FurnitureID(7000) As Integer
        '' Patch
        Public Shared PatchCount As Integer
        Public Shared Patch_NumElement As Integer
        ''' <summary>
        ''' The patch arrays have MAXPATCHES + 1 = 21 slots. PatchFilePath is sized by MAXANIMALL
        ''' instead and is cleared by Initialize_Globals.
        ''' </summary>
        Public Shared PatchID(MAXPATCHES) As String
        Public Shared isPatch(MAXPATCHES) As Boolean
        Public Shared PatchText(MAXPATCHES) As String
        Public Shared PatchCheckFile(MAXPATCHES) As String
        Public Shared PatchFilePath(MAXANIMALL) As String
        Public Shared iFirstPatchanim As Integer
        Public Shared iLastPatchanim As Integer
        Public Shared PatchHidden(MAXPATCHES) As Integer
        Public Shared PatchReqBehaviors(MAXPATCHES) As UInteger
        Public Shared bPatchInADSF As Boolean
        Public Shared bPatchInASDSF As Boolean
        Public Shared PatchCTDcontribution(MAXPATCHES) As Integer

        '' Skeleton
        Public Const SkeletonName As String = "SKELETON"
        ''' <summary>
        ''' The skeleton arrays below share the MAXPATCHES sizing with the patch arrays.
        ''' </summary>
        Public Const SkeletonDefaultBones As Integer = 99

        Public Shared isSKELETON As Boolean = False
        Public Shared SkeletonCount As Integer
        Public Shared SkeletonID(MAXPATCHES) As String
        Public Shared nBonesSkeleton(MAXPATCHES) As Integer
        Public Shared currBones As Integer
        Public Shared PatchSkeletonSize(MAXPATCHES) As Integer

        ''' <summary>
        ''' Seven parallel message tables with one entry per text number.
        ''' </summary>
        Public Shared tUIu(TEXTPERCATEGORY) As String
        Public Shared tUIm(TEXTPERCATEGORY) As String
        Public Shared tMsgu(TEXTPERCATEGORY) As String
        Public Shared tMsgm(TEXTPERCATEGORY) As String
        Public Shared tWarn(TEXTPERCATEGORY) As String
        Public Shared tErr(TEXTPERCATEGORY) As String
        Public Shared tPatch(TEXTPERCATEGORY) As String

        '' AnimVars
        Public Shared AnzAnimVars(16) As Integer
        ''' <summary>
        ''' The second dimension is 0 to 16, 17 columns, matching the per-template arrays sized
        ''' nTEMPLATE = 16.
        ''' </summary>
        Public Shared AnimVarName(MAXANIMVARS, 16) As String
        ''' <summary>
        ''' Same shape as AnimVarName, with the variable index first and the template index second.
        ''' </summary>
        Public Shared AnimVarType(MAXANIMVARS, 16) As String
        Public Shared AnimVarValue(MAXANIMVARS, 16) As String

        Public Const PCEA2Name As String = "PCEA2"
        Public Const PCEAName As String = "PCEA"
        Public Shared isPCEA2 As Boolean = False
        Public Shared isPCEA As Boolean = False
        Public Shared PCEAdirFound As Boolean

        Public Const REA1Name As String = "FNIS_REA1"  'protected mode
        Public Const REA2Name As String = "FNIS_REA2"  'unprotected mode
        Public Shared isREA1 As Boolean = False
        Public Shared isREA2 As Boolean = False
        Public Const GENDERname As String = "GENDER"
        Public Shared isGENDER As Boolean = False
        Public Const HKX_COMPATname As String = "HKX_COMPAT"
        Public Shared isHKX_COMPAT As Boolean = False
        Public Const FILE_REDIRname As String = "FILE_REDIR"
        Public Shared isFILE_REDIR As Boolean = False
        ''' <summary>
        ''' Each of these holds up to MAXDEFAULT + 1 = 16001 lines. iArrDefaultF and iArrDefaultM
        ''' are kept alongside as counts.
        ''' </summary>
        Public Shared ArrDefaultF(MAXDEFAULT) As String
        Public Shared ArrDefaultM(MAXDEFAULT) As String
        Public Shared iArrDefaultF As Integer
        Public Shared iArrDefaultM As Integer
        ''' <summary>
        ''' SymAddr and SymAddrVal are parallel, 31 entries each.
        ''' </summary>
        Public Shared SymAddrVal(30) As Integer
        Public Shared SymAddr(30) As String
        Public Shared firstAO(MAXANIMALL) As Integer
        Public Shared nAO(MAXANIMALL) As Integer
        Public Shared AOList(MAXANIMALL) As Integer
        Public Shared AOfirst(MAXANIMALL) As Boolean
        Public Shared lastLanguage As String
        ''' <summary>
        ''' Initialize_Globals seeds entry 0 with "0.6" and sets lastBlend to 0, so every run starts
        ''' with that one entry.
        ''' </summary>
        Public Shared BlendList(1000) As String
        Public Shared RecIncrement As Integer
        Public Shared SymAddrInd As Integer
        Public Shared nextAO As Integer
        Public Shared lastBlend As Integer
        Public Shared IsOptimizedBlock As Integer
        Public Shared OptimizedIndex(20) As Integer
        Public Shared OptimizedCount As Integer
        Public Shared MtBehaviorRI As Integer
        Public Shared B0_masterRI As Integer
        Public Shared MtBehaviorAA As Integer
        Public Shared B0_masterAA As Integer
        Public Shared FirstSubBlockLine As Integer
        Public Shared SubBlockMult As Integer
        Public Shared BO_List(100) As String
        Public Shared BO_DefaultAnims(100) As Integer
        Public Const BOFile As String = "..\GenerateFNIS_for_Users\BehavioredObjects.txt"
        Public Shared MyBO As Integer
        Public Shared MyBOFolder As String
        Public Shared MyDefaultAE As String
        Public Shared MyAOUnequip As String
        Public Shared No_BO As Integer
        Public Shared No_BOmods As Integer
        ''' <summary>
        ''' The negative values are for non-behavior sources and 0 to 4 are behavior kinds.
        ''' Initialize_Globals passes is_definition when it reads the option values.
        ''' </summary>
        Public Const is_datafile As Integer = -3
        Public Const is_definition As Integer = -2
        Public Const is_template As Integer = -1
        Public Const is_custom As Integer = 0
        Public Const is_mt_behavior As Integer = 1
        Public Const is_0_master As Integer = 2
        Public Const is_default As Integer = 3
        Public Const is_otherBehavior As Integer = 4
        ''' <summary>
        ''' nTEMPLATE = 16 gives per-template arrays of 17 entries, matching the literal 16 used for
        ''' AnzAnimVars, Anz_AO and the second dimension of AnimVarName.
        ''' </summary>
        Public Const nTEMPLATE As Integer = 16
        Public Shared isAAbehavior As UInteger
        ''' <summary>
        ''' Filled once per Initialize_Globals from GetOptions. They are ULong like AnimOption, so a
        ''' value read from an animation entry can be compared with them without narrowing.
        ''' </summary>
        Public Shared h_option As ULong
        Public Shared hminus_option As ULong
        Public Shared hplus_option As ULong
        Public Shared F_option As ULong
        Public Shared L_option As ULong
        Public Shared AV_option As ULong
        Public Shared k_option As ULong
        Public Shared o_option As ULong
        Public Shared ominus_option As ULong
        Public Shared oplus_option As ULong
        Public Shared bsa_option As ULong
        Public Shared ac_option As ULong
        Public Shared ac0_option As ULong
        Public Shared ac1_option As ULong
        Public Shared mdz_option As ULong

        ''' <summary>
        ''' AllAEread and AllAVread start False and are not reset by Initialize_Globals. Once set,
        ''' they stay set for the rest of the process.
        ''' </summary>
        Public Shared AllAEfile As String = "..\GenerateFNIS_for_Users\AnimEvents.txt"
        Public Shared AllAEread As Boolean = False
        Public Shared AllAEbehavior(nTEMPLATE) As String
        Public Shared AllAEfirst(nTEMPLATE) As Integer
        Public Shared AllAEnum(nTEMPLATE) As Integer
        Public Shared CustomAEnum(nTEMPLATE) As Integer
        Public Shared CustomAE(nTEMPLATE, 1000) As String
        Public Shared AllAVfile As String = "..\GenerateFNIS_for_Users\AnimVars.txt"
        Public Shared AllAVread As Boolean = False
        Public Shared AllAVfirst(nTEMPLATE) As Integer
        Public Shared AllAVnum(nTEMPLATE) As Integer
        Public Shared AllTemplatesFile As String = "..\GenerateFNIS_for_Users\FNIS_Templates.txt"
        ''' <summary>
        ''' 41 slots, indexes 0 to 40. nAllTemplates is kept separately as the count.
        ''' </summary>
        Public Shared AllTemplates(40) As AllTemplatesEntry

        Public Shared AllAE() As String
        Public Shared AllAV() As String
        Public Shared nAllTemplates As Integer
        Public Shared CurrentTemplateType As Integer
        Public Shared OptionTime As String
        Public Shared FNIS_for_Users As Boolean
        Public Shared called_from_Projects As Boolean

        ''' <summary>
        ''' Filled by CRC32_Tab_Init, which Initialize_Globals calls on every run.
        ''' </summary>
        Public Shared crc_tab32(256) As UInteger
        Public Shared MRD_BO_nAnims(100) As Integer
        Public Shared MRD_BO_nMRD(100) As Integer

        ''' <summary>
        ''' Returns every line of the file as an array, with line terminators removed. An empty file
        ''' gives a zero-length array. A missing file raises VB error 2001 instead of returning.
        ''' </summary>
        Public Shared Function ReadAFile(ByVal FileName As String) As String()
            Dim FileStream As FileStream
            Dim lines As List(Of String)
            Dim reader As StreamReader

            ' The check runs before opening so a missing file produces error 2001 with its name in
            ' ErrString, not a .NET exception. On Windows the upper-casing does not change the
            ' result, because file names are matched without regard to case.
            If Not My.Computer.FileSystem.FileExists(FileName.ToUpperInvariant) Then
                ErrString = FileName
                Err.Raise(2001)
            End If

            FileStream = New FileStream(FileName, FileMode.Open)
            ' This constructor also honours a byte order mark if the file has one.
            reader = New StreamReader(FileStream, System.Text.Encoding.UTF8)
            lines = New List(Of String)
            ' Peek returns -1 at end of stream, so the loop stops after the last line. A final
            ' line without a newline is still read.
            Do While (Not reader.Peek < 0)

                lines.Add(reader.ReadLine)

            Loop
            FileStream.Close()
            reader.Close()
            Return lines.ToArray()

        End Function


        ''' <summary>
        ''' Resets per-run counters and buffers, recreates MRD_DataListONE, builds the CRC table and
        ''' configures hkxcmdProcess. It then reads each option value through GetOptions, passing
        ''' AnimListFile as it stands at the time of the call.
        ''' </summary>
        Public Shared Sub Initialize_Globals()

            AnzAnim = 0
            AnzMod = 0
            Anz_b = 0
            Anz_s = 0
            Anz_sG = 0
            Anz_fuG = 0
            Anz_aa = 0
            Anz_ch = 0
            Anz_chG = 0
            nextAO = 0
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
            Array.Clear(Anz_AO, 0, Anz_AO.Length)
            Array.Clear(nAO, 0, nAO.Length)
            Array.Clear(CustomAEnum, 0, CustomAEnum.Length)
            Array.Clear(PatchFilePath, 0, PatchFilePath.Length)
            Array.Clear(AnimFile, 0, AnimFile.Length)
            ' A fresh list discards the previous run's entries. MRD_DataListALL is left as it is.
            MRD_DataListONE = New List(Of MRD_Data)

            CRC32_Tab_Init()
            ' UseShellExecute must be False for CreateNoWindow to take effect. The ".\" file name
            ' resolves against the current directory, so hkxcmd.exe is expected beside the working
            ' folder.
            hkxcmdProcess.StartInfo.UseShellExecute = False
            hkxcmdProcess.StartInfo.FileName = ".\" & hkxcmdFile
            hkxcmdProcess.StartInfo.CreateNoWindow = True
            ' Each call passes the option text, AnimListFile and is_definition. The fifteen
            ' results are stored in the shared option fields.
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


        ''' <summary>
        ''' Writes StringArray(0) through StringArray(Elements - 1) as lines, creating or
        ''' overwriting FileName. With Elements = 0 the result is an empty file. An Elements value
        ''' larger than the array length throws IndexOutOfRangeException partway through the write.
        ''' </summary>
        Public Shared Sub WriteAFile(ByVal FileName As String, ByRef StringArray() As String, ByVal Elements As Integer)

            Dim ctr As Integer
            Using outputFile As New StreamWriter(FileName)
                For ctr = 0 To Elements - 1

                    outputFile.WriteLine(StringArray(ctr))

                Next
                outputFile.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Returns the lines of BOFile followed by the lines of every .txt file in
        ''' PathToFNISforUsers whose name begins with the same stem plus "_". The names from
        ''' Read_Directory are joined to PathToFNISforUsers, so they are used as bare file names.
        ''' Duplicates are not removed. A missing BOFile raises error 2001 through ReadAFile.
        ''' </summary>
        Public Shared Function Combined_BOlist() As List(Of String)
            Dim BOnames() As String
            Dim BOname As String
            Dim pathParts() As String
            Dim combinedlist As List(Of String)
            Dim fileEntries As List(Of String)

            ' Takes the last path segment, giving "BehavioredObjects.txt".
            pathParts = Split(BOFile, "\")

            BOname = pathParts(UBound(pathParts))

            BOnames = ReadAFile(BOFile)
            combinedlist  = BOnames.ToList

            'add custom BO-lists
            fileEntries = Read_Directory(PathToFNISforUsers, ".txt")

            For Each filename As String In fileEntries

                ' Example: BOname has 21 characters, so the code compares the first 18 characters
                ' of the file name, lower-cased, with "behavioredobjects" & "_".
                ' "BehavioredObjects_Mine.txt" matches. "BehavioredObjects.txt" does not match,
                ' because its 18th character is ".", so the base list is never added twice.
                If (LCase(Left(filename, Len(BOname) - 3)) = LCase(Left(BOname, Len(BOname) - 4)) & "_") Then

                    combinedlist.AddRange(ReadAFile(PathToFNISforUsers & filename).ToList)
                End If
            Next

            Return combinedlist
        End Function

        ' Returns folder (below Data, "..\..\<path>\") or, with redirection on, the same path
        ' below the redirect folder, created if missing. A leading ">" marks a redirect folder that
        ' did not exist when it was set.
        Public Shared Function OriginalOrRedirectFolder(ByVal folder As String) As String
            ' With redirection off, the input path is returned unchanged.
            If Not isFILE_REDIR Then Return folder
            ' TrimStart removes the ">" marker, and Mid(folder, 7) drops the leading "..\..\". For
            ' example, PathToScripts "..\..\scripts\" becomes the root followed by "\scripts\".
            ' The trailing backslash is kept, so callers can append file names.
            Dim target As String = INI.FILE_REDIR_Root.TrimStart(">"c) & "\" & Mid(folder, 7)
            ' CreateDirectory also creates any missing parent folders, so a redirect root that did
            ' not exist yet is built along with the subfolder.
            If Not My.Computer.FileSystem.DirectoryExists(target) Then My.Computer.FileSystem.CreateDirectory(target)
            Return target
        End Function

    End Class


End Module
