' Reads one mod's animation list file and turns each line into an entry in shared animation tables
' indexed by AnzAnim, with the mod number Anzmod recorded on each entry. Each line is stripped of
' its ' comment, split into words, and dispatched on its first word: version and
' alternate-animation keywords (aaprefix, aaset, T) go straight to FNISaa, AnimVar/MD/RD attach
' data to the most recent entry, and every other keyword creates a new entry with options, event,
' file and animation objects. Multi-line groups (s/so/S, fu/fuo, ch, continued by "+") are tracked
' through iSline and multiType and closed by Finish_Multiline before the next non-"+" entry or at
' end of file. A final pass over this file's new entries sets the AV and k options and warns about
' missing animation files. Errors are raised with Err.Raise only after ErrString holds the 1-based
' line number, file and line text.
Partial Module FNIScommon1
Partial Public Class FNIScommon
    ' common constants
    ' used for FNIS generation

    ' animation attributes


    ' the various possible options for Animations and Animation Objects

    ' the 2 animation lists AnimType and AnimOption

    Public Shared Sub ReadAnimationFile(ByVal AnimListFile As String, ByVal Anzmod As Integer, Optional ByVal SKip_CC As Boolean = False)
        ' Behavior group of the current entry (0, 1 or 2); it is not reset per line, so an MD/RD
        ' line passes Check_MRD the group of the animation line before it.
        Dim iBehavior As Integer
        ' True for the so/S and fuo forms; it survives across lines until Finish_Multiline closes
        ' the group.
        Dim isSpecialSeq As Boolean
        If DebugOutput > 1 Then
            WriteDebug("Read_Animationfile", 1, "X1: " & Str(1) & " X2: " & Str(2), "")
        End If
        ' Placeholder kept only if the file has no version line.
        MyModVers(Anzmod) = "V?.?"
        Dim i, AOIndex, nWords, firstAOWord, lineNo, firstAnim, multiType As Integer
        Dim s, keyword, animDir As String
        Dim lines() As String
        ' The list file name is blanked out and the parts rejoined, leaving the directory of the
        ' list file, which is used at the end to check that each animation file exists.
        Dim words() As String = Split(AnimListFile, "\")
        words(UBound(words)) = ""
        animDir = Join(words, "\") & "\"
        ' Index of this file's first entry; the per-file MAXANIM limit and the closing pass only
        ' count entries from here on.
        firstAnim = AnzAnim
        lines = ReadAFile(AnimListFile)
        ' Group state starts empty for every file, so a group cannot continue across two list
        ' files.
        multiType = 0
        iSline = 0
        FNISaa.isAAdef = False
        Dim hasD, hasAO As Boolean
        Dim newAE As AEcc
        Dim AOName As String
        Dim isFirst As Boolean
        Dim j, k As Integer
        Dim optNames1(), optNames2(), optNames() As String

        For lineNo = 0 To UBound(lines)
            CurrentLine = lineNo
            ' Everything from the first apostrophe on is a comment and is dropped before parsing.
            i = InStr(lines(lineNo), "'")
            If i > 0 Then
                lines(lineNo) = Left(lines(lineNo), i - 1)
            End If
            ' The two padding spaces make Split return at least three elements, so words(1) and
            ' words(2) can be indexed even on a one-word line (they are then empty).
            s = Replace(lines(lineNo) & "  ", vbTab, " ")
            s = Replace(s, vbLf, " ")
            words = Split(s, " ")
            nWords = 0
            ' Compacts non-empty words to the front in place; entries at nWords and beyond keep
            ' their old contents and are not cleared.
            For i = 0 To UBound(words)
                If Len(words(i)) > 0 Then
                    words(nWords) = words(i)
                    nWords += 1
                End If
            Next
            If nWords <> 0 Then
                keyword = words(0)
                ' Accepts "v1.2" or "1.2" and stores "V1.2"; a lone "version" word stores just
                ' "V", because words(1) is then empty.
                If LCase(keyword) = "version" Then
                    s = words(1)
                    If Left(LCase(s), 1) = "v" Then
                        s = Mid(s, 2)
                    End If
                    MyModVers(Anzmod) = "V" & s
                ElseIf LCase(keyword) = "aaprefix" Then
                    ' ErrString is set before validation so that any error raised reports this
                    ' line.
                    ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                    ' Needs exactly the keyword and a prefix; it only takes effect when
                    ' FNIS_for_Users is set.
                    If nWords <> 2 Then
                        Err.Raise(2011)
                    ElseIf FNIS_for_Users Then
                        FNISaa.ExecAAPrefix(words(1), ErrString)
                    End If
                ElseIf LCase(keyword) = "aaset" Then
                    ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                    ' The two-word form runs whatever FNIS_for_Users is, with "1" as the value;
                    ' the three-word form runs only for users.
                    If nWords < 2 Or nWords > 3 Then
                        Err.Raise(2011)
                    ElseIf nWords = 2 Then
                        FNISaa.ExecAASet(words(1), "1", ErrString)
                    ElseIf FNIS_for_Users Then
                        FNISaa.ExecAASet(words(1), words(2), ErrString)
                    End If
                ElseIf keyword = "T" Then
                    ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                    If nWords = 1 Then
                        Err.Raise(2011)
                    ElseIf Right(LCase(words(1)), 4) <> ".hkx" Then
                        Err.Raise(2011)
                    ElseIf FNIS_for_Users Then
                        ' Builds a slash-prefixed list starting at words(1); the loop also reads
                        ' words(nWords), so "T a.hkx ev 1.0" yields "/a.hkx/ev/1.0/" with a
                        ' trailing padding element.
                        s = ""
                        For i = 1 To nWords
                            s = s & "/" & words(i)
                        Next
                        FNISaa.ExecAATrigger(s, ErrString)
                    End If
                Else
                    If LCase(keyword) = "animvar" Or keyword = "MD" Or keyword = "RD" Then
                        If LCase(keyword) = "animvar" Then
                            ' Users skip AnimVar lines entirely; otherwise a four-word line with
                            ' type INT32, BOOL or REAL is appended to row 0 of the AnimVar tables.
                            If FNIS_for_Users Then
                                Continue For
                            End If
                            If nWords = 4 AndAlso (words(2) = "INT32" Or words(2) = "BOOL" Or words(2) = "REAL") Then
                                AnimVarName(AnzAnimVars(0), 0) = words(1)
                                AnimVarType(AnzAnimVars(0), 0) = words(2)
                                AnimVarValue(AnzAnimVars(0), 0) = words(3)
                                AnzAnimVars(0) += 1
                                Continue For
                            End If
                        ElseIf keyword = "MD" Or keyword = "RD" Then
                            ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                            ' MD/RD modify the most recent entry (AnzAnim - 1), which belongs to
                            ' an earlier file if this file has no entries yet; they are refused
                            ' when there is none or when it already carries the md option.
                            If AnzAnim <= 0 Then
                                Err.Raise(2029)
                            ElseIf Has_Option(AnimOption(AnzAnim - 1), "md") Then
                                Err.Raise(2029)
                            Else
                                If keyword = "MD" Then
                                    ' MD takes exactly four parameters; RD takes either two or
                                    ' five. Any other count, or a failed Check_MRD, falls through
                                    ' to the error below.
                                    If nWords = 5 AndAlso Check_MRD(True, AnzAnim - 1, New String() {words(1), words(2), words(3), words(4)}, iBehavior, "") Then
                                        Continue For
                                    End If
                                ElseIf keyword = "RD" Then
                                    If nWords = 3 Then
                                        If Check_MRD(False, AnzAnim - 1, New String() {words(1), words(2)}, iBehavior, "") Then
                                            Continue For
                                        End If
                                    ElseIf nWords = 6 AndAlso Check_MRD(False, AnzAnim - 1, New String() {words(1), words(2), words(3), words(4), words(5)}, iBehavior, "") Then
                                        Continue For
                                    End If
                                End If
                            End If
                        End If
                        ' Reached by every AnimVar/MD/RD line that was not accepted above.
                        ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                        Err.Raise(2011)
                    End If
                    ' Behavior group follows the keyword: a "+" continuing an fu or ch group is
                    ' group 1 like the group's start, while a "+" in an s group (multiType 1) is
                    ' group 0.
                    If keyword = "ofa" Or keyword = "fu" Or keyword = "fuo" Or keyword = "ch" Or (multiType <> 1 And keyword = "+") Then
                        iBehavior = 1
                    ElseIf keyword = "pa" Or keyword = "km" Then
                        iBehavior = 2
                    Else
                        iBehavior = 0
                    End If
                    ' Both the total across all files and this file's own count are capped.
                    If AnzAnim >= MAXANIMALL Or AnzAnim - firstAnim >= MAXANIM Then
                        ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                        Err.Raise(2026)
                    End If
                    ' Any new non-"+" line closes the pending group first, so Finish_Multiline
                    ' always sees a complete group.
                    If iSline > 0 And keyword <> "+" Then
                        Finish_Multiline(isSpecialSeq, multiType)
                        iSline = 0
                    End If
                    ' The entry's AE and AV ranges start at the current shared indices with a
                    ' count of zero; option parsing below may raise AnimNumAV, which is checked
                    ' after it.
                    AnimAE(AnzAnim) = iAnimAEET
                    AnimNumAE(AnzAnim) = 0
                    AnimAV(AnzAnim) = iAnimAV
                    AnimNumAV(AnzAnim) = 0
                    ' An options word starts with "-". For pa and km, fixed T2_ entries are
                    ' appended before parsing, e.g. km "-o" becomes
                    ' "o,T2_killmoveend/D,T2_killactor/D,T2_pairend/D".
                    If Left(words(1), 1) = "-" Then
                        If keyword = "pa" Then
                            words(1) &= ",T2_pairedstop/D"
                        ElseIf keyword = "km" Then
                            words(1) &= ",T2_killmoveend/D,T2_killactor/D,T2_pairend/D"
                        End If
                        AnimOption(AnzAnim) = GetOptions(Mid(words(1), 2), AnimListFile, iBehavior)
                        ' The ac option implies both ac0 and ac1.
                        If Has_Option(AnimOption(AnzAnim), "ac") Then
                            AnimOption(AnzAnim) = AnimOption(AnzAnim) Or ac1_option Or ac0_option
                        End If
                        AnimKoption(AnzAnim) = Has_Option(AnimOption(AnzAnim), "k")
                        hasAO = Has_Option(AnimOption(AnzAnim), "o")
                        ' A non-empty OptionTime is stored once in BlendList and the entry keeps
                        ' its index; an unseen value is appended at lastBlend + 1. This only
                        ' happens when the entry's group matches the run: non-zero groups for
                        ' users, group 0 otherwise.
                        If OptionTime <> "" AndAlso FNIS_for_Users = (iBehavior <> 0) Then
                            AnimBlend(AnzAnim) = -1
                            For i = 0 To lastBlend
                                If OptionTime = BlendList(i) Then
                                    AnimBlend(AnzAnim) = i
                                End If
                            Next
                            If AnimBlend(AnzAnim) = -1 Then
                                lastBlend += 1
                                BlendList(lastBlend) = OptionTime
                                AnimBlend(AnzAnim) = lastBlend
                            End If
                        End If
                        ' Word positions: with an options word the event is word 2 and the file
                        ' word 3, with objects from word 4; without it, event 1, file 2, objects
                        ' from 3.
                        firstAOWord = 4
                    Else
                        AnimOption(AnzAnim) = 0UL
                        AnimKoption(AnzAnim) = False
                        hasAO = False
                        firstAOWord = 3
                    End If
                    ' A non-zero MyBO always adds the h option, before the h checks below.
                    If MyBO <> 0 Then
                        AnimOption(AnzAnim) = AnimOption(AnzAnim) Or h_option
                    End If
                    hasD = Has_Option(AnimOption(AnzAnim), "D")
                    ' pa and km entries must have the D option, and no other keyword may have it;
                    ' either mismatch raises an error.
                    If (keyword = "pa" Or keyword = "km") Xor hasD Then
                        ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  -D"
                        Err.Raise(2010)
                    End If
                    ' "o" is shorthand for a "b" entry with the o option and animation objects.
                    If keyword = "o" Then
                        keyword = "b"
                        AnimOption(AnzAnim) = AnimOption(AnzAnim) Or o_option
                        hasAO = True
                    End If
                    If keyword = "b" Then
                        Anz_b += 1
                        ' A b entry without h gets both h- and h+; one with objects but without st
                        ' also gets o-.
                        If Not Has_Option(AnimOption(AnzAnim), "h") Then
                            AnimOption(AnzAnim) = AnimOption(AnzAnim) Or hminus_option
                            AnimOption(AnzAnim) = AnimOption(AnzAnim) Or hplus_option
                        End If
                        If hasAO And Not Has_Option(AnimOption(AnzAnim), "st") Then
                            AnimOption(AnzAnim) = AnimOption(AnzAnim) Or ominus_option
                        End If
                    ElseIf keyword = "ofa" Then
                        Anz_ofa += 1
                    ElseIf keyword = "s" Or keyword = "so" Or keyword = "S" Then
                        ' s, so and S all open a group stored as type "s"; the first entry's index
                        ' is kept per group and it is marked with F_option.
                        isSpecialSeq = (keyword <> "s")
                        keyword = "s"
                        multiType = 1
                        iSline = 1
                        Anz_sG += 1
                        Anz_s += 1
                        AnimSfirst(Anz_sG) = AnzAnim
                        AnimOption(AnzAnim) = AnimOption(AnzAnim) Or F_option
                    ElseIf keyword = "fu" Or keyword = "fuo" Then
                        isSpecialSeq = (keyword = "fuo")
                        keyword = "fu"
                        multiType = 2
                        iSline = 1
                        Anz_fuG += 1
                        Anz_fu += 1
                        AnimFufirst(Anz_fuG) = AnzAnim
                        AnimOption(AnzAnim) = AnimOption(AnzAnim) Or F_option
                    ElseIf keyword = "ch" Then
                        multiType = 3
                        iSline = 1
                        Anz_chG += 1
                        Anz_ch += 1
                        AnimChfirst(Anz_chG) = AnzAnim
                        AnimOption(AnzAnim) = AnimOption(AnzAnim) Or F_option
                    ElseIf keyword = "+" Then
                        If multiType = 1 Then
                            Anz_s += 1
                            keyword = "s"
                        ElseIf multiType = 2 Then
                            Anz_fu += 1
                            keyword = "fu"
                        ElseIf multiType = 3 Then
                            Anz_ch += 1
                            keyword = "ch"
                        End If
                        If iSline = 0 Then
                            nWords = 0
                        End If
                        iSline += 1
                    ElseIf keyword = "pa" Then
                        Anz_pa += 1
                    ElseIf keyword = "km" Then
                        Anz_km += 1
                    Else
                        ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                        Err.Raise(2011)
                    End If
                    AnimType(AnzAnim) = keyword
                    ' bAnimationDriven is read for b entries and only for the first line of an s
                    ' group, and never for entries with the md option.
                    If Not Has_Option(AnimOption(AnzAnim), "md") AndAlso (keyword = "b" Or (keyword = "s" And iSline = 1)) Then
                        ReadAnimVarOption("bAnimationDriven", AnzAnim, iBehavior, iSline)
                    End If
                    ' Sets AV_option as soon as any AnimVar was attached to this entry during
                    ' option parsing.
                    If AnimNumAV(AnzAnim) > 0 Then
                        AnimOption(AnzAnim) = AnimOption(AnzAnim) Or AV_option
                    End If
                    ' Without objects the line must have exactly firstAOWord words; with objects
                    ' it needs more. E.g. "b -o ev f.hkx obj1 obj2" has 6 words and firstAOWord 4,
                    ' giving 2 objects.
                    If hasAO Then
                        If nWords > firstAOWord Then
                            nAO(AnzAnim) = nWords - firstAOWord
                        Else
                            nWords = 0
                        End If
                    ElseIf nWords = firstAOWord Then
                        nAO(AnzAnim) = 0
                    Else
                        nWords = 0
                    End If
                    If nWords = 0 Then
                        ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                        Err.Raise(2011)
                    End If
                    AnimMod(AnzAnim) = Anzmod
                    AnimEvent(AnzAnim) = words(firstAOWord - 2)
                    AnimFile(AnzAnim) = words(firstAOWord - 1)
                    AnimBehavior(AnzAnim) = iBehavior
                    ' Unless SKip_CC is set, each event is recorded with actor, mod and a combined
                    ' key (the BO_List name, then event, then mod name), and the hkx file in the
                    ' mod's animation folder is checked.
                    If Not SKip_CC Then
                        newAE = New AEcc
                        newAE.actor = MyBO
                        newAE.modname = MyMod(Anzmod)
                        newAE.AE = AnimEvent(AnzAnim)
                        newAE.comp = BO_List(newAE.actor) & newAE.AE & newAE.modname
                        AEList.Add(newAE)
                        Check_hkx_type(PathToAnimation & MyMod(Anzmod) & "\" & AnimFile(AnzAnim), False)
                    End If
                    ' Objects take a contiguous block of nextAO slots in AOList/AOfirst; they are
                    ' stored only when the behavior group matches the run, as for blends, and the
                    ' count is zero otherwise.
                    If hasAO And FNIS_for_Users = (iBehavior <> 0) Then
                        firstAO(AnzAnim) = nextAO
                        nAO(AnzAnim) = nWords - firstAOWord
                        nextAO += nAO(AnzAnim)
                        For i = 0 To nAO(AnzAnim) - 1
                            AOIndex = -1
                            AOName = words(firstAOWord + i)
                            isFirst = True
                            ' A trailing "/1" or "/2" is stripped; "/2" clears isFirst, e.g.
                            ' "Sword/2" becomes "Sword" and is marked not first. Any other single
                            ' character after the slash forces a rejection.
                            If Len(AOName) > 1 AndAlso Mid(AOName, Len(AOName) - 1, 1) = "/" Then
                                If Right(AOName, 1) = "2" Then
                                    isFirst = False
                                ElseIf Right(AOName, 1) <> "1" Then
                                    nWords = 0
                                End If
                                AOName = Left(AOName, Len(AOName) - 2)
                            End If
                            ' Names are compared case-insensitively within the entry's behavior
                            ' group; an unknown name is appended to that group's table, and the
                            ' entry stores the table index.
                            For j = 0 To Anz_AO(iBehavior) - 1
                                If LCase(AOName) = LCase(AnimObject(iBehavior, j)) Then
                                    AOIndex = j
                                End If
                            Next
                            If AOIndex = -1 Then
                                AnimObject(iBehavior, Anz_AO(iBehavior)) = AOName
                                AOIndex = Anz_AO(iBehavior)
                                Anz_AO(iBehavior) += 1
                            End If
                            AOList(firstAO(AnzAnim) + i) = AOIndex
                            AOfirst(firstAO(AnzAnim) + i) = isFirst
                        Next
                    Else
                        nAO(AnzAnim) = 0
                    End If
                    ' An event or file starting with "-", or an event ending in .hkx, means the
                    ' words are out of place, so the line is rejected.
                    If Left(AnimEvent(AnzAnim), 1) = "-" Then
                        nWords = 0
                    End If
                    If Left(AnimFile(AnzAnim), 1) = "-" Then
                        nWords = 0
                    End If
                    If LCase(Right(AnimEvent(AnzAnim), 4)) = ".hkx" Then
                        nWords = 0
                    End If
                    If nWords = 0 Then
                        ErrString = Str(lineNo + 1) & " (" & AnimListFile & "):  " & lines(lineNo)
                        Err.Raise(2011)
                    End If
                    ' The entry counts only after every check has passed; an error raised earlier
                    ' leaves AnzAnim unchanged.
                    AnzAnim += 1
                End If
            End If
        Next
        ' Closes a group still open at end of file.
        If iSline > 0 Then
            Finish_Multiline(isSpecialSeq, multiType)
        End If
        For i = firstAnim To AnzAnim - 1
            If AnimNumAV(i) > 0 Then
                AnimOption(i) = AnimOption(i) Or AV_option
            End If
            ' An entry without k gets k when an earlier entry without k, including one from a
            ' previous file, names the same file case-insensitively. E.g. entries 3 and 7 both
            ' using idle.hkx: entry 7 gets k.
            If Not AnimKoption(i) Then
                For j = 0 To i - 1
                    If Not AnimKoption(j) And Len(AnimFile(i)) > 0 AndAlso LCase(AnimFile(i)) = LCase(AnimFile(j)) Then
                        AnimKoption(i) = True
                        AnimOption(i) = AnimOption(i) Or k_option
                    End If
                Next
                ' Entries from one specific mod name always get the bsa option.
                If LCase(MyMod(AnimMod(i))) = "niruinsbusinessplan" Then
                    AnimOption(i) = AnimOption(i) Or bsa_option
                End If
                ' Warns on a missing file in the list's directory unless the file is empty or the
                ' entry has k or bsa; it only checks fu/ofa entries in a users run and the other
                ' types otherwise.
                If Not (AnimFile(i) = "" Or Has_Option(AnimOption(i), "k") Or Has_Option(AnimOption(i), "bsa")) And (AnimType(i) = "fu" Or AnimType(i) = "ofa") = FNIS_for_Users AndAlso Not My.Computer.FileSystem.FileExists(animDir & AnimFile(i)) Then
                    WriteWarning(tWarn(15) & " " & AnimFile(i))
                End If
            End If
        Next
        If DebugOutput > 0 Then
            If DebugOutput > 1 Then
                WriteDebug("ReadAnimationFile", 0, "", "")
            End If
            If DebugOutput > 3 Then
                ' Bit k of AnimOption is labelled with the k-th name of the combined list, e.g.
                ' bit 0 as "a" and bit 15 as "F".
                optNames1 = New String() {"a", "h", "Tn", "B", "o", "k", "st", "bsa", "D", "T", "ac", "ac0", "ac1", "AV", "md"}
                optNames2 = New String() {"F", "L", "h+", "h-", "o+", "o-", "mdz"}
                optNames = Split(Join(optNames1, "/") & "/" & Join(optNames2, "/"), "/")
                ' This dump covers every entry from index 0, including those from earlier files,
                ' showing options in hex followed by the names of the set bits and the objects.
                For i = 0 To AnzAnim - 1
                    s = Str(i) & ": " & AnimOption(i).ToString("X4") & "," & AnimType(i) & ", " & AnimEvent(i) & ", " & AnimFile(i) & "," & Str(nAO(i))
                    For k = 0 To nAO(i) - 1
                        s = s & Str(AOList(firstAO(i) + k)) & " " & AnimObject(AnimBehavior(i), AOList(firstAO(i) + k))
                    Next
                    s &= "  --  "
                    For k = 0 To UBound(optNames)
                        If (AnimOption(i) And CULng(2 ^ k)) > 0 Then
                            s = s & optNames(k) & "  "
                        End If
                    Next
                    LogOutput(s, False, True)
                Next
            End If
            ' Lists the collected motion and rotation data, only in a users run.
            If DebugOutput > 1 AndAlso FNIS_for_Users Then
                LogOutput("Motion/Rotation Data:", False, True)
                For Each mrd As MRD_Data In MRD_DataListONE
                    s = Join(mrd.params, " ")
                    LogOutput("YYY MRDONE first " & mrd.firstOfBlock.ToString() & " ismd " & mrd.isMD.ToString() & " curranim " & mrd.currAnim.ToString() & " modid " & mrd.modId.ToString() & " BOid " & mrd.BOId.ToString() & " " & s, False, True)
                Next
            End If
        End If
    End Sub

End Class
End Module
