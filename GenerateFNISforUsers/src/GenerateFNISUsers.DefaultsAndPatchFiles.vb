Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.AccessControl

Partial Public Class GenerateFNISUsers
    Inherits System.Windows.Forms.Form

#Region "Global Variables"
    ''' <summary>
    ''' FNISModList1 is the existing list that mustGenerate0master compares against. It may be
    ''' Nothing, which forces generation.
    ''' </summary>
    Dim FNISModList1() As String
    ''' <summary>
    ''' Indexed by action, so it needs at least index 11.
    ''' </summary>
    Public Shared nGenderFiles() As Integer
#End Region

#Region "De-Install all BOs"
    ''' <summary>
    ''' Deletes each BO's two animation files listed in Combined_BOlist. Lines starting with "'" or
    ''' with fewer than four ";" fields are skipped, as are BOs whose meshes folder doesn't exist.
    ''' </summary>
    Public Sub DeInstall_BOs()
        Dim A() As String, BO As String, AP As String, ASF As String
        Dim ASFp As String, N As Short

        With My.Computer.FileSystem
            For Each B In FNIScommon.Combined_BOlist
                A = Split(B, ";")
                If Strings.Left(B, 1) <> "'" And UBound(A) >= 3 Then
                    BO = A(0)
                    AP = "..\..\meshes\" & A(1)
                    If Not .DirectoryExists(AP) Then
                        Continue For
                    End If
                    ASF = AP & "\" & A(2)
                    ASFp = AP & "\" & A(3)
                    ' N points just past the last backslash of AP, so the log shows the last
                    ' folder and the file, e.g. "character\file.hkx" for an AP ending in
                    ' "\character".
                    N = InStrRev(LCase(AP), "\") + 1

                    If .FileExists(ASFp) Then
                        .DeleteFile(ASFp)
                        FNIScommon.LogOutput(Mid(ASFp, N) & " " & FNIScommon.tMsgu(31), True, True)
                    End If
                    If .FileExists(ASF) Then
                        .DeleteFile(ASF)
                        FNIScommon.LogOutput(Mid(ASF, N) & " " & FNIScommon.tMsgu(31), True, True)
                    End If
                End If
            Next
        End With
    End Sub
#End Region

#Region "mustGenerate0master"
    'read FNIS_list, if a master group file must be generated or not
    Public Function mustGenerate0master(mpath As String, mfile As String, tfile As String, force As Boolean, ByRef ModList() As String) As Boolean
        ' Returns True when the master file must be rebuilt. That is always the case when no old
        ' list is loaded, the master file is missing, force is set, or this BO has no block in the
        ' old list. ModList returns the sorted mod names.
        Dim SList As New List(Of String)
        Dim LL As Integer, FL As Integer, ML As Integer, ML_ok As Integer, FL_ok As String, MP As String

        mustGenerate0master = True
        With My.Computer.FileSystem
            LL = FNIScommon.Get_FileLength(tfile)
            For Mx = 1 To FNIScommon.AnzMod
                SList.Add(FNIScommon.MyMod(Mx))
            Next Mx
            ' Sorted so the position-by-position comparison below doesn't depend on the order of
            ' MyMod.
            SList.Sort()

            ' This BO's new block is the ":" marker, the sorted mods and the template length. It
            ' is appended whether or not the old list matches.
            FNISModlist2L.Add(":" & FNIScommon.BO_List(FNIScommon.MyBO))
            FNISModlist2L.AddRange(SList)
            FNISModlist2L.Add(Format(LL))
            ModList = SList.ToArray

            'if the list file exists, no new generation, if list and generated file differ
            If Not IsNothing(FNISModList1) And (.FileExists(mpath & mfile)) And Not force Then
                ML_ok = -1
                'need to check the existing filelists, if they fit to the mod list.
                For i = 0 To UBound(FNISModList1) - 2
                    If FNISModList1(i) = ":" & FNIScommon.BO_List(FNIScommon.MyBO) Then
                        ML_ok = i
                        ' Setting the loop variable to the upper bound ends the loop at the first
                        ' match.
                        i = UBound(FNISModList1)
                    End If
                Next i

                If ML_ok > -1 Then
                    'examine the BO mod list
                    ML = -1
                    For ML_I = ML_ok + 1 To UBound(FNISModList1)
                        If Strings.Left(FNISModList1(ML_I), 1) = ":" Then
                            ' A stored block is the marker, ML mod names, the template length and
                            ' one more number, so the distance to the next marker minus 3 is the
                            ' mod count. For example, a marker at 0 and the next at 6 gives ML =
                            ' 3: mods at 1-3, length at 4, number at 5.
                            ML = ML_I - ML_ok - 3
                            ML_I = UBound(FNISModList1)
                        End If
                    Next ML_I
                    If ML < 0 Then
                        ' This is the last block in the list. Everything after the marker except
                        ' the two trailing lines is taken as mod names.
                        ML = UBound(FNISModList1) - ML_ok - 2
                    End If
                End If
                FL = FNIScommon.Get_FileLength(mpath & mfile)
                If UBound(FNISModList1) = -1 Or ML_ok = -1 Then
                    mustGenerate0master = True
                Else
                    FL_ok = FNISModList1(ML_ok + ML + 1)
                    MP = FNISModList1(ML_ok + ML + 2)
                    ' The master file is kept only if the mod count, the template length and a
                    ' positive trailing number all match, and every stored name equals the sorted
                    ' current list at the same position.
                    If ML = FNIScommon.AnzMod And IsNumeric(FL_ok) And (IsNumeric(MP)) Then
                        If CInt(FL_ok) = LL And CInt(MP) > 0 Then
                            mustGenerate0master = False
                            For i = 0 To FNIScommon.AnzMod - 1
                                If FNISModList1(ML_ok + 1 + i) <> ModList(i) Then
                                    mustGenerate0master = True
                                End If
                            Next i
                        End If
                    End If
                End If

            End If
        End With
        If mustGenerate0master Then
            FNIScommon.LogOutput("Generate " & mfile, False, True)
        Else
            FNIScommon.LogOutput(mfile & " ok", False, True)
        End If
    End Function
#End Region

#Region "Read_AnimsInDefault"
    'read the list of animation files and compare it with the matching default files
    Public Sub Read_AnimsInDefault(action As Integer, ByRef DefaultArray() As String, NoElem As Integer, PathToAnims As String, PathToAnimsShort As String, Outfile As String)

        'The same routine serves several purposes
        'action=1:  RegisterAnimSkyrim - use the files list of mod "Skyrim"
        'action=2:  RegisterAnimOTHER  - see action 1 - not used, should not happen that "skyrim" animations appear in mod registration
        'action=3:  RegisterAnimALL     - see action 1
        '   action 1,2,3 will change the filelist entries of the animations in the FNISlist but will not modify the defaultArray - no files written/updated
        'action=4,5:   gender files (female/male)
        'action=6,7:   PCEA files (female/male)
        'action=8,9:   FNIS_REA1 files (female/male)
        'action=10,11: FNIS_REA2 files (female/male)
        '   action 4 - 11 will put the new animation paths into the default lines and write the file <Outfile>

        Dim DefaultArray2(MAXDEFAULT) As String
        ' DefaultArray2 limits NoElem to 16001 lines. found() tracks matched folder files by their
        ' position in AnimFiles, up to 2001 files.
        Dim defaultLine As String
        Dim i As Integer, iD As Integer, FoundDef As Integer, InStr1 As Integer, InStr2 As Integer, InStr3 As Integer
        FoundDef = 0
        Dim arr() As String, ShortFile As String, crc As UInteger, ok As Boolean
        Dim patchName As String
        Dim AnimFiles As New List(Of String)
        Dim found(2000) As Boolean
        Dim ii As Integer

        If action > 3 Then
            nGenderFiles(action) = 0
        End If

        patchName = ""
        If action >= 4 And action <= 11 Then
            ' for gender: in BBP_GUN also the gender files may have two animations in one file

            'reads the list of matching animation files and collects them in the List(string) "AnimFiles" (more effective than reading again and again)
            FoundDef = 0
            For Each AnimFile As String In My.Computer.FileSystem.GetFiles(PathToAnims, FileIO.SearchOption.SearchTopLevelOnly, "*.hkx")
                arr = Split(Replace(AnimFile, "/", "\"), "\")
                ShortFile = arr(UBound(arr))
                'need to add each short anim filename only one
                AnimFiles.Add(ShortFile)   'this is the ADD from _A.hkx 

                'handling of PCEA/Genderfiles in newer/older versions
                crc = FNIScommon.CRC32_Calc(LCase(Strings.Left(ShortFile, Len(ShortFile) - 4)))  ' crc of the file name without the file extension
                iD = 0
                ok = False
                ' A file name found in several folders (gender, PCEA, REA) keeps one entry that
                ' collects one flag per action.
                Do While (Not ok) And (iD < iPCEAgenderFile)
                    If PCEAgenderFile(iD).crc = crc Then      ' if found, ok - iD points to the matching file entry
                        If FNIScommon.DebugOutput > 1 Then
                            FNIScommon.LogOutput(Str(action) & " Multi PCEA/Gender filename: " & PCEAgenderFile(iD).name, False, True)
                        End If
                        ok = True
                    End If
                    If Not ok Then
                        iD = iD + 1
                    End If
                Loop
                ' New entries are only taken below UBound, so the last slot stays unused. Once the
                ' table is full, an unknown file gets no flag but is still matched below.
                If (Not ok) And (iPCEAgenderFile < UBound(PCEAgenderFile)) Then    ' file not yet logged - add it to the list
                    PCEAgenderFile(iPCEAgenderFile).crc = crc
                    PCEAgenderFile(iPCEAgenderFile).name = ShortFile
                    PCEAgenderFile(iPCEAgenderFile).isGender_F = False
                    PCEAgenderFile(iPCEAgenderFile).isGender_M = False
                    PCEAgenderFile(iPCEAgenderFile).isPCEA_F = False
                    PCEAgenderFile(iPCEAgenderFile).isPCEA_M = False
                    PCEAgenderFile(iPCEAgenderFile).isREA1_F = False
                    PCEAgenderFile(iPCEAgenderFile).isREA1_M = False
                    PCEAgenderFile(iPCEAgenderFile).isREA2_F = False
                    PCEAgenderFile(iPCEAgenderFile).isREA2_M = False

                    If FNIScommon.DebugOutput > 1 Then
                        FNIScommon.LogOutput(Str(action) & "   New PCEA/Gender filename: " & PCEAgenderFile(iPCEAgenderFile).name, False, True)
                    End If
                    iD = iPCEAgenderFile
                    ok = True
                    iPCEAgenderFile = iPCEAgenderFile + 1
                End If
                If ok Then
                    If action = 4 Then
                        PCEAgenderFile(iD).isGender_F = True
                    ElseIf action = 5 Then
                        PCEAgenderFile(iD).isGender_M = True
                    ElseIf action = 6 Then
                        PCEAgenderFile(iD).isPCEA_F = True
                    ElseIf action = 7 Then
                        PCEAgenderFile(iD).isPCEA_M = True
                    ElseIf action = 8 Then
                        PCEAgenderFile(iD).isREA1_F = True
                    ElseIf action = 9 Then
                        PCEAgenderFile(iD).isREA1_M = True
                    ElseIf action = 10 Then
                        PCEAgenderFile(iD).isREA2_F = True
                    ElseIf action = 11 Then
                        PCEAgenderFile(iD).isREA2_M = True
                    End If
                End If
            Next AnimFile

            If action = 4 Or action = 5 Then
                patchName = GENDERname
            ElseIf action = 6 Or action = 7 Then
                patchName = PCEAName
            ElseIf action = 8 Or action = 9 Then
                patchName = REA1Name
            ElseIf action = 10 Or action = 11 Then
                patchName = REA2Name
            End If
        End If

        'read the standard array up to the FNIS lines - gender and pcea files
        i = 0
        ' Skips to the first filename line. Lines starting with "<!--" don't count.
        Do While (InStr(DefaultArray(i), "<hkcstring>") = 0 Or InStr(DefaultArray(i), "<!--") = 1) And i < NoElem
            i = i + 1
        Loop
        ' Actions 6-11 edit a copy, so DefaultArray keeps its unmodified paths. Actions 4 and 5
        ' edit DefaultArray itself, and the caller sees that change through ByRef.
        If action >= 6 Then
            Array.Copy(DefaultArray, DefaultArray2, NoElem)
        End If

        'read the standard array - find the FNIS lines 
        iD = 0
        ' The default list ends at the FNIS start marker or at the closing hkparam. iD numbers the
        ' defaults from 0 in this order.
        Do While InStr(DefaultArray(i), "<!-- Start FNIS") = 0 And InStr(DefaultArray(i), "</hkparam>") <= 0 And i < NoElem
            defaultLine = DefaultArray(i)
            InStr1 = InStr(defaultLine, "<!--")
            InStr2 = InStr(defaultLine, "<hkcstring>")
            InStr3 = InStr(defaultLine, "</hkcstring>")
            ' A filename counts only if the tag isn't at column 1 and any comment starts after the
            ' closing tag.
            If InStr2 > 1 And InStr3 > InStr2 And (InStr1 = 0 Or InStr1 > InStr3) Then   ' the filename is found between <hkcstring> and </hkcstring>
                ShortFile = CStr(Mid(defaultLine, InStr2 + 11, InStr3 - InStr2 - 11))   ' skip <hkcstring>   (11)
                arr = Split(ShortFile, "\")
                ShortFile = arr(UBound(arr))

                If action = 1 Or action = 3 Then        ' gather the animation file list from DefaultArray for action=1,3 into the FNISlist - files currently not written
                    ' Collect the existing DEFAULT FNIS Animation Files - fill in AnimFileList with .actor, .modname, .animfile, .animfile_crc, .animfile_ID, .animpath, .isbsa, .comp
                    Dim AnimFileData As FNIScommon.AnimFilecc = New FNIScommon.AnimFilecc
                    With AnimFileData
                        .actor = FNIScommon.MyBO
                        .modname = "Skyrim"
                        .animfile = ShortFile
                        .animfile_crc = FNIScommon.CRC32_Calc(LCase(ShortFile))
                        .animfile_ID = iD
                        .animpath = ""
                        .isbsa = True
                        .comp = FNIScommon.BO_List(.actor) & ShortFile
                    End With
                    FNIScommon.AnimFileList.Add(AnimFileData)
                    iD = iD + 1
                ElseIf action >= 4 And action <= 11 Then ' gather the animation file information from the
                    'DefaultArray we have found a file name
                    ii = 0
                    For Each ShortFileD In AnimFiles                 'compare with the existing in PathToNewAnims files
                        ' The match is case-insensitive. The loop doesn't exit on a match, so
                        ' every folder file with the same name is marked.
                        If ShortFile.ToUpperInvariant = ShortFileD.ToUpperInvariant Then    'found a matching file in Skyrim's default FNIS list
                            ' Keeps everything through "<hkcstring>" (InStr2 + 10 characters) and
                            ' from "</hkcstring>" on. For example, "
                            ' <hkcstring>Animations\walk.hkx</hkcstring>" with PathToAnimsShort
                            ' "female" becomes "
                            ' <hkcstring>animations\female\walk.hkx</hkcstring>".
                            defaultLine = Strings.Left(defaultLine, InStr2 + 10) & "animations\" & PathToAnimsShort & "\" & ShortFile & Mid(defaultLine, InStr3)   'put the path in before gender/pcea/...files
                            If action < 6 Then 'remember the exchanged file name - gender and pacea files have a couple of anim files
                                DefaultArray(i) = defaultLine
                            Else
                                DefaultArray2(i) = defaultLine
                            End If
                            If FNIScommon.DebugOutput > 1 Then
                                FNIScommon.LogOutput(patchName & " file: Animations\" & PathToAnimsShort & "\" & ShortFile, False, True)
                            End If
                            FoundDef = FoundDef + 1
                            found(ii) = True
                        End If
                        ii = ii + 1
                    Next ShortFileD

                End If
            End If
            i = i + 1
        Loop

        If action = 1 Or action = 3 Then
            ' provide a listing of all default animations together with the animation variants defined through FNIS_list
            i = 0
            ' FNIS_list animations continue the iD numbering after the defaults, so the lower IDs
            ' are the default entries.
            Do While i <= FNIScommon.AnzAnim - 1
                If FNIScommon.AnimFile(i) <> "" And Not (FNIScommon.AnimKoption(i)) Then
                    Dim AnimFileData As FNIScommon.AnimFilecc = New FNIScommon.AnimFilecc
                    With AnimFileData
                        .actor = FNIScommon.MyBO
                        .modname = FNIScommon.MyMod(FNIScommon.AnimMod(i))
                        .animfile = FNIScommon.AnimFile(i)
                        .animfile_crc = FNIScommon.CRC32_Calc(LCase(FNIScommon.AnimFile(i)))
                        .animfile_ID = iD
                        .animpath = PathToAnims
                        .isbsa = FNIScommon.Has_Option(FNIScommon.AnimOption(i), "bsa")
                        .comp = FNIScommon.BO_List(.actor) & .animfile
                    End With
                    FNIScommon.AnimFileList.Add(AnimFileData)
                    iD = iD + 1
                End If
                i = i + 1
            Loop
        End If

        If FNIScommon.DebugOutput > 1 Then
            For Each FNIS In FNIScommon.AnimFileList
                FNIScommon.LogOutput("YYY AnimList actor animfile_ID modname animfile:" & FNIS.actor.ToString & " " & FNIS.animfile_ID.ToString & " " & FNIS.modname & " " & FNIS.animfile & " ", False, True)
            Next FNIS
        End If

        If action = 1 Or action = 3 Then
            If FNIScommon.MRD_DataListONE.Count > 0 Then
                Dim Currmodname(22000) As String
                Dim keepBlock As Boolean, animID As Integer
                For Each MRD_rec In FNIScommon.MRD_DataListONE
                    ' Only a block's first entry looks up its animation. The following entries
                    ' reuse keepBlock and animID, so MRD_DataListONE must list each block's first entry before
                    ' the rest of that block.
                    If MRD_rec.firstOfBlock Then
                        keepBlock = True
                        For Each fileEntry In FNIScommon.AnimFileList
                            If FNIScommon.MyBO = fileEntry.actor Then
                                If MRD_rec.anim_crc32 = fileEntry.animfile_crc Then
                                    animID = fileEntry.animfile_ID
                                    ' An ID below BO_DefaultAnims, or one that already has motion
                                    ' data, gets a warning, and its whole block is dropped.
                                    If (fileEntry.animfile_ID < FNIScommon.BO_DefaultAnims(FNIScommon.MyBO)) Or (Currmodname(animID) <> "") Then
                                        'special situation - 2nd animation in a file - haven't seen so far but allow for it
                                        FNIScommon.LogOutput("WARNING: Motion Data (MD/RD) multiply defined for " & fileEntry.animfile & ". Mods " & fileEntry.modname & " and " & FNIScommon.MyMod(MRD_rec.modId), True, True)
                                        keepBlock = False
                                    End If
                                    ' Indexed by animfile_ID, so IDs must stay below 22001.
                                    Currmodname(animID) = fileEntry.modname
                                End If
                            End If
                        Next fileEntry
                        If keepBlock Then
                            FNIScommon.MRD_BO_nAnims(FNIScommon.MyBO) += 1
                        End If
                    End If

                    If keepBlock Then
                        MRD_rec.currAnim = animID
                        FNIScommon.MRD_DataListALL.Add(MRD_rec)
                        FNIScommon.MRD_BO_nMRD(FNIScommon.MyBO) += 1
                    End If
                Next  'MRD data list
                ' Cleared so the next call only processes newly collected MD/RD entries.
                FNIScommon.MRD_DataListONE.Clear()

            End If

        ElseIf action = 4 Or action = 5 Then
            nGenderFiles(action) = FoundDef
            FNIScommon.LogOutput(Str(FoundDef) & " " & FNIScommon.tMsgu(16) & " Animations\" & PathToAnimsShort, True, True)

            FNIScommon.WriteAFile(Outfile, DefaultArray, NoElem)   ' write the PCEA/gender file
        ElseIf action >= 6 And action <= 11 Then
            nGenderFiles(action) = FoundDef
            FNIScommon.LogOutput(Str(FoundDef) & " " & FNIScommon.tMsgu(16) & " Animations\" & PathToAnimsShort, True, True)
            Dim nNotFound As Integer
            nNotFound = 0
            ii = 0
            For Each ShortFile In AnimFiles
                ' Folder files with no matching default line are listed and counted for the
                ' warning. They are not written into the output file.
                If found(ii) = False Then
                    FNIScommon.LogOutput(Replace(FNIScommon.tMsgu(14), "<1>", patchName) & ": Animations\" & PathToAnimsShort & "\" & ShortFile, False, True)
                    nNotFound = nNotFound + 1
                End If
                ii = ii + 1
            Next
            If nNotFound > 0 Then
                FNIScommon.WriteWarning(Str(nNotFound) & " " & Replace(FNIScommon.tWarn(9), "<1>", PathToAnimsShort))
            End If
            FNIScommon.WriteAFile(Outfile, DefaultArray2, NoElem)   ' write the PCEA/gender file
        End If
    End Sub
#End Region

#Region "Read_PatchAFNames"
    'readPatch_Animationfiles
    Sub Read_PatchAFNames()
        'sub to read all animationfile entries from the PatchAnimationfiles.txt
        'as different patches may exist, it works with multiple passes and check for each line, if its a desired anim file (according BOs and if patch is installed)
        Dim PatchAnimfileName As String = "PatchAnimationFiles.txt"
        Dim npos As Integer
        Dim CheckFile() As String
        Dim iline As Integer, PatchBOValid As Boolean
        Dim OneLine() As String
        Dim Patchpath As String, PatchID As String, i As Integer, k As Integer
        Dim NextAnimFile As String, NextAnimState As String
        Dim FoundAnim As Boolean, FoundAnim_OK As Boolean
        Dim BOTestMale As Integer, BOTestFemale As Integer, BOTestCreature As Integer, BOTestD As Integer
        Dim ErrCode As Integer

        ErrCode = 0
        PatchID = ""
        Patchpath = ""
        PatchBOValid = False

        If Not My.Computer.FileSystem.FileExists(PatchAnimfileName) Then
            FNIScommon.ErrString = PatchAnimfileName
            Err.Raise(2001)
        End If

        CheckFile = FNIScommon.ReadAFile(PatchAnimfileName)

        BOTestD = 0
        NextAnimState = ""
        FNIScommon.iFirstPatchanim = FNIScommon.AnzAnim

        For Each FLINE1 In CheckFile
            ' Counts every line, including blank and comment lines, so the error message gives the
            ' real file line number.
            iline = iline + 1
            npos = InStr(FLINE1, "'")
            If npos > 0 Then
                FLINE1 = Strings.Left(FLINE1, npos - 1)
            End If
            FLINE1 = FLINE1.Replace(vbTab, " ")
            FLINE1 = Trim(System.Text.RegularExpressions.Regex.Replace(FLINE1, " +", " "))
            If FLINE1 = "" Or FLINE1 = " " Then
            Else
                OneLine = Split(FLINE1, " ")
                If UBound(OneLine) < 3 And Not (OneLine(0) = "RD" And UBound(OneLine) = 2) Then
                    ErrCode = 1
                    GoTo abort
                End If

                'fill the MRD_DataList with all MD entries in Patchanimations
                If OneLine(0) = "MD" Or OneLine(0) = "RD" Then
                    ' An MD/RD line attaches to the last animation added, and only when the
                    ' preceding line was accepted with BO code 4. Otherwise it falls through and
                    ' is parsed like a patch line.
                    If FoundAnim And BOTestD <> 0 Then
                        ' Set before the checks so that a failed Check_MRD reports code 5. It is
                        ' reset to 0 on success.
                        ErrCode = 5
                        If OneLine(0) = "MD" Then
                            If Not FNIScommon.Check_MRD(True, FNIScommon.AnzAnim - 1, {OneLine(1), OneLine(2), OneLine(3), OneLine(4)}, -3, NextAnimState) Then
                                GoTo abort
                            End If
                        Else
                            If OneLine.Count = 3 Then   ' RD
                                If Not FNIScommon.Check_MRD(False, FNIScommon.AnzAnim - 1, {OneLine(1), OneLine(2)}, -3, NextAnimState) Then
                                    GoTo abort
                                End If
                            ElseIf OneLine.Count = 6 Then
                                If Not FNIScommon.Check_MRD(False, FNIScommon.AnzAnim - 1, {OneLine(1), OneLine(2), OneLine(3), OneLine(4), OneLine(5)}, -3, NextAnimState) Then
                                    GoTo abort
                                End If
                            End If
                        End If
                        ErrCode = 0
                        Continue For
                    End If
                End If

                ' Cleared before any of the skips below, so a rejected line also stops the MD/RD
                ' lines after it from attaching to an earlier animation.
                BOTestMale = 0
                BOTestFemale = 0
                BOTestCreature = 0
                BOTestD = 0
                FoundAnim = False
                If OneLine(0) = "DD" Then   'its not used anymore, last version 5.0.0, but repaired in 5.5.4
                    BOTestD = 0 ' default not mandatory anymore
                End If
                ' Consecutive lines with the same patch ID reuse the result of the first one
                ' instead of checking again.
                If OneLine(0) = PatchID Then
                    PatchBOValid = FoundAnim_OK
                Else
                    PatchID = OneLine(0)
                    If PatchID = "*" Then ' accept all patches
                        PatchBOValid = True
                    ElseIf Strings.Left(PatchID, 1) = "*" Then  ' * followed by patch id - a test if patch is active or not
                        PatchBOValid = False
                        For i = 0 To FNIScommon.PatchCount - 1
                            If FNIScommon.PatchID(i) = Mid(PatchID, 2) Then
                                PatchBOValid = FNIScommon.isPatch(i)
                                i = FNIScommon.PatchCount
                            End If
                        Next i
                    Else
                        PatchBOValid = My.Computer.FileSystem.DirectoryExists("..\..\meshes\actors\character\animations\" & PatchID)   ' verify if the Patch directory exists
                        If PatchBOValid Then ' if so, get the path and look-up the array
                            k = Get_Patch_ID(PatchID)
                            If k >= 0 Then
                                FNIScommon.isPatch(k) = True    'installed pacth. For multiple patch file entries do not need to check each entry. (performance only)
                            End If
                        End If
                    End If
                    FoundAnim_OK = PatchBOValid
                End If

                If Not PatchBOValid Then
                    Continue For  'no wanted patch anim file - next line
                End If
                'it's a wanted BO - check values
                Dim PB() As String = Split(OneLine(1), "/")
                ' The codes map to bits: 1 male, 2 female, 3 creature, 4 D. Any other code aborts
                ' with code 2.
                For k = 0 To UBound(PB)
                    If PB(k) = "1" Then
                        BOTestMale = 1
                    ElseIf PB(k) = "2" Then
                        BOTestFemale = 1
                    ElseIf PB(k) = "3" Then
                        BOTestCreature = 1
                    ElseIf PB(k) = "4" Then
                        BOTestD = 1
                    Else
                        ErrCode = 2
                        GoTo abort
                    End If
                Next

                ' A path containing ".." aborts with code 3.
                If InStr(OneLine(2), "..") > 0 Then
                    ErrCode = 3
                    GoTo abort
                End If

                ' Patchpath caches the last existing directory. A line whose directory is missing
                ' is skipped and leaves the cache unchanged.
                If OneLine(2) <> Patchpath Then
                    If Not My.Computer.FileSystem.DirectoryExists("..\..\meshes\actors\character\animations\" & OneLine(2)) Then
                        Continue For   'no wanted patch anim file - next line
                    Else
                        Patchpath = OneLine(2)
                        FNIScommon.bPatchInADSF = True
                    End If
                End If

                If Not My.Computer.FileSystem.FileExists("..\..\meshes\actors\character\animations\" & Patchpath & "\" & OneLine(3)) Then
                    Continue For   'patch anim file not installed - next line
                End If

                NextAnimFile = OneLine(3)
                NextAnimState = ""
                If BOTestFemale = 1 Then
                    ' Female animations need a fifth field, the anim state. Without it the line
                    ' aborts with code 4.
                    If UBound(OneLine) < 4 Then
                        ErrCode = 4
                        GoTo abort
                    Else
                        NextAnimState = OneLine(4)
                    End If
                End If
                FNIScommon.AnimFile(FNIScommon.AnzAnim) = NextAnimFile
                FNIScommon.AnimType(FNIScommon.AnzAnim) = "patch"
                FNIScommon.AnimOption(FNIScommon.AnzAnim) = CULng(BOTestMale + 2 * BOTestFemale + 4 * BOTestCreature + 8 * BOTestD)
                ' The BO flags occupy bits 59-62 next to bsa_option. For example, codes "1/2" give
                ' 3, stored as 3 << 59.
                FNIScommon.AnimOption(FNIScommon.AnzAnim) = (FNIScommon.AnimOption(FNIScommon.AnzAnim) << 59) Or FNIScommon.bsa_option
                FNIScommon.PatchFilePath(FNIScommon.AnzAnim) = Patchpath
                FNIScommon.AnzAnim = FNIScommon.AnzAnim + 1
                FoundAnim = True

            End If
        Next FLINE1

        ' If no patch animation was added, this is iFirstPatchanim - 1, an empty range.
        FNIScommon.iLastPatchanim = FNIScommon.AnzAnim - 1
        Exit Sub

abort:
        ' Error 2015 carries the file line number and the error code. A missing file raises 2001
        ' instead.
        FNIScommon.ErrString = Str(iline) & " PatchAnimationFiles.txt" & " (" & Format(ErrCode) & ")"
        Err.Raise(2015)

    End Sub
#End Region

#Region "Break in Read loop"
    ''' <summary>
    ''' Scrolls the log to the end and pumps the message queue so the form repaints during long
    ''' loops. TextBox1 must not be empty here, because SelectionStart cannot be negative.
    ''' </summary>
    Public Sub DoBreak()
        TextBox1.Refresh()
        TextBox1.SelectionStart = TextBox1.Text.Length - 1
        TextBox1.ScrollToCaret()
        TextBox1.Update()
        System.Windows.Forms.Application.DoEvents()
    End Sub

#End Region


#Region "Windows Form Designer generated code"
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
#End Region

End Class
