' Registers the alternate-animation prefixes, sets and triggers that mods declare, checks which
' prefixed animation files exist on disk, and patches two script template files with the results.
' AAInitialize resets the shared counters and lists. ExecAASet and ExecAATrigger raise error 2011
' while isAAdef is unset, and only ExecAAPrefix sets it. The first ExecAASet loads the group and
' animation catalogue. All state lives in shared arrays indexed by group, flat animation index,
' prefix and set, and each set keeps bit patterns of the files it found. AA_PostProcessing turns
' those patterns into a file list and freezes the triggers, which GetTemplateSpecificTriggerdefs
' then resolves per template.
Imports System.IO
Imports GenerateFNISforUsers.FNIScommon1.FNIScommon

Module FNISaa1
    Public Class FNISaa
        Public Structure AAfileInfo
            Dim AAfilename As String
            Dim AAanimationID As Integer
            Dim length As Integer
            Dim ctime As DateTime
            Dim iPCEA2Folder As Integer
        End Structure
        ''' <summary>
        ''' Animation names for all groups in one flat array; animation i of group g sits at
        ''' AAAnimIndex(g) + i, and AAnAnim(g) gives the count. Each name keeps its ".hkx"
        ''' extension.
        ''' </summary>
        Public Shared AAAnim(AAmaxAnim) As String
        ''' <summary>
        ''' CRC32 of each bare animation name. ExecAATrigger matches its animation argument against
        ''' this array.
        ''' </summary>
        Public Shared AAAnimCrc32(AAmaxAnim) As UInteger
        Public Shared AAPath(AAmaxAnim) As String
        Public Shared AAAnimToGroup(AAmaxAnim) As Integer     ' animation to group lookup
        ''' <summary>
        ''' Sum of the behaviour-pattern digits per animation, excluding three digit positions. Used
        ''' only to weight the unused and wasted clip statistics.
        ''' </summary>
        Public Shared AAAnimLocationsPerFile(AAmaxAnim) As Integer
        Public Shared AAAnimLocationsInGroup(AAmaxGroup) As Integer
        Public Shared AAGroup(AAmaxGroup) As String
        ''' <summary>
        ''' Bit 17 - k is set when digit k of any animation pattern in the group is non-zero.
        ''' ExecAASet ORs it into isAAbehavior.
        ''' </summary>
        Public Shared AAGroupBehaviors(AAmaxGroup) As UInteger
        Public Shared AAnAnim(AAmaxGroup) As Integer
        Public Shared AAAnimIndex(AAmaxGroup) As Integer
        ''' <summary>
        ''' One entry per animation file found. It holds the lowercased name without extension, its
        ''' CRC, the CRC of the mod folder path, and the CRC of the name with its five-character
        ''' prefix-and-subgroup head removed.
        ''' </summary>
        Public Structure AAcrcInfo
            Dim FileName As String
            Dim crc32 As UInteger
            Dim path_crc As UInteger
            Dim reffile_crc As UInteger
        End Structure
        ''' <summary>
        ''' Arrays declared with these bounds hold one more element than the value, because Visual
        ''' Basic bounds are inclusive.
        ''' </summary>
        Public Const AAmaxGroup As Integer = 54
        Public Const AAmaxAnim As Integer = 545
        ''' <summary>
        ''' Paths are relative to the working directory, two levels below the folder that contains
        ''' "meshes" and "scripts".
        ''' </summary>
        Public Const sPCEA2MainFolder As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\"
        ''' <summary>
        ''' This limits both the subgroups per set and the folder slots.
        ''' </summary>
        Public Const MaxPCEA2Dir As Integer = 10
        Public Const PCEA2_Overview As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\PCEA2_Overview.txt"
        Public Const PCEA2_FileList As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\FNIS_FNIS_PCEA2_List.txt"
        Public Const PCEA2_Version As String = "..\..\meshes\actors\character\animations\FNIS_PCEA2\FNIS_FNIS_PCEA2_Version.txt"
        ''' <summary>
        ''' Number of groups and animations loaded by ReadAAgroups_and_animations. These are also
        ''' the next free slots while reading.
        ''' </summary>
        Public Shared iAAGroup As Integer
        Public Shared iAAAnim As Integer
        Public Shared AATotalAnimCount As Integer
        Public Shared AASetsPerGroup(AAmaxGroup) As Integer
        ''' <summary>
        ''' Lets the catalogue load lazily on the first ExecAASet. It is reset by AAInitialize.
        ''' </summary>
        Public Shared isAADataRead As Boolean
        ''' <summary>
        ''' Must run before any Exec call, because AATriggerList and AAcrcList are created only here
        ''' and Add would fail on Nothing. isAAdef and the catalogue arrays are not cleared, but
        ''' isAADataRead is, so the next set reads the groups file again.
        ''' </summary>
        Public Shared Sub AAInitialize()
            nAAgroups = 0 : nAAfilesdef = 0 : nAAfilesdefLast = 0 : nAAclipsUnused = 0
            nAAclipsUnusedLast = 0 : nAAclipsWasted = 0 : nAAclipsWastedLast = 0
            iAAGroup = 0
            iAAAnim = 0
            iAASet = 0
            iAAPrefix = 0
            FNIScommon.isAAbehavior = 0
            isAADataRead = False
            Array.Clear(AAPrefix, 0, UBound(AAPrefix) + 1)
            Array.Clear(AASetsPerGroup, 0, UBound(AASetsPerGroup) + 1)
            Array.Clear(AAAnimLocationsPerFile, 0, UBound(AAAnimLocationsPerFile) + 1)
            Array.Clear(AAAnimLocationsInGroup, 0, UBound(AAAnimLocationsInGroup) + 1)
            Array.Clear(AAGroupIsUsed, 0, UBound(AAGroupIsUsed) + 1)
            Array.Clear(AABehaviorIsUsed, 0, UBound(AABehaviorIsUsed) + 1)
            AATriggerList = New List(Of AATriggerDef)
            AAcrcList = New List(Of AAcrcInfo)
        End Sub
        Public Shared AAGroupIsUsed(AAmaxGroup) As Boolean
        Public Shared AABehaviorIsUsed(18) As Boolean
        ' definitions (sorted in groups after read-in)
        Public Shared AACurrentPrefixID As Integer
        ''' <summary>
        ''' Registered three-character prefixes in registration order. ExecAAPrefix stops at 30, so
        ''' index 30 stays empty.
        ''' </summary>
        Public Shared AAPrefix(30) As String
        Public Shared iAAPrefix As Integer
        Public Shared iAASet As Integer
        ''' <summary>
        ''' One registered set, meaning a mod's claim on a group with a number of subgroups.
        ''' defPattern(dir) has bit i set when animation i of the group exists for subgroup dir.
        ''' </summary>
        Public Structure AASetType
            Dim group As Integer
            Dim imod As Integer
            Dim iPrefix As Integer                      ' prefix used
            Dim nGroups As Integer                      ' number of groups in set
            Dim nAnims As Integer                       ' number of animations in set
            Dim defPattern() As ULong                 ' definition bit pattern
        End Structure
        ''' <summary>
        ''' Holds up to 128 sets, enforced in ExecAASet. The extra slot from the inclusive bound is
        ''' not filled.
        ''' </summary>
        Public Shared AASet(128) As AASetType
        Public Shared nAAgroups As Integer
        Public Shared nAAfilesdef As Integer
        Public Shared nAAfilesdefLast As Integer
        Public Shared nAAclipsUnused As Integer
        Public Shared nAAclipsUnusedLast As Integer
        Public Shared nAAclipsWasted As Integer
        Public Shared nAAclipsWastedLast As Integer
        Public Shared isAAdef As Boolean
        Public Shared MyStreamWriter As StreamWriter

        ''' <summary>
        ''' A trigger declared for one animation. Triggers holds "/event/time" pairs as written. The
        ''' Current fields cache the same pairs with event names resolved to ids for the template
        ''' type stored in currentTemplate.
        ''' </summary>
        Public Structure AATriggerDef
            Dim iAnim As Integer
            Dim group As Integer
            Dim setIndex As Integer
            Dim nTriggers As Integer
            Dim Triggers As String
            Dim currentTemplate As Integer
            Dim CurrentnTriggers As Integer
            Dim CurrentTriggers As String
        End Structure
        Public Shared AATriggerList As List(Of AATriggerDef)
        Public Shared AAcrcList As List(Of AAcrcInfo)
        Public Shared AATriggerArray() As AATriggerDef

        ''' <summary>
        ''' Error 2011 is raised after a log message on the 31st prefix. It is also raised when the
        ''' prefix is not exactly 3 characters, or when it matches an earlier prefix regardless of
        ''' case.
        ''' </summary>
        Public Shared Sub ExecAAPrefix(ByVal Prefix As String, ByVal ErrString2 As String)
            If DebugOutput > 1 Then LogOutput("AA ExexAAPrefix mod: " & MyMod(AnzMod) & " Prefix: " & Prefix, False, True)
            ErrString = ErrString2
            If iAAPrefix = 30 Then LogOutput("Too many mods with Alternate Animations (>30)", True, True) : Err.Raise(2011)
            If Len(Prefix) <> 3 Then Err.Raise(2011)
            For x = 0 To iAAPrefix - 1                                   ' check same prefix with different mod
                If LCase(Prefix) = LCase(AAPrefix(x)) Then
                    LogOutput(vbCrLf & vbCrLf & "Same Alternate Animation prefix >" & LCase(Prefix) & "< used by DIFFERENT mods !!!!!", True, False)
                    Err.Raise(2011)
                End If
            Next
            ' Sets that follow take iAAPrefix - 1 as their prefix, so each set belongs to the most
            ' recently registered prefix.
            AAPrefix(iAAPrefix) = Prefix
            iAAPrefix += 1
            isAAdef = True      ' prefix and sets will be generated
        End Sub
        ' Process AAGroup definitions
        Public Shared Sub ExecAASet(ByVal Group As String, ByVal Number As String, ByVal ErrString2 As String)
            Dim mygroup As Boolean
            Dim anz As Integer
            Dim errLine As String

            ' Anz_aa keeps counting across all sets and mods. AA_PostProcessing sizes its file
            ' list from that total.
            anz = Anz_aa
            If DebugOutput > 1 Then LogOutput("AA ExexAASet mod: " & MyMod(AnzMod) & " Group: " & Group & " Number: " & Number, False, True)
            Dim aacrc As AAcrcInfo
            Dim ngroups As Integer = CInt(Number)
            ErrString = ErrString2
            If Not isAAdef Then Err.Raise(2011)
            ' Subgroup numbers become one digit in file names such as "abc0_", and the count is
            ' also capped by the PCEA2 folder slots.
            If ngroups < 1 Or ngroups > MaxPCEA2Dir Then
                LogOutput(vbCrLf & "Wrong number of Alternate Animation groups (<1, > " & MaxPCEA2Dir & ")", True, True)
                Err.Raise(2011)
            End If
            If iAASet >= 128 Then LogOutput(vbCrLf & "Too many Alternate Animation groups overall (> 128)", True, True) : Err.Raise(2011)
            If Not isAADataRead Then ReadAAgroups_and_animations()
            ' The name is lowercased, but the stored names are compared as read. Only group lines
            ' written in lowercase in the groups file can match.
            For x = 0 To iAAGroup - 1                                   ' process found group(s) for correct name
                If LCase(Group) = AAGroup(x) Then
                    mygroup = True
                    AASet(iAASet).group = x             ' set group
                    AASet(iAASet).imod = AnzMod
                    AASet(iAASet).iPrefix = iAAPrefix - 1
                    AASet(iAASet).nGroups = CInt(Number)            ' set number of subgroups for the group
                    AASet(iAASet).nAnims = 0
                    AASetsPerGroup(x) += ngroups                  ' sum of all sets for an event
                    AAGroupIsUsed(x) = True
                    ' Adds clip locations for every subgroup. For example, 2 subgroups in a group
                    ' with 12 locations adds 24.
                    CALanimPerType(CALxaa_clip) += ngroups * AAAnimLocationsInGroup(x)
                    If x = CALx_magmt Then CALmagmtAA = CALmagmtAA + ngroups
                    If x = CALx_magcastmt Then CALmagcastmtAA = CALmagcastmtAA + ngroups
                    ' Assigning the loop variable past its end stops the For loop after the first
                    ' match.
                    x = iAAGroup                                    ' group found, loop can be terminated
                End If
            Next
            If Not mygroup Then Err.Raise(2011)
            isAAbehavior = isAAbehavior Or AAGroupBehaviors(AASet(iAASet).group)
            If DebugOutput > 1 Then LogOutput(" Group " & iAASet & ": " & AASet(iAASet).group & " Behaviors: " & AAGroupBehaviors(AASet(iAASet).group) & " / " & Hex(AAGroupBehaviors(AASet(iAASet).group)), False, True)
            Dim DefPat() As ULong
            ' set definition pattern (DefPat) (bit for every AA file)
            ReDim DefPat(ngroups)                                   ' create definition array
            errLine = "AAgroup " & MyMod(AnzMod) & " " & AAGroup(AASet(iAASet).group) & ":"
            With My.Computer.FileSystem
                For dir As Integer = 0 To ngroups - 1                          ' for all subgroups ("_0", "_1", ...)
                    Dim NumFound As Integer = 0                   ' count animations in this subgroup
                    Dim NumNotFound As Integer = 0                ' count number of not found files in this subgroup
                    Dim path_crc As UInteger
                    ' The folder CRC is the same for every subgroup. It is computed inside the
                    ' loop and stored with each file found.
                    path_crc = CRC32_Calc("meshes\actors\character\animations\" & LCase(MyMod(AnzMod)))
                    ' Lists only files starting with the prefix, the subgroup digit and an
                    ' underscore, e.g. "abc1_*.hkx" for prefix "abc" and subgroup 1.
                    Dim sb = Directory.GetFiles("..\..\meshes\actors\character\animations\" & MyMod(AnzMod), AAPrefix(AASet(iAASet).iPrefix) & Format(dir, "") & "_*.hkx")
                    ' Wrapping every path in backslashes lets the InStr below match only a whole
                    ' file name. The listing is lowercased, and so is the name searched for.
                    Dim sfiles = LCase("\" & Join(sb, "\") & "\").Replace("/", "\")

                    For i = 0 To AAnAnim(AASet(iAASet).group) - 1               ' for all animations in this group
                        ' Builds the expected name from prefix, subgroup and catalogue name. For
                        ' prefix "abc", subgroup 1 and "mt_idle.hkx" this gives
                        ' "abc1_mt_idle.hkx".
                        Dim filename As String = AAPrefix(AASet(iAASet).iPrefix) & Format(dir, "") & "_" & AAAnim(AAAnimIndex(AASet(iAASet).group) + i)      ' = Axx_0_TurnLeft.hkx
                        If InStr(sfiles, "\" & LCase(filename) & "\") > 0 Then
                            ' Bit i marks animation i of the group as present for this subgroup.
                            ' AA_PostProcessing later decodes this same bit order.
                            DefPat(dir) = DefPat(dir) Or (CULng(1) << i)                         ' set bit for animation & subgroup
                            Anz_aa += 1 ' count found files
                            AASet(iAASet).nAnims += 1
                            ' Drops the 4-character ".hkx". In the example, FileName becomes
                            ' "abc1_mt_idle" and the reference CRC is taken from "mt_idle".
                            aacrc.FileName = LCase(Left(filename, Len(filename) - 4)) ' store crc file list
                            aacrc.crc32 = CRC32_Calc(aacrc.FileName)
                            aacrc.path_crc = path_crc
                            aacrc.reffile_crc = CRC32_Calc(Mid(aacrc.FileName, 6))
                            AAcrcList.Add(aacrc)

                            If DebugOutput > 2 Then LogOutput("AA file found: " & filename, False, True)
                            Check_hkx_type("..\..\meshes\actors\character\animations\" & MyMod(AnzMod) & "\" & filename, False)  ' check hkx file type
                            NumFound += 1
                        Else    ' file not found
                            If DebugOutput > 1 Then LogOutput("AA file doesn't exist. mod: " & MyMod(AnzMod) & " file: " & filename, False, True)
                            NumNotFound += 1
                        End If
                    Next
                    ' The log line gets " dir:expected/found" per subgroup. "***" marks a subgroup
                    ' with no files at all.
                    If NumFound + NumNotFound > 0 Then      ' output subgroup
                        errLine = errLine & Str(dir) & ":" & Format(NumFound + NumNotFound, "") & "/" & Format(NumFound, "")
                        If NumFound = 0 Then errLine = errLine & "***"
                        If NumNotFound > 0 Then
                            ' Missing files count as unused clip locations, weighted by the
                            ' location count of the group's first animation. They also count as
                            ' wasted when the whole subgroup is empty.
                            nAAclipsUnused += NumNotFound * AAAnimLocationsPerFile(AAAnimIndex(AASet(iAASet).group))
                            If NumFound = 0 Then nAAclipsWasted += NumNotFound * AAAnimLocationsPerFile(AAAnimIndex(AASet(iAASet).group))
                        End If
                    End If
                Next
            End With
            AASet(iAASet).defPattern = DefPat
            LogOutput(errLine, False, True)
            Dim sout As String = " -"
            ' Walks only the ngroups slots that were filled.
            For bitx = 0 To UBound(AASet(iAASet).defPattern) - 1
                sout &= " " & Hex(AASet(iAASet).defPattern(bitx))
            Next
            ' Totals across all sets, for statistics. nAAfilesdef counts every possible file,
            ' found or not.
            nAAgroups += ngroups                                 ' sum of all sets for an event
            nAAfilesdef += ngroups * AAnAnim(AASet(iAASet).group)
            If DebugOutput > 1 Then LogOutput("AA Set data - group:" & Str(AASet(iAASet).group) & " imod:" & Str(AASet(iAASet).imod) & " ngroups:" & Str(AASet(iAASet).nGroups) & " iPrefix:" & Str(AASet(iAASet).iPrefix) & " nAnims:" & Str(AASet(iAASet).nAnims), False, True)
            iAASet += 1  ' prepare for next group
        End Sub
        Public Shared Sub ExecAATrigger(ByVal line As String, ByVal ErrString2 As String)
            ErrString = ErrString2
            If Not isAAdef Then Err.Raise(2011)
            Dim pcd() As String
            pcd = Split(line, "/")            ' 0-"AAT", 1- animation (e.g. _1hm_ListenStart.hkx), 2.. trigger/time pairs
            Dim aatrigger As New AATriggerDef
            Dim i As Integer
            Dim ityp As Integer
            Dim ngroups As Integer

            ' Skips the five-character head so the rest matches the bare catalogue names hashed in
            ' AAAnimCrc32.
            Dim crcAnim As UInteger = CRC32_Calc(Mid(LCase(pcd(1)), 6))
            For i = 0 To iAAAnim - 1                        ' find animation in AnimArray
                If crcAnim = AAAnimCrc32(i) Then
                    aatrigger.iAnim = i
                    ' On a match i jumps past the end. After Next it is iAAAnim + 2, so only a
                    ' search that found nothing ends with i = iAAAnim. For example, with 100
                    ' animations and a match at 7, i ends at 102, not 100.
                    i = iAAAnim + 1                         ' terminate loop
                End If
            Next
            If i = iAAAnim Then Err.Raise(2011)
            aatrigger.group = AAAnimToGroup(aatrigger.iAnim)     ' set group id
            ' Converts the flat animation index to the index within its group, which matches the
            ' bit position used in defPattern.
            aatrigger.iAnim -= AAAnimIndex(AAAnimToGroup(aatrigger.iAnim))  ' correct animation index
            ' The fourth character is the subgroup digit, e.g. "1" in "abc1_". setIndex starts
            ' 1-based from that digit.
            If IsNumeric(Mid(pcd(1), 4, 1)) Then
                ityp = CInt(Mid(pcd(1), 4, 1))              ' get type id from e.g 1hm_
                aatrigger.setIndex = ityp + 1
            Else
                Err.Raise(2011)
            End If
            i = 0
            ' Among the sets already registered for this group, sets from other mods shift
            ' setIndex by their subgroup counts. The current mod's set supplies ngroups and bounds
            ' the digit. Example: another mod with 3 subgroups and digit 1 gives setIndex 2 + 3 =
            ' 5.
            While i <= iAASet - 1 ' find set index for the group
                If AASet(i).group = aatrigger.group Then              ' search for group
                    If AASet(i).imod = AnzMod Then
                        If ityp >= AASet(i).nGroups Then Err.Raise(2011)  ' set index too high
                        ngroups = AASet(i).nGroups
                    Else
                        aatrigger.setIndex += AASet(i).nGroups         ' add sets of other mods
                    End If
                End If
                i += 1
            End While
            ' ngroups stays 0 when the current mod registered no set for this group.
            If ngroups = 0 Then Err.Raise(2011)                                ' set index not found
            ' decode triggers
            aatrigger.currentTemplate = -1
            aatrigger.nTriggers = (UBound(pcd) - 2) \ 2
            aatrigger.Triggers = ""
            ' Reads event and time pairs from index 2. Each time must contain exactly one dot and
            ' be numeric without it: "1.5" passes, while "2" and "1.2.3" raise 2011.
            For i = 2 To UBound(pcd) - 2 Step 2
                Dim items() As String = Split(pcd(i + 1), ".")
                If UBound(items) <> 1 Or Not IsNumeric(Join(items, "")) Then
                    Err.Raise(2011)
                End If
                aatrigger.Triggers &= "/" & pcd(i) & "/" & pcd(i + 1)
            Next
            AATriggerList.Add(aatrigger)
            LogOutput("FNIS AA Trigger " & pcd(1) & " group:" & Str(aatrigger.group) & " iAnim:" & Str(aatrigger.iAnim) & " triggers: " & aatrigger.Triggers, False, True)
        End Sub

        Public Shared Sub ReadAAgroups_and_animations()
            ' Lines starting with an apostrophe open a group, a line starting with "*" ends the
            ' catalogue, and other lines longer than 5 characters are animation lines. Shorter
            ' lines are skipped.
            Dim s1() As String = ReadAFile("Alternate_AnimationGroups.txt")   ' read group & animation names
            For i = 0 To UBound(s1)
                Dim d1 As String = s1(i)
                If Left(d1, 1) = "*" Then Exit For ' no more groups
                If Left(d1, 1) = "'" Then          ' group line
                    Dim d2() As String = Split(Replace(Mid(d1, 2), vbTab, " "), " ")
                    ' Tabs are turned into spaces first, so the group name is the first word after
                    ' the apostrophe.
                    AAGroup(iAAGroup) = d2(0)    ' put name of group
                    ' Records where this group's animations begin in the flat arrays before any
                    ' are added.
                    AAAnimIndex(iAAGroup) = iAAAnim
                    AAnAnim(iAAGroup) = 0
                    AAGroupBehaviors(iAAGroup) = 0
                    iAAGroup += 1
                Else
                    If Len(d1) > 5 Then
                        Dim d2() As String = Split(d1, " ")
                        Dim animname As String = d2(0)
                        AAAnim(iAAAnim) = animname
                        AAnAnim(iAAGroup - 1) += 1
                        ' A leading folder part up to the last backslash goes to AAPath. Only the
                        ' file name is kept in AAAnim and hashed.
                        Dim i2 As Integer = InStrRev(animname, "\")
                        If i2 > 0 Then
                            AAAnim(iAAAnim) = Mid(animname, i2 + 1)
                            AAPath(iAAAnim) = Left(animname, i2 - 1)
                        Else
                            AAAnim(iAAAnim) = animname
                            AAPath(iAAAnim) = ""
                        End If
                        AAAnimToGroup(iAAAnim) = iAAGroup - 1
                        AAAnimCrc32(iAAAnim) = CRC32_Calc(AAAnim(iAAAnim))
                        iAAAnim += 1
                        ' The second word is an 18-digit hex pattern, read one digit at a time.
                        animname = d2(1)
                        For i1 = 0 To 17
                            ' Digit k sets bit 17 - k. For example, "100000000000000002" sets bits
                            ' 17 and 0 and adds 1 + 2 = 3 locations, while digits at positions 6,
                            ' 7 and 14 set bits but add no locations.
                            Dim icode As Integer = Convert.ToInt32(Mid(animname, i1 + 1, 1), 16)
                            If icode > 0 Then
                                AAGroupBehaviors(iAAGroup - 1) = AAGroupBehaviors(iAAGroup - 1) Or CUInt(1 << (17 - i1))
                                If i1 <> 6 And i1 <> 7 And i1 <> 14 Then
                                    AAAnimLocationsPerFile(iAAAnim - 1) += icode    ' for statistics
                                    AAAnimLocationsInGroup(iAAGroup - 1) += icode
                                End If
                                If DebugOutput > 1 Then LogOutput("AA GroupBehaviors " & AAGroup(iAAGroup - 1) & " " & Hex(AAGroupBehaviors(iAAGroup - 1)), False, True)
                            End If
                        Next
                    End If
                End If
            Next
            isAADataRead = True
            LogOutput("AA read." & Str(iAAGroup) & " groups," & Str(iAAAnim) & " animations.", False, True)
            If DebugOutput > 1 Then
                For x = 0 To iAAGroup - 1
                    LogOutput("AA group" & Str(x) & ": " & AAGroup(x) & Str(AAnAnim(x)) & " anims", False, True)
                Next
            End If
        End Sub

        Public Shared Sub AA_PostProcessing()           ' handle aa patterns
            Dim nn As Integer
            If Anz_aa > 0 Then
                ' Holds Anz_aa + 1 entries. Entries are filled in set order, then subgroup, then
                ' bit order, and the nn < Anz_aa guard stops at the count gathered by ExecAASet.
                ReDim AnimFileAA(Anz_aa)                                    ' copy all set animations into usable list
                For x = 0 To iAASet - 1
                    For dir As Integer = 0 To AASet(x).nGroups - 1
                        Dim bitmask As ULong = AASet(x).defPattern(dir)   ' sets for dir
                        For y = 0 To AAnAnim(AASet(x).group) - 1
                            If (bitmask And CULng(1) << y) > 0 And nn < Anz_aa Then
                                ' Rebuilds the same name ExecAASet looked for, prefixed by the mod
                                ' folder, e.g. "ModName\abc1_mt_idle.hkx".
                                AnimFileAA(nn) = MyMod(AASet(x).imod) & "\" & AAPrefix(AASet(x).iPrefix) & Format(dir, "") & "_" & AAAnim(AAAnimIndex(AASet(x).group) + y)
                                nn += 1
                            End If
                        Next
                    Next
                Next
            End If
            ' Freezes the triggers into an array that GetTemplateSpecificTriggerdefs indexes and
            ' updates in place. This must run before that method is called.
            AATriggerArray = AATriggerList.ToArray()
        End Sub
        ' get AA triggers for current (template) type
        Public Shared Sub GetTemplateSpecificTriggerdefs(ByVal iTrigger As Integer)
            ' Results are cached per template type. A second call for the same type returns at
            ' once, and switching types recomputes the result.
            If AATriggerArray(iTrigger).currentTemplate = CurrentTemplateType Then Exit Sub ' already computed
            AATriggerArray(iTrigger).currentTemplate = CurrentTemplateType
            AATriggerArray(iTrigger).CurrentnTriggers = 0
            AATriggerArray(iTrigger).CurrentTriggers = ""
            ReadAllAEfile()
            ' Splitting "/evt/1.5/evt2/2.0" gives an empty first item, so event k is at index 2k-1
            ' and its time at 2k.
            Dim trigs() As String = Split(AATriggerArray(iTrigger).Triggers, "/")
            For i = 1 To AATriggerArray(iTrigger).nTriggers
                Dim act = LCase(trigs(i * 2 - 1))
                Dim aeID As Integer = -1
                For x = 0 To AllAEnum(CurrentTemplateType) - 1      ' search AE name
                    ' Case-insensitive search in this template's slice of AllAE. The id is the
                    ' position within the slice, and x = 9999 ends the loop.
                    If LCase(AllAE(AllAEfirst(CurrentTemplateType) + x)) = act Then aeID = x : x = 9999
                Next
                ' Event names not known to the template are dropped. Known ones are appended as
                ' "id/time/", e.g. "4/1.5/".
                If aeID >= 0 Then
                    AATriggerArray(iTrigger).CurrentnTriggers += 1
                    AATriggerArray(iTrigger).CurrentTriggers &= Format(aeID, "") & "/" & trigs(i * 2) & "/"
                End If
            Next
        End Sub

        ' add aa groups with multiple prefixes to pex file
        Public Shared Sub Patch_FNIS_aa_pex()
            Dim asets As New List(Of AASetType)
            For i = 0 To iAASet - 1                         ' order aasets by iGroup, iPrefix
                asets.Add(AASet(i))
            Next
            ' Sorting by group and then prefix makes each group's sets consecutive, so base can
            ' hand out subgroup ranges in prefix order.
            Dim qq = From AASetEntry In asets
                     Order By AASetEntry.group, AASetEntry.iPrefix
                     Select AASetEntry.iPrefix, group = AASetEntry.group, nGroups = AASetEntry.nGroups
            ' Every group starts its range at 1, matching setIndex in ExecAATrigger.
            Dim base(AAmaxGroup) As Integer
            For i = 0 To AAmaxGroup
                base(i) = 1
            Next
            LogOutput("Creating file FNIS_aa.pex", False, True)
            Dim outBytes() As Byte = File.ReadAllBytes("templates\FNIS_aa2_TEMPLATE.pex")
            ' Numbers are written into the template as ASCII digits: 48 plus each decimal digit,
            ' two digits here.
            outBytes(617) = CByte(48 + iAAPrefix \ 10)
            outBytes(618) = CByte(48 + iAAPrefix Mod 10)
            For i = 0 To iAAPrefix - 1
                If DebugOutput > 1 Then LogOutput("AA Prefix" & Str(i) & ": " & AAPrefix(i), False, True)
                For x = 0 To 2
                    ' Each prefix takes three characters in a 5-byte slot starting at 388.
                    outBytes(388 + i * 5 + x) = CByte(Asc(Mid(AAPrefix(i), x + 1, 1)))
                Next
            Next

            Dim ifirst As Integer                           ' AA group prefix order
            For Each t In qq
                If DebugOutput > 1 Then LogOutput("AA Prefix entry" & Str(t.iPrefix) & " Group" & Str(t.group) & " Base" & Str(base(t.group)), False, True)
                ' Each sorted set writes six digits into an 8-byte slot: prefix, group and base,
                ' each as two digits. Example: in one group, prefix 0 with 3 subgroups gets base 1
                ' and prefix 2 with 2 subgroups gets base 4.
                outBytes(786 + ifirst * 8 + 0) = CByte(48 + t.iPrefix \ 10)
                outBytes(786 + ifirst * 8 + 1) = CByte(48 + t.iPrefix Mod 10)
                outBytes(786 + ifirst * 8 + 2) = CByte(48 + t.group \ 10)
                outBytes(786 + ifirst * 8 + 3) = CByte(48 + t.group Mod 10)
                outBytes(786 + ifirst * 8 + 4) = CByte(48 + base(t.group) \ 10)
                outBytes(786 + ifirst * 8 + 5) = CByte(48 + base(t.group) Mod 10)
                base(t.group) += t.nGroups
                ifirst += 1
            Next
            outBytes(621) = CByte(48 + iAASet \ 100)
            outBytes(622) = CByte(48 + (iAASet Mod 100) \ 10)
            outBytes(623) = CByte(48 + iAASet Mod 10)
            ' Each range ends on the last digit written. For 4 entries, 786 + 32 - 3 = 815 is the
            ' sixth digit of the fourth slot. Both CRCs are reduced mod 500000, so the sum always
            ' fits the six digits written below.
            Dim crc As Integer = CRC32_Calc(outBytes, 786, 786 + ifirst * 8 - 3) Mod 500000 + CRC32_Calc(outBytes, 388, 388 + iAAPrefix * 5 - 3) Mod 500000
            For i = 0 To 5
                ' Writes the checksum right to left, with the least significant digit at 631.
                outBytes(631 - i) = CByte(48 + crc Mod 10)
                crc \= 10
            Next
            ' Writes to the scripts folder, or to the folder OriginalOrRedirectFolder returns in
            ' its place.
            File.WriteAllBytes(OriginalOrRedirectFolder("..\..\scripts\") & "FNIS_aa2.pex", outBytes)
        End Sub
        ''' <summary>
        ''' Lines of 100 characters or fewer are returned unchanged.
        ''' </summary>
        Public Shared Function SplitLines(ByVal line As String) As String
            If Len(line) > 100 Then                  ' split line for more than 100 files per group
                Dim pcd() As String = Split(line, " ")
                ' Adds a line break and indent after the 11th, 21st and later words, but never
                ' after the last. With 25 words, breaks follow words 11 and 21.
                For i = 10 To UBound(pcd) - 1 Step 10
                    pcd(i) &= vbCrLf & "      "
                Next
                Return Join(pcd, " ")
            Else
                Return line
            End If
        End Function
        ' write PCEA2 folder definitions to pex file
        Public Shared Sub Patch_FNIS_PCEA2_pex(ByVal nPCEA2Folders As Integer, ByVal PCEA2Folder() As String, ByVal BitPattern() As String)
            Dim PCEA2String As String
            Dim myASmesh As String
            Dim asets As New List(Of AASetType)
            For i = 0 To iAASet - 1                         ' order aasets by iGroup, iPrefix
                asets.Add(AASet(i))
            Next
            Dim qq = From AASetEntry In asets
                     Order By AASetEntry.group, AASetEntry.iPrefix
                     Select AASetEntry.iPrefix, group = AASetEntry.group, nGroups = AASetEntry.nGroups
            Dim base(AAmaxGroup) As Integer
            For i = 0 To AAmaxGroup - 1
                base(i) = 1
            Next
            LogOutput("Creating file FNIS_PCEA2.pex", False, True)
            Dim outBytes() As Byte = File.ReadAllBytes("templates\FNIS_PCEA2_TEMPLATE.pex")
            ' update group name definitions appended in string table
            myASmesh = ""
            ' Always fills all MaxPCEA2Dir slots. Used slots take the folder name padded or cut to
            ' 20 characters. Free slots take "XX" plus 18 copies of the slot digit.
            For i = 0 To MaxPCEA2Dir - 1
                If i < nPCEA2Folders Then
                    PCEA2String = Left(PCEA2Folder(i) & "                    ", 20)
                    ' Each slot adds 54 characters to the table, since a free slot adds "X" plus
                    ' 53 digits. Given bit patterns are expected to be 54 long, so ten slots make
                    ' the 540 bytes copied below.
                    myASmesh &= BitPattern(i)
                Else
                    PCEA2String = Left("XX" & StrDup(18, Format(i, "")), 20)
                    myASmesh &= "X" & StrDup(53, Format(i, ""))
                End If
                For x = 0 To 19
                    ' Folder names go into 22-byte slots starting at 231, using 20 of the 22
                    ' bytes.
                    outBytes(231 + i * 22 + x) = CByte(Asc(Mid(PCEA2String, x + 1, 1)))
                Next
            Next
            ' update string containing address table
            For i = 0 To 539
                outBytes(496 + i) = CByte(Asc(Mid(myASmesh, i + 1, 1)))
            Next
            ' calculate & update CRC
            Dim crc As Integer = CRC32_Calc(outBytes, 231, 231 + 9 * 22 + 20 - 1) Mod 500000 + CRC32_Calc(outBytes, 496, 496 + 540 - 1) Mod 500000
            For i = 0 To 5
                ' Stores the checksum digits right to left, from 478 down to 473.
                outBytes(478 - i) = CByte(48 + crc Mod 10)
                crc \= 10
            Next
            File.WriteAllBytes(OriginalOrRedirectFolder("..\..\scripts\") & "FNIS_PCEA2.pex", outBytes)
        End Sub
    End Class

End Module
