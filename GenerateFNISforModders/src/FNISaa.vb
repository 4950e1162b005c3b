' Collects alternate-animation declarations from mods and turns them into the data and patched
' script files the generator writes out. AAInitialize resets the shared state. ExecAAPrefix
' registers a mod's three-character prefix. ExecAASet loads the group table on first use, scans
' the mod's animation folder for prefixed files and records a bit pattern per sub-folder.
' ExecAATrigger queues trigger definitions. After all mods are read, AA_PostProcessing builds the
' flat file list and the trigger array. GetTemplateSpecificTriggerdefs resolves the triggers per
' template, and the two Patch routines stamp prefixes, sets and checksums into copies of template
' .pex files.
Imports GenerateFNISforModders.FNIScommon1.FNIScommon

Module FNISaa1

    Public Class FNISaa
        ''' <summary>
        ''' Group and animation arrays are declared with these values as upper bounds, so they hold
        ''' one more entry than the number.
        ''' </summary>
        Public Const AAmaxGroup As Integer = 54
        Public Const AAmaxAnim As Integer = 537
        Public Const sPCEA2MainFolder As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\"
        ''' <summary>
        ''' Upper limit on the sub-folder count in one set declaration; it is also the number of
        ''' folder slots written into the PCEA2 script.
        ''' </summary>
        Public Const MaxPCEA2Dir As Integer = 10
        Public Const PCEA2_Overview As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\PCEA2_Overview.txt"
        Public Const PCEA2_FileList As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\FNIS_FNIS_PCEA2_List.txt"
        Public Const PCEA2_Version As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\FNIS_FNIS_PCEA2_Version.txt"
        Public Shared AAAnim(AAmaxAnim) As String
        Public Shared AAAnimCrc32(AAmaxAnim) As UInt32
        Public Shared AAPath(AAmaxAnim) As String
        Public Shared AAAnimToGroup(AAmaxAnim) As Integer
        Public Shared AAGroup(AAmaxGroup) As String
        Public Shared AAGroupBehaviors(AAmaxGroup) As UInt32
        Public Shared AAnAnim(AAmaxGroup) As Integer
        ''' <summary>
        ''' For group g, its animations occupy AAAnim(AAAnimIndex(g)) through AAAnim(AAAnimIndex(g)
        ''' + AAnAnim(g) - 1), in table order.
        ''' </summary>
        Public Shared AAAnimIndex(AAmaxGroup) As Integer
        ''' <summary>
        ''' Running total of sub-folders that all mods have declared for each group, added to by
        ''' ExecAASet.
        ''' </summary>
        Public Shared AASetsPerGroup(AAmaxGroup) As Integer
        Public Shared iAAGroup As Integer
        Public Shared iAAAnim As Integer
        Public Shared AATotalAnimCount As Integer
        Public Shared isAADataRead As Boolean
        Public Shared AACurrentPrefixID As Integer
        Public Shared AAPrefix(30) As String
        Public Shared iAAPrefix As Integer
        Public Shared AASet(128) As AASetType
        Public Shared iAASet As Integer
        Public Shared nAAgroups As Integer
        Public Shared nAAfilesdef As Integer
        Public Shared isAAdef As Boolean
        Public Shared AATriggerList As List(Of AATriggerDef)
        Public Shared AATriggerArray() As AATriggerDef
        Public Shared MyStreamWriter As System.IO.StreamWriter
        Public Shared AAcrcList As List(Of AAcrcInfo)
        Public Structure AASetType
            Dim group As Integer 'wich animation group in animationgroup.txt?
            Dim imod As Integer        'wich mod does the group belongs to
            Dim iPrefix As Integer     'wich prefix in Prefix list
            Dim nGroups As Integer     'number of groups to create
            Dim nAnims As Integer      'number of working anims
            ''' <summary>
            ''' One entry per sub-folder; bit i is set when the group's i-th animation exists in
            ''' that sub-folder.
            ''' </summary>
            Dim defPattern() As ULong   'working anims
        End Structure
        Public Structure AATriggerDef
            Dim iAnim As Integer
            Dim group As Integer
            Dim setIndex As Integer
            Dim nTriggers As Integer
            Dim Triggers As String
            ''' <summary>
            ''' Template type for which CurrentnTriggers and CurrentTriggers were last resolved; -1
            ''' means they have not been resolved yet.
            ''' </summary>
            Dim currentTemplate As Integer
            Dim CurrentnTriggers As Integer
            Dim CurrentTriggers As String
        End Structure
        Public Structure AAcrcInfo
            Dim FileName As String
            Dim crc32 As UInt32
            Dim path_crc As UInt32
            Dim reffile_crc As UInt32
        End Structure
        Public Structure AAfileInfo
            Dim AAfilename As String
            Dim AAanimationID As Integer
            Dim length As Integer
            Dim ctime As DateTime
            Dim iPCEA2Folder As Integer
        End Structure
        '----------------------------------------------------------
        Public Shared Sub AAInitialize()
            ' Only counters and flags are reset. Array entries at or above a counter are stale but
            ' are never read, because every loop stops at the counter.
            nAAgroups = 0
            nAAfilesdef = 0
            iAAGroup = 0
            iAAAnim = 0
            iAASet = 0
            iAAPrefix = 0
            isAAbehavior = 0
            ' Clearing this flag makes the next ExecAASet reload the group table, refilling it
            ' from index 0 because iAAGroup is zero again.
            isAADataRead = False
            Array.Clear(AAPrefix, 0, UBound(AAPrefix) + 1)
            Array.Clear(AASetsPerGroup, 0, UBound(AASetsPerGroup) + 1)
            AATriggerList = New List(Of AATriggerDef)
            AAcrcList = New List(Of AAcrcInfo)
        End Sub
        '----------------------------------------------------------
        Public Shared Sub ExecAAPrefix(Prefix As String, ErrString2 As String)
            If DebugOutput > 1 Then LogOutput("AA ExexAAPrefix mod: " & MyMod(AnzMod) & " Prefix: " & Prefix, False, True)
            'declare new Alternate Animation given by Prefix. 3 charakters
            'modder must take care on uniqueness of Prefix
            ErrString = ErrString2   'set a meaningful error string
            ' AAPrefix holds 31 slots, but the cap is 30. Both the byte layout in
            ' Patch_FNIS_aa_pex and its two-digit count depend on that limit.
            If iAAPrefix = 30 Then
                LogOutput("Too many mods with Alternate Animations (>30)", True, True)
                Err.Raise(2011)
            End If
            If Len(Prefix) <> 3 Then Err.Raise(2011)

            ' The duplicate check ignores case, so "Abc" and "abc" count as the same prefix.
            For j = 0 To iAAPrefix - 1
                If LCase(Prefix) = LCase(AAPrefix(j)) Then
                    LogOutput("Alternat Animation prefix used twice", True, True)
                    Err.Raise(2011)
                End If
            Next j
            AAPrefix(iAAPrefix) = Prefix
            iAAPrefix = iAAPrefix + 1
            ' Enables ExecAASet and ExecAATrigger, both of which raise an error if no prefix has
            ' been declared yet.
            isAAdef = True
        End Sub
        '-----------------------------------------------------------
        Public Shared Sub ExecAASet(Group As String, Number As String, ErrString2 As String)
            Dim defstring As String
            Dim nGroup As Integer
            Dim found As Boolean
            ' Snapshot of the global found-file counter, used to report how many files this set
            ' alone added.
            Dim gCount As Integer = Anz_aa
            If DebugOutput > 1 Then LogOutput("AA ExexAASet mod: " & MyMod(AnzMod) & " Group: " & Group & " Number: " & Number, False, True)
            Dim acrc As AAcrcInfo

            nGroup = CInt(Number)
            ErrString = ErrString2   'set a meaningful error string
            If isAAdef = False Then Err.Raise(2011)
            If nGroup < 1 Or nGroup > MaxPCEA2Dir Then
                LogOutput("Wrong number of Alternate Animation groups (<1, > 10)", True, True)
                Err.Raise(2011)
            End If
            If iAASet = 128 Then
                LogOutput("Too many Alternate Animation groups overall (> 128)", True, True)
                Err.Raise(2011)
            End If
            ' The group table is read lazily, once, on the first set declaration.
            If isAADataRead = False Then ReadAAgroups_and_animations()
            For k = 0 To iAAGroup - 1
                ' The stored group name is compared as it was read from the table, so only a
                ' lowercase entry in the table can match the lowercased argument.
                If LCase(Group) = AAGroup(k) Then
                    found = True
                    AASet(iAASet).group = k
                    AASet(iAASet).imod = AnzMod
                    ' The set is tied to the most recently declared prefix, so a mod must call
                    ' ExecAAPrefix before its ExecAASet lines.
                    AASet(iAASet).iPrefix = iAAPrefix - 1
                    AASet(iAASet).nGroups = nGroup
                    AASet(iAASet).nAnims = 0
                    AASetsPerGroup(k) += nGroup
                    ' Setting the loop variable past its end stops the search at the first
                    ' matching group.
                    k = iAAGroup
                End If
            Next
            If found = False Then
                Err.Raise(2011)
            End If
            ' Merges this group's behavior bits into the global mask that later selects which
            ' behaviors need alternate-animation support.
            isAAbehavior = isAAbehavior Or AAGroupBehaviors(AASet(iAASet).group)
            LogOutput(" Group " & iAASet & ": " & AASet(iAASet).group & " Behaviors: " _
                      & AAGroupBehaviors(AASet(iAASet).group) & " / " & Hex(AAGroupBehaviors(AASet(iAASet).group)), False, True)
            ' Sized nGroup + 1 because VB upper bounds are inclusive; only indexes 0 to nGroup - 1
            ' are filled.
            Dim groupBitPattern(nGroup) As ULong
            For m = 0 To nGroup - 1
                Dim path_crc As UInt32 = CRC32_Calc("meshes\actors\character\animations\" & LCase(MyMod(AnzMod)))

                ' Sub-folder m is matched by the file name pattern prefix + m + "_*.hkx". For
                ' example, prefix "abc" and m = 2 give "abc2_*.hkx".
                Dim fPath As String() = System.IO.Directory.GetFiles("..\..\meshes\actors\character\animations\" & MyMod(AnzMod), AAPrefix(AASet(iAASet).iPrefix) & Format(m, "") & "_*.hkx")
                ' Every path is wrapped in "\" delimiters so that InStr below matches a whole file
                ' name only. The paths are lowercased, and so is the name searched for.
                Dim fLine As String = LCase("\" & Join(fPath, "\") & "\").Replace("/", "\")
                ' Each animation of the group is checked in turn, and its position i within the
                ' group becomes its bit.
                For i = 0 To AAnAnim(AASet(iAASet).group) - 1
                    Dim animFile As String = AAPrefix(AASet(iAASet).iPrefix) & Format(m, "") & "_" & AAAnim(AAAnimIndex(AASet(iAASet).group) + i)

                    If InStr(fLine, "\" & LCase(animFile) & "\") > 0 Then
                        ' The shift is on a 64-bit unsigned value, so only the first 64 animations
                        ' of a group can be flagged.
                        groupBitPattern(m) = groupBitPattern(m) Or (1UL << i)
                        Anz_aa += 1
                        AASet(iAASet).nAnims += 1

                        ' The last four characters are dropped, which removes the extension. The
                        ' name still starts with prefix, digit and underscore, five characters in
                        ' all.
                        acrc.FileName = LCase(Left(animFile, Len(animFile) - 4))
                        acrc.crc32 = CRC32_Calc(acrc.FileName)
                        acrc.path_crc = path_crc
                        ' Mid from character 6 skips that five-character head and leaves the plain
                        ' animation name, so this CRC is the same for every prefix and sub-folder.
                        acrc.reffile_crc = CRC32_Calc(Mid(acrc.FileName, 6))
                        AAcrcList.Add(acrc)


                        If DebugOutput > 2 Then LogOutput("AA file found: " & animFile, False, True)
                    Else
                        If DebugOutput > 1 Then LogOutput("AA file doesn't exist. mod: " & MyMod(AnzMod) & " file: " & animFile, False, True)
                    End If
                Next
            Next
            AASet(iAASet).defPattern = groupBitPattern
            defstring = " -"
            ' Stops at UBound - 1, so the unused extra array slot is not logged.
            For l = 0 To UBound(AASet(iAASet).defPattern) - 1
                defstring = defstring & " " & Hex(AASet(iAASet).defPattern(l))
            Next

            nAAgroups += nGroup
            ' Counts every file the set could have. The log below reports the missing count as
            ' this total minus the files found. For example, 2 sub-folders of a 10-animation group
            ' with 15 found gives 15/5.
            nAAfilesdef += nGroup * AAnAnim(AASet(iAASet).group)
            LogOutput("AA Set" & Str(iAASet) & " - mod: " & MyMod(AnzMod) & " group: " & Group & " ngroups:" & Str(nGroup) _
                      & " files found/missing:" & Str(Anz_aa - gCount) & "/" & Str(nGroup * AAnAnim(AASet(iAASet).group) + gCount - Anz_aa) _
                      & " Bhav.pattern: " & Hex(AAGroupBehaviors(AASet(iAASet).group)), False, True)

            LogOutput("AA Set data - group:" & Str(AASet(iAASet).group) & " imod:" & Str(AASet(iAASet).imod) & " ngroups:" & Str(AASet(iAASet).nGroups) _
                      & " iPrefix:" & Str(AASet(iAASet).iPrefix) & " nAnims:" & Str(AASet(iAASet).nAnims), False, True)
            ' The set is committed only here, after every check has passed.
            iAASet += 1
        End Sub
        '--------------------------------------------------------------
        Public Shared Sub ExecAATrigger(line As String, ErrString2 As String)
            'Trigger for Alternate Animations
            Dim sline() As String = Split(line, "/")
            Dim AATrigger = New AATriggerDef
            Dim nAAsets, mAAset As Integer
            ErrString = ErrString2   'set a meaningful error string

            If isAAdef = False Then Err.Raise(2011)
            ' The CRC is taken from the sixth character of the lowercased name, skipping
            ' "abc0_"-style heads, so it can be matched against the plain names hashed in
            ' ReadAAgroups_and_animations.
            Dim crcAnim As UInt32 = CRC32_Calc(Mid(LCase(sline(1)), 6))
            Dim i As Integer = 0
            ' When a match is found, i is set to iAAAnim + 1 and then incremented, so the loop
            ' ends with i greater than iAAAnim. Only a failed search leaves i equal to iAAAnim,
            ' which is what the next check tests.
            Do While i <= iAAAnim - 1
                If crcAnim = AAAnimCrc32(i) Then
                    AATrigger.iAnim = i
                    i = iAAAnim + 1
                End If
                i += 1
            Loop
            If i = iAAAnim Then
                Err.Raise(2011)
            End If
            AATrigger.group = AAAnimToGroup(AATrigger.iAnim)
            'get the number of aa sets in the current mod
            AATrigger.iAnim -= AAAnimIndex(AAAnimToGroup(AATrigger.iAnim))
            If IsNumeric(Mid(sline(1), 4, 1)) Then
                ' The fourth character of the file name is the sub-folder digit that follows the
                ' three-character prefix.
                mAAset = CInt(Mid(sline(1), 4, 1))
                AATrigger.setIndex = mAAset + 1
            Else
                Err.Raise(2011)
            End If
            ' The global set index is this mod's digit plus 1, plus the sub-folder counts of other
            ' mods' sets in the same group. The current mod's own set only supplies the range
            ' check and nAAsets.
            For i = 0 To iAASet - 1
                If AASet(i).group = AATrigger.group Then
                    If AASet(i).imod = AnzMod Then
                        If mAAset >= AASet(i).nGroups Then
                            Err.Raise(2011)
                        End If
                        nAAsets = AASet(i).nGroups
                    Else
                        AATrigger.setIndex += AASet(i).nGroups
                    End If
                End If
            Next
            ' Still zero when the current mod declared no set for this group, so the trigger is
            ' refused.
            If nAAsets = 0 Then
                Err.Raise(2011)
            End If
            AATrigger.currentTemplate = -1
            ' Fields 0 and 1 are the tag and the file name. Pairs of name and time follow from
            ' index 2. This count matches the number of pairs the loop below visits: for UBound 6,
            ' it visits i = 2 and 4.
            AATrigger.nTriggers = (UBound(sline) - 2) \ 2
            AATrigger.Triggers = ""
            For i = 2 To UBound(sline) - 2 Step 2
                Dim sItem() As String = Split(sline(i + 1), ".")
                ' A time must contain exactly one dot and be numeric without it. "1.5" passes,
                ' while "2" and "1.2.3" raise an error.
                If UBound(sItem) <> 1 Or Not IsNumeric(Join(sItem, "")) Then Err.Raise(2011)
                ' The pairs are stored as "/name/time" repeated, so splitting on "/" later gives
                ' an empty element 0, names at odd indexes and times at even ones.
                AATrigger.Triggers = AATrigger.Triggers & "/" & sline(i) & "/" & sline(i + 1)
            Next
            AATriggerList.Add(AATrigger)
            LogOutput("FNIS AA Trigger " & sline(1) & " group:" & Str(AATrigger.group) & " iAnim:" & Str(AATrigger.iAnim) & " triggers: " & AATrigger.Triggers, False, True)
        End Sub
        '------------------------------------------------------------------------
        Public Shared Sub ReadAAgroups_and_animations()
            Dim line As String
            Dim sline() As String


            Dim AAGstring As String() = ReadAFile("Alternate_AnimationGroups.txt")
            For i = 0 To UBound(AAGstring)          'first load anims into AAnams and AAnaims

                line = AAGstring(i)
                ' A line starting with "*" ends the table; anything after it is ignored.
                If Left(line, 1) = "*" Then Exit For   'end of table
                ' A line starting with an apostrophe opens a new group. The animation lines that
                ' follow belong to it until the next such line.
                If Left(line, 1) = "'" Then
                    AAGroup(iAAGroup) = Mid(line, 2)
                    AAAnimIndex(iAAGroup) = iAAAnim     'points to first anim of current group
                    AAnAnim(iAAGroup) = 0
                    AAGroupBehaviors(iAAGroup) = 0
                    iAAGroup += 1
                ElseIf Len(line) > 5 Then
                    sline = Split(line, " ")
                    line = sline(0)
                    AAAnim(iAAAnim) = line
                    ' This assumes a group line has already been read; otherwise iAAGroup - 1
                    ' would index -1.
                    AAnAnim(iAAGroup - 1) += 1
                    ' A relative path is split at the last backslash into AAPath and the bare file
                    ' name. Without a backslash, the path is empty.
                    Dim imode As Integer = InStrRev(line, "\")
                    If imode > 0 Then
                        AAAnim(iAAAnim) = Mid(line, imode + 1)
                        AAPath(iAAAnim) = Left(line, imode - 1)
                    Else
                        AAAnim(iAAAnim) = line
                        AAPath(iAAAnim) = ""
                    End If
                    AAAnimToGroup(iAAAnim) = iAAGroup - 1
                    AAAnimCrc32(iAAAnim) = CRC32_Calc(AAAnim(iAAAnim))
                    iAAAnim += 1
                    line = sline(1)
                    ' Each of the first 18 characters of the flag column that is not "0" sets a
                    ' bit, with character 1 giving bit 17 and character 18 giving bit 0. For
                    ' example, "100000000000000001" gives hex 20001. The bits are merged over
                    ' every animation in the group.
                    For i1 = 0 To 17
                        If Mid(line, i1 + 1, 1) <> "0" Then
                            AAGroupBehaviors(iAAGroup - 1) = AAGroupBehaviors(iAAGroup - 1) Or CUInt(1 << (17 - i1))
                            If DebugOutput > 1 Then LogOutput("AA GroupBehaviors " & AAGroup(iAAGroup - 1) & " " & Hex(AAGroupBehaviors(iAAGroup - 1)), False, True)
                        End If
                    Next i1

                End If
            Next i
            isAADataRead = True
            LogOutput("AA read." & Str(iAAGroup) & " groups," & Str(iAAAnim) & " animations.", False, True)
            If DebugOutput > 1 Then
                For i = 0 To iAAGroup - 1
                    LogOutput("AA group" & Str(i) & ": " & AAGroup(i) & Str(AAnAnim(i)) & " anims", False, True)
                Next i
            End If
        End Sub
        '---------------------------------------------------------------------
        Public Shared Sub AA_PostProcessing()
            Dim count As Integer
            ' With no files found, AnimFileAA is left unchanged, but the trigger array is still
            ' built.
            If Anz_aa > 0 Then
                ReDim AnimFileAA(Anz_aa)
                ' The walk follows ExecAASet's order (set, sub-folder, animation bit), so entry
                ' order matches the order in which files were counted into Anz_aa.
                For i As Integer = 0 To iAASet - 1
                    For j As Integer = 0 To AASet(i).nGroups - 1
                        Dim BitPattern = AASet(i).defPattern(j)
                        For k = 0 To AAnAnim(AASet(i).group) - 1
                            ' The count check keeps the fill within the Anz_aa entries that were
                            ' counted.
                            If (BitPattern And (1UL << k)) > 0 And count < Anz_aa Then
                                ' Builds "mod\prefix" + sub-folder digit + "_" + animation name,
                                ' for example "mymod\abc1_walk.hkx".
                                AnimFileAA(count) = MyMod(AASet(i).imod) & "\" & AAPrefix(AASet(i).iPrefix) _
                                    & Format(j, "") & "_" & AAAnim(AAAnimIndex(AASet(i).group) + k)
                                count += 1
                            End If
                        Next k
                    Next j
                Next i
            End If
            ' Triggers are frozen into an array here so that GetTemplateSpecificTriggerdefs can
            ' update per-entry cache fields in place.
            AATriggerArray = AATriggerList.ToArray
        End Sub
        '-----------------------------------------
        Public Shared Sub GetTemplateSpecificTriggerdefs(iTrigger As Integer)
            ' Results are cached per trigger and recomputed only when the current template type
            ' differs from the one they were last resolved for.
            If AATriggerArray(iTrigger).currentTemplate <> CurrentTemplateType Then
                AATriggerArray(iTrigger).currentTemplate = CurrentTemplateType
                AATriggerArray(iTrigger).CurrentnTriggers = 0
                AATriggerArray(iTrigger).CurrentTriggers = ""
                ReadAllAEfile()
                Dim sTrigger() As String = Split(AATriggerArray(iTrigger).Triggers, "/")
                ' Trigger names sit at odd indexes and times at the following even index, because
                ' the stored string starts with "/".
                For i As Integer = 1 To AATriggerArray(iTrigger).nTriggers
                    Dim trigger1 = LCase(sTrigger(i * 2 - 1))
                    Dim triggerString As Integer = -1
                    ' Looks up the name, ignoring case, within the current template's block of
                    ' AllAE. The index k is relative to that block's first entry.
                    For k As Integer = 0 To AllAEnum(CurrentTemplateType) - 1
                        If LCase(AllAE(AllAEfirst(CurrentTemplateType) + k)) = trigger1 Then
                            triggerString = k
                            ' Forcing k past the loop end keeps the first match.
                            k = 9999
                        End If
                    Next
                    ' Names not found in the current template are dropped, so CurrentnTriggers can
                    ' be smaller than nTriggers.
                    If triggerString >= 0 Then
                        AATriggerArray(iTrigger).CurrentnTriggers += 1
                        ' Resolved triggers are stored as "index/time/" repeated, with a trailing
                        ' slash.
                        AATriggerArray(iTrigger).CurrentTriggers &= Format(triggerString, "") & "/" & sTrigger(i * 2) & "/"
                    End If
                Next
            End If
        End Sub
        '------------------------------------------------------------------
        Public Shared Sub Patch_FNIS_aa_pex()
            'Patch aa_template.pex to do the needful patching for AA
            Dim AASetList As List(Of AASetType) = New List(Of AASetType)
            For i As Integer = 0 To iAASet - 1
                AASetList.Add(AASet(i))
            Next
            ' Sorting by group and then prefix makes all sets of one group contiguous, which the
            ' running sub-folder numbering below relies on.
            Dim query = From AASetEntry In AASetList _
                        Order By AASetEntry.group, AASetEntry.iPrefix _
                        Select AASetEntry.iPrefix, AASetEntry.group, AASetEntry.nGroups
            ' Next sub-folder number to hand out per group, starting at 1.
            Dim aaseq(AAmaxGroup) As Integer         'count of dir0, 1 ... per animation group
            For i As Integer = 0 To AAmaxGroup
                aaseq(i) = 1
            Next
            Dim aaBhvr As ULong = isAAbehavior
            LogOutput("Creating file FNIS_aa.pex", False, True)
            Dim aapex() As Byte = System.IO.File.ReadAllBytes("templates\FNIS_aa2_TEMPLATE.pex")
            ' The prefix count is written as two ASCII digits, which the 30-prefix cap keeps in
            ' range. For example, 12 becomes "1","2".
            aapex(617) = CByte(Asc("0") + iAAPrefix \ 10)    'max 2 digits
            aapex(618) = CByte(Asc("0") + iAAPrefix Mod 10)
            ' Prefix i's three characters are written into a 5-byte slot at 388 + 5i.
            For i As Integer = 0 To iAAPrefix - 1      'write names of the User Animation Folders
                For k As Integer = 0 To 2
                    aapex(388 + i * 5 + k) = CByte(Asc(Mid(AAPrefix(i), k + 1, 1)))
                Next
            Next
            Dim j As Integer = 0
            ' Each set gets an 8-byte record starting at 786 + 8j, holding two-digit prefix index,
            ' group and starting sub-folder number. For example, two sets in group 3 with 2 and 3
            ' sub-folders get start numbers 01 and 03.
            For Each AASetEntry In query
                aapex(786 + j * 8 + 0) = CByte(Asc("0") + AASetEntry.iPrefix \ 10)
                aapex(786 + j * 8 + 1) = CByte(Asc("0") + AASetEntry.iPrefix Mod 10)
                aapex(786 + j * 8 + 2) = CByte(Asc("0") + AASetEntry.group \ 10)
                aapex(786 + j * 8 + 3) = CByte(Asc("0") + AASetEntry.group Mod 10)
                aapex(786 + j * 8 + 4) = CByte(Asc("0") + aaseq(AASetEntry.group) \ 10)
                aapex(786 + j * 8 + 5) = CByte(Asc("0") + aaseq(AASetEntry.group) Mod 10)
                aaseq(AASetEntry.group) += AASetEntry.nGroups
                j += 1
            Next
            ' The set count is written as three ASCII digits. The 128-set cap in ExecAASet keeps
            ' it within range.
            aapex(621) = CByte(Asc("0") + iAASet \ 100)
            aapex(622) = CByte(Asc("0") + (iAASet Mod 100) \ 10)
            aapex(623) = CByte(Asc("0") + iAASet Mod 10)
            ' Each CRC is reduced modulo 500000, so the sum stays below 1,000,000 and fits the six
            ' digits written below.
            Dim crc As Integer = (CRC32_Calc(aapex, 786, 786 + j * 8 - 3)) Mod 500000
            crc += (CRC32_Calc(aapex, 388, 388 + iAAPrefix * 5 - 3)) Mod 500000
            ' The digits are written from the least significant at 631 back to 626.
            For i = 0 To 5
                aapex(631 - i) = CByte(Asc("0") + crc Mod 10)
                crc = crc \ 10
            Next
            System.IO.File.WriteAllBytes("..\..\scripts\FNIS_aa2.pex", aapex)
        End Sub


        '-------------------------------------------------------------------
        ' SplitLines(line As String) return String
        '
        'reformat line to get less than 120 chars per line
        '
        ' line As String line containing spaces
        '
        ' returns a reformated line
        '
        Public Shared Function SplitLines(line As String) As String

            'reformat line to get less than 120 chars per line
            If Len(line) > 100 Then
                Dim sline() As String = Split(line, " ")
                For iline As Integer = 10 To UBound(sline) - 1 Step 10
                    sline(iline) &= vbCrLf & "      "
                Next iline
                SplitLines = Join(sline, " ")
            Else
                SplitLines = line
            End If
        End Function


        '-------------------------------------
        Public Shared Sub Patch_FNIS_PCEA2_pex(nPCEA2Folders As Integer, PCEA2Folder() As String, BitPattern() As String)
            Dim PCEAM As String
            Dim BitPatternAll As String
            Dim PCEA2SetList As List(Of AASetType) = New List(Of AASetType)
            For i As Integer = 0 To iAASet - 1
                PCEA2SetList.Add(AASet(i))
            Next
            Dim query = From AASetEntry In PCEA2SetList _
                        Order By AASetEntry.group, AASetEntry.iPrefix _
                        Select AASetEntry.iPrefix, AASetEntry.group, AASetEntry.nGroups
            ' Filled here but not read later in this routine.
            Dim aaseq(AAmaxGroup) As Integer         'count of more_dir0, 1 ... per animation group
            For i As Integer = 0 To AAmaxGroup - 1
                aaseq(i) = 1
            Next
            'Now do the PCEA2 creation in FNIS_PCEA2.pex
            LogOutput("Creating file FNIS_PCEA2.pex", False, True)
            Dim apex() As Byte = System.IO.File.ReadAllBytes("templates\FNIS_PCEA2_TEMPLATE.pex")
            BitPatternAll = ""
            ' There are always 10 folder slots and 10 pattern slots, so the byte layout is fixed
            ' whatever nPCEA2Folders is.
            For k = 0 To 9     'max. 10 PCEA2 mod folders
                If k >= nPCEA2Folders Then 'fill trailing folder names with X
                    ' Unused slots get filler of the same size: 20 characters of name and 54 of
                    ' pattern, with the digit k repeated.
                    PCEAM = "XX" + StrDup(18, Format(k, ""))
                    BitPatternAll &= "X" & StrDup(53, Format(k, ""))
                Else
                    ' Names are padded with spaces or cut to exactly 20 characters. They are
                    ' written at 231 + 22k, so 2 bytes of each slot stay as they are in the
                    ' template.
                    PCEAM = Left(PCEA2Folder(k) & "                    ", 20)
                    BitPatternAll &= BitPattern(k)
                End If
                For j = 0 To 19     'write names of the more_dir0.. folders
                    apex(231 + k * 22 + j) = Asc(Mid(PCEAM, j + 1, 1))
                Next
            Next
            ' The 540 characters are read as one run, so folder k's pattern lands in its
            ' 54-character slot only when each earlier pattern is 54 characters long, like the
            ' filler. If the text is short, Asc on an empty Mid result raises an error.
            For i = 0 To 539     'write names of the set dir0, 1...
                apex(496 + i) = Asc(Mid(BitPatternAll, i + 1, 1))
            Next
            ' Same checksum scheme as FNIS_aa2.pex, but taken over the name and pattern regions
            ' and written as six digits ending at byte 478.
            Dim crc As Integer = (CRC32_Calc(apex, 231, 448)) Mod 500000  'string buffer for PCEA folder names 10 * 22 bytes = 220 + \0
            crc += (CRC32_Calc(apex, 496, 1035)) Mod 500000         'string buffer for 10 Patterns of 54
            For i = 0 To 5
                apex(478 - i) = CByte(Asc("0") + crc Mod 10)
                crc = crc \ 10
            Next
            System.IO.File.WriteAllBytes("..\..\scripts\FNIS_PCEA2.pex", apex)
        End Sub
    End Class

End Module
