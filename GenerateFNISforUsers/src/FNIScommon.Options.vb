Partial Module FNIScommon1

    Partial Public Class FNIScommon
        'AE/AV data 

        'Anim data 

        Public Shared Function GetOptions(OptionString As String, CurFile As String, Filetype As Integer) As ULong       'decode option string into integer
            Dim OptionList() As String = {"a", "h", "Tn", "B", "o", "k", "st", "bsa", "D", "T", "ac", "ac0", "ac1", "AV", "md"}
            Dim OptionList2() As String = {"F", "L", "h+", "h-", "o+", "o-", "mdz"}
            Dim OptList() As String        'List of valid Options
            Dim Optionvalue As ULong           'return value

            Dim OKOption, OKAnimVar As Boolean     'find value and check 
            Dim TempDuration As String
            Dim TempVal, Optionsplit(), Timesplit() As String
            If DebugOutput > 3 Then
                If WriteDebug("GetOptions", 1, "Optionstring: " & OptionString & " Currentline:" & Str(CurrentLine), "") Then Stop
            End If
            ' Both lists together give 22 options, bits 0 to 21. Reordering either list shifts
            ' every flag value already stored in AnimOption.
            If Filetype = is_template Or Filetype = is_definition Then             'FNIS.txt/FNISdefault
                OptList = Split(Join(OptionList, "/") & "/" & Join(OptionList2, "/"), "/")       'all FNIS.txt options (old+new)
            Else                                 'default.txt (old ones only)
                OptList = OptionList
            End If


            If Filetype = is_definition Then        'defaultFNIS.txt
                For OptionIndex = 0 To UBound(OptList)              'Loop through Options to find 
                    If OptionString = OptList(OptionIndex) Then
                        ' The bit is the option's position in the combined list, so "a" is 1, "F"
                        ' (index 15) is 2^15 and "mdz" is 2^21. An unknown option gives 0 without
                        ' an error.
                        Return 2 ^ OptionIndex
                    End If
                Next
                Return 0

            Else

                Optionsplit = Split(OptionString, ",")         'Check input OptionString for Options
                Optionvalue = 0                           'if old string format - set duration for version 4-5 to 9.8765 
                ' Options are read left to right, so a trigger time of "D" takes the duration of
                ' the last D option before it in the same string. Before any D it stays 9.8765.
                TempDuration = "9.8765"
                For i = 0 To UBound(Optionsplit)              'Loop through Options to find 
                    OKOption = False
                    OKAnimVar = True
                    TempVal = Left(Optionsplit(i), 1)       'leftmost character
                    ' With Filetype -1, trigger and AV suffixes are not parsed, so "T..." or
                    ' "AV..." with a suffix matches nothing and raises 2015.
                    If TempVal = "T" And Optionsplit(i) <> "Tn" And Filetype <> is_template Then     'read Animation event timings
                        OKAnimVar = ReadTriggerOption(Mid(Optionsplit(i), 2), TempDuration, Filetype)    'Read possible triggers 7.2
                        Optionsplit(i) = "T"
                    End If

                    If Left(Optionsplit(i), 2) = "AV" And Len(Optionsplit(i)) > 2 And Filetype <> is_template Then   'read Animation Variables
                        OKAnimVar = OKAnimVar And ReadAnimVarOption(Mid(Optionsplit(i), 3), AnzAnim, Filetype, iSline + 1)    'Read possible animation variables
                        Optionsplit(i) = "AV"
                    End If

                    For i1 = 0 To UBound(OptList)              'Loop through Options to find 
                        ' B and D carry their time as a suffix, e.g. "B1.5" or "D3.0", so they
                        ' match on the first character alone. Every other option must match
                        ' exactly.
                        If Optionsplit(i) = OptList(i1) Or (TempVal = "B" And OptList(i1) = "B") Or (TempVal = "D" And OptList(i1) = "D") Then         'Found it
                            OKOption = True
                            Optionvalue = Optionvalue Or CULng(2 ^ i1)        'add value
                            If Filetype <> is_template Then
                                If OptList(i1) = "B" Or OptList(i1) = "D" Then        'new 5.0 timing structure
                                    OptionTime = Mid(Optionsplit(i), 2)             'if B option, then save Duration for sunsequent AV's and check that it is OK
                                    If OptList(i1) = "D" Then    'set duration for v4-5 if D
                                        TempDuration = OptionTime
                                    End If
                                    Timesplit = Split(OptionTime, ".")            'only numbers and one "."
                                    ' A time needs exactly one "." with digits around it: "1.5"
                                    ' joins to "15" and passes, while "2" or "1.2.3" fail. Setting
                                    ' i1 to 999 ends the search with OKOption still False.
                                    If UBound(Timesplit) <> 1 Or Not IsNumeric(Join(Timesplit, "")) Then
                                        OKOption = False
                                        i1 = 999                                'fatal error - abort checkoption routine
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If OKOption = False Or OKAnimVar = False Then           'no need to check rest of options-pointless
                        If Filetype <> is_template Then
                            ErrString = Str(CurrentLine + 1) & " (" & CurFile & "):  " & Optionsplit(i)
                        Else         'FNISregexlist
                            ErrString = Str(CurrentLine) & " (" & CurFile & "):  " & Optionsplit(i)
                        End If
                        ' Err.Raise leaves the function, so only the first bad option of a line is
                        ' reported. The regex list reports CurrentLine as is, the others one
                        ' higher.
                        If Filetype = is_template Then Err.Raise(2015) Else Err.Raise(2010)
                    End If
                Next
                If DebugOutput > 3 Then
                    If WriteDebug("GetOptions", 0, "    Return:" & Optionvalue.ToString("X3") & " (mdz,o-,o+,h- // h+,L,F,md // AV,ac,T,D // bsa,st,k,o // B,Tn,h,a)", "") Then Stop
                End If
                Return Optionvalue
            End If
        End Function
        Public Shared Function ReadTriggerOption(OptionString As String, duration As String, TemplateType As Integer) As Boolean   'decode trigger options
            Dim TempTriggerName As String
            Dim TempTriggerIndex As Integer
            Dim TempFields() As String
            Dim TempVal() As String
            Dim OKTrigger As Boolean
            If DebugOutput > 3 Then
                If WriteDebug("ReadTriggerOption", 1, "Optionstring: " & OptionString & " TemplateType:" & Str(TemplateType), "") Then Stop
            End If
            OKTrigger = False
            ReadAllAEfile()
            TempFields = Split(OptionString, "/")
            ' The option must be exactly "name/time". Any other number of "/" returns False.
            If UBound(TempFields) = 1 Then       'correct format of AE/Time
                TempTriggerIndex = 9999
                TempTriggerName = LCase(TempFields(0))
                For i = 0 To AllAEnum(TemplateType) - 1      'loop through AE names
                    If TempTriggerName = LCase(AllAE(AllAEfirst(TemplateType) + i)) Then         'found it
                        TempTriggerIndex = i
                        i = 9999
                    End If
                Next
                If TempTriggerIndex = 9999 Then       'no AE match, check for additional AE
                    For i = 0 To CustomAEnum(TemplateType) - 1
                        If TempTriggerName = LCase(CustomAE(TemplateType, i)) Then         'found it
                            ' Custom events are stored as negative indices, -1 - i, so the first
                            ' custom one is -1 and standard events keep 0 and up. Lookups ignore
                            ' case, but a new custom name keeps its spelling.
                            TempTriggerIndex = -1 - i
                            i = 9999
                        End If
                    Next
                    If TempTriggerIndex = 9999 Then    'add new custom AE
                        CustomAE(TemplateType, CustomAEnum(TemplateType)) = TempFields(0)
                        CustomAEnum(TemplateType) += 1
                        TempTriggerIndex = -CustomAEnum(TemplateType)
                    End If
                End If

                If TempFields(1) = "D" Then TempFields(1) = duration

                TempVal = Split(TempFields(1), ".")            'only numbers and one "." available
                If UBound(TempVal) = 1 And IsNumeric(Join(TempVal, "")) Then
                    AnimAEEvent(iAnimAEET) = TempTriggerIndex       'store AE index
                    AnimAETime(iAnimAEET) = TempFields(1)      'store AE activation time
                    iAnimAEET += 1       'next place for AE/AV
                    ' This counts against AnzAnim, the current line, not a passed parameter.
                    AnimNumAE(AnzAnim) += 1
                    OKTrigger = True            'all OK
                End If
            End If
            If DebugOutput > 3 Then
                If WriteDebug("ReadTriggerOption", 0, "    Return:" & Str(OKTrigger), "") Then Stop
            End If
            Return OKTrigger
        End Function

        Public Shared Function ReadAnimVarOption(OptionString As String, CurrAnim As Integer, TemplateType As Integer, LineOfGroup As Integer) As Boolean   'decode animation variable options
            If DebugOutput > 3 Then
                If WriteDebug("ReadAnimVarOption", 1, "Optionstring: " & OptionString & " CurrAnim: " & Str(CurrAnim) & " TemplateType:" & Str(TemplateType), "") Then Stop
            End If
            Dim TemPString As String
            Dim LowerString As String
            Dim TempVarIndex As Integer
            ' A leading "I" always marks inversion and is removed before lookup. The flag is
            ' written at iAnimAV before the entry is kept, so if the AV is dropped the next call
            ' overwrites it.
            AnimAVinvers(iAnimAV) = Left(OptionString, 1) = "I"   '7.6 Set "Inversion" Variable
            TemPString = OptionString
            If AnimAVinvers(iAnimAV) Then TemPString = Mid(OptionString, 2)  'get AV-name without "I" 
            ' For the fu template these two variables are skipped without being recorded, but the
            ' count limit below still applies.
            If Not (AnimType(CurrAnim) = "fu" AndAlso (LCase(TemPString) = "banimationdriven" Or LCase(TemPString) = "bhumanoidfootikenable")) Then

                If Not AllAVread Then
                    AllAV = ReadAFile(AllAVfile)
                    Dim iPointer = 0
                    For i = 0 To 2
                        AllAVfirst(i) = iPointer + 1
                        Dim TempFields = Split(AllAV(iPointer), ";")
                        AllAVnum(i) = CInt(TempFields(1))
                        If AllAVnum(i) = 0 Then Return False
                        iPointer += AllAVnum(i) + 1
                    Next
                    AllAVread = True
                End If

                TempVarIndex = 9999 'find AV index
                LowerString = LCase(TemPString)
                For i = 0 To AllAVnum(TemplateType) - 1 'loop through AV names
                    If LowerString = LCase(AllAV(AllAVfirst(TemplateType) + i)) Then 'found it
                        TempVarIndex = i
                        i = 9999
                    End If
                Next
                If TempVarIndex = 9999 Then 'no AV match, check for additional AV
                    For j = 0 To AnzAnimVars(TemplateType) - 1               'loop through Custom vars
                        If LowerString = LCase(AnimVarName(j, TemplateType)) Then                         'found it
                            ' Custom variables use the same negative encoding as custom events.
                            ' This table is indexed (variable, template), the reverse of CustomAE.
                            TempVarIndex = -1 - j
                            j = 9999
                        End If
                    Next
                    If TempVarIndex = 9999 Then       'no match, add it
                        AnimVarName(AnzAnimVars(TemplateType), TemplateType) = TemPString       'store var name
                        AnimVarType(AnzAnimVars(TemplateType), TemplateType) = "BOOL"       'Custom variables are boolean
                        AnimVarValue(AnzAnimVars(TemplateType), TemplateType) = "0"
                        AnzAnimVars(TemplateType) += 1                                     'increment custom variable pointer
                        TempVarIndex = -AnzAnimVars(TemplateType)
                    End If
                End If
                ' A line's entries must be contiguous in AnimAVid from AnimAV(CurrAnim), since
                ' only that range is searched. A repeat is dropped without error, and only a
                ' repeat of the group's first line is logged.
                Dim TempOK As Boolean = False           'check if AV is unique: no double AV in same line and same AV as prev line
                For i = 0 To AnimNumAV(CurrAnim) - 1                           'check current line
                    If AnimAVid(AnimAV(CurrAnim) + i) = TempVarIndex Then TempOK = True
                Next
                If LineOfGroup > 1 Then
                    ' CurrAnim - LineOfGroup + 1 is the group's first line. With LineOfGroup 1
                    ' that is the current line itself, so it is skipped.
                    For i = 0 To AnimNumAV(CurrAnim - LineOfGroup + 1) - 1                           'check header?
                        If AnimAVid(AnimAV(CurrAnim - LineOfGroup + 1) + i) = TempVarIndex Then
                            TempOK = True
                            LogOutput("Same AV" & Str(TempVarIndex) & " " & OptionString & " already in header. +-Anim:" & Str(CurrAnim), False, True)
                        End If
                    Next
                End If

                If Not TempOK Then
                    AnimAVid(iAnimAV) = TempVarIndex
                    iAnimAV += 1
                    AnimNumAV(CurrAnim) += 1
                End If
            End If
            ' More than five AVs on one line returns False, and GetOptions raises 2010 for it.
            Dim OKAV As Boolean = (AnimNumAV(CurrAnim) <= 5)
            If DebugOutput > 3 Then
                If WriteDebug("ReadAnimVarOption", 0, "    Return:" & Str(OKAV), "") Then Stop
            End If
            Return OKAV
        End Function

        Public Shared Function Has_Option(AnimOption As ULong, CheckOption As String) As Boolean
            If DebugOutput > 3 Then
                If WriteDebug("Has_Option", 1, "AnimOption: " & Str(AnimOption) & " CheckOption: " & CheckOption, "") Then Stop
            End If
            ' Filetype -1 uses the full list and skips time and suffix parsing. An unknown
            ' CheckOption raises 2015, and several comma-separated options return True if any one
            ' is set.
            Has_Option = (AnimOption And GetOptions(CheckOption, AnimListFile, is_template)) <> 0
            If DebugOutput > 3 Then
                If WriteDebug("Has_Option", 0, "    Return: " & Str(Has_Option), "") Then Stop
            End If
        End Function

    End Class
End Module
