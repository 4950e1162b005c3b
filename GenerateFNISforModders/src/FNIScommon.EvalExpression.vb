' Turns small expression strings from templates into integers. EvalExpression splits an expression
' into "+" terms, each an optional integer multiplier and a token. It resolves each token from
' shared generator state: counters, per-animation option and annotation tables, AA group and
' trigger data, patch flags and symbol addresses. Terms that depend on "the current animation"
' first map a block type and ordinal to a global animation index through GetAI. CurrentLine and
' CurrentTemplate must already describe the template being processed, because GetAI copies them
' into the error state when it fails.
Imports System.IO

Partial Module FNIScommon1
Partial Public Class FNIScommon

    ''' <summary>
    ''' Returns the global animation index of the Index-th (zero-based) animation whose AnimType
    ''' equals CAnimType. For example, with AnimType = {"b","s","b","s"}, GetAI("s", 1) skips index
    ''' 1 (the 0th "s") and returns 3.
    ''' </summary>
    Public Shared Function GetAI(ByVal CAnimType As String, ByVal Index As Integer) As Integer
        If DebugOutput > 3 Then WriteDebug("GetAI", 1, "CAnimType: " & CAnimType & " Index:" & Str(Index), "")

        Dim i As Integer
        Dim j As Integer
        Dim match As Boolean
        i = 0
        j = 0
        match = False
        ' j counts only the animations of the requested type, so it reaches Index exactly when i
        ' points at the wanted one; i is not advanced after the match, so it holds the result.
        While i < AnzAnim And Not match
            If CAnimType = AnimType(i) Then
                If Index = j Then
                    match = True
                    Exit While
                End If
                j = j + 1
            End If
            i = i + 1
        End While
        ' No match means Index is at least the number of animations of that type, or the type is
        ' unused. The current template and line are recorded before raising error 2007 so the
        ' handler can report where it happened.
        If Not match Then
            ErrInt = CurrentLine
            ErrString = CurrentTemplate
            Err.Raise(2007)
        End If
        If DebugOutput > 3 Then WriteDebug("GetAI", 0, "Return:" & Str(i), "")
        GetAI = i
    End Function

    ''' <summary>
    ''' Returns the sum of all "+" terms in CountString, or -1 for the whole expression when certain
    ''' tokens are out of range or unknown. BlockIndex and OuterIndex are the inner and outer block
    ''' ordinals of the template, and CurrentBlockType is the animation type used to resolve
    ''' per-animation tokens. BehaviorType selects per-behavior tables. Unrecognised tokens add 0.
    ''' </summary>
    Public Shared Function EvalExpression(ByVal CountString As String, ByVal BlockIndex As Integer, ByVal OuterIndex As Integer, ByVal CurrentBlockType As String, ByVal BehaviorType As Integer) As Integer
        If DebugOutput > 3 Then WriteDebug("EvalExpression", 1, "Expr: " & CountString & " BlockIndex:" & Str(BlockIndex) & " Outerindex:" & Str(OuterIndex) & " Curr.BlockType: " & CurrentBlockType, "")

        Dim CountIndex, CountResult, i, c, v, AI, AI2 As Integer
        Dim Count1() As String
        Dim Count2() As String
        Dim Auffuellen1 As String

        Dim key, key1, key2 As Integer
        Dim found As Boolean

        ' Only "+" separates terms; there is no subtraction or grouping. For example, "2*s+3" with
        ' Anz_s = 4 gives 2*4 + 3 = 11.
        Count1 = Split(CountString, "+")
        ' A leading "RI" term bases the result on RecIndex. Any remainder becomes an offset
        ' relative to it instead of being summed by the general loop below.
        If Count1(0) = "RI" Then
            'special case RI and RIn
            CountResult = RecIndex

            If UBound(Count1) > 0 Then
                If IsNumeric(Count1(1)) Then
                    c = CInt(Count1(1))
                Else
                    ' Mid(CountString, 4) drops the "RI+" prefix, so the offset is the whole
                    ' remaining expression evaluated recursively with the same block context.
                    c = EvalExpression(Mid(CountString, 4), BlockIndex, OuterIndex, CurrentBlockType, BehaviorType)
                End If
                ' add offset within "otpimizable" block lines (added 2 June 2013)
                If IsOptimizedBlock = 1 Then
                    ' In optimized blocks, raw offsets are renumbered in first-use order. A zero
                    ' entry means "not yet assigned", so OptimizedCount is bumped and stored. If
                    ' OptimizedCount was 3 and offset 7 is seen first, it maps to 4 and the result
                    ' is RecIndex + 4. Later uses of 7 reuse 4.
                    If OptimizedIndex(c) = 0 Then
                        OptimizedCount = OptimizedCount + 1
                        OptimizedIndex(c) = OptimizedCount
                    End If
                    c = OptimizedIndex(c)
                End If
                CountResult = CountResult + c
            End If
        Else
            CountResult = 0
            For CountIndex = 0 To UBound(Count1)
                c = 0
                ' A term may be "v*token". The multiplier must come first and must be an integer
                ' literal, because Count2(0) goes through CInt. The term text is then replaced by
                ' the token alone, so the checks below see only the token.
                Count2 = Split(Count1(CountIndex), "*")
                If UBound(Count2) = 1 Then
                    v = CInt(Count2(0))
                    Count1(CountIndex) = Count2(1)
                Else
                    v = 1
                End If
                ' The token checks run in order and the first match wins. Exact-match tokens are
                ' tested before the prefix tokens further down.
                If IsNumeric(Count1(CountIndex)) Then
                    c = CInt(Count1(CountIndex))
                ElseIf Count1(CountIndex) = "b" Then
                    c = Anz_b                                                         'number of babys
                ElseIf Count1(CountIndex) = "s" Then
                    c = Anz_s                                                         'number of states
                ElseIf Count1(CountIndex) = "c" Then
                    c = Anz_b + Anz_s                                                'number of current behavior entries
                ElseIf Count1(CountIndex) = "sg" Then
                    c = Anz_sG                                                         'number of state groups in current behavior file
                ElseIf Count1(CountIndex) = "fu" Then
                    c = Anz_fu                                                         'number of active followers
                ElseIf Count1(CountIndex) = "fug" Then
                    c = Anz_fuG                                                         'number of follower groups
                ElseIf Count1(CountIndex) = "ofa" Then
                    c = Anz_ofa                                                        'number of active Offset files
                ElseIf Count1(CountIndex) = "pa" Then
                    c = Anz_pa                                                        'number of active pair anims groups
                ElseIf Count1(CountIndex) = "km" Then
                    c = Anz_km                                                        'number of active kill moves
                ElseIf Count1(CountIndex) = "chg" Then
                    c = Anz_chG                                                        'number of active chairGroups
                ElseIf Count1(CountIndex) = "aae" Then                              'number of enummed custom anim events
                    c = CustomAEnum(BehaviorType)
                ElseIf Count1(CountIndex) = "AO" Then
                    c = Anz_AO(BehaviorType)
                ElseIf Count1(CountIndex) = "?b" Then
                    If Anz_b > 0 Then c = 1                                          'at least one baby in active bhr files
                ElseIf Count1(CountIndex) = "?c" Then
                    If Anz_b + Anz_s > 0 Then c = 1                                    'at least one active entry in active bhr file
                ElseIf Count1(CountIndex) = "?o-" Then                            'current anim has o- option
                    ' The "?" option tokens look up the current block's animation through GetAI
                    ' and give 1 when that animation carries the named option, otherwise 0. An
                    ' unresolvable BlockIndex raises error 2007 rather than giving 0.
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "o-") Then c = 1
                ElseIf Count1(CountIndex) = "?oo" Then                          'current anim has o+ option
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "o+") Then c = 1
                ElseIf Count1(CountIndex) = "?h-" Then                            'current anim has h- option
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "h-") Then c = 1
                ElseIf Count1(CountIndex) = "?h" Then                          'current anim has h+ option
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "h+") Then c = 1
                ElseIf Count1(CountIndex) = "?F" Then
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "F") Then c = 1
                ElseIf Count1(CountIndex) = "?L" Then
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "L") Then c = 1
                ElseIf Count1(CountIndex) = "?a" Then
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "a") Then c = 1         'current anim has aligned option
                ElseIf Count1(CountIndex) = "?ac1" Then                            'current anim has ac1 option
                    ' A plain "ac" option satisfies both "?ac1" and "?ac0"; "ac1" and "ac0" each
                    ' satisfy only their own test.
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac") Or Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac1") Then c = 1
                ElseIf Count1(CountIndex) = "?ac0" Then                         'current anim has ac0 option
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac") Or Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "ac0") Then c = 1
                ElseIf Count1(CountIndex) = "?mdz" Then
                    If Has_Option(AnimOption(GetAI(CurrentBlockType, BlockIndex)), "mdz") Then c = 1
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 3) = "AE1" Then
                    Select Case Microsoft.VisualBasic.Mid(Count1(CountIndex), 4)
                        Case "c" : c = AE1_c 'shorthand for AE1b + AE1s
                        Case "b" : c = AE1_b 'baby AE for template
                        Case "s" : c = AE1_s 'state AE for template
                        Case "sgf" : c = AE1_sgf 'state group end AE for template
                        Case "sgl" : c = AE1_sgl 'state group end AE for template
                        Case "fu" : c = AE1_fu 'Follower AE for template
                        Case "fug" : c = AE1_fuG 'first Follower AE of group for template
                        Case "ofa" : c = AE1_ofa 'first Offset file AE for template
                        Case "aa" : c = AE1_aa 'state AE for aastates.xml
                        Case "pa" : c = AE1_pa 'state AE for pairanims.xml
                        Case "km" : c = AE1_km '1 if killmove, 0 if bhr template
                        Case "chg" : c = AE1_chG 'first group AE for template
                        Case "trigger" : c = AE1_trigger 'state AE for trigger
                        Case Else
                            EvalExpression = -1
                            Exit Function
                    End Select
                ElseIf Count1(CountIndex) = "ao" Or Count1(CountIndex) = "ao1" Or Count1(CountIndex) = "ao2" Then
                    '"ao" : number of ALL offset variables of current anim
                    '"ao1" : number of FIRST offset variables of current anim
                    '"ao2" : number of OTHER offset variables of current anim
                    AI = GetAI(CurrentBlockType, BlockIndex)
                    ' Offset variables of an animation occupy nAO(AI) consecutive slots starting
                    ' at firstAO(AI). "ao1" counts slots whose AOfirst flag is True and "ao2"
                    ' counts those whose flag is False.
                    If Count1(CountIndex) = "ao" Then
                        c = nAO(AI)
                    Else
                        For i = 0 To nAO(AI) - 1
                            If (Count1(CountIndex) = "ao1") = AOfirst(firstAO(AI) + i) Then c = c + 1
                        Next i
                    End If
                ElseIf Count1(CountIndex) = "&ao" Or Count1(CountIndex) = "&ao1" Or Count1(CountIndex) = "&ao2" Then
                    '"&ao" : offset value of CURENT BLOCK ANIM (group for trigger templates)
                    '"&ao1" : (SUM) of FIRST offset values of current anim
                    '"&ao2" : (SUM) of OTHER offset values of current anim
                    AI = GetAI(CurrentBlockType, OuterIndex)
                    ' Here the animation comes from OuterIndex and BlockIndex picks a slot inside
                    ' its offset list. The outer block iterates animations and the inner block
                    ' iterates their offsets.
                    If Count1(CountIndex) = "&ao" Then
                        c = AOList(firstAO(AI) + BlockIndex)
                    Else
                        ' For "&ao1" the test reduces to AOfirst = True, and for "&ao2" to AOfirst
                        ' = False. key counts matching slots from 0, and the value of the
                        ' BlockIndex-th matching slot is taken. Setting i to nAO(AI) ends the loop
                        ' after that slot, so one value is added, not a sum.
                        key = -1
                        For i = 0 To nAO(AI) - 1
                            If (Count1(CountIndex) <> "&ao1") <> AOfirst(firstAO(AI) + i) Then
                                key = key + 1
                                If key = BlockIndex Then
                                    c = c + AOList(firstAO(AI) + i)
                                    i = nAO(AI)
                                End If
                            End If
                        Next i
                    End If
                ElseIf Count1(CountIndex) = "T" Then                              '# of AEs of CURRENT BLOCK ANIM
                    AI = GetAI(CurrentBlockType, BlockIndex)
                    c = AnimNumAE(AI)
                ElseIf Count1(CountIndex) = "T1" Then                              '# of AEs of current anim EXCEPT 2_
                    AI = GetAI(CurrentBlockType, BlockIndex)
                    For i = 0 To AnimNumAE(AI) - 1
                        key = AnimAEEvent(AnimAE(AI) + i)
                        ' Negative event keys refer to custom events of this behavior type: -1 is
                        ' CustomAE index 0, -2 is index 1, and so on. Non-negative keys index the
                        ' shared AllAE list from this behavior's first entry.
                        If key < 0 Then
                            Auffuellen1 = CustomAE(BehaviorType, -key - 1)
                        Else
                            Auffuellen1 = AllAE(AllAEfirst(BehaviorType) + key)
                        End If
                        If Microsoft.VisualBasic.Left(Auffuellen1, 2) <> "2_" Then c = c + 1
                    Next i
                ElseIf Count1(CountIndex) = "T2" Then                              '# of AEs of current anim WITH 2_
                    AI = GetAI(CurrentBlockType, BlockIndex)
                    For i = 0 To AnimNumAE(AI) - 1
                        key = AnimAEEvent(AnimAE(AI) + i)
                        If key < 0 Then
                            Auffuellen1 = CustomAE(BehaviorType, -key - 1)
                        Else
                            Auffuellen1 = AllAE(AllAEfirst(BehaviorType) + key)
                        End If
                        If Microsoft.VisualBasic.Left(Auffuellen1, 2) = "2_" Then c = c + 1
                    Next i
                ElseIf Count1(CountIndex) = "AV" Then   '# of AVs of CURRENT BLOCK ANIM
                    AI = GetAI(CurrentBlockType, BlockIndex)
                    c = AnimNumAV(AI)
                ElseIf Count1(CountIndex) = "&AVI" Then
                    AI = GetAI(CurrentBlockType, OuterIndex)
                    ' The animation comes from OuterIndex, and BlockIndex is the position within
                    ' that animation's AV entries.
                    key = AnimAVid(AnimAV(AI) + BlockIndex)
                    If key >= 0 Then
                        c = c + key
                    Else
                        ' Negative AV ids are numbered after the standard ones: with AllAVnum =
                        ' 10, id -1 gives 10 and id -2 gives 11. This value goes straight into
                        ' CountResult, so a "v*" multiplier does not apply to it.
                        CountResult = CountResult + (AllAVnum(BehaviorType) - key - 1)
                    End If
                ElseIf Count1(CountIndex) = "&fu" Then                              'number of current follower files
                    c = Get_AnimStats("fu", -1, BlockIndex, 1)
                ElseIf Count1(CountIndex) = "&&fu" Then                              'number of current follower files
                    c = Get_AnimStats("fu", BlockIndex, -1, 1)
                ElseIf Count1(CountIndex) = "&fug" Then                              'number of current follower group
                    c = Get_AnimStats("fu", -1, BlockIndex, 4)
                ElseIf Count1(CountIndex) = "!fu" Then                              'follower anim for current kill move
                    c = Get_AnimStats("fu", OuterIndex, BlockIndex, 3)
                ElseIf Count1(CountIndex) = "%fu" Then                              'follower anim in group og kill moves
                    ' When no outer block exists (OuterIndex = -1), BlockIndex moves into the
                    ' first index slot and 0 fills the second.
                    If OuterIndex > -1 Then
                        c = Get_AnimStats("fu", OuterIndex, BlockIndex, 2)
                    Else
                        c = Get_AnimStats("fu", BlockIndex, 0, 2)
                    End If
                ElseIf Count1(CountIndex) = ".fu" Then
                    c = Get_AnimStats("fu", -1, BlockIndex, 5)                      'count followers by fo4 anim group
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 4) = "aan." Then
                    ' Without AA data this term adds 0 silently. Otherwise each matching group
                    ' adds its set count plus one. Setting i past the end stops at the first group
                    ' with that name.
                    If FNISaa.isAADataRead Then
                        Dim gname As String = Microsoft.VisualBasic.Mid(Count1(CountIndex), 5)
                        For i = 0 To FNISaa.iAAGroup - 1
                            If FNISaa.AAGroup(i) = gname Then
                                c = c + FNISaa.AASetsPerGroup(i) + 1
                                i = FNISaa.iAAGroup + 1
                                found = True
                            End If
                        Next i
                        If Not found Then LogOutput("AA group not found (aan): " & gname, True, True)
                    End If
                ElseIf Count1(CountIndex) = "BL" Then                              'return last used bl value +1
                    c = lastBlend + 1
                ElseIf Count1(CountIndex) = "&bl" Then
                    c = AnimBlend(BlockIndex)
                ElseIf Count1(CountIndex) = "&s" Then                              'number of animations of current state
                    c = Get_AnimStats("s", -1, BlockIndex, 1)
                ElseIf Count1(CountIndex) = "&&s" Then                              'number of animations of current state
                    c = Get_AnimStats("s", BlockIndex, -1, 1)
                ElseIf Count1(CountIndex) = "&sg" Then                              'number of animations of current state group
                    c = Get_AnimStats("s", -1, BlockIndex, 4)
                    c = c
                ElseIf Count1(CountIndex) = "%s" Then                              'number of animations of current state group
                    c = Get_AnimStats("s", OuterIndex, BlockIndex, 2)
                ElseIf Count1(CountIndex) = "m" Then
                    c = AnzMod                               'number of all modnames that exist
                ElseIf Count1(CountIndex) = "faa" Then                              'number of all active animations in "aa"
                    For i = 0 To FNISaa.iAASet - 1
                        c = c + FNISaa.AASet(i).nAnims
                    Next i
                ElseIf Count1(CountIndex) = "?faa" Then                            ' presence of "aa" templates without condition or "aah"
                    For i = 0 To FNISaa.iAASet - 1
                        If FNISaa.AASet(i).nAnims > 0 Then c = 1
                    Next i
                ElseIf Count1(CountIndex) = "f" Then
                    ' Counts animations that have a file name and lack the K option.
                    For i = 0 To AnzAnim - 1
                        If AnimFile(i) <> "" And Not AnimKoption(i) Then
                            c = c + 1
                        End If                               'number of existing animation files
                    Next i
                ElseIf Count1(CountIndex) = "&B" Then
                    ' During test generation the skeleton's default bone count replaces the
                    ' current bone count.
                    If TestGeneration > 0 Then
                        c = SkeletonDefaultBones      '(temporary)
                    Else
                        c = currBones                         '1 or 99
                    End If
                ElseIf Count1(CountIndex) = "BI" Then                              'return the BlockIndex parameter
                    c = BlockIndex
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 1) = ":" Then                              'return address
                    'find variable
                    For i = 0 To SymAddrInd - 1
                        ' Symbol names are compared after lowercasing both sides, so ":Name" and
                        ' ":name" find the same entry. Only the first match is added, and an
                        ' unknown name adds 0.
                        If LCase(Mid(Count1(CountIndex), 2)) = LCase(SymAddr(i)) Then      'find variable in list
                            c = c + SymAddrVal(i)
                            i = SymAddrInd
                        End If
                    Next i
                ElseIf Count1(CountIndex) = "av" Then
                    c = AnzAnimVars(BehaviorType)
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 3) = "mra" Then   'return the number of anims for the # MRD_variable
                    ' The digits after "mra"/"mrd" must be an integer, or CInt throws. An index
                    ' outside the checked range makes the whole expression -1.
                    key = CInt(Mid(Count1(CountIndex), 4))
                    If key >= 0 And key < UBound(MRD_BO_nAnims) Then
                        c = MRD_BO_nAnims(key)
                    Else
                        EvalExpression = -1
                        Exit Function
                    End If
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 3) = "mrd" Then   'return the number of MRD_variables for the # MRD_variable
                    key = CInt(Mid(Count1(CountIndex), 4))
                    If key >= 0 And key < UBound(MRD_BO_nMRD) Then
                        c = MRD_BO_nMRD(key)
                    Else
                        EvalExpression = -1
                        Exit Function
                    End If
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 4) = "?mra" Then   'return the number of anims for the # MRD_variable
                    key = CInt(Mid(Count1(CountIndex), 5))
                    If key >= 0 And key < UBound(MRD_BO_nAnims) Then
                        If MRD_BO_nAnims(key) > 0 Then c = 1
                    Else
                        EvalExpression = -1
                        Exit Function
                    End If
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 2) = "??" Then   'macro for patch id
                    ' The text after "??" is compared against each patch ID. Only patches whose
                    ' isPatch flag is set count, and a match gives 1.
                    For i = 0 To PatchCount - 1
                        If isPatch(i) And PatchID(i) = Microsoft.VisualBasic.Right(Count1(CountIndex), Microsoft.VisualBasic.Len(Count1(CountIndex)) - 2) Then
                            c = 1
                            i = PatchCount
                        End If
                    Next i
                ElseIf Microsoft.VisualBasic.Left(Count1(CountIndex), 3) = "aaT" Then      ' cnt trigger for aastates
                    ' AA trigger tokens have the form "<kind>.<group>.<anim>", for example
                    ' "aaTN.g.2". s(1) is the group name and s(2) the animation number. With no
                    ' trigger list the term is 0.
                    If IsNothing(FNISaa.AATriggerList) Then
                        c = 0
                    Else
                        Dim s() As String = Split(Count1(CountIndex), ".")
                        Dim g As String = s(1)
                        Dim n As Integer = CInt(s(2))
                        Dim nGroup As Integer
                        Dim NfoundGroup As Boolean = False
                        For i = 0 To FNISaa.iAAGroup - 1
                            If FNISaa.AAGroup(i) = g Then
                                NfoundGroup = True
                                nGroup = i
                                i = FNISaa.iAAGroup
                            End If
                        Next i
                        ' An unknown group gives 0 when no AA groups exist at all and -1 when some
                        ' do. This -1 is only this term's value, not an abort of the expression.
                        If NfoundGroup = False Then
                            If FNISaa.iAAGroup = 0 Then
                                c = 0
                            Else
                                c = -1
                            End If
                        Else
                            ' nSets starts at -1, so the first trigger entry with a positive
                            ' setIndex becomes set ordinal 0. iComp and nSetTriggers stay -1 if
                            ' BlockIndex never matches.
                            Dim nSets As Integer = -1
                            Dim nSetTriggers As Integer = -1
                            Dim iComp As Integer = -1
                            If BlockIndex = 1 Then BlockIndex = BlockIndex
                            For i = 0 To UBound(FNISaa.AATriggerArray)
                                If FNISaa.AATriggerArray(i).iAnim = n And FNISaa.AATriggerArray(i).group = nGroup Then
                                    ' GetTemplateSpecificTriggerdefs is called for each matching
                                    ' entry before its CurrentnTriggers is read below.
                                    FNISaa.GetTemplateSpecificTriggerdefs(i)
                                    ' BlockIndex is used two ways here: as an ordinal among set
                                    ' entries (for nSetTriggers) and as a literal setIndex value
                                    ' (for key2 and iComp).
                                    If FNISaa.AATriggerArray(i).setIndex > 0 Then
                                        nSets = nSets + 1
                                        If BlockIndex = nSets Then
                                            nSetTriggers = FNISaa.AATriggerArray(i).CurrentnTriggers
                                        End If
                                    End If
                                    If FNISaa.AATriggerArray(i).setIndex = BlockIndex Then
                                        key2 = FNISaa.AATriggerArray(i).CurrentnTriggers
                                        iComp = nSets
                                    End If
                                    ' key1 and key2 are declared for the whole function, not per
                                    ' term, so a second aaT term in the same expression keeps
                                    ' counting from the first term's values.
                                    key1 = key1 + 1
                                End If
                            Next i
                            ' The kind prefix chooses which figure is returned: "aaT" the number
                            ' of matching entries, "aaTN" the triggers of the entry whose setIndex
                            ' equals BlockIndex, "aaTn" those of the BlockIndex-th set, and "aaTi"
                            ' that entry's set ordinal. Any other kind gives -1 for the term.
                            If s(0) = "aaT" Then                    'number of anim specific trigger AEs
                                c = key1
                            ElseIf s(0) = "aaTN" Then
                                c = key2
                            ElseIf s(0) = "aaTn" Then
                                c = nSetTriggers                    'total number of set trigger AEs for this animation. Only relevant for sets not for inifile  ( add 22 Nov 2013 )
                            ElseIf s(0) = "aaTi" Then
                                c = iComp
                            Else
                                c = -1
                            End If
                        End If
                    End If
                ElseIf Count1(CountIndex) = "state" Then
                    ' AI counts state animations (type "s") and AI2 walks all animations. c is the
                    ' position of the BlockIndex-th state within the run that began at the last
                    ' F-flagged state.
                    AI2 = 0
                    AI = 0
                    While AI2 < AnzAnim
                        If AnimType(AI2) = "s" Then
                            ' An F-flagged state restarts the count at 0. For example, with states
                            ' F, plain, plain and BlockIndex = 2, c goes 0, 1, 2 and the term is
                            ' 2.
                            If (AnimOption(AI2) And F_option) <> 0 Then
                                c = 0
                            Else
                                c = c + 1
                            End If
                            ' AnzAnim + 2 marks "found"; the increment below makes AI2 exceed
                            ' AnzAnim and the While ends.
                            If AI = BlockIndex Then AI2 = AnzAnim + 2
                            AI = AI + 1
                        End If
                        AI2 = AI2 + 1
                    End While
                    ' If the loop ended normally, fewer than BlockIndex + 1 states exist, and the
                    ' whole expression returns -1.
                    If AI2 < AnzAnim + 2 Then
                        EvalExpression = -1
                        Exit Function
                    End If
                End If
                ' c was reset to 0 for this term, so a term that matched no token adds nothing.
                CountResult = CountResult + v * c
            Next CountIndex
        End If
        If DebugOutput > 3 Then WriteDebug("EvalExpression", 0, "  OUT: " & Str(CountResult), "")

        EvalExpression = CountResult
    End Function


End Class
End Module
