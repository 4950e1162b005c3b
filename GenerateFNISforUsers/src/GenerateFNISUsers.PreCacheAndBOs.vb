' Adds pre-cache entries to animationsetdatasinglefile.txt and regenerates the behaviors of
' behaviored objects. add_ASDSF_precache copies the file line by line into a temporary file. A
' status machine finds the V3 animation blocks after _MTSolo.txt and rebuilds each block's
' pre-cache list from PCEAgenderFile, AAcrcList and the CustomPreCacheSet entries that
' Read_CustomPreCheckFile builds from CustomPreCacheFiles.txt. The temporary file then replaces
' the original. Execute_BehavioredObjects walks the BO list and registers each animation folder in
' MyMod, which is the list Read_CustomPreCheckFile checks for installed mods. It then regenerates
' the object and master behaviors through templates and hkxcmd and records each generated file
' length in FNISModlist2L.
Imports System.IO

Partial Public Class GenerateFNISUsers
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Filled in Execute_BehavioredObjects with one text entry per BO that got animations.
    ''' </summary>
    Dim FNISModlist2L As List(Of String) 'lengths of the generated behavior files

    Public Shared iCustomPreCacheSet As Integer 'Number of entries in CustomPreCacheSet
    ''' <summary>
    ''' After Read_CustomPreCheckFile, the first lines are compacted: comment and blank lines are
    ''' removed and spaces and tabs stripped. indexCustomAnims points into this compacted part.
    ''' </summary>
    Public Shared CPCFile() As String
    ''' <summary>
    ''' add_ASDSF_precache scans PCEAgenderFile(0..iPCEAgenderFile-1).
    ''' </summary>
    Public Shared iPCEAgenderFile As Integer
    Public Shared CustomPreCacheSet() As CustomPreCache ' entries 0..iCustomPreCacheSet-1
    Public Shared PCEAgenderFile() As PCEAgenderFileData

    ' One entry of CustomPreCacheFiles.txt (Read_CustomPreCheckFile).
    Public Structure CustomPreCache
        ''' <summary>
        ''' CRC pair matched against the first two lines of each existing pre-cache entry; the
        ''' custom files are added when it matches.
        ''' </summary>
        Public refpath_crc As UInteger
        Public reffile_crc As UInteger
        ''' <summary>
        ''' Taken from "reffile_crc/n1,n2". A refnumber1 of 0 means the custom files are added at
        ''' every match.
        ''' </summary>
        Public refnumber1 As Integer
        Public refnumber2 As Integer
        ''' <summary>
        ''' Counts matches over the whole ASDSF pass and is not reset between the female and male
        ''' blocks.
        ''' </summary>
        Public refcount As Integer
        ''' <summary>
        ''' Written as the first line of every added custom entry.
        ''' </summary>
        Public custompath_crc As UInteger
        Public nCustomAnims As Integer
        ''' <summary>
        ''' The nCustomAnims file lines start at CPCFile(indexCustomAnims).
        ''' </summary>
        Public indexCustomAnims As Integer
    End Structure

    ' One gender, PCEA or REA animation file found by Read_AnimsInDefault.
    Public Structure PCEAgenderFileData
        ''' <summary>
        ''' Compared with the second line (reffile_crc) of each pre-cache entry.
        ''' </summary>
        Public crc As UInteger
        Public name As String
        ''' <summary>
        ''' Only the isGender and isPCEA flags are read in add_ASDSF_precache.
        ''' </summary>
        Public isGender_F, isGender_M, isPCEA_F, isPCEA_M, isREA1_F, isREA1_M, isREA2_F, isREA2_M As Boolean
    End Structure

    ''' <summary>
    ''' Raises error 2001 when the input is missing. Throws ApplicationException on an oversized
    ''' block or when a block runs past the end of the file.
    ''' </summary>
    Public Sub add_ASDSF_precache(ByVal ASDSF_file As String)
        '
        'Adds pre-cache entries to animationsetdatasinglefile for the two V3 animation blocks after _MTSolo.txt:
        '   first block:  3729484155 (female) and 1345400644 (PCEA female) entries
        '   second block: 911414905 (male) and 4276040576 (PCEA male) entries
        'plus the AA references and the custom entries read from CustomPreCacheFiles.txt
        '
        Dim iline, oline, nLines, status As Integer
        Dim seekreference As String
        Dim nEntries As Integer
        ' Indices 0..1000 hold 1001 lines, which is why blocks above 333 entries (999 lines) are
        ' rejected below.
        Dim SortArray2(1000) As String '1000 is assigned as a limit in this array
        Dim nPrecache As Integer
        Dim FinalPrecacheFileList As List(Of String)
        Dim j As Integer
        Dim total_ASDSF_animations As Integer

        ' The original file is replaced only after the whole pass succeeds, so an exception leaves
        ' it untouched.
        Dim outfile2 As String = "temporary_logs\animationsetdatasinglefile2.txt"
        Dim inFI = New FileInfo(ASDSF_file)
        Dim outFI = New FileInfo(outfile2)
        Dim OUTSTREAM2 As FileStream
        Dim outw2 As StreamWriter

        If Not inFI.Exists Then
            'error raised to stop subsequent processing
            ErrString = ASDSF_file
            Err.Raise(2001)
        End If

        iline = 0
        oline = 0
        status = 0

        Dim eof As Boolean = False

        OUTSTREAM2 = outFI.Open(FileMode.Create, FileAccess.Write)
        outw2 = New StreamWriter(OUTSTREAM2)
        outw2.NewLine = vbNewLine       ' Windows line ends under Mono too, as in the added entries' vbNewLine
        Using outw2
        Using INSTREAM2 = inFI.Open(FileMode.Open, FileAccess.Read)
            Using inr = New StreamReader(INSTREAM2)

                'Read through the file one line at a time
                '
                While Not inr.EndOfStream
                    ' The line is already copied to the output at this point; the status checks
                    ' below only decide how the following lines are treated.
                    seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)  'will set eof to true when reading past the last line
                    ' Status values: 0 looks for _MTSolo.txt, 1 looks for the first V3, 2 is a
                    ' female block body, 3 follows a female block, 4 looks for the male V3, 5 is a
                    ' male block body, 6 follows a male block, 7 copies the rest.
                    If status = 0 Then
                        If seekreference = "_MTSolo.txt" Then
                            status = 1
                            If DebugOutput > 1 Then
                                LogOutput("ASDSF pre-cache - MTsolo iline: " & Str(iline) & " oline:" & Str(oline), False, True)
                            End If
                        End If
                    ElseIf status = 1 Then
                        ' The line after V3 is read on the next loop pass and handled there as a
                        ' count.
                        If seekreference = "V3" Then
                            status = 2
                        End If
                    ElseIf status = 2 Or status = 5 Then
                        If DebugOutput > 1 Then
                            LogOutput("ASDSF pre-cache - V3 iline:" & Str(iline) & " oline:" & Str(oline), False, True)
                        End If

                        ' The first line after V3 is a count of lines that are copied unchanged.
                        total_ASDSF_animations = CInt(seekreference)
                        'copy the remaining lines of this block
                        For i = 1 To total_ASDSF_animations
                            seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                        Next
                        '
                        'Next line is the number of 3-line entries
                        '
                        seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                        ' Each entry spans three lines, so a count of 4 copies 12 lines.
                        total_ASDSF_animations = CInt(seekreference)
                        For i = 1 To total_ASDSF_animations * 3
                            seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                        Next
                        '
                        'Next line is the number of struct blocks, each with 3 lines and a counted list
                        '
                        seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                        total_ASDSF_animations = CInt(seekreference)
                        ' Each struct block is two lines, then a count line, then that many lines.
                        ' For example "a","b","2","x","y" is one five-line block.
                        For k = 1 To total_ASDSF_animations
                            seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                            seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                            seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                            nLines = CInt(seekreference)
                            For i = 1 To nLines
                                seekreference = ASDSF_IO(inr, outw2, iline, oline, eof)
                            Next
                        Next
                        '
                        'Next line is the number of pre-cache entries. It is written later together with the added entries
                        '
                        seekreference = ASDSF_IO(inr, outw2, iline, oline, eof, False)
                        ' WriteBack False keeps this count out of the output, because the new
                        ' count is known only after the additions are collected.
                        nEntries = CInt(seekreference)
                        ' 333 entries fill SortArray2(0..998); 334 entries would need 1002 slots.
                        If nEntries > 333 Then
                            Throw New ApplicationException("ASDSF Too many animations in animation block:" & Str(nEntries))
                        End If
                        nPrecache = nEntries 'SAVE NUMBER OF PRECACHE ENTRIES FOR LATER

                        ' The entry lines are held back too and rewritten after the new count.
                        For i = 0 To 3 * nEntries - 1
                            SortArray2(i) = ASDSF_IO(inr, outw2, iline, oline, eof, False)
                        Next
                        'We have an array that is the pre-cache block: (path_crc, reffile_crc, unknown) 0..n-1
                        FinalPrecacheFileList = New List(Of String)
                        j = 0
                        For i = 0 To nEntries - 1
                            ' The text lines are converted implicitly to UInteger; a non-numeric
                            ' line throws here.
                            Dim path_crc As UInteger = SortArray2(i * 3), reffile_crc As UInteger = SortArray2(i * 3 + 1)
                            For k = 0 To iPCEAgenderFile - 1
                                If PCEAgenderFile(k).crc = reffile_crc Then
                                    ' CInt(True) is -1, so fstat is negative. isGender_F together
                                    ' with isPCEA_M gives -1000 + -1 = -1001, which -fstat logs as
                                    ' 1001.
                                    Dim fstat As Integer = 1000 * CInt(PCEAgenderFile(k).isGender_F) _
                                                         + 100 * CInt(PCEAgenderFile(k).isGender_M) _
                                                         + 10 * CInt(PCEAgenderFile(k).isPCEA_F) _
                                                         + CInt(PCEAgenderFile(k).isPCEA_M)
                                    If DebugOutput > 1 Then
                                        LogOutput("ASDSF pre-cache - FOUND filename: " & Str(-fstat) & " " & PCEAgenderFile(k).name & Str(reffile_crc) & " " & SortArray2(i * 3), False, True)
                                    End If
                                    ' Status 2 is a female block and status 5 a male one. An entry
                                    ' already on the target gender path gets no gender duplicate,
                                    ' while PCEA entries are always added.
                                    If status = 2 Then
                                        If PCEAgenderFile(k).isGender_F And path_crc <> 3729484155UI Then
                                            FinalPrecacheFileList.Add("3729484155" + vbNewLine + SortArray2(i * 3 + 1))
                                            j = j + 1
                                        End If
                                        If PCEAgenderFile(k).isPCEA_F Then
                                            FinalPrecacheFileList.Add("1345400644" + vbNewLine + SortArray2(i * 3 + 1))
                                            j = j + 1
                                        End If
                                    ElseIf status = 5 Then
                                        If PCEAgenderFile(k).isGender_M And path_crc <> 911414905UI Then
                                            FinalPrecacheFileList.Add("911414905" + vbNewLine + SortArray2(i * 3 + 1))
                                            j = j + 1
                                        End If
                                        If PCEAgenderFile(k).isPCEA_M Then
                                            FinalPrecacheFileList.Add("4276040576" + vbNewLine + SortArray2(i * 3 + 1))
                                            j = j + 1
                                        End If
                                    End If
                                    ' Setting the loop variable to its upper bound ends the For
                                    ' after this pass, so only the first PCEAgenderFile match is
                                    ' used.
                                    k = iPCEAgenderFile 'stop
                                End If
                            Next
                            ' Each AAcrcList item with a matching reffile_crc adds its own
                            ' path_crc/crc32 pair, whatever the block gender.
                            If Not IsNothing(AAcrcList) Then
                                For Each ch As AAcrcInfo In AAcrcList
                                    If ch.reffile_crc = reffile_crc Then
                                        If DebugOutput > 2 Then
                                            LogOutput("AA pre-cache reference found: " & ch.FileName & " ref_path: " & path_crc, False, True)
                                        End If
                                        FinalPrecacheFileList.Add(ch.path_crc & vbNewLine & ch.crc32)
                                        j = j + 1
                                    End If
                                Next
                            End If
                            'Count each custom entry whose refpath_crc/reffile_crc match, and add the custom files
                            'when no counter is given or the counter matches
                            '
                            For k = 0 To iCustomPreCacheSet - 1
                                With CustomPreCacheSet(k)
                                    ' Because refcount runs across all blocks of this pass,
                                    ' refnumber1 = 2 with refnumber2 = 3 adds the files at the
                                    ' second and third matches only.
                                    If path_crc = .refpath_crc And reffile_crc = .reffile_crc Then
                                        CustomPreCacheSet(k).refcount += 1
                                        If .refnumber1 = 0 Or .refnumber1 = CustomPreCacheSet(k).refcount Or .refnumber2 = CustomPreCacheSet(k).refcount Then
                                            If DebugOutput > 1 Then
                                                LogOutput("ASDSF pre-cache - FOUND reference: " & Str(path_crc) & " " & Str(reffile_crc) & " " & Str(CustomPreCacheSet(k).refcount) & "/" & Str(.refnumber1) & "/" & Str(.refnumber2), False, True)
                                            End If
                                            ' One pair per custom file: custompath_crc, then the
                                            ' file line from CPCFile.
                                            For l = 0 To .nCustomAnims - 1
                                                FinalPrecacheFileList.Add(Format(.custompath_crc, "") & vbNewLine & CPCFile(.indexCustomAnims + l))
                                                j = j + 1
                                            Next
                                        End If
                                    End If
                                End With
                            Next k
                        Next
                        ' An entry whose two lines already stand in the block, or were added before, is not added again.
                        FinalPrecacheFileList = FinalPrecacheFileList.Except(Enumerable.Range(0, nEntries).Select(Function(x) SortArray2(x * 3) & vbNewLine & SortArray2(x * 3 + 1))).ToList()
                        ' Except is a set operation, so it also drops duplicates within the added
                        ' list. j becomes the true number of added entries.
                        j = FinalPrecacheFileList.Count

                        'Write the new number of pre-cache entries, the original entries and then the added ones
                        '
                        outw2.WriteLine(Format(nPrecache + j, ""))
                        For i = 0 To 3 * nPrecache - 1
                            outw2.WriteLine(SortArray2(i))
                        Next
                        ' Each item holds two lines joined by vbNewLine, and "7891816" supplies
                        ' the third line. Every added entry therefore spans three lines, like the
                        ' original ones.
                        For Each l In FinalPrecacheFileList
                            outw2.WriteLine(l)
                            outw2.WriteLine("7891816")
                        Next
                        ' Counts the lines written directly here: the count line plus three per
                        ' entry, so 14 entries add 43.
                        oline += 3 * (nPrecache + j) + 1
                        ' Moves status 2 to 3 or 5 to 6, so the next line decides whether another
                        ' block of the same gender follows.
                        status += 1

                    ElseIf status = 3 Then
                        ' A V3 directly after a block is handled as a further block of the same
                        ' gender.
                        If seekreference = "V3" Then
                            status = 2
                        Else
                            status = 4
                            If DebugOutput > 1 Then
                                LogOutput("ASDSF pre-cache - 2nd part iline:" & Str(iline) & " oline:" & Str(oline), False, True)
                            End If
                        End If
                    ElseIf status = 4 Then
                        If seekreference = "V3" Then
                            status = 5
                        End If
                    ElseIf status = 6 Then
                        If seekreference = "V3" Then
                            status = 5
                        Else
                            status = 7
                            If DebugOutput > 1 Then
                                LogOutput("ASDSF pre-cache - remaining lines iline:" & Str(iline) & " oline:" & Str(oline), False, True)
                            End If
                        End If
                    ElseIf status = 7 Then
                        'status 7: just copy the remaining lines
                    End If


                    ' eof is set only by a read after the last line. The loop condition prevents
                    ' that for the pass's first read, so this catches block counts that run past
                    ' the end.
                    If eof Then
                        LogOutput("ASDSF pre-cache - animationsetdatasinglefile.txt UNEXPECTED STRUCTURE iline:" & Str(iline) & " oline:" & Str(oline), True, True)
                        Throw New ApplicationException("ASDSF UNEXPECTED STRUCTURE iline:" & Str(iline) & " oline:" & Str(oline))
                    End If

                End While

                ' Both streams are closed so the temporary file is fully written and released
                ' before it is moved; the Using blocks dispose them again.
                inr.Close()
                outw2.Close()
                'Replace the original ASDSF file
                '
                With My.Computer.FileSystem
                    ' Deleted first because MoveFile without overwrite fails when the target
                    ' exists.
                    If .FileExists(ASDSF_file) Then
                        .DeleteFile(ASDSF_file)
                    End If
                    .MoveFile(outfile2, ASDSF_file)
                End With
            End Using
        End Using
        End Using

        If DebugOutput > 2 Then
            LogOutput("ASDSF pre-cache - DONE iline:" & Str(iline) & " oline:" & Str(oline), False, True)
        End If

    End Sub

    ''' <summary>
    ''' bEOF is set when the reader is already at the end; ReadLine then returns Nothing and an
    ''' empty line is written. iline counts every read, oline only lines written.
    ''' </summary>
    Public Function ASDSF_IO(ByVal sr As StreamReader, sw As StreamWriter, ByRef iline As Integer, ByRef oline As Integer, ByRef bEOF As Boolean, Optional WriteBack As Boolean = True) As String
        'Read a line,increment input line number, write the line if asked (output line)
        If sr.EndOfStream Then
            bEOF = True
        End If
        ASDSF_IO = sr.ReadLine()
        iline += 1
        If WriteBack Then
            sw.WriteLine(ASDSF_IO)
            oline += 1
        End If
    End Function
    Public Sub Read_CustomPreCheckFile()
        ' ***********************************************************************************
        'PURPOSE: read CustomPreCacheFiles.txt for the pre-cache processing of animationsetdatasinglefile.txt
        '         and fill CustomPreCacheSet with the entries of installed mods
        'VARIABLES:
        '     iCustomPreCacheSet: number of entries filled
        '     CustomPreCacheSet: array previously allocated by caller
        '
        '  A wrong file structure is logged as warning
        ' ***********************************************************************************

        Dim ok, i, found As Integer
        Dim linedata As String
        Dim cpc2work As CustomPreCache
        Dim anims() As String

        ' One structure is reused for every entry, so a field not set for an entry keeps the
        ' previous entry's value. This affects refnumber2, which the refnumber1 = 0 test makes
        ' irrelevant.
        cpc2work = New CustomPreCache()

        iCustomPreCacheSet = 0
        '
        'Read the file into memory as it is not big and we avoid read locks that way
        '
        CPCFile = FNIScommon.ReadAFile("CustomPreCacheFiles.txt")
        '
        ok = 0 'Remove comment and empty lines and save number of lines
        ' Compaction overwrites CPCFile in place. Since ok never exceeds i, no unread line is
        ' lost; lines past ok keep old content.
        For i = 0 To UBound(CPCFile)
            If Strings.Left(CPCFile(i), 1) <> "'" Then 'Ignore commented lines
                ' All spaces and tabs are removed, so names are stored and compared without any.
                linedata = Replace(Replace(CPCFile(i), " ", ""), vbTab, "")
                If linedata <> "" Then
                    CPCFile(ok) = linedata
                    ok = ok + 1
                End If
            End If
        Next
        Try
            i = 0
            ' Example entry "ModA","111","222/2,3","333","2","f1","f2" gives refpath 111, reffile
            ' 222, refnumbers 2 and 3, custompath 333, and two files from i+5. The next entry
            ' starts at i+7.
            While i < ok
                ' Mod names are compared case-insensitively against MyMod(1..AnzMod).
                Dim modname As String = LCase(CPCFile(i))
                Dim bFound As Boolean = False

                For k = 1 To AnzMod
                    If LCase(MyMod(k)) = modname Then
                        bFound = True
                        ' Setting k to AnzMod ends the loop after the match.
                        k = AnzMod 'no need to look any further
                    End If
                Next
                If DebugOutput > 1 Then
                    LogOutput("ASDSF ReadCustomPreCheckFile. Mod " & modname & " installed:" & Str(bFound), False, True)
                End If
                ' Entries of mods that are not installed are still stepped over by their count
                ' line below.
                If bFound Then
                    '
                    'Process each mod entry 
                    '
                    With cpc2work
                        .refcount = 0 'Reset counter of times we found the file
                        ' Implicit conversion to UInteger; a non-numeric line jumps to the Catch.
                        .refpath_crc = CPCFile(i + 1)
                        linedata = CPCFile(i + 2)
                        found = InStr(CPCFile(i + 2), "/")
                        If found > 0 Then
                            .reffile_crc = Strings.Left(linedata, found - 1)
                            ' The part after "/" needs two comma-separated numbers. With only one,
                            ' anims(1) throws and reading stops with a warning.
                            anims = Split(Mid(linedata, found + 1), ",")
                            .refnumber1 = CInt(anims(0))
                            .refnumber2 = CInt(anims(1))
                        Else
                            .reffile_crc = linedata
                            .refnumber1 = 0      'unused
                        End If
                        .custompath_crc = CPCFile(i + 3)
                        .nCustomAnims = CInt(CPCFile(i + 4))
                        ' Caught below like any other error, so reading stops and earlier entries
                        ' stay stored.
                        If .nCustomAnims > 500 Then
                            Throw New ApplicationException("Too many animations in CustomPreCacheFiles.txt")
                        End If
                        ' The index refers to the compacted CPCFile, which add_ASDSF_precache
                        ' reads later.
                        .indexCustomAnims = i + 5

                        CustomPreCacheSet(iCustomPreCacheSet) = cpc2work
                        iCustomPreCacheSet += 1
                        LogOutput("ASDSF ReadCustomPreCheckFile. Found entry for " & Str(cpc2work.refpath_crc) & " " & Str(cpc2work.reffile_crc) & " " & Str(cpc2work.refnumber1) & "/" & Str(cpc2work.refnumber2), False, True)
                    End With
                End If
                'move to next entry
                i += (5 + CInt(CPCFile(i + 4)))
            End While
        Catch ex As Exception
            ' Any error ends reading but keeps the entries already stored, and counts as a single
            ' warning.
            LogOutput(vbCrLf & ">>Warning: wrong file structure for CustomPreCacheFiles.txt - " & ex.Message & "<<" & vbCrLf, True, True)
            WarningCount += 1
        End Try
    End Sub
    ' ***********************************************************************************
    '
    Public Sub Execute_BehavioredObjects()
        ' * Executes GenerateBehavior and the XML to HKX conversion for the behaviored objects (BOs)
        ' *
        ' ***********************************************************************************
        Dim BehaviorTemplate1, BehaviorMaster As String
        Dim BehaviorXML, behaviortxt1, BOFolder As String
        Dim behf, DefaultMasterF, DefaultMasterXML, DefaultXML As String
        Dim behaviortxt2, behaviortxt3 As String
        Dim tString As String
        Dim bsplit(), FilesMod() As String
        Dim isDLC, bNeedModComp, isHandleDefaultFiles As Boolean
        Dim Anims As List(Of String)
        Dim ModsUsingBOs As New List(Of String) 'for statistical purpose, mod name using BO

        ' Counts the BOs whose animations led to generated behaviors.
        No_BO = 0
        'Check if the BOs (Behaviored objects) file is present
        '
        With My.Computer.FileSystem
            If Not .FileExists("..\GenerateFNIS_for_Users\BehavioredObjects.txt".ToUpperInvariant) Then
                LogOutput(vbCrLf & tMsgu(5), True, True)
            Else
                LogOutput(vbCrLf & tMsgu(28), True, True)

                For Each s As String In Combined_BOlist()
                    With My.Computer.FileSystem
                        If Strings.Left(s, 1) = "'" Then 'skip comment lines
                            Continue For
                        End If
                        '
                        ' BO list fields: 0 BO name, 1 meshes folder, 2 master behavior, 3 behavior, 5 DLC flag, 8 BO index, 9 default animations
                        '
                        bsplit = Split(s, ";")
                        If UBound(bsplit) < 9 Then 'non-BO line, skip it
                            Continue For
                        End If
                        Initialize_Globals()

                        ' Field 8 indexes BO_List and BO_DefaultAnims.
                        MyBO = CInt(bsplit(8))
                        BO_List(MyBO) = bsplit(0)
                        BO_DefaultAnims(MyBO) = CInt(bsplit(9))
                        BehaviorTemplate1 = "..\..\meshes\" & bsplit(1) & "\"
                        BehaviorMaster = bsplit(2)
                        behaviortxt1 = bsplit(3)
                        tString = Replace(Replace(bsplit(4), " ", ""), vbTab, "")
                        isDLC = bsplit(5) <> ""
                        ' isDLC stays true only when the flag is set and neither Dragonborn.bsa
                        ' nor Dawnguard.bsa exists. This selects the _noDLC_TEMPLATE.
                        If isDLC Then
                            isDLC = Not (.FileExists("..\..\Dragonborn.bsa") Or .FileExists("..\..\Dawnguard.bsa"))
                        End If
                        ' A non-empty field 7 is passed to ReadAnimationFile and skips
                        ' Read_AnimsInDefault later.
                        isHandleDefaultFiles = bsplit(7) <> ""

                        '
                        'Set and check output behavior file name
                        '
                        bsplit = Split(behaviortxt1, "\")
                        ' Field 3 is split as "folder\file": "chars\obj.hkx" gives MyBOFolder
                        ' "chars" and behaviortxt1 "obj.hkx".
                        MyBOFolder = bsplit(0)
                        behaviortxt1 = bsplit(1)

                        ' Drops the last four characters, so "obj.hkx" gives "obj.xml" and
                        ' "obj_TEMPLATE.txt".
                        behf = Strings.Left(behaviortxt1, Len(behaviortxt1) - 4)
                        BehaviorXML = behf & ".xml"
                        If isDLC Then
                            behaviortxt2 = behf & "_noDLC_TEMPLATE.txt"
                            LogOutput(BO_List(MyBO) & " behavior for non-DLC user", False, True)
                        Else
                            behaviortxt2 = behf & "_TEMPLATE.txt"
                        End If
                        BOFolder = BehaviorTemplate1 & MyBOFolder & "\"

                        bsplit = Split(BehaviorMaster, "\")
                        ' Only the first and last parts of the master path are used: "a\b\m.hkx"
                        ' gives the folder a\ under the meshes folder, the file "m.hkx" and the
                        ' template "m_default_TEMPLATE.txt".
                        DefaultMasterF = BehaviorTemplate1 & bsplit(0) & "\"
                        DefaultMasterXML = bsplit(UBound(bsplit))

                        behf = Strings.Left(DefaultMasterXML, Len(DefaultMasterXML) - 4)
                        behaviortxt3 = behf & "_default_TEMPLATE.txt"
                        DefaultXML = behf & ".xml"

                        behf = (BOFolder & Strings.Left(behaviortxt1, Len(behaviortxt1) - 4) & "_FNIS.hkx").ToUpperInvariant
                        ' An existing obj_FNIS.hkx is deleted even when the BO is skipped
                        ' afterwards.
                        If .FileExists(behf) Then
                            .DeleteFile(behf)
                        End If

                        '
                        ' Are the templates present?
                        '
                        If Not .DirectoryExists(BehaviorTemplate1.ToUpperInvariant) _
                            Or Not .FileExists((DefaultMasterF & behaviortxt3).ToUpperInvariant) _
                            Or Not .FileExists((BOFolder & behaviortxt2).ToUpperInvariant) Then
                            ' Skipped BOs add nothing to the totals at the end of the loop.
                            Continue For
                        End If

                        ' Every subfolder of the BO's animations folder is treated as a mod name.
                        Anims = Read_Directory(BehaviorTemplate1 & "animations", "")

                        For Each x As String In Anims
                            Dim bo_AnimInstallFile, bo_behavior As String
                            bo_AnimInstallFile = BehaviorTemplate1 & "animations\" & x & "\FNIS_" & x & "_" & BO_List(MyBO) & "_list.txt"
                            bo_behavior = BOFolder & "FNIS_" & x & "_" & BO_List(MyBO) & "_behavior.hkx"
                            ' A folder without its list file is ignored silently; a missing
                            ' behavior file gives a warning.
                            If Not .FileExists(bo_AnimInstallFile.ToUpperInvariant) Then
                                Continue For
                            End If
                            If Not .FileExists(bo_behavior.ToUpperInvariant) Then
                                WriteWarning(Replace(tWarn(6), "<1>", " ""Animations\" & x & """") & " (" & BO_List(MyBO) & ")")
                                Continue For
                            End If


                            ' Registers the folder in MyMod, the list Read_CustomPreCheckFile
                            ' checks.
                            AnzMod += 1
                            MyMod(AnzMod) = x

                            Dim bOk As Boolean = True

                            ' A case-insensitive test, so a mod used by several BOs is logged and
                            ' counted once in No_BOmods.
                            For Each y As String In ModsUsingBOs
                                If LCase(x) = LCase(y) Then
                                    bOk = False
                                End If
                            Next
                            If bOk Then
                                ModsUsingBOs.Add(x)
                                LogOutput(tMsgu(2) & " " & x, True, False)
                            End If
                            ReadAnimationFile(bo_AnimInstallFile, AnzMod, isHandleDefaultFiles)
                            ' The version is logged only at the mod's first occurrence.
                            If bOk Then
                                LogOutput(" " & MyModVers(AnzMod) & " ...", True, True)
                            End If
                        Next 'all animations for this behavior done

                        If AnzAnim > 0 Then
                            No_BO += 1
                            FilesMod = Nothing
                            '
                            ErrString = ""
                            ' With redirection the object behavior is always regenerated;
                            ' otherwise mustGenerate0master decides.
                            If isFILE_REDIR Then
                                bNeedModComp = True
                            Else
                                bNeedModComp = mustGenerate0master(BOFolder, behaviortxt1, BOFolder & behaviortxt2, False, FilesMod)
                            End If
                            If bNeedModComp Then
                                GenerateBehavior(BOFolder & behaviortxt2, "temporary_logs\" & BehaviorXML, 2, False, Nothing, Nothing)
                                If .FileExists((BOFolder & behaviortxt1).ToUpperInvariant) And Not isFILE_REDIR Then
                                    .DeleteFile(BOFolder & behaviortxt1)
                                End If
                                ' The conversion writes to temporary_logs, and a result there is
                                ' the success test below.
                                hkxcmd_Process("temporary_logs\", BehaviorXML, "temporary_logs\", behaviortxt1, False)
                                .CopyFile("DebugData.txt", "temporary_logs\DebugData.txt", True)
                                '
                                'Check result outcome 
                                '
                                If .FileExists(("temporary_logs\" & behaviortxt1).ToUpperInvariant) Then
                                    .MoveFile("temporary_logs\" & behaviortxt1, OriginalOrRedirectFolder(BOFolder) & behaviortxt1, True)
                                Else
                                    ErrString = behaviortxt1 & " "
                                End If
                            End If
                            ' process the master behavior
                            GenerateBehavior(DefaultMasterF & behaviortxt3, "temporary_logs\" & DefaultXML, 3, False, ArrDefaultF, iArrDefaultF)
                            ' Read_AnimsInDefault uses the ArrDefaultF filled by the
                            ' GenerateBehavior call above. Unlike the object behavior, the master
                            ' behavior is regenerated for every BO with animations.
                            If Not isHandleDefaultFiles Then
                                Read_AnimsInDefault(3, ArrDefaultF, iArrDefaultF, BehaviorTemplate1 & "animations\", Nothing, Nothing)
                            End If
                            If .FileExists(DefaultMasterF & DefaultMasterXML.ToUpperInvariant) And Not isFILE_REDIR Then
                                .DeleteFile(DefaultMasterF & DefaultMasterXML.ToUpperInvariant)
                            End If
                            hkxcmd_Process("temporary_logs\", DefaultXML, "temporary_logs\", DefaultMasterXML, False)
                            .CopyFile("DebugData.txt", "temporary_logs\DebugData.txt", True)
                            If .FileExists(("temporary_logs\" & DefaultMasterXML).ToUpperInvariant) Then
                                .MoveFile("temporary_logs\" & DefaultMasterXML, OriginalOrRedirectFolder(DefaultMasterF) & DefaultMasterXML, True)
                            Else
                                ErrString &= DefaultMasterXML & " "
                            End If
                            'abort if error detected
                            If ErrString <> "" Then
                                ' Missing results from both conversions are collected first, so
                                ' the raised error names every missing file.
                                Err.Raise(2012)
                            End If
                            ' Measured at the behavior's final, possibly redirected, location.
                            FNISModlist2L.Add(Format(Get_FileLength(OriginalOrRedirectFolder(BOFolder) & behaviortxt1), ""))

                            LogOutput(Replace(Replace(Replace(tMsgu(11), "<1>", Str(AnzAnim)), "<2>", Str(AnzMod)), "<3>", BO_List(MyBO)), False, True)
                            If WarningCount > 0 Then
                                LogOutput(Str(WarningCount) & " " & tWarn(8) & ".", False, True)
                            End If
                        End If
                    End With

                    ' Totals also include BOs without animations, but not those skipped by
                    ' Continue For.
                    TotalAnimations += AnzAnim
                    TotalWarnings += WarningCount
                Next 'all BOs done for all animations

                No_BOmods = ModsUsingBOs.Count
            End If
        End With
    End Sub
End Class
