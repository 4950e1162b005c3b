' Turns one modifier token from a template line into its replacement text, using module-wide
' animation, event, alternate-animation and motion data that EvalModifier reads through shared
' arrays and helpers. A single If/ElseIf chain tests the token by first characters or exact value,
' so the order of tests decides which form wins (exact "M1" before "M", "Faa" before the general
' "F" forms, any "-" prefix before the "/" form). Numeric forms go through EvalExpression; the
' address form ("a:name:expr") also writes the shared SymAddr, SymAddrVal and SymAddrInd tables.
' Any result that ends up empty or "-1" raises error 2008 after ErrInt and ErrString are set.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Module FNIScommon1

    Partial Public Class FNIScommon
        ''' <summary>
        ''' BlockIndex is the position used by most forms, OuterIndex selects the enclosing
        ''' animation for the trigger forms and the trigger entry for "&amp;aaT", and BlockType
        ''' names the block type passed to GetAI; CurrentLine is only used to report errors.
        ''' </summary>
        Public Shared Function EvalModifier(ByVal Modifier As String, ByVal BlockIndex As Integer, ByVal OuterIndex As Integer, ByVal BlockType As String, ByVal CurrentLine As Integer, ByVal BehaviorType As Integer) As String

            Dim dbgStop As Integer

            ' Debug logging of the inputs happens only at DebugOutput levels above 3.
            If DebugOutput > 3 Then
                If WriteDebug("EvalModifier", 1, "Modifier: " + Modifier + " Blockindex:" + Str(BlockIndex) + " Outerindex:" + Str(OuterIndex) + " BlockType: " + BlockType, "") Then dbgStop = 0
            End If

            Dim tmp As String
            Dim tmpA() As String
            Dim tmpB As String
            Dim animIndex As Integer
            Dim aaIndex As Integer
            Dim i, j As Integer
            Dim Expr As Boolean
            ' opt1 and opt2 hold option bit sets and are compared bitwise in the "-" branch.
            Dim opt1 As ULong
            Dim opt2 As ULong

            Dim teilArr As Integer
            Dim anzArr As Integer
            Dim topSet As Integer
            Dim n1 As Integer
            Dim n2 As Integer
            Dim AnimInAni As Integer
            Dim MRD_BOfilter As FNIScommon.MRD_Filter

            ' tmp starts empty so that any branch that finds nothing falls into the error 2008
            ' check at the end.
            tmp = ""
            If Left(Modifier, 1) = "E" Then

                'event=Ex, event name of block type x
                tmp = Mid(Modifier, 2)
                ' "Eaae" indexes CustomAE directly with BlockIndex instead of going through GetAI.
                If tmp = "aae" Then
                    tmp = CustomAE(BehaviorType, BlockIndex)
                ElseIf tmp = "sg" Then
                    tmp = AnimEvent(GetAI("sg", BlockIndex))
                ElseIf tmp = "sgl" Then
                    ' "Esgl" takes a base entry from Get_AnimStats(..., 0, 2) and an offset from
                    ' Get_AnimStats(..., -1, 1); with a GetAI base of 10 and anzArr 3 the event
                    ' read is at index 12.
                    teilArr = Get_AnimStats("s", BlockIndex, 0, 2)
                    anzArr = Get_AnimStats("s", BlockIndex, -1, 1)
                    tmp = AnimEvent(GetAI("s", teilArr) + anzArr - 1)
                Else
                    tmp = AnimEvent(GetAI(tmp, BlockIndex))
                End If

                'file=Fx, name of file for block type x
            ElseIf Left(Modifier, 1) = "F" Then
                ' "Faa" returns a non-empty marker when no AA file is stored, so the error check
                ' at the end does not fire.
                If Modifier = "Faa" Then
                    If AnimFileAA(BlockIndex) <> "" Then
                        tmp = AnimFileAA(BlockIndex)
                    Else
                        tmp = "ERROR_AAfileNotFound"
                    End If
                ElseIf Modifier = "Faa2" Then
                    ' "Faa2" keeps the last "\" segment minus its last four characters, e.g.
                    ' "a\b\walk.hkx" gives "walk"; a segment of four characters or fewer leaves
                    ' tmp empty and the marker is used.
                    tmpA = Split(AnimFileAA(BlockIndex), "\")
                    If Len(tmpA(UBound(tmpA))) > 4 Then tmp = Left(tmpA(UBound(tmpA)), Len(tmpA(UBound(tmpA))) - 4)
                    If tmp = "" Then tmp = "ERROR_AAfileNotFound"
                ElseIf Len(Modifier) > 1 Then
                    ' "FX<type>" drops the last four characters of the file name, so it requires
                    ' AnimFile of that entry to be at least four characters long.
                    If Mid(Modifier, 2, 1) = "X" Then
                        'file= Fxxx example: "FMc2"
                        animIndex = GetAI(Mid(Modifier, 3), BlockIndex)
                        tmp = Left(AnimFile(animIndex), Len(AnimFile(animIndex)) - 4)
                    Else
                        'file=Fx-y, x=blocktype, y=index example "-1"
                        If InStr(Modifier, "-") = Len(Modifier) - 1 Then
                            animIndex = CInt(Right(Modifier, 1))
                            Modifier = Left(Modifier, Len(Modifier) - 2)
                        Else
                            animIndex = 0
                        End If
                        animIndex = GetAI(Mid(Modifier, 2), BlockIndex) - animIndex
                        tmp = MyMod(AnimMod(animIndex)) + "\" + AnimFile(animIndex)
                    End If
                ElseIf Modifier = "F" Then
                    'file=F = Filepath(incl. mod) der x-ten Datei ohne "-a"), -b", Koptionen, etc.
                    animIndex = 0
                    aaIndex = 0
                    Do While animIndex < AnzAnim
                        If (AnimFile(animIndex) <> "" And Not AnimKoption(animIndex)) Or AnimType(animIndex) = "patch" Then
                            If aaIndex = BlockIndex Then
                                ' Patch entries take their folder from PatchFilePath, all others
                                ' from the mod folder via MyMod.
                                If AnimType(animIndex) = "patch" Then
                                    tmp = PatchFilePath(animIndex) + "\" + AnimFile(animIndex)
                                Else
                                    tmp = MyMod(AnimMod(animIndex)) + "\" + AnimFile(animIndex)
                                End If
                                ' Setting animIndex to AnzAnim ends the loop after the increment
                                ' below; if no entry matches, tmp stays empty and error 2008
                                ' follows.
                                animIndex = AnzAnim
                            Else
                                aaIndex = aaIndex + 1
                            End If
                        End If
                        animIndex = animIndex + 1
                    Loop
                End If
            ElseIf Left(Modifier, 1) = "O" Then
                'object=Ox, name of loadobject for block type x
                tmp = AnimObject(BehaviorType, BlockIndex)
            ElseIf Modifier = "M1" Then
                'path=M1 base path of Behavior (UBound = 0)
                animIndex = GetAI(BlockType, BlockIndex)
                tmp = MyMod(AnimMod(animIndex))
            ElseIf Modifier = "M" Then
                'path= M105, animation path, x=blocktype, y=No of block
                If BehaviorType = 0 Then
                    tmp = MyMod(1)
                Else
                    tmp = MyMod(BlockIndex + 1)  'Index 0 = userdirectory
                    If MyBO <> 0 Then
                        tmp = tmp + "_" + BO_List(MyBO)
                    End If
                End If
            ElseIf Left(Modifier, 3) = "DAE" Then
                ' Only the first three characters are checked, so any suffix after "DAE" or "AOU"
                ' is ignored.
                tmp = MyDefaultAE

            ElseIf Left(Modifier, 3) = "AOU" Then
                tmp = MyAOUnequip

            ElseIf Left(Modifier, 2) = "av" Then
                ' The third character picks name, type or value; any other character gives an
                ' empty result and therefore error 2008.
                If Mid(Modifier, 3, 1) = "n" Then
                    tmp = AnimVarName(BlockIndex, BehaviorType)
                ElseIf Mid(Modifier, 3, 1) = "t" Then
                    tmp = AnimVarType(BlockIndex, BehaviorType)
                ElseIf Mid(Modifier, 3, 1) = "v" Then
                    tmp = AnimVarValue(BlockIndex, BehaviorType)
                Else
                    tmp = ""
                End If
            ElseIf Modifier = "BOF" Then
                ' With MyBO 0 the fixed folder "behaviors" is used; otherwise the shared
                ' MyBOFolder.
                If MyBO = 0 Then
                    tmp = "behaviors"
                Else
                    tmp = MyBOFolder
                End If

            ElseIf Modifier = "PAH" Or Modifier = "KMH" Then
                'return CRC path/file for blocktype AA or KM
                animIndex = 0
                aaIndex = 0
                tmp = ""
                While animIndex < AnzAnim
                    If Modifier = "PAH" And AnimType(animIndex) = "pa" Or Modifier = "KMH" And AnimType(animIndex) = "km" Then
                        If aaIndex = BlockIndex Then
                            ' Two decimal CRC32 values separated by a newline: one of the
                            ' lowercased path "meshes\actors\character\animations\" plus mod
                            ' folder, and one of the lowercased file name without its last four
                            ' characters.
                            tmp = CRC32_Calc("meshes\actors\character\animations\" + LCase(MyMod(AnimMod(animIndex)))).ToString("0") + vbNewLine _
                                + CRC32_Calc(LCase(Left(AnimFile(animIndex), Len(AnimFile(animIndex)) - 4))).ToString("0")
                            animIndex = AnzAnim
                        Else
                            aaIndex = aaIndex + 1
                        End If
                    End If
                    animIndex = animIndex + 1
                End While
            ElseIf Modifier = "&TAE" Then
                'returns trigger event of n-th AnimAE
                topSet = GetAI(BlockType, OuterIndex)           'index AnimAE
                ' The event is read directly at AnimAE(topSet) + BlockIndex, with no filtering of
                ' "2_" events.
                animIndex = AnimAEEvent(AnimAE(topSet) + BlockIndex)
                ' Negative event values are mapped above AE1_trigger: -1 becomes AE1_trigger, -3
                ' becomes AE1_trigger + 2; non-negative values pass through.
                If animIndex < 0 Then animIndex = AE1_trigger - animIndex - 1
                ' Str puts a leading space before a non-negative number, unlike the Format calls
                ' used by "&TAE1" and "&TAE2".
                tmp = Str(animIndex)

            ElseIf Modifier = "&TAE1" Then
                'returns trigger event of n-th AnimAE with increment 1
                topSet = GetAI(BlockType, OuterIndex)           'index AnimAE
                tmp = ""
                ' AnimInAni counts only the matching events, starting at -1 so that the first
                ' match has count 0 and lines up with a zero-based BlockIndex.
                AnimInAni = -1
                For j = 0 To AnimNumAE(topSet) - 1
                    ' A negative event -k is named by CustomAE(BehaviorType, k - 1); a
                    ' non-negative one by AllAE, offset by AllAEfirst(BehaviorType).
                    animIndex = AnimAEEvent(AnimAE(topSet) + j)
                    If animIndex < 0 Then
                        tmpB = CustomAE(BehaviorType, 0 - animIndex - 1)
                    Else
                        tmpB = AllAE(AllAEfirst(BehaviorType) + animIndex)
                    End If
                    ' Names not starting with "2_" are counted; for names "a", "2_b", "c" and
                    ' BlockIndex 1, the event at j = 2 is returned.
                    If Left(tmpB, 2) <> "2_" Then AnimInAni = AnimInAni + 1
                    If AnimInAni = BlockIndex Then
                        If animIndex < 0 Then animIndex = AE1_trigger - animIndex - 1
                        tmp = Format(animIndex, "0")
                        ' Setting j to the upper bound ends the For loop after this iteration;
                        ' with no match tmp stays empty and error 2008 follows.
                        j = AnimNumAE(topSet)
                    End If
                Next j

            ElseIf Modifier = "&TAE2" Then
                'returns trigger event of n-th AnimAE, n belongs to behavior2 (custom) animations
                topSet = GetAI(BlockType, OuterIndex)           'index AnimAE
                tmp = ""
                AnimInAni = -1
                For j = 0 To AnimNumAE(topSet) - 1
                    animIndex = AnimAEEvent(AnimAE(topSet) + j)
                    If animIndex < 0 Then
                        tmpB = CustomAE(BehaviorType, 0 - animIndex - 1)
                    Else
                        tmpB = AllAE(AllAEfirst(BehaviorType) + animIndex)
                    End If
                    ' The mirror of "&TAE1": only events whose name starts with "2_" are counted.
                    If Left(tmpB, 2) = "2_" Then AnimInAni = AnimInAni + 1
                    If AnimInAni = BlockIndex Then
                        If animIndex < 0 Then animIndex = AE1_trigger - animIndex - 1
                        tmp = Format(animIndex, "0")
                        j = AnimNumAE(topSet)
                    End If
                Next j

            ElseIf Modifier = "&TT" Then
                'returns time of trigger event of n-th AnimAE
                topSet = GetAI(BlockType, OuterIndex)           'index AnimAE
                ' The time string is returned as stored, with no "2_" filtering.
                tmp = AnimAETime(AnimAE(topSet) + BlockIndex)

            ElseIf Modifier = "&TT1" Then
                'returns trigger time of n-th AnimAE with increment 1
                topSet = GetAI(BlockType, OuterIndex)           'index AnimAE
                tmp = ""
                AnimInAni = -1
                For j = 0 To AnimNumAE(topSet) - 1
                    animIndex = AnimAEEvent(AnimAE(topSet) + j)
                    If animIndex < 0 Then
                        tmpB = CustomAE(BehaviorType, 0 - animIndex - 1)
                    Else
                        tmpB = AllAE(AllAEfirst(BehaviorType) + animIndex)
                    End If
                    ' Same counting as "&TAE1", but the trigger time at the matching position is
                    ' returned instead of the event number.
                    If Left(tmpB, 2) <> "2_" Then AnimInAni = AnimInAni + 1
                    If AnimInAni = BlockIndex Then
                        tmp = AnimAETime(AnimAE(topSet) + j)
                        j = AnimNumAE(topSet)
                    End If
                Next j

            ElseIf Modifier = "&TT2" Then
                'returns trigger time of n-th custom AnimAE
                topSet = GetAI(BlockType, OuterIndex)           'index AnimAE
                tmp = ""
                AnimInAni = -1
                For j = 0 To AnimNumAE(topSet) - 1
                    animIndex = AnimAEEvent(AnimAE(topSet) + j)
                    If animIndex < 0 Then
                        tmpB = CustomAE(BehaviorType, 0 - animIndex - 1)
                    Else
                        tmpB = AllAE(AllAEfirst(BehaviorType) + animIndex)
                    End If
                    ' Same as "&TT1", but only "2_" events are counted.
                    If Left(tmpB, 2) = "2_" Then AnimInAni = AnimInAni + 1
                    If AnimInAni = BlockIndex Then
                        tmp = AnimAETime(AnimAE(topSet) + j)
                        j = AnimNumAE(topSet)
                    End If
                Next j

            ElseIf Modifier = "&TT-" Then
                topSet = GetAI(BlockType, OuterIndex)           'index AnimAE
                ' "true" when the stored time string starts with "-", otherwise "false".
                If Left(AnimAETime(AnimAE(topSet) + BlockIndex), 1) = "-" Then
                    tmp = "true"
                Else
                    tmp = "false"
                End If
            ElseIf Left(Modifier, 4) = "AVia" Then
                topSet = GetAI(BlockType, BlockIndex)
                ' The digits after "AVia" are a position; the result is "true" only when it does
                ' not exceed AnimNumAV of the animation and AnimAVinvers at AnimAV(topSet) + j is
                ' set.
                j = CInt(Mid(Modifier, 5))
                If AnimNumAV(topSet) >= j And AnimAVinvers(AnimAV(topSet) + j) Then
                    tmp = "true"
                Else
                    tmp = "false"
                End If

            ElseIf Left(Modifier, 3) = "MRD" Then
                MRD_BOfilter = New FNIScommon.MRD_Filter(MRD_BOfilter)
                ' Token form is "MRD<n>.<k>": n selects the BO_List entry for the filter.
                tmpA = Split(Mid(Modifier, 4), ".")
                MRD_BOfilter.BO_index = CInt(tmpA(0))
                tmp = ""
                ' Without exactly one "." tmp stays empty and error 2008 follows.
                If UBound(tmpA) <> 1 Then
                ElseIf MRD_BO_nAnims(MRD_BOfilter.BO_index) = 0 Then
                    ' A single space instead of an empty string lets a list with no animations
                    ' pass the error check at the end.
                    tmp = " "
                ElseIf tmpA(1) = "1" Then
                    'selectedDefaultOnly
                    Dim MRDSDO As List(Of FNIScommon.MRD_Data)
                    MRDSDO = MRD_DataListALL.FindAll(AddressOf MRD_BOfilter.match)
                    ' The filtered count is cross-checked against MRD_BO_nAnims and only a warning
                    ' is written on mismatch; output continues with the entries found.
                    If MRDSDO.Count <> MRD_BO_nAnims(MRD_BOfilter.BO_index) Then WriteWarning("INCONSISTENT MR Data for " + BO_List(MRD_BOfilter.BO_index) _
                                + ": should" + Str(MRD_BO_nAnims(MRD_BOfilter.BO_index)) + " is" + Str(MRDSDO.Count))

                    For Each das As MRD_Data In MRDSDO
                        ' Each entry is written as a newline, its clipGenName, its currAnim and
                        ' then the fixed values 1, 0, 0, 0; from the second entry on an extra
                        ' newline goes before it, so entries are separated by a blank line.
                        If tmp <> "" Then tmp = tmp + vbNewLine
                        tmp = tmp + vbNewLine + das.clipGenName + vbNewLine _
                            + Format(das.currAnim) + vbNewLine + "1" + vbNewLine + "0" + vbNewLine + "0" + vbNewLine + "0"
                    Next

                Else
                    Dim MRDSA As List(Of FNIScommon.MRD_Data)
                    Dim old_currAnim As Integer = -1
                    Dim tmpMDL As String = ""
                    Dim tmpMDA As String = ""
                    Dim tmpDOS As String = ""
                    Dim MDL_anz As Integer
                    Dim MDA_anz As Integer
                    tmp = ""
                    ' Entries are grouped by runs of equal currAnim in list order, so the same
                    ' currAnim in two separate runs produces two groups.
                    MRDSA = MRD_DataListALL.FindAll(AddressOf MRD_BOfilter.matchND)
                    For Each das As MRD_Data In MRDSA
                        If das.currAnim <> old_currAnim Then
                            ' A run is written out only when it has collected at least one isMD
                            ' line; it gives currAnim, tmpDOS, the isMD count and lines, then the
                            ' other count and lines.
                            If tmpMDL <> "" Then
                                tmp = tmp + vbNewLine _
                                + Format(old_currAnim) + vbNewLine + tmpDOS _
                                + vbNewLine _
                                + Format(MDL_anz) & tmpMDL & vbNewLine + Format(MDA_anz) & tmpMDA & vbNewLine

                                tmpMDL = ""
                                tmpMDA = ""
                                MDL_anz = 0
                                MDA_anz = 0
                            End If
                            old_currAnim = das.currAnim
                        End If
                        If das.isMD Then
                            ' tmpDOS takes params(0) of the latest isMD entry and is not cleared
                            ' between runs.
                            tmpDOS = das.params(0)
                            tmpMDL = tmpMDL + vbNewLine + Join(das.params, " ")
                            MDL_anz = MDL_anz + 1
                        Else
                            tmpMDA = tmpMDA + vbNewLine + Join(das.params, " ")
                            MDA_anz = MDA_anz + 1
                        End If
                    Next
                    ' The last run is written after the loop without a trailing newline; with no
                    ' entries this yields currAnim -1 and two zero counts.
                    tmp = tmp + vbNewLine _
                                + Format(old_currAnim) + vbNewLine + tmpDOS _
                                + vbNewLine _
                                + Format(MDL_anz) & tmpMDL & vbNewLine + Format(MDA_anz) & tmpMDA
                End If
            ElseIf Left(Modifier, 4) = "&aaT" Then
                ' Token form is "<what>.<group>.<anim>"; this marker is returned when the group
                ' exists but no matching trigger entry is found.
                tmp = "XXX>" + Modifier + "<XXX"
                tmpA = Split(Modifier, ".")
                Dim tmpWhat As String = tmpA(0)
                Dim tmpGroup As String = tmpA(1)
                Dim tmpAnim As Integer = CInt(tmpA(2))
                ' Expr starts False, since it is not set earlier on this path, and becomes True
                ' once the group name is found in AAGroup; setting i to the bound ends the search.
                For i = 0 To FNISaa.iAAGroup - 1
                    If FNISaa.AAGroup(i) = tmpGroup Then
                        Expr = True
                        aaIndex = i
                        i = FNISaa.iAAGroup
                    End If
                Next i

                If Expr = False Then
                    tmp = ""
                Else
                    Dim AAcounter As Integer = -1
                    For i = 0 To UBound(FNISaa.AATriggerArray)
                        ' Only entries for this animation and group with setIndex above 0 are
                        ' counted, and the OuterIndex-th of them (from zero) is used.
                        If FNISaa.AATriggerArray(i).iAnim = tmpAnim And FNISaa.AATriggerArray(i).group = aaIndex Then
                            If FNISaa.AATriggerArray(i).setIndex > 0 Then
                                AAcounter = AAcounter + 1
                                If OuterIndex = AAcounter Then
                                    ' GetTemplateSpecificTriggerdefs is called on the chosen entry
                                    ' before its CurrentTriggers and CurrentnTriggers are read.
                                    FNISaa.GetTemplateSpecificTriggerdefs(i)
                                    ' CurrentTriggers alternates event and time, so pair
                                    ' BlockIndex sits at 2*BlockIndex and 2*BlockIndex+1: for
                                    ' "e1/0.5/e2/1.2" and BlockIndex 1, the event is "e2" and the
                                    ' time "1.2".
                                    tmpA = Split(FNISaa.AATriggerArray(i).CurrentTriggers, "/")
                                    ' A BlockIndex at or past the trigger count returns "xxx"
                                    ' instead of indexing past the pairs.
                                    If FNISaa.AATriggerArray(i).CurrentnTriggers <= BlockIndex Then
                                        tmp = "xxx"
                                    ElseIf tmpWhat = "&aaTt" Then
                                        tmp = tmpA(BlockIndex * 2 + 1)
                                    ElseIf tmpWhat = "&aaTe" Then
                                        tmp = tmpA(BlockIndex * 2)
                                    ElseIf tmpWhat = "&aaTt-" Then
                                        If Left(tmpA(BlockIndex * 2 + 1), 1) = "-" Then
                                            tmp = "true"
                                        Else
                                            tmp = "false"
                                        End If
                                    End If
                                    ' 9999 is used to end the For loop.
                                    i = 9999
                                End If
                            End If
                        End If
                    Next i
                End If
            ElseIf Left(Modifier, 4) = "aap." Then
                ' Token form is "aap.<group>.<aa>[.<default folder>]"; the optional fourth part is
                ' the fallback subfolder.
                tmpA = Split(Modifier, ".")
                Dim tmpGroup As String = tmpA(1)
                Dim tmpAA As Integer = CInt(tmpA(2))
                Expr = False
                For i = 0 To FNISaa.iAAGroup - 1
                    If FNISaa.AAGroup(i) = tmpGroup Then
                        Expr = True
                        tmp = "animations\"
                        ' BlockIndex 0 uses the group's AAPath entry, falling back to the fourth
                        ' token part.
                        If BlockIndex = 0 Then
                            If FNISaa.AAPath(FNISaa.AAAnimIndex(i)) <> "" Then
                                tmp = tmp + FNISaa.AAPath(FNISaa.AAAnimIndex(i)) + "\"
                            ElseIf UBound(tmpA) = 3 Then
                                tmp = tmp + tmpA(3) + "\"
                            End If
                        Else
                            ' BlockIndex 1 and up walk the group's sets, subtracting each set's
                            ' nGroups until the remainder fits; with sets of 3 and 2 groups,
                            ' BlockIndex 5 gives remainder 4, then 1 in the second set.
                            Dim nAAset As Integer = BlockIndex - 1
                            For topSet = 0 To FNISaa.iAASet - 1
                                If FNISaa.AASet(topSet).group = i Then
                                    If nAAset < FNISaa.AASet(topSet).nGroups Then
                                        ' Bit tmpAA of that set's defPattern decides whether the
                                        ' set's mod folder and prefix plus the set number and "_"
                                        ' are used, or the default folder.
                                        If (FNISaa.AASet(topSet).defPattern(nAAset) And (1L << tmpAA)) <> 0L Then
                                            tmp = tmp + MyMod(FNISaa.AASet(topSet).imod) + "\" + FNISaa.AAPrefix(FNISaa.AASet(topSet).iPrefix) + CStr(nAAset) + "_"
                                            If DebugOutput > 2 Then
                                                LogOutput(" AA found. mod: " + MyMod(FNISaa.AASet(topSet).imod) + "/" + FNISaa.AAPrefix(FNISaa.AASet(topSet).iPrefix) _
                                                    + " index: " + Format(nAAset) + " pattern: " + Hex(FNISaa.AASet(topSet).defPattern(nAAset)), False, True)
                                            End If
                                        Else
                                            If UBound(tmpA) = 3 Then
                                                tmp = tmp + tmpA(3) + "\"
                                            End If
                                            If DebugOutput > 1 Then
                                                LogOutput(" AA not found. mod: " + MyMod(FNISaa.AASet(topSet).imod) + "/" + FNISaa.AAPrefix(FNISaa.AASet(topSet).iPrefix) _
                                                    + " index: " + Format(nAAset) + " pattern: " + Hex(FNISaa.AASet(topSet).defPattern(nAAset)), False, True)
                                            End If
                                        End If
                                        ' Setting topSet past the bound ends the walk; if no set
                                        ' fits, tmp stays "animations\".
                                        topSet = FNISaa.iAASet + 1
                                    Else
                                        nAAset = nAAset - FNISaa.AASet(topSet).nGroups
                                    End If
                                End If
                            Next
                        End If
                        i = FNISaa.iAAGroup + 1
                    End If
                Next
                ' An unknown group is logged and leaves tmp empty, so error 2008 follows.
                If Expr = False Then
                    LogOutput("AA group not found (-aap): " + tmpGroup, True, True)
                End If
            ElseIf Left(Modifier, 1) = "-" Then
                If InStr(Modifier, "/") > 0 Then
                    'full format "-numberA[/incrementA/numberB/incrementB/numberC/incrementC]"
                    tmpA = Split(Modifier, "/")
                    ' After splitting on "/" the part count must be 1, 4, 7 and so on; otherwise
                    ' error 2008 is raised.
                    If UBound(tmpA) Mod 3 <> 0 Then
                        ErrInt = CurrentLine
                        ErrString = CurrentTemplate
                        Err.Raise(2008)
                    End If
                    For i = 1 To UBound(tmpA) Step 3
                        ' Each number and increment pair is replaced by number + increment *
                        ' BlockIndex and the increment is blanked; for "-a|x/10/2/" with
                        ' BlockIndex 3 and results 10 and 2, the token becomes "-a|x16".
                        n1 = EvalExpression(tmpA(i), BlockIndex, OuterIndex, BlockType, BehaviorType)
                        n2 = EvalExpression(tmpA(i + 1), BlockIndex, OuterIndex, BlockType, BehaviorType)
                        tmpA(i) = Format(n1 + n2 * BlockIndex, "0")
                        tmpA(i + 1) = ""
                    Next
                    Modifier = Join(tmpA, "")
                End If
                'partial format "-number[/increment]" processing:
                If BlockType <> "" Then
                    ' opt2 holds the animation's option bits when a block type is given, and 1
                    ' otherwise.
                    opt2 = (AnimOption(GetAI(BlockType, BlockIndex)))
                Else
                    opt2 = 1
                End If
                tmpA = Split(Mid(Modifier, 2), "|")
                ' The text after "-" split on "|" must have an odd number of parts (conditions and
                ' values plus a default); an even count gives an empty result and error 2008.
                If UBound(tmpA) Mod 2 = 1 Then
                    tmp = ""
                ElseIf UBound(tmpA) = 0 Then
                    'no alternative
                    opt1 = GetOptions(tmpA(0), CurrentTemplate, is_template)
                    tmp = tmpA(UBound(tmpA))
                    If UBound(tmpA) = 0 Then
                        ' A single part is an option list: the BlendList entry is returned only
                        ' when both that list and the animation have "B", or both have "D";
                        ' otherwise the result is empty and error 2008 follows.
                        If Has_Option(opt1, "B") And Has_Option(opt2, "B") Then
                            tmp = BlendList(AnimBlend(GetAI(BlockType, BlockIndex)))
                        ElseIf Has_Option(opt1, "D") And Has_Option(opt2, "D") Then
                            tmp = BlendList(AnimBlend(GetAI(BlockType, BlockIndex)))
                        Else
                            tmp = ""
                        End If
                    End If
                Else
                    Expr = False
                    ' With opt2 0 no condition is tested and the default (last part) is used.
                    If opt2 > 0 Then
                        'with alternative, evaluate conditions:
                        For i = 0 To UBound(tmpA) - 2 Step 2
                            ' Short parts or parts containing "," are option lists and match when
                            ' every bit of opt1 is also in opt2; other parts are expressions that
                            ' match when EvalExpression gives more than 0. The first match wins.
                            If Len(tmpA(i)) < 4 Or InStr(tmpA(i), ",") > 0 Then
                                opt1 = GetOptions(tmpA(i), CurrentTemplate, is_template)
                                If opt1 = (opt1 And opt2) Then
                                    tmp = tmpA(i + 1)
                                    i = UBound(tmpA) + 1
                                    Expr = True
                                End If
                            Else
                                Dim ee As Integer = EvalExpression(tmpA(i), BlockIndex, OuterIndex, BlockType, BehaviorType)
                                If ee > 0 Then
                                    tmp = tmpA(i + 1)
                                    i = UBound(tmpA) + 1
                                    Expr = True
                                End If
                            End If
                        Next i
                    End If
                    If Expr = False Then tmp = tmpA(UBound(tmpA))
                    ' A value with exactly two "%" has the text between them replaced by its
                    ' evaluated number, e.g. "a%x%b" becomes "a" + number + "b"; other "%" counts
                    ' are left as is.
                    If InStr(tmp, "%") > 0 Then
                        tmpA = Split(tmp, "%")
                        If UBound(tmpA) = 2 Then
                            tmpA(1) = Format(EvalExpression(tmpA(1), BlockIndex, OuterIndex, BlockType, BehaviorType), "0")
                            tmp = Join(tmpA, "")
                        End If
                    End If
                End If
            ElseIf InStr(Modifier, "/") > 0 Then
                'format "number[/increment]
                tmpA = Split(Modifier, "/")
                n1 = EvalExpression(tmpA(0), BlockIndex, OuterIndex, BlockType, BehaviorType)
                ' An empty increment, as in "100/", uses RecIncrement.
                If tmpA(1) = "" Then
                    n2 = RecIncrement
                Else
                    n2 = EvalExpression(tmpA(1), BlockIndex, OuterIndex, BlockType, BehaviorType)
                End If
                ' Result is number + BlockIndex * increment, e.g. 5 and 3 with BlockIndex 2 give
                ' 11; a negative number or increment raises error 2007.
                If n1 >= 0 And n2 >= 0 Then
                    tmp = Format(n1 + BlockIndex * n2, "0")
                Else
                    ErrInt = CurrentLine
                    ErrString = CurrentTemplate
                    Err.Raise(2007)
                End If
            Else
                tmpA = Split(Modifier, ":")
                ' Three colon parts define an address: the first part is not read, the second is
                ' the name and the third is evaluated.
                If UBound(tmpA) = 2 Then
                    'AAaddress definition & call, format:  "aaA:adrName: <value>" --> definition of AA address under address name ADR 
                    tmp = tmpA(2)
                    n1 = EvalExpression(tmp, BlockIndex, OuterIndex, BlockType, BehaviorType)
                    n2 = -1
                    ' The whole used range is searched, so the last equal name wins; a new name is
                    ' added only while SymAddr has room.
                    For i = 0 To SymAddrInd - 1
                        If SymAddr(i) = tmpA(1) Then n2 = i
                    Next
                    If n2 < 0 And SymAddrInd <= UBound(SymAddr) Then
                        SymAddr(SymAddrInd) = tmpA(1)
                        n2 = SymAddrInd
                        SymAddrInd = SymAddrInd + 1
                    End If
                    ' When the table is full the value is not stored, but it is still returned.
                    If n2 >= 0 Then SymAddrVal(n2) = n1
                    tmp = Format(n1, "0")
                Else
                    ' "BT" indexes BlendList directly by BlockIndex.
                    If Modifier = "BT" Then
                        tmp = BlendList(BlockIndex)
                    Else
                        tmp = Format(EvalExpression(Modifier, BlockIndex, OuterIndex, BlockType, BehaviorType), "0")
                    End If
                End If
            End If

            ' Every branch ends here: an empty or "-1" result is reported as error 2008 with the
            ' current line and template.
            If tmp = "" Or tmp = "-1" Then
                ErrInt = CurrentLine
                ErrString = CurrentTemplate
                Err.Raise(2008)
            End If

            If DebugOutput > 3 Then
                If WriteDebug("EvalModifier", 0, "Return: " + tmp, "") Then
                    Dim ssnStop As Integer = 0
                End If
            End If

            Return (tmp)

        End Function

    End Class

End Module
