' Decodes the per-animation options of animation lists and templates, and answers position queries
' about the global animation table. GetOptions splits a comma-separated option string and turns it
' into a bit mask whose bit positions follow the order of its option tables. Trigger ("T…") and
' animation-variable ("AV…") tokens are handed to ReadTriggerOption and ReadAnimVarOption. Those
' two append records to shared arrays at the cursors iAnimAEET and iAnimAV, and bump the counters
' of the animation at index AnzAnim. Get_AnimStats walks AnimType/AnimOption, where an F option
' opens a group and an L option closes it, and Has_Option reuses GetOptions in template mode to
' test a single flag.
Partial Module FNIScommon1
	Partial Public Class FNIScommon

        Public Shared Function Get_AnimStats(ByVal CAnimType As String, ByVal nGroup As Integer, ByVal nAnim As Integer, ByVal result As Integer) As Integer            'if nGroup is given number of animations in Mod
            If DebugOutput > 3 Then WriteDebug("Get_AnimStats", 1, "CAnimType: " & CAnimType & " ngroup:" & Str(nGroup) & " nAnim:" & Str(nAnim) & " result:" & Str(result), "")

            '!!!nAnim starts with 0 here!!! is called with increased value!!!!!!!!!!!!!!!!!!!!!!
            'result =1 gives the number of the group
            'result =2 gives the number of the animation
            'result =3 gives the index of the FurnitureID
            'result =4 gives the number of the group of the animation
            'result =5 gives the position of the animation within its group
            Dim cProc As Integer = 0, iag As Integer = -1


            ' canz is the group index and caa the position inside the current group; both start at
            ' -1, so animations before the first F entry have group -1. caag holds the global
            ' index of the group's first animation. With options F,-,L,F,L the global indices are
            ' 0..4, group 0 is 0..2 and group 1 is 3..4.
            Dim canz As Integer = -1, caa As Integer = -1, caag As Integer, CaaM As Integer = -1      'CaaM is globally (in the CAnimType) counted animations

            ' Only entries whose type equals CAnimType are counted, and the first nonnegative iag
            ' ends the scan, so no later entry is examined.
            While cProc < AnzAnim
                If AnimType(cProc) = CAnimType Then
                    CaaM = CaaM + 1
                    If (AnimOption(cProc) And F_option) <> 0 Then
                        canz = canz + 1
                        caa = 0
                        caag = CaaM
                    Else
                        caa = caa + 1
                    End If

                    ' result 2 maps group plus position to a global index: with the example above,
                    ' group 1 and position 1 give CaaM 4.
                    If canz = nGroup And caa = nAnim And result = 2 Then iag = CaaM      'if both a single number and a group number is given
                    ' With nGroup -1, nAnim is a global index: index 4 gives group 1 for result 4,
                    ' and 4-3=1 for result 5.
                    If CaaM = nAnim And nGroup = -1 Then
                        If result = 4 Then iag = canz
                        If result = 5 Then iag = CaaM - caag
                        ' result 1 with a global index becomes a group query: nGroup is fixed and
                        ' nAnim set to -1, so the L check below returns that group's size when its
                        ' last entry is reached, possibly on this same entry.
                        If result = 1 Then               'only group number is given
                            nAnim = -1
                            nGroup = canz
                        End If
                    End If

                    If caa = nAnim And nGroup = canz And result = 3 Then iag = FurnitureID(CaaM)

                    If (AnimOption(cProc) And L_option) <> 0 Then
                        ' Size of the group is last global index minus first plus one; group 0 in
                        ' the example gives 2-0+1=3.
                        If nAnim = -1 And nGroup = canz And result = 1 Then    'search for the group number
                            iag = CaaM - caag + 1
                        End If
                    End If
                End If
                If iag > -1 Then
                    If DebugOutput > 3 Then WriteDebug("Get_AnimStats", 0, "return:" & Str(iag), "")
                    Return iag
                End If
                cProc += 1
            End While


            ' Reaching here means no matching animation was found; error 2007 carries the current
            ' line and template for the message.
            ErrInt = CurrentLine
            ErrString = CurrentTemplate
            Err.Raise(2007)
            Return -1
        End Function

        ''' <summary>
        ''' Bit i of the result stands for AllOption(i): in template and definition mode that is the
        ''' 15 Options followed by the 7 Paras (F is bit 15, L bit 16, mdz bit 21); behavior lists
        ''' accept only the 15 Options.
        ''' </summary>
        Public Shared Function GetOptions(ByVal OptionString As String, ByVal CurFile As String, ByVal Filetype As Integer) As ULong
            'Filetype: -1 template
            '          -2 FNIS behavior list 
            '          else: used for multiple behaviour lists (currently pmtb,pm,sm,mg,ab,bl,pcm,m,nc)
            Dim Options() As String = {"a", "h", "Tn", "B", "o", "k", "st", "bsa", "D", "T", "ac", "ac0", "ac1", "AV", "md"}
            Dim Paras() As String = {"F", "L", "h+", "h-", "o+", "o-", "mdz"}
            ' Fallback duration for trigger times written as "D"; a D option replaces it, but only
            ' for T tokens that come after it in the string.
            Dim sAllOption As String = "9.8765"
            If DebugOutput > 3 Then WriteDebug("GetOptions", 1, "Optionstring: " & OptionString & " Currentline:" & Str(CurrentLine), "")
            Dim AllOption() As String
            If Filetype = is_template Or Filetype = is_definition Then
                AllOption = Split(Join(Options, "/") & "/" & Join(Paras, "/"), "/")
            Else
                AllOption = Options
            End If
            ' Definition mode matches the whole string against one name and returns its single
            ' bit, or 0 with no error when it is unknown.
            If Filetype = is_definition Then
                For i As Integer = 0 To UBound(AllOption)    'the parameter for behavior lists
                    If OptionString = AllOption(i) Then
                        Return 2 ^ i
                    End If
                Next
                Return 0
            End If

            Dim cOptions() As String = Split(OptionString, ","), AllOptions As ULong = 0, ntrue As Boolean, nAI As Boolean
            For iop As Integer = 0 To UBound(cOptions)                  'check if option part of the option file
                ntrue = False
                nAI = True
                Dim c As String = Left(cOptions(iop), 1)
                ' In non-template mode a T with a suffix is parsed as a trigger and the token
                ' reduced to "T" so it matches the table; "Tn" is a plain option.
                If c = "T" And cOptions(iop) <> "Tn" Then
                    If Filetype <> is_template Then
                        nAI = ReadTriggerOption(Mid(cOptions(iop), 2), sAllOption, Filetype)
                        cOptions(iop) = "T"
                    End If
                End If

                ' Same reduction for AV: the variable is recorded, then the token becomes "AV".
                ' The line after the current one is passed as the line of the group.
                If Left(cOptions(iop), 2) = "AV" And Len(cOptions(iop)) > 2 Then
                    If Filetype <> is_template Then
                        nAI = nAI And ReadAnimVarOption(Mid(cOptions(iop), 3), AnzAnim, Filetype, (iSline + 1))
                        cOptions(iop) = "AV"
                    End If
                End If
                For iop2 As Integer = 0 To UBound(AllOption)
                    ' B and D carry a value ("B1.5"), so they match by first letter only.
                    If cOptions(iop) = AllOption(iop2) Or (c = "B" And AllOption(iop2) = "B") Or (c = "D" And AllOption(iop2) = "D") Then
                        ntrue = True
                        AllOptions = AllOptions Or CULng(2 ^ iop2)
                        If Filetype <> is_template Then
                            If AllOption(iop2) = "B" Or AllOption(iop2) = "D" Then
                                OptionTime = Mid(cOptions(iop), 2)
                                If AllOption(iop2) = "D" Then sAllOption = OptionTime
                                Dim tmptime() As String = Split(OptionTime, ".")
                                ' The value must split into exactly two parts around one "." and
                                ' be numeric once joined: "1.5" passes, "1" or "1.2.3" fails.
                                ' Setting iop2 to 999 ends the loop with the token rejected.
                                If UBound(tmptime) <> 1 Or Not IsNumeric(Join(tmptime, "")) Then      'even if not recognized, "." was possible starting character for the animation
                                    ntrue = False
                                    iop2 = 999
                                End If
                            End If
                        End If
                    End If
                Next
                ' Any token that is unknown, has a bad value or a failed trigger/AV parse aborts:
                ' 2015 for templates, 2010 otherwise, whose line is reported one higher.
                If Not (ntrue And nAI) Then
                    If Filetype <> is_template Then
                        ErrString = Str(CurrentLine + 1) & " (" & CurFile & "): " & " " & cOptions(iop)
                    Else
                        ErrString = Str(CurrentLine) & " (" & CurFile & "): " & " " & cOptions(iop)
                    End If
                    If Filetype = is_template Then
                        Err.Raise(2015)
                    Else
                        Err.Raise(2010)
                    End If
                End If
            Next
            If DebugOutput > 3 Then WriteDebug("GetOptions", 0, "    Return:" & AllOptions.ToString("X3") & " (mdz,o-,o+,h- // h+,L,F,md // AV,ac,T,D // bsa,st,k,o // B,Tn,h,a)", "")
            Return AllOptions
        End Function
        ''' <summary>
        ''' Expects "event/time": any other count of "/" returns False without recording anything. A
        ''' known action event gets its index in the AllAE slice of TemplateType; otherwise it
        ''' becomes a custom event encoded as -1-i. For example, custom slot 2 gives -3.
        ''' </summary>
        Public Shared Function ReadTriggerOption(ByVal OptionString As String, ByVal duration As String, ByVal TemplateType As Integer) As Boolean
            If DebugOutput > 3 Then WriteDebug("ReadTriggerOption", 1, "Optionstring: " & OptionString & " TemplateType:" & Str(TemplateType), "")

            Dim AEnum As Integer, AEonly As String, tmptime() As String, tmpOption() As String, nTrue As Boolean = False
            ' Fills AllAE, AllAEfirst and AllAEnum, which the lookup below indexes by
            ' TemplateType.
            ReadAllAEfile()

            tmpOption = Split(OptionString, "/")          'TEMPLATE ACTOR ANIM
            If UBound(tmpOption) = 1 Then
                AEnum = 9999
                AEonly = LCase(tmpOption(0))
                For i As Integer = 0 To AllAEnum(TemplateType) - 1
                    If AEonly = LCase(AllAE(AllAEfirst(TemplateType) + i)) Then
                        AEnum = i
                        i = 9999
                    End If
                Next
                If AEnum = 9999 Then
                    For i As Integer = 0 To CustomAEnum(TemplateType) - 1
                        If AEonly = LCase(CustomAE(TemplateType, i)) Then
                            AEnum = -1 - i
                            i = 9999
                        End If
                    Next
                    ' Unknown name is appended as a new custom event; after the increment,
                    ' -CustomAEnum equals -1-i for the new slot. The event stays registered even
                    ' if the time below is rejected.
                    If AEnum = 9999 Then
                        CustomAE(TemplateType, CustomAEnum(TemplateType)) = tmpOption(0)
                        CustomAEnum(TemplateType) += 1
                        AEnum = -CustomAEnum(TemplateType)
                    End If
                End If
                If tmpOption(1) = "D" Then tmpOption(1) = duration
                tmptime = Split(tmpOption(1), ".")
                ' Same time check as in GetOptions; only a valid time records the event/time pair
                ' and counts it for the animation at AnzAnim.
                If UBound(tmptime) = 1 And IsNumeric(Join(tmptime, "")) Then        'even if not recognized, "." was possible starting character for the animation
                    AnimAEEvent(iAnimAEET) = AEnum        'negative: custom event, else action event index 
                    AnimAETime(iAnimAEET) = tmpOption(1)
                    iAnimAEET += 1
                    AnimNumAE(AnzAnim) += 1
                    nTrue = True
                End If
            End If
            If DebugOutput > 3 Then WriteDebug("ReadTriggerOption", 0, "    Return:" & Str(nTrue), "")
            Return nTrue
        End Function
        ''' <summary>
        ''' Records one animation variable for animation CurrAnim. A leading "I" marks it inverted.
        ''' Known variables get their index in the AllAV section of TemplateType, other names are
        ''' encoded as -1-j in the mod's own variable list, which creates them as BOOL with default
        ''' "0" when new.
        ''' </summary>
        Public Shared Function ReadAnimVarOption(ByVal OptionString As String, ByVal CurrAnim As Integer, ByVal TemplateType As Integer, ByVal LineOfGroup As Integer) As Boolean
            If DebugOutput > 3 Then WriteDebug("ReadAnimVarOption", 1, "Optionstring: " & OptionString & " CurrAnim: " & Str(CurrAnim) & " TemplateType:" & Str(TemplateType), "")

            ' The inverted flag is written to the next free slot before it is known whether the
            ' entry is kept; the slot is only claimed by the increment further down.
            AnimAVinvers(iAnimAV) = (Left(OptionString, 1) = "I")
            Dim AinvVar As Integer, i As Integer, j As Integer, ColumnEnd() As String, AVname As String = OptionString, nTrue As Boolean
            If AnimAVinvers(iAnimAV) Then AVname = Mid(OptionString, 2)
            If AnimType(CurrAnim) <> "fu" OrElse Not (LCase(AVname) = "banimationdriven" Or LCase(AVname) = "bhumanoidfootikenable") Then  'ignore some Furniture variables
                If Not AllAVread Then
                    ' The file holds three sections, each headed by a line whose second ";" field
                    ' is its entry count. Counts 4,2,3 give first indices 1,6,9. A zero count
                    ' returns False before AllAVread is set, so the next call reads the file
                    ' again.
                    AllAV = ReadAFile(AllAVfile)        'Read the AVfile
                    i = 0                'extract the values into 3 (stages) parts
                    For j = 0 To 2
                        AllAVfirst(j) = i + 1
                        ColumnEnd = Split(AllAV(i), ";")
                        AllAVnum(j) = CInt(ColumnEnd(1))
                        If AllAVnum(j) = 0 Then Return False
                        i += AllAVnum(j) + 1
                    Next
                    AllAVread = True
                End If
                AinvVar = 9999
                Dim AVlower As String = LCase(AVname)
                For j = 0 To AllAVnum(TemplateType) - 1
                    If AVlower = LCase(AllAV(AllAVfirst(TemplateType) + j)) Then
                        AinvVar = j
                        j = 9999
                    End If
                Next
                If AinvVar = 9999 Then
                    For j = 0 To AnzAnimVars(TemplateType) - 1
                        If AVlower = LCase(AnimVarName(j, TemplateType)) Then
                            AinvVar = -1 - j
                            j = 9999
                        End If
                    Next
                    If AinvVar = 9999 Then                    'new 
                        AnimVarName(AnzAnimVars(TemplateType), TemplateType) = AVname
                        AnimVarType(AnzAnimVars(TemplateType), TemplateType) = "BOOL"      'type
                        AnimVarValue(AnzAnimVars(TemplateType), TemplateType) = "0"        'equal default value
                        AnzAnimVars(TemplateType) += 1
                        AinvVar = -AnzAnimVars(TemplateType)
                    End If
                End If
                ' A variable already set on this animation, or on the group's first line when
                ' LineOfGroup > 1, is not added twice.
                Dim ngleicher As Boolean = False      'check if variable were set before
                For i = 0 To AnimNumAV(CurrAnim) - 1
                    If AnimAVid(AnimAV(CurrAnim) + i) = AinvVar Then
                        ngleicher = True
                    End If
                Next
                If LineOfGroup > 1 Then
                    For i = 0 To AnimNumAV(CurrAnim - LineOfGroup + 1) - 1
                        If AnimAVid(AnimAV(CurrAnim - LineOfGroup + 1) + i) = AinvVar Then
                            ngleicher = True
                        End If
                    Next
                End If
                If Not ngleicher Then
                    AnimAVid(iAnimAV) = AinvVar
                    iAnimAV += 1
                    AnimNumAV(CurrAnim) += 1
                End If
            End If
            ' At most five variables per animation; a sixth makes GetOptions raise 2010.
            nTrue = (AnimNumAV(CurrAnim) <= 5)
            If DebugOutput > 3 Then WriteDebug("ReadAnimVarOption", 0, "    Return:" & Str(nTrue), "")
            Return nTrue
        End Function
        Public Shared Function Has_Option(ByVal AnimOption As ULong, ByVal CheckOption As String) As Boolean
            If DebugOutput > 3 Then WriteDebug("Has_Option", 1, "AnimOption: " & Str(AnimOption) & " CheckOption: " & CheckOption, "")
            ' Template mode resolves CheckOption against Options plus Paras: "F" yields bit 15,
            ' and an unknown name raises 2015 rather than returning False.
            Dim OptFind As Boolean = (AnimOption And GetOptions(CheckOption, AnimListFile, is_template)) <> 0
            If DebugOutput > 3 Then WriteDebug("Has_Option", 0, "    Return: " & Str(OptFind), "")
            Return OptFind
        End Function

    End Class   ' End FNIScommon Class

End Module
