' Expands a behavior template into a generated behavior file, one template line at a time.
' GenerateBehavior reads each line and drops comment lines and lines in disabled option blocks. It
' patches numelements counts from "$#" lines and copies plain lines to the output. Lines inside a
' "$…$" dynamic block are buffered in BehaviorTemplate until the closing "$$" marker; then
' MultiplyBlock repeats them once per instance, resolving "$…$" modifiers and calling itself for
' "$^" sub-blocks. Both methods share RecIndex, RecIncrement, BlockStartInTemplate and the output
' target: either BehaviorFile or OutArray/iOut, which is written out with WriteAFile at the end.
Imports System.IO

Partial Module FNIScommon1
    Partial Public Class FNIScommon

        '                                  Global Counter

        '                                 Global Record Index




        '                                    ' false: animations are not activated (UnPatch option)

        Shared Sub GenerateBehavior( _
            TemplateFileName As String, _
            BehaviorFileName As String, _
            BehaviorType As Integer, _
            hasAA As Boolean, _
            ByRef OutArray() As String, _
            ByRef iOut As Integer)

            ' blockMult holds the repeat count of the dynamic block being read, and blockLine the
            ' last BehaviorTemplate index filled for it.
            Dim blockMult As Integer
            Dim blockLine As Integer
            ' Set once the "PATCHED TEMPLATE" message has been logged, so that message appears at
            ' most once per template.
            Dim TemplateEnt As Boolean = False

            ' The line count is only used when the first template line is passed to
            ' Check_Template_Entry.
            Dim Anz_Templ As Long = Get_FileLength(TemplateFileName)

            ' A missing template raises error 2001, with the template name in ErrString.
            Dim FFO_BType As New FileInfo(TemplateFileName)
            If Not FFO_BType.Exists Then
                ErrString = TemplateFileName
                Err.Raise(2001)
            End If
            CurrentTemplate = TemplateFileName

            LogOutput("Start Template: " & TemplateFileName, False, True)

            ' Each AE1_ offset starts where the previous group ends, so the groups sit back to
            ' back. Example for type 0 with Anz_b = 3, Anz_s = 2, Anz_sG = 1: b = 11, s = 14, sgf
            ' = 16, sgl = 17, trigger = 18.
            If BehaviorType = 0 Then
                AE1_b = 11
                AE1_c = AE1_b
                AE1_s = AE1_b + Anz_b
                AE1_sgf = AE1_s + Anz_s
                AE1_sgl = AE1_sgf + Anz_sG
                AE1_trigger = AE1_sgl + Anz_sG

            ElseIf BehaviorType = 2 Then
                ' Each pa and km element takes two slots. With Anz_pa = 4, km starts at 1217 + 8 =
                ' 1225.
                AE1_pa = 1217
                AE1_km = AE1_pa + 2 * Anz_pa
                AE1_trigger = AE1_km + 2 * Anz_km

            ElseIf BehaviorType = 1 Then
                ' AE1_trigger equals AE1_aa, so this chain reserves no slots between the aa start
                ' and the trigger start.
                AE1_fu = 931
                AE1_fuG = AE1_fu + Anz_fu
                AE1_ofa = AE1_fuG + Anz_fuG
                AE1_chG = AE1_ofa + Anz_ofa
                AE1_aa = AE1_chG + Anz_chG
                AE1_trigger = AE1_aa

            End If


            ' With no OutArray, lines are streamed straight to the file. Otherwise they are
            ' collected from index 0 and written with WriteAFile after the loop.
            If IsNothing(OutArray) Then
                BehaviorFile = New System.IO.StreamWriter(BehaviorFileName)
                If DebugOutput > 0 Then
                    BehaviorFile.AutoFlush = True
                End If
            Else
                iOut = 0
            End If
            RecIndex = 1000 ' Value should be overwritten by some template SETT
            ' Per-template state: the symbolic address table and the line counters restart for
            ' every template.
            SymAddrInd = 0
            TemplateLine = 0
            OutputLine = 0
            Dim dynParams As String = "" ' Parameter for the dynamic block
            Dim inStrgBlock As Boolean = False ' Strg-flag: Data in the SNAME must be dynamically filled with clipnames
            Dim inOptionBlock As Boolean = False ' data within this optionblock should be handled
            Dim processThisOptionBlock As Boolean = False
            Dim Bi As Integer
            Dim S As String
            ' Set to 1 only by a block header whose increment is "opt"; it is cleared again after
            ' each dynamic block is expanded.
            IsOptimizedBlock = 0
            ' Sums the element counts from "$#" lines until the next line carrying numelements=
            ' absorbs them.
            Patch_NumElement = 0
            Using TStream As IO.FileStream = FFO_BType.Open(IO.FileMode.Open, IO.FileAccess.Read)
                Using TReader As New IO.StreamReader(TStream)
                    While Not TReader.EndOfStream
                        TemplateLine = TemplateLine + 1
                        CurrentLine = TemplateLine
                        Dim TReaderLine As String = TReader.ReadLine()

                        ' For non-zero behavior types when MyBO is 0, the first template line is
                        ' dropped unless Check_Template_Entry returns -2.
                        If MyBO = 0 And BehaviorType <> 0 And TemplateLine = 1 Then
                            If Check_Template_Entry(TemplateFileName, TReaderLine, Anz_Templ) <> -2 Then
                                Continue While
                            End If
                        End If

                        ' Template comments are never copied to the output.
                        If Microsoft.VisualBasic.Left(TReaderLine, 13) = "<!-- COMMENT:" Then '#4.0.0
                            Continue While '#4.0.0
                        End If

                        Dim readFormtemplate As Boolean = False ' Flag initialisieren: Daten ist nicht für die Generierung gedacht
                        ' "$*$" and "$**$" must be tested before the bare "$*" prefix, because all
                        ' three start with the same seven characters.
                        If Microsoft.VisualBasic.Left(TReaderLine, 8) = "<!-- $*$" Then
                            If inOptionBlock = False Then
                                readFormtemplate = True  ' Dieses Flag signalisiert, daß ein Fehler gemacht wurde. Es kann nur Blockanfang $*$ geben, wenn inBlock = true
                            Else
                                inOptionBlock = False  ' Blockende -> Die nächsten Daten sind nicht für die Generierung gedacht
                                processThisOptionBlock = False
                            End If
                        ElseIf Microsoft.VisualBasic.Left(TReaderLine, 9) = "<!-- $**$" Then
                            If inOptionBlock = False Then
                                readFormtemplate = True
                            Else
                                ' "$**$" acts as an else: it flips whether the rest of the option
                                ' block is dropped.
                                processThisOptionBlock = Not processThisOptionBlock
                            End If
                        ElseIf Microsoft.VisualBasic.Left(TReaderLine, 7) = "<!-- $*" Then
                            If inOptionBlock = True Then
                                readFormtemplate = True
                            Else
                                inOptionBlock = True ' Beginn eines optionalen Blocks. Die nächsten Daten sind nur für die Generierung gedacht, 
                                processThisOptionBlock = True  '                                          wenn die Option activ ist
                                ' The option name sits between the first pair of "$". For "<!--
                                ' $*XYZ$ -->", part(1) is "*XYZ" and S becomes "XYZ".
                                Dim part() As String = Split(TReaderLine, "$")
                                S = Mid(part(1), 2)
                                If Microsoft.VisualBasic.Left(S, 1) = "_" Then         ' for patches required, is proper patch 
                                    ' A True value means the block's lines are dropped. A "_"
                                    ' block is therefore kept except when TestGeneration is 2.
                                    processThisOptionBlock = (TestGeneration = 2)
                                    If TestGeneration = 1 And Not TemplateEnt Then ' show count of patched template only test genration
                                        part = Split(TemplateFileName, "\", , CompareMethod.Binary)
                                        LogOutput("PATCHED TEMPLATE: " & part(UBound(part, 1)), True, True)
                                        TemplateEnt = True
                                    End If
                                ElseIf S = "FNIS" Then
                                    ' FNIS and FNIS_AA blocks are kept only in normal generation
                                    ' (TestGeneration 0).
                                    processThisOptionBlock = (TestGeneration <> 0)
                                ElseIf S = "FNIS_AA" Then
                                    processThisOptionBlock = (TestGeneration <> 0)
                                Else
                                    If S = "DD" Then
                                        S = S
                                    End If
                                    ' A known patch ID keeps its block only when isPatch is set;
                                    ' an unknown name leaves the flag True, so its block is
                                    ' dropped. Setting Bi to PatchCount ends the search at the
                                    ' first match.
                                    For Bi = 0 To PatchCount - 1
                                        If S = PatchID(Bi) Then
                                            processThisOptionBlock = Not (isPatch(Bi))
                                            Bi = PatchCount
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' A marker that doesn't fit the current option state raises 2016.
                        ' Otherwise every option marker line, and every line of a dropped option
                        ' section, skips all further handling.
                        If readFormtemplate Then
                            ErrString = Str(TemplateLine) & " (" & TemplateFileName & ")"
                            Err.Raise(2016)
                        ElseIf processThisOptionBlock Or Microsoft.VisualBasic.Left(TReaderLine, 7) = "<!-- $*" Then
                            GoTo LineRead
                        End If

                        ' "$$" closes a dynamic block; closing one that was never opened raises
                        ' 2002.
                        If Microsoft.VisualBasic.Left(TReaderLine, 7) = "<!-- $$" Then
                            If inStrgBlock = True Then
                                inStrgBlock = False
                                MultiplyBlock(0, blockLine, blockMult, dynParams, -1, IsOptimizedBlock, OutArray, iOut, BehaviorType) ' Recursiver Aufruf zwecks Multiplikation des Blocks
                                IsOptimizedBlock = 0
                            Else
                                ErrInt = TemplateLine
                                ErrString = TemplateFileName
                                Err.Raise(2002)
                            End If

                        ElseIf Microsoft.VisualBasic.Left(TReaderLine, 6) = "<!-- $" And Microsoft.VisualBasic.Mid(TReaderLine, 7, 1) <> "-" And Microsoft.VisualBasic.Mid(TReaderLine, 7, 1) <> "^" And Microsoft.VisualBasic.Mid(TReaderLine, 7, 2) <> "RI" And Microsoft.VisualBasic.Mid(TReaderLine, 7, 1) <> "*" And Microsoft.VisualBasic.Mid(TReaderLine, 7, 1) <> "#" Then

                            ' Any other "<!-- $" marker opens a dynamic block, but not "-", "^",
                            ' "RI", "*" or "#" markers, which are handled elsewhere. Opening a
                            ' block inside another raises 2003.
                            If inStrgBlock = True Then
                                ErrInt = TemplateLine
                                ErrString = TemplateFileName
                                Err.Raise(2003)
                            Else
                                ' blockLine starts at -1 so the first buffered line lands in
                                ' BehaviorTemplate(0).
                                blockLine = -1
                                inStrgBlock = True
                                Dim Teil() As String = Split(TReaderLine, "$")

                                ' The header needs at least two "$", otherwise error 2004.
                                If Microsoft.VisualBasic.UBound(Teil, 1) <= 1 Then
                                    ErrInt = TemplateLine
                                    Err.Raise(2004)

                                Else
                                    ' MultiplyBlock adds this to the buffer index to report
                                    ' template line numbers.
                                    BlockStartInTemplate = TemplateLine
                                    RecIncrement = 0
                                    S = Teil(1)
                                    Dim SubTeil() As String = Split(S, ":")
                                    '
                                    '=========== Start handling of Symbol Address
                                    '
                                    If UBound(SubTeil) >= 1 Then
                                        ' Header form "name:[index:]multiplier/increment". The
                                        ' name is stored with the RecIndex that is current when
                                        ' the block starts.
                                        SymAddr(SymAddrInd) = SubTeil(0)
                                        If UBound(SubTeil) = 2 Then
                                            If IsNumeric(SubTeil(1)) Then
                                                ' Example: "<!-- $AddrX:1200:b/2$ -->" sets RecIndex
                                                ' to 1200, records AddrX = 1200, uses "b" as the
                                                ' multiplier and 2 as the per-instance increment.
                                                ' With "RI" in place of a number, RecIndex carries
                                                ' on from the previous block.
                                                RecIndex = CInt(SubTeil(1))
                                            ElseIf SubTeil(1) = "RI" Then
                                                RecIndex = RecIndex + 0
                                            Else
                                                S = "0"
                                            End If
                                            SubTeil(1) = SubTeil(2)
                                        End If
                                        SymAddrVal(SymAddrInd) = RecIndex
                                        SubTeil = Split(SubTeil(1), "/")
                                        '
                                        '============ Start handling of optimized blocks
                                        If SubTeil(1) = "opt" Then
                                            IsOptimizedBlock = 1
                                            RecIncrement = 1
                                        Else
                                            RecIncrement = EvalExpression(SubTeil(1), 0, 0, dynParams, BehaviorType)
                                        End If

                                        S = SubTeil(0)
                                        ' A non-positive increment or an empty address name
                                        ' replaces the multiplier expression with an empty string.
                                        If RecIncrement <= 0 Or SymAddr(SymAddrInd) = "" Then
                                            S = ""
                                        End If
                                        If DebugOutput > 0 Then
                                            LogOutput("Symbolic:" & Str(SymAddrInd) & " " & SymAddr(SymAddrInd) & " Addr:" & Str(SymAddrVal(SymAddrInd)), False, True)
                                        End If
                                        SymAddrInd = SymAddrInd + 1

                                    ElseIf InStr(S, "/") > 0 Then
                                        ' Without a colon there is no symbolic address: "mult/inc"
                                        ' gives both values, and a bare multiplier leaves
                                        ' RecIncrement at 0.
                                        SubTeil = Split(S, "/")
                                        S = SubTeil(0)
                                        RecIncrement = EvalExpression(SubTeil(1), 0, 0, dynParams, BehaviorType)
                                    End If

                                    ' A negative repeat count raises 2005.
                                    blockMult = EvalExpression(S, 0, 0, dynParams, BehaviorType)
                                    If blockMult < 0 Then
                                        ErrInt = TemplateLine
                                        ErrString = TemplateFileName
                                        Err.Raise(2005)
                                    End If
                                    ' The header is evaluated with the dynParams left by the
                                    ' previous block. Afterwards a short non-numeric multiplier
                                    ' such as "fu" becomes dynParams and is passed to
                                    ' MultiplyBlock as Blocktype; a numeric one clears it.
                                    dynParams = ""
                                    If Len(S) <= 3 And Not IsNumeric(S) Then dynParams = S
                                End If
                            End If

                        ElseIf inStrgBlock = True Then
                            ' Overflowing the BehaviorTemplate buffer raises 2006 instead of
                            ' writing past its end.
                            If blockLine >= UBound(BehaviorTemplate) Then
                                ErrInt = TemplateLine
                                ErrString = TemplateFileName
                                Err.Raise(2006)
                            Else
                                blockLine = blockLine + 1 'secondIndex
                                BehaviorTemplate(blockLine) = TReaderLine
                            End If

                        Else
                            If processThisOptionBlock = False Then
                                ' A "$B" line in an option block generates one value per bone
                                ' beyond SkeletonDefaultBones, and only in normal generation. The
                                ' "$B" line itself is not written.
                                If inOptionBlock = True And Microsoft.VisualBasic.Left(TReaderLine, 2) = "$B" Then   ' Test: Dynamic Modification of Bone Data
                                    If TestGeneration = 0 Then
                                        S = ""
                                        ' Values go 16 to a line, each line led by four tabs.
                                        ' Example: 20 extra bones give one line of 16 values
                                        ' (written at j = 15) and one of 4 (written at j = 19).
                                        For j As Integer = 0 To currBones - SkeletonDefaultBones - 1
                                            If j Mod 16 = 0 Then S = vbTab & vbTab & vbTab & vbTab
                                            If Microsoft.VisualBasic.Mid(TReaderLine, 3, 1) = "0" Then
                                                S += " 0.000000"
                                            ElseIf Microsoft.VisualBasic.Mid(TReaderLine, 3, 1) = "1" Then
                                                S += " 1.000000"
                                            ElseIf Microsoft.VisualBasic.Mid(TReaderLine, 3, 1) = "n" Then
                                                ' With "n", each value is the bone's own index,
                                                ' counting from SkeletonDefaultBones.
                                                S += " " & (j + SkeletonDefaultBones).ToString("d")
                                            End If
                                            If j = currBones - SkeletonDefaultBones - 1 Or j Mod 16 = 15 Then
                                                If IsNothing(OutArray) Then
                                                    BehaviorFile.WriteLine(S)
                                                Else
                                                    OutArray(iOut) = S
                                                    iOut += 1
                                                End If
                                                OutputLine = OutputLine + 1
                                            End If
                                        Next
                                    End If

                                Else
                                    '
                                    ' preserve numelemets; Patch_NumElement is a summation variable; 
                                    If Microsoft.VisualBasic.Left(TReaderLine, 7) = "<!-- $#" Then
                                        ' Form "<!-- $#name x count$": the name is field 0 and the
                                        ' count field 2. Fewer than three space-separated fields
                                        ' raises 2016.
                                        Dim numpatchElem() As String = Split(Mid(TReaderLine, 8), " ")
                                        If UBound(numpatchElem) < 2 Then
                                            ErrString = Str(TemplateLine) & " (" & TemplateFileName & ")"
                                            Err.Raise(2016)
                                        End If
                                        S = Replace(numpatchElem(2), "$", "")
                                        Dim numArg As Integer = CInt(Val(S))
                                        ' "_" counts are added in every mode except TestGeneration
                                        ' 2. FNIS_AA and named patch counts are added only in
                                        ' normal generation, and patch counts only when isPatch is
                                        ' set for that ID.
                                        If Microsoft.VisualBasic.Left(numpatchElem(0), 1) = "_" And TestGeneration <> 2 Then ' patchtemplate/don't process patches other than PatchName
                                            Patch_NumElement += numArg
                                        ElseIf TestGeneration = 0 Then
                                            If Microsoft.VisualBasic.Left(numpatchElem(0), 7) = "FNIS_AA" Then '#4.0.0
                                                ' For FNIS_AA the count is an expression, evaluated
                                                ' rather than read as a number.
                                                Patch_NumElement += EvalExpression(S, 0, 0, dynParams, BehaviorType) '#4.0.0
                                                S = S '#4.0.0
                                            Else
                                                For Bi = 0 To PatchCount - 1
                                                    If numpatchElem(0) = PatchID(Bi) Then
                                                        If isPatch(Bi) = True Then
                                                            Patch_NumElement += numArg
                                                        End If
                                                        Bi = PatchCount
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Else
                                        '
                                        ' update numelemets for the underlying template
                                        If Patch_NumElement > 0 Then
                                            ' A pending sum must be absorbed by the next written
                                            ' line. If that line has no numelements=, error 2016
                                            ' is raised.
                                            Dim noNumElem As Boolean = True  '#4.0.3
                                            Bi = InStr(TReaderLine, "numelements=") '#4.0.1
                                            If Bi > 0 Then
                                                ' Bi + 13 is the first character after
                                                ' `numelements="`; the number runs up to the closing
                                                ' quote.
                                                Dim part() As String = Split(Mid(TReaderLine, Bi + 13), Chr(34))
                                                Dim numArg As Integer = CInt(Val(part(0)))
                                                ' Example: numelements="5" with Patch_NumElement 3
                                                ' becomes numelements="8", and the sum is reset to
                                                ' 0.
                                                TReaderLine = Microsoft.VisualBasic.Left(TReaderLine, Bi + 12) & (numArg + Patch_NumElement).ToString & Mid(TReaderLine, Bi + 13 + Len(part(0)))
                                                noNumElem = False '#4.0.3
                                                Patch_NumElement = 0
                                            End If
                                            If noNumElem Then  '#4.0.3
                                                ErrString = Str(TemplateLine) & " (" & TemplateFileName & ")" '#4.0.3
                                                Err.Raise(2016) '#4.0.3
                                            End If
                                        End If
                                        ' Test generation drops comment lines from the output;
                                        ' normal generation keeps them.
                                        If TestGeneration = 0 Or Microsoft.VisualBasic.Left(TReaderLine, 5) <> "<!-- " Then
                                            If IsNothing(OutArray) Then
                                                BehaviorFile.WriteLine(TReaderLine)
                                            Else
                                                OutArray(iOut) = TReaderLine
                                                iOut += 1
                                            End If
                                            OutputLine = OutputLine + 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
LineRead:
                    End While
                End Using
            End Using

            ' The final RecIndex is the highest record index the template's dynamic blocks
            ' reached.
            LogOutput("Max RecIndex: " & Str(RecIndex), False, True)
            ' Array mode writes the iOut collected lines in one go; stream mode only closes the
            ' file.
            If IsNothing(OutArray) Then
                BehaviorFile.Close()
            Else
                WriteAFile(BehaviorFileName, OutArray, iOut)
            End If
        End Sub

        ''' <summary>
        ''' Writes buffered template lines BlockFirst..BlockLast BlockMult times, with i as the
        ''' instance index. "$-" markers in a line form an if/else-if chain on animation options or
        ''' AA groups, and "$--$" is its else branch. "$^" sub-blocks are expanded recursively with
        ''' the current i as Outerindex. Only master calls (Outerindex &lt; 0) advance RecIndex
        ''' after each instance.
        ''' </summary>
        Shared Sub MultiplyBlock(
         BlockFirst As Integer,
         BlockLast As Integer,
         BlockMult As Integer,
         Blocktype As String,
         Outerindex As Integer,
         isOptimizedBlock As Integer,
         ByRef OutArray() As String,
         ByRef iOut As Integer,
         BehaviorType As Integer)

            If DebugOutput > 3 Then
                InputLine = BlockStartInTemplate
                WriteDebug("MultipyBlock", 1, "BlockFirst:" & Str(BlockFirst) & " BlockLast:" & Str(BlockLast) & " BlockMult:" & Str(BlockMult) & " Blocktype: " & Blocktype & " Outerindex:" & Str(Outerindex), "")
            End If

            Dim i As Integer
            Dim k As Integer
            Dim Teil() As String
            Dim S As String
            Dim isActive As Boolean

            ' One pass over the buffered lines per instance.
            For i = 0 To BlockMult - 1
                ' For an optimized master block, each instance records its starting RecIndex in
                ' FurnitureID and starts with a cleared optimizer state.
                If isOptimizedBlock > 0 And Outerindex = -1 Then
                    FurnitureID(i) = RecIndex
                    OptimizedCount = 0
                    For k = 0 To UBound(OptimizedIndex, 1)
                        OptimizedIndex(k) = 0
                    Next
                End If

                ' Option and sub-block state resets for each instance. processThisBlock = True
                ' means the current lines are skipped.
                Dim inBlock As Boolean = False
                Dim processThisBlock As Boolean = False
                Dim singleBlock As Boolean
                Dim isAlreadyActive As Boolean = False


                '
                '=======================    Hier beginnt der dynamisch zu bearbeitende Teil
                '
                For J As Integer = BlockFirst To BlockLast
                    Dim OutLine As String

                    ' for each line in the blockt read the code and identify if the
                    ' line should be processed
                    InputLine = BlockStartInTemplate + J + 1
                    ' Buffer index J maps back to template line BlockStartInTemplate + J + 1, for
                    ' error messages and debug output.
                    CurrentLine = InputLine
                    ' "$--$" is the else branch: lines after it are written only if no earlier
                    ' condition in the chain matched. Using it outside a chain raises 2015.
                    If Microsoft.VisualBasic.Left(BehaviorTemplate(J), 9) = "<!-- $--$" Then
                        If inBlock = False Then
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            processThisBlock = singleBlock  ' block completed
                        End If
                    ElseIf Microsoft.VisualBasic.Left(BehaviorTemplate(J), 8) = "<!-- $-$" Then
                        ' "$-$" ends the chain, and all following lines are written again.
                        If inBlock = False Then
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            inBlock = False
                            processThisBlock = False
                        End If
                    ElseIf Microsoft.VisualBasic.Left(BehaviorTemplate(J), 7) = "<!-- $-" Then
                        ' The first "$-" opens the chain. Later ones act as else-if and are
                        ' skipped once an earlier condition has matched.
                        If inBlock = False Then
                            inBlock = True
                            singleBlock = False
                        End If
                        If singleBlock Then
                            processThisBlock = True
                        Else
                            Teil = Split(BehaviorTemplate(J), "$")
                            ' "-aa?.group" matches when the named AA group has at least one set.
                            ' Each match increments AATotalAnimCount, and a group that is not
                            ' found is only logged.
                            If Microsoft.VisualBasic.Left(Teil(1), 5) = "-aa?." Then '#4.0.0
                                If FNISaa.isAADataRead Then '#4.0.0
                                    S = Mid(Teil(1), 6)
                                    Dim bGroupFound As Boolean = False
                                    For k = 0 To FNISaa.iAAGroup - 1
                                        If FNISaa.AAGroup(k) = S Then
                                            singleBlock = (FNISaa.AASetsPerGroup(k) > 0)
                                            If singleBlock Then
                                                FNISaa.AATotalAnimCount = FNISaa.AATotalAnimCount + 1
                                            End If
                                            processThisBlock = Not (singleBlock)
                                            ' Setting k past the end stops the search at the first
                                            ' matching group.
                                            k = FNISaa.iAAGroup + 1
                                            bGroupFound = True
                                        End If
                                    Next
                                    If bGroupFound = False Then
                                        LogOutput("AA group not found (-aa?): " & S, True, True)
                                    End If
                                Else
                                    ' Without AA data, no AA condition matches, so its lines are
                                    ' skipped.
                                    singleBlock = False
                                    processThisBlock = True
                                End If
                            Else
                                ' A condition matches when every option bit it names is set for
                                ' this instance. Example: condition 0101 and animation 0111 give
                                ' 0101 And 0111 = 0101, a match; with animation 0011 the result is
                                ' 0001, no match.
                                Dim currentOption As ULong = GetOptions(Mid(Teil(1), 2), CurrentTemplate, is_template)
                                Dim Options As ULong = AnimOption(GetAI(Blocktype, i))
                                singleBlock = (currentOption = (currentOption And Options))
                                processThisBlock = Not (singleBlock)
                            End If
                        End If

                        '
                        '=======================    Hier beginnt der subBlock
                        '
                    ElseIf Microsoft.VisualBasic.Left(BehaviorTemplate(J), 8) = "<!-- $^$" Then
                        ' "$^$" closes a sub-block. Its lines were skipped in this pass; they are
                        ' now written SubBlockMult times by recursion, unless the enclosing
                        ' section was skipped or the optimizer suppressed this instance.
                        If isAlreadyActive = False Then   ' end of subblock 
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            If isOptimizedBlock <> 2 And isActive = False Then
                                MultiplyBlock(FirstSubBlockLine, J - 1, SubBlockMult, Blocktype, i, isOptimizedBlock, OutArray, iOut, BehaviorType) ' Rekursiver Aufruf zwecks Multiplikation des subBlocks
                            End If
                            isAlreadyActive = False
                            processThisBlock = isActive
                        End If

                    ElseIf Microsoft.VisualBasic.Left(BehaviorTemplate(J), 7) = "<!-- $^" Then
                        ' "$^" opens a sub-block; nesting raises 2015. The enclosing skip state is
                        ' saved in isActive and restored at "$^$".
                        If isAlreadyActive Then   ' start of new subblock 
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            isAlreadyActive = True
                            isActive = processThisBlock
                            processThisBlock = True
                            FirstSubBlockLine = J + 1
                            Teil = Split(BehaviorTemplate(J), "$")
                            ' The sub-block count is evaluated with the current instance index, so
                            ' it can differ from one instance to the next.
                            SubBlockMult = EvalExpression(Mid(Teil(1), 2), i, 0, Blocktype, BehaviorType)
                        End If

                        '
                        '=======================    Hier beginnt der Optimizer
                        '
                    ElseIf Microsoft.VisualBasic.Left(BehaviorTemplate(J), 9) = "<!-- $RI+" Then
                        ' "<!-- $RI+n": when OptimizedIndex(n) is still 0, the rest of this
                        ' instance's lines are suppressed (state 2) until the instance ends.
                        Teil = Split(BehaviorTemplate(J), "$")
                        Teil = Split(Teil(1), "+")
                        Dim OIndex As Integer = CInt(Teil(1))

                        If OptimizedIndex(OIndex) = 0 Then
                            isOptimizedBlock = 2
                        Else
                            isOptimizedBlock = 1
                        End If

                    ElseIf processThisBlock Or isOptimizedBlock = 2 Or Microsoft.VisualBasic.Left(BehaviorTemplate(J), 4) = "<!--" Then
                        'do nothing

                    Else
                        '
                        '============== Modification in formalized lines
                        '
                        If InStr(BehaviorTemplate(J), "$") > 0 Then
                            ' Text between each pair of "$" is replaced by EvalModifier and the
                            ' pieces are joined. Example: "a$x$b$y$c" splits into five parts, and
                            ' parts 1 and 3 are evaluated.
                            Teil = Split(BehaviorTemplate(J), "$")
                            ' The upper bound equals the number of "$", so an odd bound means an
                            ' unpaired "$", which raises 2007.
                            If Microsoft.VisualBasic.UBound(Teil, 1) Mod 2 = 1 Then  ' Test wegen einer ungeraden $-Anzahl
                                ErrInt = InputLine
                                ErrString = CurrentTemplate
                                Err.Raise(2007)
                            End If
                            For k = 1 To Microsoft.VisualBasic.UBound(Teil, 1) Step 2  ' Hier beginnt der Teil, in dem eine Modification zu erfolgen hat
                                Teil(k) = EvalModifier(Teil(k), i, Outerindex, Blocktype, InputLine, BehaviorType)
                            Next
                            OutLine = Microsoft.VisualBasic.Join(Teil, "")
                        Else
                            OutLine = BehaviorTemplate(J)
                        End If


                        ' Output goes to the same target GenerateBehavior chose: the open
                        ' BehaviorFile or the next OutArray slot.
                        If IsNothing(OutArray) Then
                            BehaviorFile.WriteLine(OutLine)
                        Else
                            OutArray(iOut) = OutLine
                            iOut += 1
                        End If
                        OutputLine = OutputLine + 1
                        If DebugOutput >= 3 Then
                            WriteDebug("", 99, OutLine, "")
                        End If
                    End If

                Next J


                If Outerindex < 0 Then   ' <0 : Master Block; 'Aufloesung:   >=0 abhängiger subblock
                    ' Example: RecIndex 1200, RecIncrement 2 and three instances leave RecIndex at
                    ' 1206. An optimized instance instead advances by OptimizedCount + 1.
                    If isOptimizedBlock > 0 Then
                        RecIndex = RecIndex + OptimizedCount + 1
                    Else
                        RecIndex = RecIndex + RecIncrement
                    End If
                End If
                ' Suppression by "$RI+" lasts only for the current instance; the next instance
                ' starts in optimized state 1 again.
                If isOptimizedBlock = 2 Then
                    isOptimizedBlock = 1
                End If

            Next i
            If DebugOutput > 3 Then
                WriteDebug("MultipyBlock", 0, "", "")
            End If
        End Sub

    End Class
End Module
