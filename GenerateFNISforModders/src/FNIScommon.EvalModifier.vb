' Expands one template modifier into the text that replaces it, reading the shared animation,
' animation-event, motion-data and alternate-animation tables of the enclosing class. A single
' function dispatches on the modifier's prefix or exact value. Most branches find a table entry
' through GetAI, using the block index, the outer index and the block type. The remaining forms
' are handed to EvalExpression, either whole or in pieces. The "x:name:expr" form also writes
' shared state, recording its value in the SymAddr tables. Results that reach the end pass a
' common check, which raises error 2008 for an empty or "-1" result after storing the template
' line and name in ErrInt and ErrString.
Partial Module FNIScommon1
    Partial Public Class FNIScommon

        ''' <summary>
        ''' BlockIndex selects the n-th item of the repeated block being expanded, and OuterIndex
        ''' selects the item of the enclosing block. BehaviorType picks the per-behavior lists
        ''' (CustomAE, AllAEfirst, AnimVar*), and 0 takes the first mod in the "M" branch.
        ''' CurrentLine is used only for error reporting.
        ''' </summary>
        Public Shared Function EvalModifier(
            ByVal Modifier As String,
            ByVal BlockIndex As Integer,
            ByVal OuterIndex As Integer,
            ByVal BlockType As String,
            ByVal CurrentLine As Integer,
            ByVal BehaviorType As Integer) As String
            If DebugOutput > 3 Then WriteDebug("EvalModifier", 1, "Modifier: " & Modifier & " Blockindex:" & Str(BlockIndex) & " Outerindex:" & Str(OuterIndex) & " BlockType: " & BlockType, "")
            ' Rin starts empty, so any branch that finds nothing falls through to the error 2008
            ' raised at the end.
            Dim Rin As String = ""
            Dim i, j, k, m, n1, n2 As Integer, AE2 As String
            Dim n As Integer
            Dim tstChoice As Boolean
            Dim x() As String
            Dim aaTrig, aaGroup As String
            Dim aaAnim As Integer
            Dim nTarget, currentOption As UInt64
            Dim ibo As Integer
            Dim fNr As Boolean
            Dim RecFiltered As Integer
            Dim MRD_BOfilter As MRD_Filter
            Dim filteredMRData As List(Of MRD_Data)
            Dim index_MRmovement As Integer
            Dim index_MRGet As Integer = 0, index_MRDelta As Integer = 0
            Dim ps, lg, cs As String
            Dim fmr, fmd As MRD_Data
            Dim lBO As Integer
            Dim nGrp As Integer
            If Microsoft.VisualBasic.Left(Modifier, 1) = "E" Then 'anim event
                Rin = Microsoft.VisualBasic.Mid(Modifier, 2)
                ' "aae" reads the behavior's custom event list directly; every other name goes
                ' through GetAI to an animation index and then to AnimEvent.
                If Rin = "aae" Then
                    Rin = CustomAE(BehaviorType, BlockIndex)
                ElseIf Rin = "sg" Then
                    Rin = AnimEvent(GetAI("sg", BlockIndex))
                ElseIf Rin = "sgl" Then
                    ' "sgl" takes two values from Get_AnimStats for the "s" list, resolves the
                    ' first to an animation index and adds the second minus one, so a second value
                    ' of 1 keeps that animation itself.
                    i = Get_AnimStats("s", BlockIndex, 0, 2)
                    j = Get_AnimStats("s", BlockIndex, -1, 1)
                    Rin = AnimEvent(GetAI("s", i) + j - 1)
                Else
                    Rin = AnimEvent(GetAI(Rin, BlockIndex))
                End If
            ElseIf Microsoft.VisualBasic.Left(Modifier, 1) = "F" Then
                ' A missing file gives a literal error token rather than an empty string, so this
                ' branch does not raise error 2008.
                If Modifier = "Faa" Then 'anim file of aa
                    If AnimFileAA(BlockIndex) <> "" Then
                        Rin = AnimFileAA(BlockIndex)
                    Else
                        Rin = "ERROR_AAfileNotFound"
                    End If
                ElseIf Modifier = "Faa2" Then 'anim file of aa
                    ' Keeps the last backslash-separated part and strips its last four characters,
                    ' e.g. "xyz\walk.hkx" gives "walk"; a name shorter than four characters leaves
                    ' Rin empty and yields the error token.
                    x = Split(AnimFileAA(BlockIndex), "\")
                    If Len(x(UBound(x))) >= 4 Then
                        Rin = Microsoft.VisualBasic.Left(x(UBound(x)), Len(x(UBound(x))) - 4)
                    End If
                    If Rin = "" Then Rin = "ERROR_AAfileNotFound"
                ElseIf Len(Modifier) > 1 Then
                    ' "FX<type>" gives the bare file name of the resolved animation, with its
                    ' four-character extension removed and no mod folder.
                    If Microsoft.VisualBasic.Mid(Modifier, 2, 1) = "X" Then ' hkx-Datei ohne Ordner mit autom extension
                        i = GetAI(Microsoft.VisualBasic.Mid(Modifier, 3), BlockIndex)
                        Rin = Microsoft.VisualBasic.Left(AnimFile(i), Len(AnimFile(i)) - 4)
                    Else
                        ' A trailing "-d" (hyphen as second-to-last character) steps back from the
                        ' resolved animation: "Fsg-2" resolves "sg" and then goes two animations
                        ' back. Right returns a string that is implicitly converted to Integer, so
                        ' a non-digit after the hyphen throws.
                        If InStr(Modifier, "-") = Len(Modifier) - 1 Then
                            i = Microsoft.VisualBasic.Right(Modifier, 1)
                            Modifier = Microsoft.VisualBasic.Left(Modifier, Len(Modifier) - 2)
                        Else
                            i = 0
                        End If
                        i = GetAI(Microsoft.VisualBasic.Mid(Modifier, 2), BlockIndex) - i
                        Rin = MyMod(AnimMod(i)) & "\" & AnimFile(i)
                    End If
                ElseIf Modifier = "F" Then 'anim file
                    ' Plain "F" walks all animations and returns the BlockIndex-th one that has a
                    ' file and no AnimKoption, or is a patch; since And binds before Or, patch
                    ' entries count even when the first test fails.
                    i = 0
                    j = 0
                    Do While i < AnzAnim
                        If AnimFile(i) <> "" And (Not AnimKoption(i)) Or (AnimType(i) = "patch") Then
                            If j = BlockIndex Then
                                If AnimType(i) = "patch" Then
                                    Rin = PatchFilePath(i) & "\" & AnimFile(i)
                                Else
                                    Rin = MyMod(AnimMod(i)) & "\" & AnimFile(i)
                                End If
                                ' Setting i to AnzAnim ends the Do loop after the match; with no
                                ' match Rin stays empty.
                                i = AnzAnim
                            Else
                                j += 1
                            End If
                        End If
                        i += 1
                    Loop
                End If
            ElseIf Microsoft.VisualBasic.Left(Modifier, 1) = "O" Then 'object
                Rin = AnimObject(BehaviorType, BlockIndex)
            ElseIf Modifier = "M1" Then 'mod des anims in tmpl.
                i = GetAI(BlockType, BlockIndex)
                Rin = MyMod(AnimMod(i))
            ElseIf Modifier = "M" Then 'ganzer mod
                ' BehaviorType 0 uses the first mod entry; otherwise the mod is chosen by
                ' BlockIndex + 1, and a nonzero MyBO appends "_" and that entry of BO_List.
                If BehaviorType = 0 Then
                    Rin = MyMod(1)
                Else
                    Rin = MyMod(BlockIndex + 1)
                    If MyBO Then
                        Rin += "_" & BO_List(MyBO)
                    End If
                End If
            ElseIf Microsoft.VisualBasic.Left(Modifier, 3) = "DAE" Then
                Rin = MyDefaultAE
            ElseIf Microsoft.VisualBasic.Left(Modifier, 3) = "AOU" Then
                Rin = MyAOUnequip
            ElseIf Microsoft.VisualBasic.Left(Modifier, 2) = "av" Then 'animation variable
                ' The third character picks the name, type or value of the block's animation
                ' variable; any other letter leaves Rin empty and raises error 2008.
                If Microsoft.VisualBasic.Mid(Modifier, 3, 1) = "n" Then ' name
                    Rin = AnimVarName(BlockIndex, BehaviorType)
                ElseIf Microsoft.VisualBasic.Mid(Modifier, 3, 1) = "t" Then 'type
                    Rin = AnimVarType(BlockIndex, BehaviorType)
                ElseIf Microsoft.VisualBasic.Mid(Modifier, 3, 1) = "v" Then 'value
                    Rin = AnimVarValue(BlockIndex, BehaviorType)
                Else
                    Rin = ""
                End If
            ElseIf Modifier = "BOF" Then 'binary animation object folder
                ' MyBO 0 selects the default "Behaviors" folder name.
                If MyBO = 0 Then
                    Rin = "Behaviors"
                Else
                    Rin = MyBOFolder
                End If

            ElseIf (Modifier = "PAH") Or (Modifier = "KMH") Then 'passive animation in face... hash
                ' Counts only animations of type "pa" (for PAH) or "km" (for KMH) and stops at the
                ' BlockIndex-th such one.
                i = 0
                j = 0
                Rin = ""
                Do While i < AnzAnim
                    If ((Modifier = "PAH") And (AnimType(i) = "pa")) Or
                        ((Modifier = "KMH") And (AnimType(i) = "km")) Then
                        If j = BlockIndex Then
                            ' The result is two decimal CRC32 values on separate lines: one of the
                            ' lowercased folder path of the animation's mod, and one of the
                            ' lowercased file name without its four-character extension.
                            Rin = CRC32_Calc("meshes\actors\character\animations\" & LCase(MyMod(AnimMod(i)))).ToString("0") & vbCrLf _
                                          & CRC32_Calc(LCase(Microsoft.VisualBasic.Left(AnimFile(i), Len(AnimFile(i)) - 4))).ToString("0")
                            i = AnzAnim
                        Else
                            j += 1
                        End If
                    End If
                    i += 1
                Loop
                '+++ AE
            ElseIf Modifier = "&TAE" Then
                ' The event belongs to the animation found with OuterIndex; BlockIndex is the
                ' position within that animation's event list, which starts at AnimAE(i).
                i = GetAI(BlockType, OuterIndex) 'index of anim that contains AE
                k = AnimAEEvent(AnimAE(i) + BlockIndex)
                ' Negative entries refer to custom events and are mapped past AE1_trigger: -1
                ' becomes AE1_trigger and -3 becomes AE1_trigger + 2.
                If k < 0 Then
                    k = AE1_trigger - k - 1
                End If
                ' Str puts a leading space before non-negative numbers, unlike the Format calls of
                ' the filtered variants below.
                Rin = Str(k)
            ElseIf Modifier = "&TAE1" Then
                i = GetAI(BlockType, OuterIndex) 'index of anim that contains AE
                Rin = ""
                ' RecFiltered starts at -1 so that the first counted event gets number 0; the
                ' event name is looked up only to classify it, custom events through CustomAE and
                ' the others from the behavior's slice of AllAE starting at AllAEfirst.
                RecFiltered = -1
                For m = 0 To AnimNumAE(i) - 1 'alle ae
                    k = AnimAEEvent(AnimAE(i) + m) 'ae event
                    If k < 0 Then
                        AE2 = CustomAE(BehaviorType, -k - 1) 'ae event
                    Else
                        AE2 = AllAE(AllAEfirst(BehaviorType) + k) 'ae event
                    End If
                    ' &TAE1 counts events whose names do not start with "2_", while &TAE2 below
                    ' counts only those that do; BlockIndex selects among the counted ones.
                    ' Example: for events A, 2_B, C, BlockIndex 1 in &TAE1 selects C.
                    If Microsoft.VisualBasic.Left(AE2, 2) <> "2_" Then
                        RecFiltered += 1
                    End If
                    If RecFiltered = BlockIndex Then
                        If k < 0 Then
                            k = AE1_trigger - k - 1
                        End If
                        Rin = Format(k, "0")
                        ' Setting the loop variable to the count ends the For loop after this
                        ' iteration.
                        m = AnimNumAE(i)
                    End If
                Next
            ElseIf Modifier = "&TAE2" Then
                i = GetAI(BlockType, OuterIndex) 'index of anim that contains AE
                Rin = ""
                RecFiltered = -1
                For m = 0 To AnimNumAE(i) - 1 'alle ae
                    k = AnimAEEvent(AnimAE(i) + m) 'ae event
                    If k < 0 Then
                        AE2 = CustomAE(BehaviorType, -k - 1) 'ae event
                    Else
                        AE2 = AllAE(AllAEfirst(BehaviorType) + k) 'ae event
                    End If
                    If Microsoft.VisualBasic.Left(AE2, 2) = "2_" Then
                        RecFiltered += 1
                    End If
                    If RecFiltered = BlockIndex Then
                        If k < 0 Then
                            k = AE1_trigger - k - 1
                        End If
                        Rin = Format(k, "0")
                        m = AnimNumAE(i)
                    End If
                Next
                '+++ AE Time
            ElseIf Modifier = "&TT" Then
                ' &TT returns the raw time string of the BlockIndex-th event; &TT1 and &TT2 apply
                ' the same "2_" filtering as &TAE1 and &TAE2.
                i = GetAI(BlockType, OuterIndex) 'index of anim that contains AE
                Rin = AnimAETime(AnimAE(i) + BlockIndex)
            ElseIf Modifier = "&TT1" Then
                i = GetAI(BlockType, OuterIndex) 'index of anim that contains AE
                Rin = ""
                RecFiltered = -1
                For j = 0 To AnimNumAE(i) - 1 'alle ae
                    k = AnimAEEvent(AnimAE(i) + j) 'ae event
                    If k < 0 Then
                        AE2 = CustomAE(BehaviorType, -k - 1) 'ae event
                    Else
                        AE2 = AllAE(AllAEfirst(BehaviorType) + k) 'ae event
                    End If
                    If Microsoft.VisualBasic.Left(AE2, 2) <> "2_" Then
                        RecFiltered += 1
                    End If
                    If RecFiltered = BlockIndex Then
                        Rin = AnimAETime(AnimAE(i) + j)
                        j = AnimNumAE(i)
                    End If
                Next
            ElseIf Modifier = "&TT2" Then
                i = GetAI(BlockType, OuterIndex) 'index of anim that contains AE
                Rin = ""
                RecFiltered = -1
                For j = 0 To AnimNumAE(i) - 1 'alle ae
                    k = AnimAEEvent(AnimAE(i) + j) 'ae event
                    If k < 0 Then
                        AE2 = CustomAE(BehaviorType, -k - 1) 'ae event
                    Else
                        AE2 = AllAE(AllAEfirst(BehaviorType) + k) 'ae event
                    End If
                    If Microsoft.VisualBasic.Left(AE2, 2) = "2_" Then
                        RecFiltered += 1
                    End If
                    If RecFiltered = BlockIndex Then
                        Rin = AnimAETime(AnimAE(i) + j)
                        j = AnimNumAE(i)
                    End If
                Next
            ElseIf Modifier = "&TT-" Then
                ' A leading minus sign on the time string yields "true", otherwise "false".
                i = GetAI(BlockType, OuterIndex) 'index of anim that contains AE
                If Microsoft.VisualBasic.Left(AnimAETime(AnimAE(i) + BlockIndex), 1) = "-" Then
                    Rin = "true"
                Else
                    Rin = "false"
                End If
            ElseIf Microsoft.VisualBasic.Left(Modifier, 4) = "AVia" Then
                ' The digits after "AVia" are converted to an integer index into the animation's
                ' variable list, which starts at AnimAV(i). The result is "true" when the list is
                ' long enough and that entry is flagged in AnimAVinvers.
                i = GetAI(BlockType, BlockIndex) 'index of anim that contains AEs of AL
                j = Microsoft.VisualBasic.Mid(Modifier, 5)
                If AnimNumAV(i) >= j And AnimAVinvers(AnimAV(i) + j) Then
                    Rin = "true"
                Else
                    Rin = "false"
                End If
                ' +++ MRD
            ElseIf Microsoft.VisualBasic.Left(Modifier, 3) = "MRD" Then
                MRD_BOfilter = New MRD_Filter(MRD_BOfilter)
                ' The text after "MRD" is "<bo>.<mode>"; the first part sets the filter's
                ' BO_index, and anything other than exactly two parts leaves Rin empty.
                x = Split(Microsoft.VisualBasic.Mid(Modifier, 4), ".")
                MRD_BOfilter.BO_index = CInt(x(0))
                Rin = ""
                If UBound(x) = 1 Then ' only bo defined...
                    ' A single space is returned for groups with no animation data, so the
                    ' empty-result check at the end does not raise an error.
                    If MRD_BO_nAnims(MRD_BOfilter.BO_index) = 0 Then ' no animation related data applicable for this group
                        rin = " "
                    ElseIf x(1) = "1" Then     ' all variables in one block
                        ' Mode "1" takes every record accepted by the filter's match and compares
                        ' the count with the expected MRD_BO_nAnims, only warning on a mismatch.
                        filteredMRData = MRD_DataListALL.FindAll(AddressOf MRD_BOfilter.match)
                        If filteredMRData.Count <> MRD_BO_nAnims(MRD_BOfilter.BO_index) Then
                            WriteWarning("INCONSISTENT MR Data for " & BO_List(MRD_BOfilter.BO_index) & ": " &
                                         "should" & Str(MRD_BO_nAnims(MRD_BOfilter.BO_index)) & " " &
                                         "is" & Str(filteredMRData.Count))
                        End If
                        For Each fmr In filteredMRData
                            If Rin <> "" Then Rin = Rin & vbCrLf
                            rin = rin & vbCrLf &
                               fmr.clipGenName & vbCrLf &
                               Format(fmr.currAnim, "") & vbCrLf &
                               "1" _
                               & vbCrLf & "0" _
                               & vbCrLf & "0" _
                               & vbCrLf & "0"
                        Next
                    Else ' all dependent variables in one block
                        index_MRmovement = -1
                        ps = ""
                        lg = ""
                        cs = ""
                        Rin = ""
                        ' Other modes take the records accepted by matchND and group consecutive
                        ' records that share a currAnim.
                        filteredMRData = MRD_DataListALL.FindAll(AddressOf MRD_BOfilter.matchND)
                        For Each fmd In filteredMRData
                            ' When the animation changes, the previous group is written out only
                            ' if it holds delta records, and the counters and parameter lists are
                            ' then reset.
                            If fmd.currAnim <> index_MRmovement Then ' output 
                                If ps <> "" Then
                                    Rin &= vbCrLf &
                                           Format(index_MRmovement, "") & vbCrLf &
                                           cs & vbCrLf &
                                           Format(index_MRDelta, "") & ps & vbCrLf &
                                           Format(index_MRGet, "") & lg & vbCrLf
                                    ps = ""
                                    lg = ""
                                    index_MRDelta = 0
                                    index_MRGet = 0
                                End If
                                index_MRmovement = fmd.currAnim
                            End If
                            ' Delta records add their joined parameters to ps and set cs to their
                            ' first parameter, so cs ends up as that of the group's last delta
                            ' record; other records go to lg.
                            If fmd.isMD Then
                                cs = fmd.params(0)
                                ps = ps & vbCrLf & Join(fmd.params, " ")
                                index_MRDelta += 1
                            Else
                                lg = lg & vbCrLf & Join(fmd.params, " ")
                                index_MRGet += 1
                            End If
                        Next
                        ' The final group is written unconditionally: the index, cs, the delta
                        ' count followed by its lines, then the get count followed by its lines.
                        ' With no records this writes index -1 and counts of 0.
                        Rin &= vbCrLf &
                               Format(index_MRmovement, "") & vbCrLf &
                               cs & vbCrLf &
                               Format(index_MRDelta, "") & ps & vbCrLf &
                               Format(index_MRGet, "") & lg
                    End If
                End If
                ' +++ FNISaa
            ElseIf Microsoft.VisualBasic.Left(Modifier, 4) = "&aaT" Then
                'aa trigger (-aat)
                Rin = "XXX>" & Modifier & "<XXX"
                ' Modifier is "<trigger kind>.<group>.<anim number>"; Rin first holds a marker,
                ' which is what remains when no matching trigger entry is found.
                x = Split(Modifier, ".") ' (-aat) op tp grp alias
                aaTrig = x(0)
                aaGroup = x(1)
                aaAnim = CInt(x(2))
                ' Looks up the group by name; ibo keeps its position, and assigning i past the end
                ' stops the loop.
                nGrp = FNISaa.iAAGroup - 1
                For i = 0 To nGrp
                    If FNISaa.AAGroup(i) = aaGroup Then
                        tstChoice = True
                        ibo = i
                        i = FNISaa.iAAGroup
                    End If
                Next
                ' tstChoice is False by default, so an unknown group leaves Rin empty and raises
                ' error 2008 at the end.
                If Not tstChoice Then
                    Rin = ""
                Else
                    n = -1
                    k = UBound(FNISaa.AATriggerArray)
                    For j = 0 To k
                        If FNISaa.AATriggerArray(j).iAnim = aaAnim And FNISaa.AATriggerArray(j).group = ibo Then
                            ' Only trigger entries for this animation and group that belong to a
                            ' set (setIndex > 0) are counted, and OuterIndex selects among them
                            ' starting from 0.
                            If FNISaa.AATriggerArray(j).setIndex > 0 Then ' belongs to a set -> filter!
                                n += 1
                                If OuterIndex = n Then
                                    ' The filtered trigger definitions are prepared before
                                    ' CurrentTriggers is read. The result is split on "/" into
                                    ' alternating pairs: the event at 2*BlockIndex and its time at
                                    ' 2*BlockIndex + 1, so BlockIndex 1 reads parts 2 and 3.
                                    FNISaa.GetTemplateSpecificTriggerdefs(j) ' filter the triggers
                                    x = Split(FNISaa.AATriggerArray(j).CurrentTriggers, "/")
                                    ' A BlockIndex at or beyond the entry's trigger count yields
                                    ' "xxx" instead of reading the pairs.
                                    If FNISaa.AATriggerArray(j).CurrentnTriggers <= BlockIndex Then
                                        Rin = "xxx"
                                    ElseIf aaTrig = "&aaTt" Then
                                        Rin = x(BlockIndex * 2 + 1)
                                    ElseIf aaTrig = "&aaTe" Then
                                        Rin = x(BlockIndex * 2)
                                    ElseIf aaTrig = "&aaTt-" Then
                                        If Microsoft.VisualBasic.Left(x(BlockIndex * 2 + 1), 1) = "-" Then
                                            Rin = "true"
                                        Else
                                            Rin = "false"
                                        End If
                                    End If
                                    ' 9999 ends the For loop after the selected entry.
                                    j = 9999
                                End If
                            End If
                        End If
                    Next
                End If
            ElseIf Microsoft.VisualBasic.Left(Modifier, 4) = "aap." Then
                'aa placeholder (-aap)
                x = Split(Modifier, ".")
                aaGroup = x(1)
                aaAnim = CInt(x(2))
                tstChoice = False

                For i = 0 To FNISaa.iAAGroup - 1
                    If FNISaa.AAGroup(i) = aaGroup Then
                        tstChoice = True
                        ' The path begins with "Animations\"; BlockIndex 0 adds the group's
                        ' default path, or else the optional fourth dot part of the modifier.
                        Rin = "Animations\"
                        If BlockIndex = 0 Then
                            If FNISaa.AAPath(FNISaa.AAAnimIndex(i)) <> "" Then
                                Rin = Rin & FNISaa.AAPath(FNISaa.AAAnimIndex(i)) & "\"
                            ElseIf UBound(x) = 3 Then
                                Rin = Rin & x(3) & "\"
                            End If
                        Else
                            ' BlockIndex 1 and above address the alternate groups of this group's
                            ' sets in order, and lBO is reduced by each set's nGroups until it
                            ' falls inside one. Example: with sets of 3 and 4 groups, BlockIndex 5
                            ' gives lBO 4, which lands at index 1 of the second set.
                            lBO = BlockIndex - 1

                            For j = 0 To FNISaa.iAASet - 1
                                If FNISaa.AASet(j).group = i Then 'the added group is found in the list of sets
                                    If lBO < FNISaa.AASet(j).nGroups Then 'the item is selected by the BlockIndex
                                        ' Bit aaAnim of that entry's defPattern tells whether this
                                        ' animation is present in it. If so, the path continues
                                        ' with the set's mod folder, its prefix, lBO and "_";
                                        ' otherwise it falls back to the fourth dot part when one
                                        ' is given.
                                        If (FNISaa.AASet(j).defPattern(lBO) And (1L << aaAnim)) <> 0 Then
                                            ' set is used and anim is non missing
                                            Rin = Rin & MyMod(FNISaa.AASet(j).imod) & "\" &
                                              FNISaa.AAPrefix(FNISaa.AASet(j).iPrefix) & CStr(lBO) & "_"
                                            k = FNISaa.AASet(j).imod - 1
                                            If DebugOutput > 2 Then LogOutput(" AA found. mod: " & MyMod(FNISaa.AASet(j).imod) & "/" & FNISaa.AAPrefix(FNISaa.AASet(j).iPrefix) & " index: " & Format(lBO) & " pattern: " & Hex(FNISaa.AASet(j).defPattern(lBO)), False, True)
                                        Else
                                            If UBound(x) = 3 Then
                                                Rin = Rin & x(3) & "\"
                                            End If
                                            If DebugOutput > 1 Then LogOutput(" AA not found. mod: " & MyMod(FNISaa.AASet(j).imod) & "/" & FNISaa.AAPrefix(FNISaa.AASet(j).iPrefix) & " index: " & Format(lBO) & " pattern: " & Hex(FNISaa.AASet(j).defPattern(lBO)), False, True)
                                        End If
                                        ' Moving j past the end stops the search once the owning
                                        ' set is handled; if lBO exceeds all sets, only
                                        ' "Animations\" remains.
                                        j = FNISaa.iAASet + 1
                                    Else
                                        lBO -= FNISaa.AASet(j).nGroups
                                    End If
                                End If
                            Next
                        End If
                        ' Once the group has been handled, the outer loop is stopped the same way.
                        i = FNISaa.iAAGroup + 1
                    End If
                Next
                ' An unknown group is logged here and, with Rin still empty, also raises error
                ' 2008 at the end.
                If Not tstChoice Then LogOutput("AA group not found (-aap): " & aaGroup, True, True)
            Else
                ' A leading "-" marks an option choice of the form "-cond|value|...|default".
                If Microsoft.VisualBasic.Left(Modifier, 1) = "-" Then
                    If InStr(Modifier, "/") > 0 Then
                        x = Split(Modifier, "/")
                        ' After the first slash segment, segments come in threes: a start, an
                        ' increment and the text that follows. Each start/increment pair becomes
                        ' start + increment * BlockIndex and the slashes are dropped. For example,
                        ' "-a/10/2/|b" with BlockIndex 3 becomes "-a16|b" if the parts evaluate to
                        ' 10 and 2.
                        If (UBound(x) Mod 3) <> 0 Then
                            ErrInt = CurrentLine
                            ErrString = CurrentTemplate
                            Err.Raise(2008)
                        End If
                        For i = 1 To UBound(x) Step 3
                            n1 = EvalExpression(x(i), BlockIndex, OuterIndex, BlockType, BehaviorType)
                            n2 = EvalExpression(x(i + 1), BlockIndex, OuterIndex, BlockType, BehaviorType)
                            x(i) = Format(n1 + n2 * BlockIndex, "0")
                            x(i + 1) = ""
                        Next
                        Modifier = Join(x, "")
                    End If

                    ' nTarget holds the option bits of the block's animation; without a block type
                    ' it is 1.
                    If BlockType <> "" Then
                        nTarget = AnimOption(GetAI(BlockType, BlockIndex))
                    Else
                        nTarget = 1
                    End If

                    x = Split(Microsoft.VisualBasic.Mid(Modifier, 2), "|")
                    ' An even number of "|" parts leaves Rin empty, which raises error 2008 at the
                    ' end.
                    If (UBound(x) Mod 2) = 1 Then 'ungerade Anzahl Argumente
                        Rin = ""
                    ElseIf UBound(x) = 0 Then ' blending für MT und Dx
                        currentOption = GetOptions(x(0), CurrentTemplate, is_template)
                        Rin = x(UBound(x))
                        If UBound(x) = 0 Then
                            If (Has_Option(currentOption, "B")) And (Has_Option(nTarget, "B")) Then
                                Rin = BlendList(AnimBlend(GetAI(BlockType, BlockIndex)))
                            ElseIf Has_Option(currentOption, "D") And Has_Option(nTarget, "D") Then
                                Rin = BlendList(AnimBlend(GetAI(BlockType, BlockIndex)))
                            Else
                                Rin = ""
                            End If
                        End If
                    Else
                        ' nTarget: keine Option wird gar nicht erst ausgewertet
                        'currentOption&: erlaubte Optionen  als bit codiert
                        fNr = False
                        ' Conditions are tried in order, and the first one that holds picks the
                        ' value after it; an nTarget of 0 skips them all, so the last part is used
                        ' as the default. For example, with "a|b|c" the result is b if a holds,
                        ' else c.
                        If nTarget > 0 Then
                            For i = 0 To UBound(x) - 2 Step 2
                                ' Parts shorter than four characters or containing a comma are
                                ' option lists, which hold when every option bit they set is also
                                ' set in nTarget. Other parts are expressions, which hold when
                                ' they evaluate above 0.
                                If Microsoft.VisualBasic.Len(x(i)) < 4 Or InStr(x(i), ",") > 0 Then
                                    currentOption = GetOptions(x(i), CurrentTemplate, is_template)
                                    If currentOption = (currentOption And nTarget) Then
                                        Rin = x(i + 1)
                                        i = UBound(x) + 1
                                        fNr = True
                                    End If
                                Else
                                    If EvalExpression(x(i), BlockIndex, OuterIndex, BlockType, BehaviorType) > 0 Then
                                        Rin = x(i + 1)
                                        i = UBound(x) + 1
                                        fNr = True
                                    End If
                                End If
                            Next i
                        End If
                        If Not fNr Then
                            Rin = x(UBound(x))
                        End If
                        ' If the chosen text has exactly two "%" signs, the part between them is
                        ' replaced by its evaluated integer value.
                        If InStr(Rin, "%") > 0 Then
                            x = Split(Rin, "%")
                            If UBound(x) = 2 Then
                                x(1) = Format(EvalExpression(x(1), BlockIndex, OuterIndex, BlockType, BehaviorType), "0")
                                Rin = Join(x, "")
                            End If
                        End If
                    End If
                ElseIf InStr(Modifier, "/") > 0 Then 'Startwert/Increment
                    ' "start/increment" gives start + BlockIndex * increment, so start 100,
                    ' increment 5 and BlockIndex 2 give 110. An empty increment uses RecIncrement.
                    x = Split(Modifier, "/")
                    n1 = EvalExpression(x(0), BlockIndex, OuterIndex, BlockType, BehaviorType)
                    If x(1) = "" Then
                        ' An empty increment takes RecIncrement.
                        n2 = RecIncrement
                    Else
                        n2 = EvalExpression(x(1), BlockIndex, OuterIndex, BlockType, BehaviorType)
                    End If
                    ' A negative start or increment raises error 2007.
                    If n1 >= 0 And n2 >= 0 Then
                        Rin = Format(n1 + BlockIndex * n2, "0")
                    Else
                        ErrInt = CurrentLine
                        ErrString = CurrentTemplate
                        Err.Raise(2007)
                    End If
                Else 'symbolische Zuweisung
                    ' Exactly two colons mean "x:name:expr": the expression's value is returned
                    ' and also stored under name in SymAddrVal.
                    x = Split(Modifier, ":")
                    If UBound(x) = 2 Then
                        Rin = x(2)
                        n1 = EvalExpression(Rin, BlockIndex, OuterIndex, BlockType, BehaviorType)
                        n2 = -1
                        ' The search has no early exit, so with duplicate names the last matching
                        ' slot wins.
                        For i = 0 To SymAddrInd - 1
                            If SymAddr(i) = x(1) Then n2 = i
                        Next
                        ' A new name takes the next free slot while SymAddr has room; when it is
                        ' full, the value is still returned but not stored.
                        If n2 < 0 And SymAddrInd <= UBound(SymAddr) Then
                            SymAddr(SymAddrInd) = x(1)
                            n2 = SymAddrInd
                            SymAddrInd += 1
                        End If
                        If n2 >= 0 Then
                            SymAddrVal(n2) = n1
                        End If
                        Rin = Format(n1, "0")
                    Else
                        ' "BT" gives the blend entry at BlockIndex; any other text is evaluated as
                        ' an expression.
                        If Modifier = "BT" Then
                            Rin = BlendList(BlockIndex)
                        Else
                            Rin = Format(EvalExpression(Modifier, BlockIndex, OuterIndex, BlockType, BehaviorType), "0")
                        End If

                    End If
                End If
            End If
            ' "-1" counts as a failure as well, so a value that evaluates to -1 also raises error
            ' 2008; the template line and name are stored first for the error handler.
            If Rin = "" Or Rin = "-1" Then
                ErrInt = CurrentLine
                ErrString = CurrentTemplate
                Err.Raise(2008)
            End If
            If DebugOutput > 3 Then WriteDebug("EvalModifier", 0, "Return: " & Rin, "")
            Return Rin
        End Function
    End Class
End Module
