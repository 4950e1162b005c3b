' Shared helpers used while reading animation lists and writing behavior output. Check_MRD checks
' motion and rotation data lines and stores them as MRD_Data records. Finish_Multiline closes an
' sg, fug or chg group by setting options on the members and filling one extra group entry at
' index AnzAnim. CRC32_Tab_Init must fill crc_tab32 before either CRC32_Calc overload runs.
' WriteError, WriteWarning and LogOutput send messages to the text box and the log file, using
' texts that Read_LanguagFile loads into tErr, tWarn and the related arrays; FinishSub closes the
' log after the final directory listing.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Partial Module FNIScommon1

    Partial Public Class FNIScommon

#Region "Common procedures"


        ' ############################
        ' ### Check_MRD          ###
        ' ############################
        Public Shared Function Check_MRD(ByVal isMD As Boolean, ByVal currAnim As Integer, ByVal params() As String, ByVal whichBehavior As Integer, ByVal clipgenName As String) As Boolean
            '
            If DebugOutput > 3 Then WriteDebug("Check_MRD", 1, "isMD: " & Str(isMD) & " currAnim: " & Str(currAnim), "")

            ' Checks one MD line (a time plus three values) or one MR line (a time plus an angle,
            ' or a time plus four values) for animation currAnim. When the line passes, it is
            ' appended to MRD_DataListONE. MRD_LastAnim, MRD_LastIsMD and MRD_LastTime keep the
            ' order across calls: an animation's data must start with MD lines, all its MD lines
            ' come before its MR lines, and times rise strictly within each kind. Any violation
            ' returns False and adds no record.
            Dim isOK As Boolean
            Dim param As Single
            Dim i As Integer
            Dim firstCurrentTime As Boolean
            ' Stays the caller's array unless a two-field MR line is converted to five fields
            ' below; the stored record gets this array.
            Dim temp_params() As String = params
            '
            If currAnim < 0 Then isOK = False : GoTo getout

            ' UBound 3 means four fields for MD. MR accepts two fields (time, angle in degrees) or
            ' five (time and four rotation components).
            If isMD And UBound(params) <> 3 Then isOK = False : GoTo getout
            If Not isMD And UBound(params) <> 1 And UBound(params) <> 4 Then isOK = False : GoTo getout

            ' A new animation must begin with MD. A last time of -0.01 lets a first time of 0 pass
            ' the strictly-increasing test.
            If currAnim <> MRD_LastAnim Then
                If Not isMD Then isOK = False : GoTo getout
                MRD_LastTime = -0.01
            Else
                ' Within one animation, MD may not follow MR. Switching from MD to MR resets the
                ' time, so MR times run their own increasing series that may start again at 0.
                If isMD And Not MRD_LastIsMD Then isOK = False : GoTo getout
                If Not isMD And MRD_LastIsMD Then
                    ' the previous was a MD while the current one is MR
                    MRD_LastTime = -0.01
                End If
            End If
            '
            firstCurrentTime = currAnim <> MRD_LastAnim

            ' The ordering state is updated before the values are parsed, so a line that fails
            ' below still counts as the last one seen.
            MRD_LastAnim = currAnim : MRD_LastIsMD = isMD
            If isMD Then MRD_LastTimeS = params(0)

            For i = 0 To UBound(params)
                Try
                    ' Parsed with the invariant culture, so "0.5" reads the same under any system
                    ' locale. Any field that cannot be parsed rejects the whole line.
                    param = Single.Parse(params(i), Globalization.CultureInfo.InvariantCulture)
                Catch
                    isOK = False : GoTo getout
                End Try

                If i = 0 Then
                    ' Field 0 is the time. Example: MD times 0 and 0.5 pass, but a following 0.5
                    ' fails because it is not greater than the stored 0.5.
                    If param <= MRD_LastTime Then isOK = False : GoTo getout
                    MRD_LastTime = param

                Else
                    ' For MD, only field 3 is examined. A value above 1.0 adds the mdz option once
                    ' per animation, and for type "b" animations it also sets the animation
                    ' variable through ReadAnimVarOption.
                    If isMD Then
                        ' MD
                        If i = 3 And param > 1.0 AndAlso Not Has_Option(AnimOption(currAnim), "mdz") Then
                            AnimOption(currAnim) = AnimOption(currAnim) Or mdz_option
                            If AnimType(currAnim) = "b" Then
                                ' Set IbHumanoidFootIKEnable to false if not already set
                                ReadAnimVarOption("IbHumanoidFootIKEnable", currAnim, whichBehavior, iSline)
                            End If
                        End If
                    Else
                        ' MR
                        If (UBound(params) = 4 And Math.Abs(param) > 1.0) Or (UBound(params) = 1 And Math.Abs(param) > 180.0) Then
                            ' Five-field values must lie within -1..1 and a single angle within
                            ' -180..180 degrees. Only fields 1 and up are checked.
                            isOK = False : GoTo getout
                        End If

                        ' A two-field MR line becomes five fields: time, 0, 0, sin(a/2), cos(a/2),
                        ' with a in degrees, since PI*a/360 is half the angle in radians. Example:
                        ' 90 gives "0.707107" and "0.707107"; 180 gives "1.000000" and "0.000000".
                        ' The loop runs only once more for this form, so the conversion happens
                        ' once.
                        If UBound(params) = 1 Then
                            Dim workParam(4) As String
                            workParam(0) = params(0)
                            workParam(1) = "0"
                            workParam(2) = "0"
                            workParam(3) = (Math.Sin(Math.PI * param / 360)).ToString("F6", Globalization.CultureInfo.InvariantCulture)
                            workParam(4) = (Math.Cos(Math.PI * param / 360)).ToString("F6", Globalization.CultureInfo.InvariantCulture)
                            temp_params = workParam
                        End If
                    End If
                End If
            Next

            ' An empty name defaults to the mod's name, an underscore, and the animation file name
            ' without its last four characters. Example: mod "XY" and file "walk.hkx" give
            ' "XY_walk".
            If clipgenName = "" Then
                clipgenName = MyMod(AnimMod(currAnim)) & "_" & Left(AnimFile(currAnim), Len(AnimFile(currAnim)) - 4)
            End If

            Dim MRD_rec As New MRD_Data
            With MRD_rec
                .isMD = isMD
                .currAnim = currAnim
                ' The checksum is taken of the lower-cased file name, so names that differ only in
                ' letter case give the same value.
                .anim_crc32 = CRC32_Calc(LCase(AnimFile(currAnim)))
                .modId = AnimMod(currAnim)
                .BOId = MyBO
                .clipGenName = clipgenName
                ' True only for the first line of a new animation; MRD_Filter.match uses it to
                ' pick one record per animation.
                .firstOfBlock = firstCurrentTime
                .params = temp_params
            End With
            MRD_DataListONE.Add(MRD_rec)


            If DebugOutput > 3 Then WriteDebug("Check_MRD", 0, "", "")

            isOK = True

getout:
            Return isOK

        End Function


        ' ############################
        ' ### Finish_Multiline     ###
        ' ############################
        Public Shared Sub Finish_Multiline(ByVal IsOptimized As Boolean, ByVal groupType As Integer)
            '
            ' groupType {1=sg, 2=fug, 3=chg}
            '
            Dim i, n, k, m, firstidx As Integer
            ' Runs once the last member of a group has been read; the members are entries firstidx
            ' to AnzAnim-1. It checks the member count, sets the h, o+, o- and related options on
            ' the members, then fills entry AnzAnim as the group line and counts it.
            Dim notDone, doIt, smallerList, found As Boolean

            If DebugOutput > 3 Then WriteDebug("Finish_Multiline", 1, "X1: " & Str(1) & " X2: " & Str(2), "")

            ' sg needs at least two members, fug at least three with option "a" on both the first
            ' and the last, and chg exactly four. Otherwise error 2025 or 2028 is raised with
            ' ErrInt set to the previous input line. Example: an sg group starting at index 10
            ' with AnzAnim 11 has one member and fails.
            If groupType = 1 Then
                firstidx = AnimSfirst(Anz_sG)
                If AnzAnim < firstidx + 2 Then ErrInt = CurrentLine - 1 : Err.Raise(2025)

            ElseIf groupType = 2 Then
                firstidx = AnimFufirst(Anz_fuG)
                If AnzAnim < firstidx + 3 Or (Not (Has_Option(AnimOption(firstidx), "a") And Has_Option(AnimOption(AnzAnim - 1), "a"))) Then ErrInt = CurrentLine - 1 : Err.Raise(2028)

            ElseIf groupType = 3 Then
                firstidx = AnimChfirst(Anz_chG)
                If AnzAnim <> firstidx + 4 Then ErrInt = CurrentLine - 1 : Err.Raise(2028)

            End If
            Dim lastIdx As Integer = AnzAnim - 1

            Dim behavior As Integer = AnimBehavior(lastIdx)
            ' L_option marks the final member. The behavior is taken from this member and is used
            ' later to compare object names.
            AnimOption(lastIdx) = AnimOption(lastIdx) Or L_option         ' flag last anim

            ' Example with three members where only the second has "h": the first and third get
            ' both h- and h+. If none has "h", the first gets h- and the last h+. If all have it,
            ' nothing changes.
            If MyBO = 0 Then
                ' if no animation has "h" then put the "h-" option on the first and the "h+" option on the
                ' last animation of the group
                k = 0
                For i = firstidx To lastIdx
                    If Has_Option(AnimOption(i), "h") Then k = k + 1
                Next

                If k = 0 Then
                    AnimOption(firstidx) = AnimOption(firstidx) Or hminus_option
                    AnimOption(lastIdx) = AnimOption(lastIdx) Or hplus_option
                ElseIf k <> lastIdx - firstidx + 1 Then
                    ' if the group has at least one "h", then add h- and h+ for anims missing the "h"
                    For i = firstidx To lastIdx
                        If Not Has_Option(AnimOption(i), "h") Then
                            AnimOption(i) = AnimOption(i) Or hminus_option Or hplus_option
                        End If
                    Next
                End If
            End If

            ' The object handling below applies to sg and fug only; chg goes to the Else branch at
            ' the end. doIt stays True only if every member has the same count and the same AOList
            ' entries, in the same order, as the first member.
            If groupType <> 3 Then
                doIt = True
                For i = firstidx + 1 To lastIdx
                    If nAO(i) <> nAO(firstidx) Then
                        doIt = False
                    Else
                        For n = 0 To nAO(firstidx) - 1
                            If AOList(firstAO(firstidx) + n) <> AOList(firstAO(i) + n) Then doIt = False
                        Next
                    End If
                Next
                If doIt Then
                    ' case-A: AOList are all equal.
                    If nAO(firstidx) > 0 Then
                        ' Identical lists are attached once by the first member and removed once
                        ' by the last, unless the last has "st". Members without objects get no o
                        ' options.
                        AnimOption(firstidx) = AnimOption(firstidx) Or oplus_option
                        If Not Has_Option(AnimOption(lastIdx), "st") Then AnimOption(lastIdx) = AnimOption(lastIdx) Or ominus_option
                    End If
                Else
                    ' case-B: at least 1 AOList is different.
                    If Not IsOptimized Then
                        ' if not optimized then add oplus/ominus options for every animation
                        For i = firstidx To lastIdx
                            ' Without optimization, each member that has objects attaches them,
                            ' and each member removes them afterwards, except a last member with
                            ' "st".
                            If nAO(i) > 0 Then AnimOption(i) = AnimOption(i) Or oplus_option
                            If i <> lastIdx Or Not Has_Option(AnimOption(lastIdx), "st") Then AnimOption(i) = AnimOption(i) Or ominus_option
                        Next

                    Else
                        ' if optimized add oplus/ominus options when needed
                        Dim AO_orig(20), AO_new(20) As Boolean
                        ' AO_orig and AO_new have 21 slots, so this path handles at most 21
                        ' objects per member. The last member removes its objects unless it has
                        ' "st". notDone starts True so that the first member keeps its full list.
                        If nAO(lastIdx) > 0 And Not Has_Option(AnimOption(lastIdx), "st") Then AnimOption(lastIdx) = AnimOption(lastIdx) Or ominus_option
                        notDone = True
                        For i = firstidx To lastIdx
                            If nAO(i) > 0 Then
                                For n = 0 To nAO(i) - 1
                                    ' AO_orig(n) is True when object n does not appear in the
                                    ' previous member's list; for the first member every object
                                    ' counts as new.
                                    AO_orig(n) = True                 ' compare with the previous animation
                                    If i <> firstidx Then
                                        For k = 0 To nAO(i - 1) - 1
                                            If AOList(firstAO(i) + n) = AOList(firstAO(i - 1) + k) Then AO_orig(n) = False
                                        Next
                                    End If
                                    ' AO_new(n) is True when object n is not carried on into the
                                    ' next member. AO_new(0) then ends True when any is, so this
                                    ' member needs ominus. A last member with "st" keeps its objects.
                                    AO_new(n) = True              ' compare with the next animation
                                    If i <> lastIdx Then
                                        For k = 0 To nAO(i + 1) - 1
                                            If AOList(firstAO(i) + n) = AOList(firstAO(i + 1) + k) Then AO_new(n) = False
                                        Next
                                    ElseIf Has_Option(AnimOption(i), "st") Then
                                        AO_new(n) = False
                                    End If
                                Next
                                For n = 1 To nAO(i) - 1
                                    If AO_new(n) Then AO_new(0) = True
                                Next
                                ' notDone is False when the previous member did not remove its
                                ' objects, so they stay attached. This member's list is then
                                ' compacted in place to the objects that are new to it. Example:
                                ' previous {A,B} is kept and this member has {A,B,C}, so the list
                                ' becomes {C} and nAO becomes 1.
                                If Not notDone Then
                                    k = 0
                                    For n = 0 To nAO(i) - 1
                                        If AO_orig(n) = True Then
                                            If n > k Then AOList(firstAO(i) + k) = AOList(firstAO(i) + n)
                                            k = k + 1
                                        End If
                                    Next
                                    nAO(i) = k
                                End If
                                '
                                If nAO(i) > 0 Then AnimOption(i) = AnimOption(i) Or oplus_option
                                If AO_new(0) Then AnimOption(i) = AnimOption(i) Or ominus_option
                                ' Carries this member's removal state to the next member that has
                                ' objects; members without objects leave it unchanged.
                                notDone = AO_new(0)
                                '
                            End If
                        Next

                        ' now remove obsolete objects completely or partially
                        For i = lastIdx To firstidx + 1 Step -1
                            ' Second pass, from the last member back. smallerList ends True only
                            ' when every object of the previous member also appears in this one; a
                            ' shorter list fails at once. Setting n to nAO(i), which is at least
                            ' nAO(i-1) in this branch, ends the search loop early.
                            smallerList = True
                            If nAO(i) < nAO(i - 1) Then
                                smallerList = False
                            Else
                                For n = 0 To nAO(i - 1) - 1           ' search the object of INDEX "n" of the previous animation
                                    found = False
                                    For k = 0 To nAO(i) - 1
                                        If AOList(firstAO(i) + k) = AOList(firstAO(i - 1) + n) Then found = True
                                    Next
                                    If Not found Then smallerList = False : n = nAO(i)   ' <-- force break
                                Next
                            End If
                            ' For a superset, objects whose AnimObject name in the group's
                            ' behavior matches one of the previous member's are dropped, and the
                            ' rest keep their order. Example: previous {A} and this {A,B} leaves
                            ' {B}. In every other case this member gets o- instead.
                            If smallerList Then
                                ' keep only the objects not used by the previous animation
                                k = 0
                                For n = 0 To nAO(i) - 1
                                    doIt = True
                                    For m = 0 To nAO(i - 1) - 1
                                        If AnimObject(behavior, AOList(firstAO(i) + n)) = AnimObject(behavior, AOList(firstAO(i - 1) + m)) Then doIt = False
                                    Next
                                    If doIt Then AOList(firstAO(i) + k) = AOList(firstAO(i) + n) : k = k + 1
                                Next
                                nAO(i) = k
                            Else
                                ' this animation remove obsolete objects completely
                                AnimOption(i) = AnimOption(i) Or ominus_option
                            End If
                            '
                            If nAO(i) > 0 Then AnimOption(i) = AnimOption(i) Or oplus_option
                        Next
                    End If
                End If

                ' The group line sits at index AnzAnim. For sg it takes the first member's event,
                ' and that member is renamed: event "Sit" becomes group "Sit" and member
                ' "Sit_REENTER". For fug it gets the last member's event plus "_DONE".
                If groupType = 1 Then
                    ' build the "Start" animation line
                    AnimType(AnzAnim) = "sg" : AnimEvent(AnzAnim) = AnimEvent(firstidx)
                    AnimEvent(firstidx) = AnimEvent(firstidx) & "_REENTER"
                ElseIf groupType = 2 Then
                    ' build the "Fu" animation line
                    AnimType(AnzAnim) = "fug" : AnimEvent(AnzAnim) = AnimEvent(lastIdx) & "_DONE"
                End If
                AnimFile(AnzAnim) = "" : AnimOption(AnzAnim) = 0

                ' Apply "mdz" action
                Dim final_mdz As Boolean
                ' mdz is cleared on every member that has it; Xor acts as a clear because the flag
                ' is known to be set. It is then set once on the group line.
                For i = firstidx To lastIdx
                    If Has_Option(AnimOption(i), "mdz") Then
                        AnimOption(i) = AnimOption(i) Xor mdz_option
                        final_mdz = True
                    End If
                Next
                If final_mdz Then AnimOption(AnzAnim) = AnimOption(AnzAnim) Or mdz_option

                ' The group line starts a new AV range at iAnimAV with the first member's count.
                ' If the first member has "AV", its ids are copied into new slots at the end of
                ' AnimAVid and moved to the group line, and the member's count becomes 0. Example:
                ' iAnimAV 40 and a first member with 2 ids fill slots 40 and 41, leaving iAnimAV
                ' at 42.
                AnimAV(AnzAnim) = iAnimAV : AnimNumAV(AnzAnim) = AnimNumAV(firstidx)
                If Has_Option(AnimOption(firstidx), "AV") Then
                    AnimOption(AnzAnim) = AnimOption(AnzAnim) Or AV_option
                    AnimOption(firstidx) = AnimOption(firstidx) Xor AV_option
                    For n = 0 To AnimNumAV(AnzAnim) - 1
                        AnimAVid(iAnimAV) = AnimAVid(AnimAV(firstidx) + n) : iAnimAV = iAnimAV + 1
                    Next
                    AnimNumAV(firstidx) = 0
                    If final_mdz Then
                        ' Set IbHumanoidFootIKEnable to false if not already set
                        ReadAnimVarOption("IbHumanoidFootIKEnable", AnzAnim, behavior, iSline)
                    End If
                End If

                ' Only the first member decides: if it lacks "ac", any "ac" on the other members
                ' stays where it is.
                If Has_Option(AnimOption(firstidx), "ac") Then      ' set the common "ac" option
                    AnimOption(AnzAnim) = AnimOption(AnzAnim) Or ac_option   '   moving it from the group members
                    For i = firstidx To lastIdx
                        If Has_Option(AnimOption(i), "ac") Then AnimOption(i) = AnimOption(i) Xor ac_option
                    Next
                End If
            Else
                ' build the "chg" animation line
                AnimType(AnzAnim) = "chg" : AnimEvent(AnzAnim) = AnimEvent(firstidx)
                ' The chg group line takes the first member's event. If that member has "o", the
                ' group line gets o through Xor and shares the member's object range in AOList
                ' (same firstAO and nAO).
                If Has_Option(AnimOption(firstidx), "o") Then
                    AnimOption(AnzAnim) = AnimOption(AnzAnim) Xor o_option
                    firstAO(AnzAnim) = firstAO(firstidx)
                    nAO(AnzAnim) = nAO(firstidx)
                End If
            End If

            ' Counts the group line, so the next entry read goes after it.
            AnzAnim = AnzAnim + 1

            If DebugOutput > 3 Then WriteDebug("Finish_Multiline", 0, "", "")

        End Sub


        ' ############################
        ' ### ReadAllAEfile        ###
        ' ############################
        Public Shared Sub ReadAllAEfile()
            ' Reads the file only once, guarded by AllAEread. The file holds up to 16 blocks, each
            ' a header line "<behavior>;<count>" followed by count lines; AllAEfirst gets the
            ' index of a block's first entry line. Example: a header at 0 with count 3 gives first
            ' 1, and the next header is at 4. A count of 0 ends the scan.
            If AllAEread Then Exit Sub
            '
            AllAE = ReadAFile(AllAEfile)
            '
            Dim idx As Integer = 0
            For bhvIdx = 0 To 15
                AllAEfirst(bhvIdx) = idx + 1
                Dim workStr() As String = Split(AllAE(idx), ";")
                AllAEbehavior(bhvIdx) = workStr(0)
                AllAEnum(bhvIdx) = CInt(workStr(1))
                If AllAEnum(bhvIdx) = 0 Then Exit For
                idx = idx + AllAEnum(bhvIdx) + 1
            Next
            AllAEread = True
        End Sub


#End Region


#Region "CRC-32 functions (calculate checksum of filename)"


        ' ############################
        ' ### CRC32_Tab_Init       ###
        ' ############################
        Public Shared Sub CRC32_Tab_Init()
            ' Builds the 256-entry table for the reflected CRC-32 polynomial &HEDB88320. Each
            ' entry is its index shifted right eight times, xor-ing in the polynomial whenever the
            ' bit shifted out is 1. This must run before any CRC32_Calc call, because both
            ' overloads read crc_tab32.
            Dim temp, index, k As UInt32
            For index = 0 To 255

                temp = index
                For k = 0 To 7
                    If (temp And 1) <> 0 Then
                        temp = ((temp >> 1) Xor &HEDB88320UI)
                    Else
                        temp = temp >> 1
                    End If
                Next k
                crc_tab32(index) = temp
            Next index
        End Sub


        ' ############################
        ' ### CRC32_Calc           ###
        ' ############################
        Public Shared Function CRC32_Calc(ByVal input_string As String) As UInt32
            ' Table-driven CRC over each character's Asc code. The low byte of the running value
            ' xor the code selects a table entry, which is xor-ed into the value shifted right by
            ' 8. The value starts at 0 and is not inverted at the end, so an empty string gives 0.
            Dim index As Integer
            Dim lookup As Integer
            Dim char_array() As Char = input_string.ToCharArray
            Dim hh As Long

            CRC32_Calc = 0

            For index = 0 To UBound(char_array)
                lookup = Asc(char_array(index))
                hh = CRC32_Calc Xor lookup
                CRC32_Calc = (CRC32_Calc >> 8) Xor crc_tab32(hh And &HFFUI)
            Next index
        End Function


        ' #######################################################################
        ' ### like the preceding CRC32_Calc(ByVal input_string As String)     ###
        ' #######################################################################
        Public Shared Function CRC32_Calc(ByVal byte_array() As Byte, ByVal ubyte As Integer, ByVal obyte As Integer) As UInt32
            ' Same computation over byte_array(ubyte) through byte_array(obyte), with both bounds
            ' included. If ubyte is greater than obyte, the result is 0.
            Dim index As Integer
            Dim lookup As UInt32
            Dim hh As Long

            CRC32_Calc = 0

            For index = ubyte To obyte
                lookup = byte_array(index)
                hh = CRC32_Calc Xor lookup
                CRC32_Calc = (CRC32_Calc >> 8) Xor crc_tab32(hh And &HFFUI)
            Next index
        End Function

#End Region


#Region "Log and error functions"


        ' ############################
        ' ### WriteError           ###
        ' ############################
        Public Shared Sub WriteError()
            ' Turns the current Err into one line, "ERROR(n): text", sent to both the text box and
            ' the log. Numbers 2001 to 2029 (there is no 2018) build the text from localized tErr
            ' entries plus ErrString or the line number in ErrInt; any other number uses
            ' Err.Description. Nothing happens when Err.Number is 0.
            Dim errtx As String = ""
            If Err.Number <> 0 Then
                Select Case Err.Number

                    Case 2001
                        errtx = ErrString & " " & tErr(3) & " - " & tErr(17)
                    Case 2002
                        errtx = tErr(4) & Str(ErrInt) & ": " & tErr(5) & ": " & ErrString
                    Case 2003
                        errtx = tErr(4) & Str(ErrInt) & ": " & tErr(6) & ": " & ErrString
                    Case 2004
                        errtx = tErr(4) & Str(ErrInt) & ": " & tErr(7) & ": " & ErrString
                    Case 2005
                        errtx = tErr(4) & Str(ErrInt) & ": " & tErr(8) & ": " & ErrString
                    Case 2006
                        errtx = tErr(4) & Str(ErrInt) & ": " & tErr(9) & " ""<!-- $$ -->"" " & tErr(10) & "? " & ErrString
                    Case 2007
                        errtx = tErr(4) & Str(ErrInt) & ": " & tErr(11) & ": " & ErrString
                    Case 2008
                        errtx = tErr(4) & Str(ErrInt) & ": " & tErr(12) & ": " & ErrString
                    Case 2009
                        errtx = tErr(13) & ": " & ErrString
                    Case 2010
                        errtx = tErr(14) & ": " & ErrString
                    Case 2011
                        errtx = tErr(15) & " " & ErrString
                    Case 2012
                        errtx = tErr(16) & ": " & ErrString
                    Case 2013
                        errtx = ErrString & " moddrop users not supported (see FNIS instructions ""Piracy Precautions"")"
                    Case 2014
                        errtx = ErrString
                    Case 2015
                        errtx = tErr(19) & ":" & ErrString
                    Case 2016
                        errtx = tErr(20) & ":" & ErrString
                    Case 2017
                        errtx = tErr(21) & ":" & ErrString
                    Case 2019
                        errtx = tErr(1)
                    Case 2020
                        errtx = tErr(22) & ": " & ErrString
                    Case 2021
                        errtx = tErr(2)
                    Case 2022
                        errtx = tErr(23)
                    Case 2023
                        errtx = tErr(24)
                    Case 2024
                        errtx = tErr(25) & ":" & Str(ErrInt)
                    Case 2025
                        errtx = tErr(26) & ":" & Str(ErrInt)
                    Case 2026
                        errtx = tErr(27) & " " & ErrString
                    Case 2027
                        errtx = tErr(28)
                    Case 2028
                        errtx = tErr(29) & ":" & Str(ErrInt)
                    Case 2029
                        errtx = tErr(30) & ":" & ErrString

                    Case Else
                        errtx = Err.Description
                End Select

                LogOutput(vbCrLf & "ERROR(" & Format(Err.Number, "0") & "): " & errtx, True)

                With My.Computer.FileSystem
                    ' For any number above 2000, DummyStartFile is deleted if it exists. RetCode
                    ' records the error number.
                    If Err.Number > 2000 And .FileExists(DummyStartFile) Then .DeleteFile(DummyStartFile)
                End With

                RetCode = Err.Number

            End If
        End Sub


        ' ############################
        ' ### WriteWarning         ###
        ' ############################
        Public Shared Sub WriteWarning(ByVal Warning As String)
            '
            LogOutput(">>" & tWarn(1) & ": " & Warning & "<<", True)
            ' WarningCount counts every warning logged through here, including those from
            ' Check_hkx_type.
            WarningCount += 1
            '
        End Sub


        ' ############################
        ' ### LogOutput            ###
        ' ############################
        Public Shared Sub LogOutput(ByVal LogText As String, ByVal ToTextBox As Boolean, ByVal Optional Newline As Boolean = True)

            ' The text box and the log file are independent: with ToTextBox False the text goes
            ' only to the log, and nothing reaches the log unless LogOpen is True. With Newline
            ' False the text is appended without a line break and the box is not scrolled. Update
            ' repaints the box at once, before control returns to the message loop.
            If ToTextBox Then
                If Newline Then
                    Textbox.Text = Textbox.Text & LogText & vbCrLf
                    Textbox.SelectionStart = Textbox.Text.Length
                    Textbox.ScrollToCaret()
                Else
                    Textbox.Text = Textbox.Text & LogText
                End If
            End If

            If LogOpen Then
                If Newline Then
                    LogFile.WriteLine(LogText)
                Else
                    LogFile.Write(LogText)
                End If
            End If

            If ToTextBox Then Textbox.Update()
        End Sub


        ' ############################
        ' ### FinishSub            ###
        ' ############################
        Public Shared Sub FinishSub()
            '
            Display_Dirs(False)
            ' Display_Dirs ran first because its listing reaches the log only while LogOpen is
            ' True. The box then scrolls to the end and both files close. Setting LogOpen to False
            ' stops later LogOutput calls from writing to the closed log.
            Textbox.SelectionStart = Textbox.Text.Length
            Textbox.ScrollToCaret()
            If Not LogFile Is Nothing Then LogFile.Close()
            If BehaviorFile IsNot Nothing Then BehaviorFile.Close()

            LogOpen = False
            '
        End Sub


        ' ############################
        ' ### Check_hkx_type       ###
        ' ############################
        Public Shared Function Check_hkx_type(ByVal hkx_filename As String, ByVal Optional AlwaysTest As Boolean = False) As Integer
            ' Returns 1 and logs a warning when byte 16 of the file header is not 4 for
            ' SkyrimEdition 1, or not 8 for edition 2 and above. It returns 0 when checking is off
            ' (isHKX_COMPAT and AlwaysTest both False), for a missing file, for an XML file, when
            ' byte 0 is 30, or when the header matches.
            Check_hkx_type = 0
            '
            If Not (isHKX_COMPAT Or AlwaysTest) Then Exit Function
            '
            If My.Computer.FileSystem.FileExists(hkx_filename.ToUpperInvariant) Then
                Dim buf(17) As Byte
                Dim sk_file As FileStream = File.Open(hkx_filename, FileMode.Open)
                sk_file.Read(buf, 0, 17)

                sk_file.Close()
                If Left(System.Text.Encoding.ASCII.GetString(buf), 5) = "<?xml" Then Exit Function
                If buf(0) = 30 Then Exit Function
                '
                If SkyrimEdition = 1 And buf(16) <> 4 Or SkyrimEdition >= 2 And buf(16) <> 8 Then
                    ' Only the part of the path from position 20 on is shown in the
                    ' warning.
                    Dim xx As String = Mid(hkx_filename, 20)
                    ' Editions 2 and 3 add a suffix to the warning text; edition 1 adds none.
                    Dim SEstring As String = ""
                    If SkyrimEdition = 2 Then SEstring = " SE"
                    If SkyrimEdition = 3 Then SEstring = " VR"
                    WriteWarning(xx & " not Skyrim" & SEstring & " compatible")
                    Return 1
                End If
            End If
            '
        End Function


        ' ############################
        ' ### Check_all_hkx_files  ###
        ' ############################
        Public Shared Function Check_all_hkx_files(ByVal directory As String) As Integer
            '
            Dim warnings As Integer = 0
            ' Adds up the 0 or 1 results of Check_hkx_type over the .hkx files in directory. The
            ' directory must end with a separator, because file names are appended to it directly.
            If Not isHKX_COMPAT Then Return 0
            '
            If My.Computer.FileSystem.DirectoryExists(directory) Then
                Dim myList As List(Of String) = Read_Directory(directory, ".hkx")
                For Each element In myList
                    warnings += Check_hkx_type(directory & element)
                Next
            End If

            Return warnings
            '
        End Function


        ' ############################
        ' ### Display_Dirs         ###
        ' ############################
        Public Shared Sub Display_Dirs(ByVal atStart As Boolean)

            ' Runs only with FullLog. At the start it lists the working folder, the template, temp
            ' log, female, male, animation and behavior folders; at the end it lists only the temp
            ' log, female, male and behavior folders.
            If FullLog Then
                If atStart Then
                    List_Files(".\")
                    List_Files(PathToTemplate)
                    List_Files(PathToTempLog)
                    List_Files(PathToFemale)
                    List_Files(PathToMale)
                    List_Files(PathToAnimation)
                    List_Files("..\..\meshes\actors\character\animations\female\")
                    List_Files("..\..\meshes\actors\character\animations\male\")
                    List_Files(PathToBehavior)
                    '
                    If Not IsSteam Then LogOutput("Directory: .", False)
                Else
                    List_Files(PathToTempLog)
                    List_Files(PathToFemale)
                    List_Files(PathToMale)
                    List_Files(PathToBehavior)
                End If

            End If
        End Sub


        ' ############################
        ' ### List_Files           ###
        ' ############################
        Public Shared Sub List_Files(ByVal dir As String)
            ' dir must end with "\", and the name shown is the part before that trailing
            ' separator. Example: "..\x\behaviors\" splits into "..", "x", "behaviors", "" and
            ' logs "behaviors"; ".\" logs ".". Subfolders are listed first, then each file with
            ' its date, size and name, all to the log only.
            Dim Finfo As FileInfo
            Dim lenStr As String
            Dim workArr() As String

            With My.Computer.FileSystem
                workArr = Split(dir, "\")
                LogOutput("Directory: " & workArr(UBound(workArr) - 1), False)
                If .DirectoryExists(dir) Then
                    Dim diSrce As New IO.DirectoryInfo(dir)
                    For Each foundDir As IO.DirectoryInfo In diSrce.GetDirectories
                        LogOutput("                              <DIR>    " & foundDir.Name, False)
                    Next

                    For Each foundFile As IO.FileInfo In diSrce.GetFiles
                        If .FileExists(dir & foundFile.Name) Then
                            Finfo = .GetFileInfo(dir & foundFile.Name)
                            ' Example: a 7-character size string gets 9 leading spaces; strings of
                            ' 16 characters or more stay as they are.
                            lenStr = Format(Finfo.Length, " #,#0.")
                            ' Sizes are right-aligned to 16 characters.
                            If Len(lenStr) < 16 Then
                                lenStr = Left("                ", 16 - Len(lenStr)) & lenStr
                            End If
                            LogOutput(" " & Finfo.LastWriteTime & lenStr & "   " & foundFile.Name, False)
                        End If
                    Next
                End If
            End With
        End Sub


#End Region


#Region "Language subroutine"


        ' ############################
        ' ### Get_LanguageFiles    ###
        ' ############################
        Public Shared Sub Get_LanguageFiles(ByVal Languagebox As ComboBox)
            '
            Dim namelist As New ArrayList
            ' Fills Languagebox with the names of the .txt files in PathToLanguages, lower-cased,
            ' without extension and sorted. It selects the language named on the first line of
            ' MyPatches.txt as "Language:<name>", otherwise "english", otherwise nothing
            ' (SelectedIndex -1). Error 2021 is raised when the folder is missing or holds no .txt
            ' file.
            Dim n, ilang As Integer
            Dim xx As String
            Dim lang_ref As String = ""
            Dim FileArray() As String

            ' read MyPatches.txt
            If My.Computer.FileSystem.FileExists("..\GenerateFNIS_for_Users\MyPatches.txt".ToUpperInvariant) Then
                FileArray = ReadAFile("..\GenerateFNIS_for_Users\MyPatches.txt")

                FileArray = Split(FileArray(0), ":")
                If FileArray(0) = "Language" Then lang_ref = LCase(RTrim(FileArray(1)))

            End If

            ' read GenerateFNIS_for_Users\languages
            Dim lang_available As Boolean  ' at least 1 file OK
            If My.Computer.FileSystem.DirectoryExists(PathToLanguages) Then
                FileArray = IO.Directory.GetFiles(PathToLanguages)
                For n = 0 To UBound(FileArray)
                    Dim base() As String = Split(Replace(FileArray(n), "/", "\"), "\")
                    xx = LCase(base(UBound(base)))
                    If Right(xx, 4) = ".txt" Then                   ' language.txt
                        lang_available = True
                        namelist.Add(Left(xx, Len(xx) - 4))         ' language
                    End If
                Next
                namelist.Sort()
                ilang = -1
                For n = 0 To namelist.Count - 1
                    Languagebox.Items.Add(namelist.Item(n))
                    ' The configured language wins whatever its sort position. If it sorts after
                    ' "english", it overwrites the index set there; if it sorts before, ilang is
                    ' no longer -1 when "english" is reached.
                    If LCase(namelist.Item(n)) = lang_ref Then ilang = n
                    If LCase(namelist.Item(n)) = "english" And ilang = -1 Then ilang = n
                Next
                Languagebox.SelectedIndex = ilang

            End If

            If Not lang_available Then         ' shutdown if the language files are missing
                Err.Description = "Language file(s) missing in Data\Tools\GenerateFNIS_for_Users\languages OR wrong generator path: " & Application.StartupPath
                Err.Raise(2021)
            End If
            '
        End Sub


        ' ############################
        ' ### Read_LanguagFile     ###
        ' ############################
        Public Shared Sub Read_LanguagFile(ByVal Languagebox As ComboBox)
            ' Lines of a language file are "<category><index>=<text>", for example
            ' "UIm1=Generate Mod Behavior"; lines starting with ' are comments.
            lastLanguage = Languagebox.SelectedItem
            For Each line As String In ReadAFile(PathToLanguages & lastLanguage & ".txt")
                ' An eq below 2 skips lines without "=" and lines with an empty key. The text is
                ' everything after the first "=", so it may itself contain "=". Example:
                ' "Err26=..." gives category "err" and index 26. Keys match in any letter case,
                ' while indexes outside 1..TEXTPERCATEGORY and unknown categories are ignored.
                Dim eq As Integer = InStr(line, "=")
                If Left(line, 1) = "'" Or eq < 2 Then Continue For
                Dim key As String = LCase(Left(line, eq - 1))
                Dim category As String = key.TrimEnd("0123456789".ToCharArray())
                Dim idx As Integer = Val(Mid(key, Len(category) + 1))
                If idx < 1 Or idx > TEXTPERCATEGORY Then Continue For
                Dim text As String = Mid(line, eq + 1)
                Select Case category
                    Case "uiu" : tUIu(idx) = text
                    Case "uim" : tUIm(idx) = text
                    Case "msgu" : tMsgu(idx) = text
                    Case "msgm" : tMsgm(idx) = text
                    Case "warn" : tWarn(idx) = text
                    Case "err" : tErr(idx) = text
                    Case "patch" : tPatch(idx) = text
                End Select
            Next
        End Sub

#End Region

#Region "Records, file helpers, debug and templates"

        ' One animation event of a read list, for the duplicate event check.
        Public Class AEcc
            Public actor As Integer
            Public modname As String
            Public AE As String
            Public comp As String
        End Class

        ' One animation file of a read list, for the duplicate and missing file checks.
        Public Class AnimFilecc
            Public actor As Integer
            Public modname As String
            Public animfile As String
            Public animfile_crc As UInteger
            Public animfile_ID As Integer
            Public animpath As String
            Public isbsa As Boolean
            Public comp As String
        End Class

        ' One motion (MD) or rotation (RD) data line, as Check_MRD stores it.
        Public Class MRD_Data
            Public isMD As Boolean
            Public currAnim As Integer
            Public anim_crc32 As UInteger
            Public modId As Integer
            Public BOId As Integer
            Public clipGenName As String
            Public firstOfBlock As Boolean
            Public params() As String
        End Class

        ' Selects the MRD records of one behaviored object for the $MRD<bo>.<mode>$ modifier.
        Public Class MRD_Filter
            Public BO_index As Integer

            ''' <summary>
            ''' Copies BO_index from another filter; passing Nothing leaves it at 0.
            ''' </summary>
            Public Sub New(ByVal other As MRD_Filter)
                If other IsNot Nothing Then BO_index = other.BO_index
            End Sub

            ' The first record of each animation: one record per animation of the object.
            Public Function match(ByVal d As MRD_Data) As Boolean
                Return d.BOId = BO_index AndAlso d.firstOfBlock
            End Function

            ' Every record of the object.
            Public Function matchND(ByVal d As MRD_Data) As Boolean
                Return d.BOId = BO_index
            End Function
        End Class

        ' One line of FNIS_Templates.txt: "<type>;<template file>;<output folder>;<output file>".
        Public Structure AllTemplatesEntry
            Public TemplateType As Integer
            Public TemplateFile As String
            Public OutputFolder As String
            Public OutputFile As String
        End Structure

        ' Settings from FNIS.ini and the command line (GetStartParameter).
        Public Structure INI_Data
            Public isLoadCTDCalculation As Boolean
            Public isIniPSCD As Boolean
            Public isPSCD As Boolean
            Public isIniRedirectFolder As Boolean
            Public FILE_REDIR_Root As String
            Public isIniInstantExecute As Boolean
            Public isInstantExecute As Boolean
        End Structure


        ' ############################
        ' ### Read_Directory       ###
        ' ############################
        Public Shared Function Read_Directory(ByVal dirName As String, ByVal ext As String) As List(Of String)
            ' Bare names, sorted: files ending with ext (any letter case), or the subfolders when ext
            ' is "". A missing folder gives an empty list.
            Dim names As New List(Of String)
            If Not Directory.Exists(dirName) Then Return names
            Dim found() As String
            If ext = "" Then found = Directory.GetDirectories(dirName) Else found = Directory.GetFiles(dirName)
            For Each entry As String In found
                Dim name As String = Path.GetFileName(entry)
                ' Example: ext ".hkx" keeps "Walk.HKX" and drops "walk.txt".
                If ext = "" OrElse LCase(Right(name, Len(ext))) = LCase(ext) Then names.Add(name)
            Next
            names.Sort(StringComparer.OrdinalIgnoreCase)
            Return names
        End Function


        ' ############################
        ' ### Get_FileLength       ###
        ' ############################
        Public Shared Function Get_FileLength(ByVal fileName As String) As Long
            ' 0 for a missing file, so callers can check existence afterwards.
            Dim fi As New FileInfo(fileName)
            If Not fi.Exists Then Return 0
            Return fi.Length
        End Function


        ' ############################
        ' ### Check_Template_Entry ###
        ' ############################
        Public Shared Function Check_Template_Entry(ByVal templateFileName As String, ByVal firstLine As String, ByVal templateLength As Long) As Integer
            ' A first line "<!-- FNIS template ..." marks a registered template: it is not written,
            ' CurrentTemplateType is set from the template's entry in FNIS_Templates.txt, and the
            ' entry's index is returned (-1 for a template missing there). Any other first line
            ' gives -2 and is processed as usual.
            If Left(firstLine, 18) <> "<!-- FNIS template" Then Return -2
            ' Read_AllTemplates loads the list on first use. The template file name is matched in
            ' any letter case, and templateLength is used here only in the log line.
            Read_AllTemplates()
            For i As Integer = 0 To nAllTemplates - 1
                If LCase(AllTemplates(i).TemplateFile) = LCase(templateFileName) Then
                    CurrentTemplateType = AllTemplates(i).TemplateType
                    LogOutput("Template " & templateFileName & " type" & Str(CurrentTemplateType) & " length" & Str(templateLength), False)
                    Return i
                End If
            Next
            WriteWarning(templateFileName & " not in " & AllTemplatesFile)
            Return -1
        End Function


        ' ############################
        ' ### Read_AllTemplates    ###
        ' ############################
        Public Shared Sub Read_AllTemplates()
            ' Reads FNIS_Templates.txt once into AllTemplates; lines starting with ' are comments.
            If nAllTemplates > 0 Then Exit Sub
            ' nAllTemplates also serves as the loaded flag, so a file without any valid line is
            ' read again on each call. Lines with fewer than four fields and lines beyond the
            ' capacity of AllTemplates are skipped. The type field goes through CInt, so a
            ' non-numeric type raises an error.
            For Each line As String In ReadAFile(AllTemplatesFile)
                Dim ff() As String = Split(line, ";")
                If Left(line, 1) = "'" Or UBound(ff) < 3 Or nAllTemplates > UBound(AllTemplates) Then Continue For
                With AllTemplates(nAllTemplates)
                    .TemplateType = CInt(ff(0))
                    .TemplateFile = ff(1)
                    .OutputFolder = ff(2)
                    .OutputFile = ff(3)
                End With
                nAllTemplates += 1
            Next
        End Sub


        ' ############################
        ' ### WriteDebug           ###
        ' ############################
        Public Shared Function WriteDebug(ByVal name As String, ByVal mode As Integer, ByVal text As String, ByVal Optional text2 As String = "") As Boolean
            ' The debug settings are read once from DebugData.txt, lines "<name>=<number>". Mode 1
            ' logs entering "name" and indents, mode 0 leaves it, any other mode logs the text.
            ' Returns True (a breakpoint is wanted) at the input or output line set there.
            If Not DebugDataRead Then
                ' DebugDataRead is set before reading, so the file is read at most once, even when
                ' it is missing. Spaces are removed before splitting, and Val yields 0 for a
                ' non-numeric value; for debugoutput, 0 turns all debug output off.
                DebugDataRead = True
                If File.Exists(DebugDataFile) Then
                    For Each line As String In ReadAFile(DebugDataFile)
                        Dim ff() As String = Split(Replace(line, " ", ""), "=")
                        If UBound(ff) <> 1 Then Continue For
                        Select Case LCase(ff(0))
                            Case "debugoutput" : DebugOutput = Val(ff(1))
                            Case "inputline" : InputLineDeb = Val(ff(1))
                            Case "outputline" : OutputLineDeb = Val(ff(1))
                            Case "fromtemplate" : FromTemplate = Val(ff(1))
                            Case "totemplate" : ToTemplate = Val(ff(1))
                            Case "precache" : PreCache = Val(ff(1))
                            Case "testgeneration" : TestGeneration = Val(ff(1))
                        End Select
                    Next
                End If
            End If
            If DebugOutput = 0 Then Return False
            ' Mode 0 only moves the indent back and logs nothing. Mode 1 logs and then indents, so
            ' nested calls appear two spaces deeper. Example: entering A and then B logs "A: ..."
            ' at column 0 and "B: ..." at column 2. Lines are written only while LogOpen is True.
            If mode = 0 And DebugIndent > 0 Then DebugIndent -= 1
            If LogOpen And mode <> 0 Then LogOutput(Space(2 * DebugIndent) & If(mode = 1, name & ": ", "") & text & text2, False)
            If mode = 1 Then DebugIndent += 1
            ' The result does not depend on the mode, and each line setting counts only when it is
            ' above 0.
            Return (InputLineDeb > 0 And InputLine = InputLineDeb) Or (OutputLineDeb > 0 And OutputLine = OutputLineDeb)
        End Function


        ' ############################
        ' ### DumpAnimList_Result  ###
        ' ############################
        Public Shared Sub DumpAnimList_Result()
            ' Logs what ReadAnimationFile read: the counts, then one line per animation.
            LogOutput("Animations:" & Str(AnzAnim) & "  b:" & Str(Anz_b) & "  s:" & Str(Anz_s) & "  sG:" & Str(Anz_sG) & "  fu:" & Str(Anz_fu) & "  fuG:" & Str(Anz_fuG) &
                      "  ofa:" & Str(Anz_ofa) & "  pa:" & Str(Anz_pa) & "  km:" & Str(Anz_km) & "  ch:" & Str(Anz_ch) & "  chG:" & Str(Anz_chG), False)
            For i As Integer = 0 To AnzAnim - 1
                ' Options print as at least four hex digits, followed by the name of each object,
                ' looked up in the animation's behavior.
                Dim s As String = Str(i) & ": " & AnimType(i) & " " & AnimEvent(i) & " " & AnimFile(i) & " options " & AnimOption(i).ToString("X4")
                For k As Integer = 0 To nAO(i) - 1
                    s &= " " & AnimObject(AnimBehavior(i), AOList(firstAO(i) + k))
                Next
                LogOutput(s, False)
            Next
        End Sub

#End Region


    End Class

End Module
