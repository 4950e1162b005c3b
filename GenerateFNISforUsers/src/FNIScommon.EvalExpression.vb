' Turns the count expressions found in templates into integers by reading module-wide animation
' data. EvalExpression splits an expression into "+" terms, each optionally scaled by an "m*"
' prefix, and resolves every term from shared counters, per-animation option flags, event and
' variable lists, AA groups and triggers, or symbol addresses. Terms that concern one animation
' first call GetAI to turn a type and ordinal into a slot. Get_AnimStats scans the animations of
' one type split into groups, where an animation with the F bit opens a group, and answers
' position, size or FurnitureID questions about them. GetAI and Get_AnimStats both store
' CurrentLine and CurrentTemplate in ErrInt and ErrString and raise error 2007 when their target
' does not exist, so the animation arrays must be filled before any evaluation.
Imports GenerateFNISforUsers.FNISaa1.FNISaa

Partial Module FNIScommon1
Partial Public Class FNIScommon



    ''' <summary>
    ''' Walks the slots in order, counting only those whose AnimType equals CAnimType, and stops at
    ''' the slot where that count equals Index (0-based). Example: with AnimType b, s, s, b, s and
    ''' CAnimType "s", Index 1 skips slot 0, counts slot 1 as n=0 and stops at slot 2, so 2 is
    ''' returned; Index 3 runs off the end and raises error 2007.
    ''' </summary>
    Public Shared Function GetAI(ByVal CAnimType As String, ByVal Index As Integer) As Integer
        Dim found As Boolean
        Dim i, n As Integer


        ' Trace output is only written when DebugOutput is above 3; the same guard wraps the
        ' return trace here and the traces of the other two functions.
        If DebugOutput > 3 Then
            If WriteDebug("GetAI", 1, "CAnimType: " & CAnimType & " Index:" & Str(Index), "") Then
                DebugOutput = DebugOutput
            End If
        End If

        i = 0
        n = 0
        ' n counts matches of the wanted type seen so far; i is left pointing at the matching slot
        ' when the loop exits, and that slot is what gets returned.
        While i < AnzAnim And found = False
            If CAnimType = AnimType(i) Then
                If (Index = n) Then
                    Exit While
                End If
                n = n + 1
            End If
            i = i + 1
        End While
        ' Reaching AnzAnim means fewer than Index+1 animations of this type exist; the current
        ' template line and name are stored in ErrInt and ErrString before error 2007 is raised.
        If i = AnzAnim Then 'this should never happen
            ErrInt = CurrentLine
            ErrString = CurrentTemplate
            Err.Raise(2007)
        End If

        If DebugOutput > 3 Then
            If WriteDebug("GetAI", 0, "Return:" & Str(i), "") Then
                DebugOutput = DebugOutput
            End If
        End If

        GetAI = i
    End Function

    ' GetAI returns the "calculated" slot AI pointing to the nTh animation of animation type CAnimType.
    ' The animation slots AI() are ordered according to the animation type and according to the AIG
    ' AI(i) to AI(k) contain the animations of animation type 1, AI(k+1) to AI(j) the animations of animation type 2, ...
    ' If e.g. CAnimType="s" then nTh specifies the nTh "s" animation


    ' this function evaluates any sum (e.g. s+c+3), any ifelse-expression e.g. ( ?b+3+(?c*5) ), or any ifelseselect-exp.


    Public Shared Function EvalExpression(ByVal CountString As String, ByVal BlockIndex As Integer, ByVal OuterIndex As Integer, ByVal CurrentBlockType As String, ByVal BehaviorType As Integer) As Integer
        ' Evaluates an expression as the sum of its terms; a term with no recognized name adds 0,
        ' and a few malformed terms make the whole call return -1 at once, skipping the exit
        ' trace. BlockIndex, OuterIndex and CurrentBlockType select the current animation (via
        ' GetAI) or a position inside a group or list, and BehaviorType selects per-behavior
        ' tables such as events, AO counts and variables. Example with Anz_b = 4: "2*b+3" gives
        ' 2*4 + 1*3 = 11.
        Dim i, n, m, j, k, idx, v As Integer
        Dim AE As String
        Dim elem(), sub_elem() As String
        Dim anzelem As Integer

        If DebugOutput > 3 Then
            If WriteDebug("EvalExpression", 1, "Expr: " & CountString & " BlockIndex:" & Str(BlockIndex) & " Outerindex:" & Str(OuterIndex) & " Curr.BlockType: " & CurrentBlockType, "") Then
                DebugOutput = DebugOutput
            End If
        End If

        ' anzelem is the last index of elem, so a string with no "+" is a single term at index 0.
        elem = Split(CountString, "+")
        anzelem = UBound(elem)

        ' The result is RecIndex plus an optional offset, e.g. RecIndex 100 and "RI+5" give 105.
        ' When the second term is not a number, everything after the leading "RI+" (from the
        ' fourth character on) is evaluated recursively with the same arguments and used as the
        ' offset.
        If elem(0) = "RI" Then  'special case: RI implies no other terms within the expression
            i = RecIndex
            If UBound(elem) > 0 Then
                If (IsNumeric(elem(1))) Then
                    m = elem(1)
                Else
                    m = EvalExpression(Mid(CountString, 4), BlockIndex, OuterIndex, CurrentBlockType, BehaviorType)
                End If
                ' In an optimized block the offset is replaced by a compact number: the first time
                ' an offset appears, OptimizedIndex stores the next value of OptimizedCount, and a
                ' 0 entry means not seen yet. Example: with OptimizedCount 0 and offsets 7, 3, 7
                ' arriving, they map to 1, 2, 1, so RecIndex 100 gives 101, 102, 101.
                If IsOptimizedBlock = 1 Then
                    If OptimizedIndex(m) = 0 Then
                        OptimizedCount = OptimizedCount + 1
                        OptimizedIndex(m) = OptimizedCount
                    End If
                    m = OptimizedIndex(m)
                End If
                i = i + m
            End If
        Else
            i = 0
            ' Each term contributes m*n; n is reset per term so an unmatched name contributes 0.
            For j = 0 To anzelem
                n = 0
                ' Exactly one "*" splits the term into multiplier and name, e.g. "3*s" gives m=3
                ' and name "s"; with two or more "*" the term keeps its stars, matches no name and
                ' adds 0.
                sub_elem = Split(elem(j), "*")
                If UBound(sub_elem) = 1 Then
                    m = sub_elem(0)
                    elem(j) = sub_elem(1)
                Else
                    m = 1
                End If

                ' The name checks run in this order and stop at the first match, so exact names
                ' are tested before the prefix forms such as "AE1", "aan.", "mra", "??" and "aaT".
                If IsNumeric(elem(j)) Then
                    n = elem(j)
                ElseIf elem(j) = "b" Then
                    n = Anz_b
                ElseIf elem(j) = "s" Then
                    n = Anz_s
                ElseIf elem(j) = "c" Then
                    n = Anz_b + Anz_s
                ElseIf elem(j) = "sg" Then
                    n = Anz_sG
                ElseIf elem(j) = "fu" Then
                    n = Anz_fu
                ElseIf elem(j) = "fug" Then
                    n = Anz_fuG
                ElseIf elem(j) = "ofa" Then
                    n = Anz_ofa
                ElseIf elem(j) = "pa" Then
                    n = Anz_pa
                ElseIf elem(j) = "km" Then
                    n = Anz_km
                ElseIf elem(j) = "chg" Then
                    n = Anz_chG
                ElseIf elem(j) = "aae" Then
                    n = CustomAEnum(BehaviorType)
                ElseIf elem(j) = "AO" Then
                    n = Anz_AO(BehaviorType)
                ElseIf elem(j) = "?b" Then 'relates to the current type: "if N-b>0" test
                    If Anz_b > 0 Then
                        n = 1
                    End If
                ElseIf elem(j) = "?c" Then
                    If Anz_b + Anz_s > 0 Then
                        n = 1
                    End If

                ElseIf elem(j) = "?o-" Then 'relates to the current type: "if o-"
                    ' The option flags look up the BlockIndex-th animation of CurrentBlockType
                    ' through GetAI and give 1 when Has_Option finds the named option in its
                    ' AnimOption value; a missing animation raises error 2007 inside GetAI.
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "o-")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?oo" Then 'relates to the current type: "if o+"
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "o+")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?h-" Then 'relates to the current type: "if h-"
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "h-")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?h" Then 'relates to the current type: "if h+"
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "h+")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?F" Then
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "F")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?L" Then
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "L")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?a" Then
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "a")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?ac1" Then
                    ' "?ac1" and "?ac0" are each also satisfied by the plain "ac" option.
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac")) Or (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac1")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?ac0" Then
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac")) Or (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac0")) Then
                        n = 1
                    End If
                ElseIf elem(j) = "?mdz" Then
                    If (Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "mdz")) Then
                        n = 1
                    End If
                ElseIf Left(elem(j), 3) = "AE1" Then
                    AE = Mid(elem(j), 4)
                    If AE = "c" Then
                        n = AE1_c
                    ElseIf AE = "b" Then
                        n = AE1_b
                    ElseIf AE = "s" Then
                        n = AE1_s
                    ElseIf AE = "sgf" Then
                        n = AE1_sgf
                    ElseIf AE = "sgl" Then
                        n = AE1_sgl
                    ElseIf AE = "fu" Then
                        n = AE1_fu
                    ElseIf AE = "fug" Then
                        n = AE1_fuG
                    ElseIf AE = "ofa" Then
                        n = AE1_ofa
                    ElseIf AE = "aa" Then
                        n = AE1_aa
                    ElseIf AE = "pa" Then
                        n = AE1_pa
                    ElseIf AE = "km" Then
                        n = AE1_km
                    ElseIf AE = "chg" Then
                        n = AE1_chG
                    ElseIf AE = "trigger" Then
                        n = AE1_trigger
                    Else
                        Return -1
                    End If
                ElseIf elem(j) = "ao" Or elem(j) = "ao1" Or elem(j) = "ao2" Then
                    idx = GetAI(CurrentBlockType, BlockIndex)
                    If elem(j) = "ao" Then
                        n = nAO(idx)
                    Else  'ao1, ao2
                        For k = 0 To nAO(idx) - 1
                            If (elem(j) = "ao1") = AOfirst(firstAO(idx) + k) Then n = n + 1
                        Next k
                    End If
                ElseIf elem(j) = "&ao" Or elem(j) = "&ao1" Or elem(j) = "&ao2" Then
                    ' Here OuterIndex picks the animation and BlockIndex is the position within
                    ' its AO list; "&ao" reads AOList at that position directly.
                    idx = GetAI(CurrentBlockType, OuterIndex)
                    If elem(j) = "&ao" Then
                        n = AOList(firstAO(idx) + BlockIndex)
                    Else
                        ' v counts matching entries from -1, so the BlockIndex-th match (0-based)
                        ' is found, and setting k to nAO(idx) ends the For loop after it. Example:
                        ' flags True, False, True with "&ao1" and BlockIndex 1 take the AOList
                        ' value of the third entry.
                        v = -1
                        For k = 0 To nAO(idx) - 1
                            If (elem(j) = "&ao1") = AOfirst(firstAO(idx) + k) Then
                                v = v + 1
                                If v = BlockIndex Then
                                    n = n + AOList(firstAO(idx) + k)
                                    k = nAO(idx)
                                End If
                            End If
                        Next k
                    End If
                ElseIf elem(j) = "T" Then 'number of AE events in current animation
                    idx = GetAI(CurrentBlockType, BlockIndex)
                    n = AnimNumAE(idx)
                ElseIf elem(j) = "T1" Then 'number of AE events excluding 2_ events in current animation
                    idx = GetAI(CurrentBlockType, BlockIndex)
                    For k = 0 To AnimNumAE(idx) - 1
                        ' A negative event number is a custom event of this behavior, -1 meaning
                        ' CustomAE column 0 and -2 column 1; a non-negative one is an offset into
                        ' the AllAE range that starts at AllAEfirst(BehaviorType). The resolved
                        ' name is then tested for the "2_" prefix.
                        v = AnimAEEvent(AnimAE(idx) + k)
                        If v < 0 Then
                            AE = CustomAE(BehaviorType, -v - 1)
                        Else
                            AE = AllAE(AllAEfirst(BehaviorType) + v)
                        End If
                        If Left(AE, 2) <> "2_" Then
                            n = n + 1
                        End If
                    Next k
                ElseIf elem(j) = "T2" Then 'number of 2_ AE events in current animation
                    idx = GetAI(CurrentBlockType, BlockIndex)
                    For k = 0 To AnimNumAE(idx) - 1
                        v = AnimAEEvent(AnimAE(idx) + k)
                        If v < 0 Then
                            AE = CustomAE(BehaviorType, -v - 1)
                        Else
                            AE = AllAE(AllAEfirst(BehaviorType) + v)
                        End If
                        If Left(AE, 2) = "2_" Then
                            n = n + 1
                        End If
                    Next k
                ElseIf elem(j) = "AV" Then 'number of AV in current animation
                    idx = GetAI(CurrentBlockType, BlockIndex)
                    n = AnimNumAV(idx)
                ElseIf elem(j) = "&AVI" Then 'global running variable id; CountString meaningless
                    ' Reads the variable id of the BlockIndex-th AV of the OuterIndex-th
                    ' animation; a non-negative id is used as it is, and a negative one is placed
                    ' after the AllAVnum standard ids, e.g. -1 becomes AllAVnum and -3 becomes
                    ' AllAVnum+2. That second value is added straight to i, so no multiplier
                    ' applies to it.
                    idx = GetAI(CurrentBlockType, OuterIndex)
                    v = AnimAVid(AnimAV(idx) + BlockIndex)
                    If v >= 0 Then
                        n = n + v
                    Else
                        i = i + (AllAVnum(BehaviorType) - v - 1)
                    End If
                ElseIf elem(j) = "&fu" Then
                    ' The "fu" and "s" forms pass different codes to Get_AnimStats: "&" asks about
                    ' the BlockIndex-th animation (1 its group size, 4 its group number, 5 its
                    ' place in the group), "&&" gives the size of group BlockIndex, "!" the
                    ' FurnitureID, and "%" the overall position of the animation at a given group
                    ' and place.
                    n = Get_AnimStats("fu", -1, BlockIndex, 1)
                ElseIf elem(j) = "&&fu" Then
                    n = Get_AnimStats("fu", BlockIndex, -1, 1)
                ElseIf elem(j) = "&fug" Then 'fu group
                    n = Get_AnimStats("fu", -1, BlockIndex, 4)
                ElseIf elem(j) = "!fu" Then      'current nFu animation type
                    n = Get_AnimStats("fu", OuterIndex, BlockIndex, 3)
                ElseIf elem(j) = "%fu" Then
                    If OuterIndex > -1 Then
                        n = Get_AnimStats("fu", OuterIndex, BlockIndex, 2)
                    Else
                        ' Without an outer group, BlockIndex is taken as the group and place 0 is
                        ' asked for, giving the overall position of that group's first animation.
                        n = Get_AnimStats("fu", BlockIndex, 0, 2)
                    End If
                ElseIf elem(j) = ".fu" Then
                    n = Get_AnimStats("fu", -1, BlockIndex, 5)
                ElseIf Left(elem(j), 4) = "aan." Then
                    ' Only evaluated once isAADataRead is set; otherwise the term stays 0. The
                    ' first group named after "aan." adds its AASetsPerGroup value plus one, and
                    ' idx is pushed past iAAGroup to end the search; a name that matches no group
                    ' is logged and adds nothing.
                    If isAADataRead Then
                        Dim s1 As String = Mid(elem(j), 5)
                        Dim exists As Boolean
                        For idx = 0 To iAAGroup - 1
                            If AAGroup(idx) = s1 Then
                                n = n + AASetsPerGroup(idx) + 1
                                idx = iAAGroup + 1
                                exists = True
                            End If
                        Next idx
                        If exists = False Then
                            LogOutput("AA group not found (aan): " & s1, True, True)
                        End If
                    End If
                ElseIf elem(j) = "BL" Then
                    n = lastBlend + 1
                ElseIf elem(j) = "&bl" Then
                    n = AnimBlend(BlockIndex)
                ElseIf elem(j) = "&s" Then
                    n = Get_AnimStats("s", -1, BlockIndex, 1)
                ElseIf elem(j) = "&&s" Then
                    n = Get_AnimStats("s", BlockIndex, -1, 1)
                ElseIf elem(j) = "&sg" Then
                    n = Get_AnimStats("s", -1, BlockIndex, 4)
                    n = n
                ElseIf elem(j) = "%s" Then
                    n = Get_AnimStats("s", OuterIndex, BlockIndex, 2)
                ElseIf elem(j) = "m" Then
                    n = AnzMod
                ElseIf elem(j) = "faa" Then
                    For idx = 0 To iAASet - 1
                        n = n + AASet(idx).nAnims
                    Next idx
                ElseIf elem(j) = "?faa" Then
                    For idx = 0 To iAASet - 1
                        If AASet(idx).nAnims > 0 Then n = 1
                    Next idx
                ElseIf elem(j) = "f" Then
                    For idx = 0 To AnzAnim - 1
                        ' Counts animations that still have a file name and whose AnimKoption is
                        ' False.
                        If AnimFile(idx) <> "" And AnimKoption(idx) = False Then  'animation not deleted (only o+)
                            n = n + 1
                        End If
                    Next idx
                ElseIf elem(j) = "&B" Then 'get number of bones
                    ' During a test generation the default skeleton bone count is used instead of
                    ' currBones.
                    If TestGeneration > 0 Then
                        n = SkeletonDefaultBones
                    Else
                        n = currBones
                    End If

                ElseIf elem(j) = "BI" Then
                    n = BlockIndex
                ElseIf Left(elem(j), 1) = ":" Then 'value of the matching symadr line
                    For idx = 0 To SymAddrInd - 1
                        If LCase(Mid(elem(j), 2)) = LCase(SymAddr(idx)) Then
                            n = n + SymAddrVal(idx)
                            idx = SymAddrInd
                        End If
                    Next idx
                ElseIf elem(j) = "av" Then 'number of AnimVars for current behavior file
                    n = AnzAnimVars(BehaviorType)
                ElseIf Left(elem(j), 3) = "mra" Then
                    ' The number after the prefix must be at least 0 and below UBound of the
                    ' array, otherwise the whole expression returns -1; CInt raises an exception
                    ' if that suffix is not numeric.
                    v = CInt(Mid(elem(j), 4))
                    If v >= 0 And v < UBound(MRD_BO_nAnims) Then n = MRD_BO_nAnims(v) Else Return -1
                ElseIf Left(elem(j), 3) = "mrd" Then
                    v = CInt(Mid(elem(j), 4))
                    If v >= 0 And v < UBound(MRD_BO_nMRD) Then n = MRD_BO_nMRD(v) Else Return -1
                ElseIf Left(elem(j), 4) = "?mra" Then
                    v = CInt(Mid(elem(j), 5))
                    If v >= 0 And v < UBound(MRD_BO_nAnims) Then
                        If MRD_BO_nAnims(v) > 0 Then n = 1
                    Else
                        Return -1
                    End If
                ElseIf Left(elem(j), 2) = "??" Then
                    ' "??ID" is 1 when an entry with isPatch set has exactly that PatchID.
                    For idx = 0 To PatchCount - 1
                        If isPatch(idx) And PatchID(idx) = Right(elem(j), Len(elem(j)) - 2) Then
                            n = 1
                            idx = PatchCount
                        End If
                    Next idx
                ElseIf Left(elem(j), 3) = "aaT" Then 'expect only AA trigger animations
                    ' The term has the form kind.group.set, e.g. "aaTN.grp.2" with grp a group
                    ' name; with no AATriggerList the term is 0.
                    If IsNothing(AATriggerList) Then
                        n = 0
                    Else
                        Dim sub_expr() As String = Split(elem(j), ".")
                        Dim sub_group As String = sub_expr(1)
                        Dim sub_setID As Integer = CInt(sub_expr(2))
                        Dim group_found As Boolean = False
                        Dim group_index As Integer
                        For idx = 0 To iAAGroup - 1
                            If AAGroup(idx) = sub_group Then
                                group_found = True
                                group_index = idx
                                idx = iAAGroup
                            End If
                        Next idx
                        ' A missing group gives 0 when no groups are loaded at all and -1
                        ' otherwise; that -1 is added to the total like any other value, not
                        ' returned.
                        If group_found = False Then
                            If iAAGroup = 0 Then
                                n = 0
                            Else
                                n = -1 'error, group must exist
                            End If
                        Else
                            Dim currT, currN, currI, currIndex, nFound As Integer
                            currI = -1
                            currT = -1
                            currIndex = -1
                            If BlockIndex = 1 Then
                                BlockIndex = BlockIndex
                            End If
                            ' Scans every trigger entry of the chosen group and set, calling
                            ' GetTemplateSpecificTriggerdefs on each first. nFound counts all of
                            ' them; currI numbers only entries with setIndex above 0, from 0
                            ' upward; currT takes CurrentnTriggers of the entry numbered
                            ' BlockIndex, while currN and currIndex come from the entry whose own
                            ' setIndex equals BlockIndex.
                            For k = 0 To UBound(AATriggerArray)
                                If AATriggerArray(k).iAnim = sub_setID And AATriggerArray(k).group = group_index Then
                                    GetTemplateSpecificTriggerdefs(k)
                                    If AATriggerArray(k).setIndex > 0 Then
                                        currI = currI + 1
                                        If BlockIndex = currI Then currT = AATriggerArray(k).CurrentnTriggers
                                    End If
                                    If AATriggerArray(k).setIndex = BlockIndex Then
                                        currN = AATriggerArray(k).CurrentnTriggers
                                        currIndex = currI
                                    End If
                                    nFound = nFound + 1
                                End If
                            Next k
                            ' The part before the first "." chooses which of the gathered values
                            ' is used; an unknown kind gives -1.
                            If sub_expr(0) = "aaT" Then
                                n = nFound
                            ElseIf sub_expr(0) = "aaTN" Then
                                n = currN
                            ElseIf sub_expr(0) = "aaTn" Then
                                n = currT
                            ElseIf sub_expr(0) = "aaTi" Then
                                n = currIndex
                            Else
                                n = -1
                            End If
                        End If
                    End If
                ElseIf elem(j) = "state" Then 'get state block index corresponding with AI
                    ' Walks the "s" animations, counting idx from 0; n is reset to 0 at each
                    ' animation with the F bit and grows by one at every other, so it ends as the
                    ' place of the BlockIndex-th "s" animation counted from the last F animation
                    ' before it. Example: for s animations F, plain, plain, F, plain, BlockIndex 2
                    ' gives 2 and BlockIndex 3 gives 0.
                    v = 0
                    idx = 0
                    While v < AnzAnim
                        If AnimType(v) = "s" Then
                            If AnimOption(v) And F_option Then
                                'animation is a furniture animation (should be deselected)
                                n = 0
                            Else
                                n = n + 1
                            End If
                            If idx = BlockIndex Then
                                v = AnzAnim + 2
                            End If
                            idx = idx + 1
                        End If
                        v = v + 1
                    End While
                    ' Setting v to AnzAnim+2 on a match leaves it at AnzAnim+3 after the
                    ' increment, while a loop that runs out ends at AnzAnim, so a BlockIndex
                    ' beyond the "s" animations returns -1.
                    If v < AnzAnim + 2 Then
                        Return -1
                    End If
                End If
                ' Example: "3*?c" with at least one b or s animation adds 3*1 = 3 to the running
                ' total.
                i = i + m * n
            Next j
        End If

        If DebugOutput > 3 Then
            If WriteDebug("EvalExpression", 0, "  OUT: " & Str(i), "") Then
                DebugOutput = DebugOutput
            End If
        End If

        Return i
    End Function

    ''' <summary>
    ''' Scans the animations of type CAnimType and numbers them with count from 0; one with the F
    ''' bit starts a new group (group numbers from 0, groupStart set to its count, inGroup 0), any
    ''' other gets the next inGroup. result picks the answer: 2 the count at place nAnim of group
    ''' nGroup, 3 the FurnitureID of that same animation, 4 the group of the nAnim-th animation, 5
    ''' its place in the group, 1 the size of its group up to the next animation with the L bit.
    ''' </summary>
    Public Shared Function Get_AnimStats(ByVal CAnimType As String, ByVal nGroup As Integer, ByVal nAnim As Integer, ByVal result As Integer) As Integer
        Dim i, groupStart, count, inGroup, group, ret As Integer

        If DebugOutput > 3 Then
            If WriteDebug("Get_AnimStats", 1, "CAnimType: " & CAnimType & " ngroup:" & Str(nGroup) & " nAnim:" & Str(nAnim) & " result:" & Str(result), "") Then
                DebugOutput = DebugOutput
            End If
        End If

        i = 0
        ' group and inGroup start at -1, so animations before the first F animation form group -1
        ' with places from 0.
        inGroup = -1
        group = -1
        count = -1
        ret = -1
        ' Example: fu animations with count 0..4, F on 0 and 3, L on 2 and 4: result 4 with nAnim
        ' 4 gives group 1, result 5 gives 4-3 = 1, result 2 with group 1 place 1 gives count 4,
        ' and result 1 with nAnim 3 gives 4-3+1 = 2.
        While i < AnzAnim
            If AnimType(i) = CAnimType Then
                count = count + 1
                If AnimOption(i) And F_option Then
                    group = group + 1
                    inGroup = 0
                    groupStart = count
                Else
                    inGroup = inGroup + 1
                End If
                If group = nGroup And inGroup = nAnim Then
                    If result = 2 Then ret = count
                End If
                If count = nAnim And nGroup = -1 Then
                    If result = 4 Then ret = group
                    If result = 5 Then ret = count - groupStart
                    ' For result 1 the search switches to the end of this animation's group: nAnim
                    ' becomes -1 and nGroup the found group, so the L test below, even on this
                    ' same animation, yields count-groupStart+1.
                    If result = 1 Then
                        nAnim = -1
                        nGroup = group
                    End If
                End If
                If inGroup = nAnim And nGroup = group Then
                    If result = 3 Then ret = FurnitureID(count)
                End If
                If AnimOption(i) And L_option Then
                    If nAnim = -1 And nGroup = group Then
                        If result = 1 Then ret = count - groupStart + 1
                    End If
                End If
            End If
            ' -1 means not found yet, so a group answer of -1 for an animation before any F
            ' animation keeps the scan going.
            If ret > -1 Then
                If DebugOutput > 3 Then
                    If WriteDebug("Get_AnimStats", 0, "return:" & Str(ret), "") Then
                        DebugOutput = DebugOutput
                    End If
                End If
                Return ret
            End If
            i = i + 1
        End While

        ' Nothing matched the request, so the same error path as in GetAI is taken.
        ErrInt = CurrentLine
        ErrString = CurrentTemplate
        Err.Raise(2007)
        Return -1
    End Function
End Class
End Module
