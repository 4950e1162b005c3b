' Expands a behavior template into a behavior file, either streaming lines to the shared
' BehaviorFile writer or collecting them in OutArray and writing them with WriteAFile at the end.
' GenerateBehavior reads the template line by line and keeps or drops main blocks tagged with
' $*name$ markers according to TestGeneration and the active patches. Outside those rules it
' copies plain lines, expands skeleton bone lines and raises numelements counts. Lines between a
' block start marker and <!-- $$ are buffered in the shared BehaviorTemplate array and handed to
' MultiplyBlock, which repeats them per animation, evaluates $...$ modifiers and recurses for $^
' sub-blocks. RecIndex and SymAddrInd are reset at the start of each GenerateBehavior call, and
' RecIndex is advanced by each top-level block repetition.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Module FNIScommon1

    Partial Public Class FNIScommon

        '  CONSTANTS
        '

        '
        '
        '   COMMON  STATISTICS
        '
        '  NUMBER OF ANIMATIONS
        '
        ' ANIM_EVENT COUNTERS: the first number for the filename representing the group

        '  NUMBER OF DEFAULT BONES  (used for multiplying skeletons)
        '
        ' COMMON values to be retrieved for each file

        Public Shared Sub GenerateBehavior(ByVal TemplateFileName As String, ByVal BehaviorFileName As String, ByVal BehaviorType As Integer, ByVal hasAA As Boolean, ByRef OutArray() As String, ByRef iOut As Integer)
            ' Input Files: behavior template
            ' Output Files: behavior file
            ' Fills SymAddr, SymAddrVal and SymAddrInd
            ' we read the template file and produce the output literally
            ' block lines are read into BehaviorTemplate(xx) and multiplied at the block end

            Dim NextLine As String
            Dim tempstring As String
            Dim tempstring2 As String
            Dim tempstringarray() As String
            ' Index of the last line buffered into BehaviorTemplate for the current block; it is
            ' set to -1 at each block start, so an empty block passes BlockLast = -1 to
            ' MultiplyBlock.
            Dim BehaviorTemplateIndex As Integer
            Dim i As Integer
            ' True between a block start marker and its <!-- $$ end marker, while lines are being
            ' buffered instead of written.
            Dim InBlock As Boolean
            Dim Multiplier As Integer
            Dim numArg As Integer
            Dim WriteOutputLine As Boolean
            Dim strbones As String
            Dim badtag As Boolean
            ' True while the lines of the current main block are being suppressed; SubBlockMain is
            ' True while inside any main block at all, suppressed or not.
            Dim InBlockMain As Boolean
            Dim SubBlockMain As Boolean
            ' Set when a pending element count finds no numelements attribute on the next written
            ' line, which raises an error.
            Dim noNumElem As Boolean

            Dim BehaviorFileInfo As System.IO.FileInfo
            ' Length of the template file; it is only passed to Check_Template_Entry for the first
            ' line.
            Dim BehaviorFileLength As Long
            '
            badtag = False
            '
            BehaviorFileLength = Get_FileLength(TemplateFileName)
            BehaviorFileInfo = New FileInfo(TemplateFileName)
            ' A missing template raises error 2001, with the file name left in ErrString for the
            ' handler.
            If BehaviorFileInfo.Exists = False Then
                ErrString = TemplateFileName
                Err.Raise(2001)
            End If
            CurrentTemplate = TemplateFileName
            LogOutput("Start Template: " & TemplateFileName, False, True)
            ' set animevent counter to the proper initial value
            If BehaviorType = 0 Then
                ' The anim event counters are laid out one group after another, each starting
                ' where the previous group ends. For example, with BehaviorType 0 and Anz_b = 5,
                ' AE1_s is 11 + 5 = 16, and AE1_sgf is 16 + Anz_s.
                AE1_b = 11
                AE1_c = AE1_b
                AE1_s = AE1_b + Anz_b
                AE1_sgf = AE1_s + Anz_s
                AE1_sgl = AE1_sgf + Anz_sG
                AE1_trigger = AE1_sgl + Anz_sG
            ElseIf BehaviorType = 2 Then
                ' For this type each animation takes two counter slots, so the next group starts
                ' after twice the count.
                AE1_pa = 1217
                AE1_km = AE1_pa + (2 * Anz_pa)
                AE1_trigger = AE1_km + (2 * Anz_km)
            ElseIf BehaviorType = 1 Then
                AE1_fu = 931
                AE1_fuG = AE1_fu + Anz_fu
                AE1_ofa = AE1_fuG + Anz_fuG
                AE1_chG = AE1_ofa + Anz_ofa
                AE1_aa = AE1_chG + Anz_chG
                ' For this type the trigger counter starts at the same value as AE1_aa.
                AE1_trigger = AE1_aa
            End If

            ' ====== open output file ========
            If IsNothing(OutArray) Then
                ' With no OutArray the output goes straight to disk; AutoFlush is enabled only
                ' when debug output is on, so that a partially written file can be inspected.
                BehaviorFile = New StreamWriter(BehaviorFileName)
                If DebugOutput > 0 Then BehaviorFile.AutoFlush = True
            Else
                ' When OutArray is given, lines are collected from index 0 and written at the end.
                ' The array must already be large enough for every output line.
                iOut = 0
            End If

            ' Record indexes start at 1000 and are advanced by each top-level block
            ' repetition.
            RecIndex = 1000
            ' Symbolic addresses defined by earlier templates are overwritten, starting again from
            ' slot 0.
            SymAddrInd = 0
            TemplateLine = 0
            OutputLine = 0
            tempstring2 = ""
            InBlock = False
            InBlockMain = False : SubBlockMain = False
            ' Element counts requested by <!-- $# lines accumulate here until a following line
            ' with a numelements attribute absorbs them.
            IsOptimizedBlock = 0
            Patch_NumElement = 0
            '
            '  open template file, read/process record
            '
            Using TemplateFileData As FileStream = BehaviorFileInfo.Open(FileMode.Open, FileAccess.Read)
                Using TemplateFileReader As New StreamReader(TemplateFileData)

                    While TemplateFileReader.EndOfStream = False
                        TemplateLine = TemplateLine + 1
                        CurrentLine = TemplateLine
                        NextLine = TemplateFileReader.ReadLine
                        '
                        If MyBO = 0 And BehaviorType <> 0 And TemplateLine = 1 Then
                            ' For BehaviorType other than 0, and only when MyBO is 0, the first
                            ' template line is handed to Check_Template_Entry. Any result other
                            ' than -2 drops that line from the output.
                            If Check_Template_Entry(TemplateFileName, NextLine, BehaviorFileLength) <> -2 Then Continue While
                        End If
                        '
                        If Left$(NextLine, 13) = "<!-- COMMENT:" Then Continue While
                        ' Main-block markers are checked longest prefix first, because "<!-- $*$"
                        ' and "<!-- $**$" also begin with "<!-- $*". WriteOutputLine is reused
                        ' here to flag a marker found in the wrong state.
                        WriteOutputLine = False
                        If Left$(NextLine, 8) = "<!-- $*$" Then
                            If Not SubBlockMain Then
                                ' A main-block end marker outside a main block is an error, raised
                                ' below.
                                WriteOutputLine = True
                            Else
                                SubBlockMain = False : InBlockMain = False
                            End If
                        ElseIf Left$(NextLine, 9) = "<!-- $**$" Then
                            If Not SubBlockMain Then
                                WriteOutputLine = True
                            Else
                                ' <!-- $**$ inside a main block flips suppression, so the lines
                                ' after it take the opposite setting from the lines before it.
                                InBlockMain = Not InBlockMain
                            End If
                        ElseIf Left$(NextLine, 7) = "<!-- $*" Then
                            If SubBlockMain Then
                                ' A main-block start inside another main block is an error, raised
                                ' below.
                                WriteOutputLine = True
                            Else  ' start of each main block
                                SubBlockMain = True : InBlockMain = True
                                tempstringarray = Split(NextLine, "$")
                                ' The marker text between the first two dollar signs starts with
                                ' "*", so Mid$ from position 2 yields the block name, for example
                                ' "FNIS" from "*FNIS".
                                tempstring = Mid$(tempstringarray(1), 2)
                                If Left$(tempstring, 1) = "_" Then
                                    ' For a name starting with "_", suppression is the result of
                                    ' TestGeneration = 2: its lines are skipped when
                                    ' TestGeneration is 2 and kept otherwise.
                                    InBlockMain = (TestGeneration = 2)  'generate patched blocks only if TestGeneration = 2
                                    ' badtag makes sure the patched-template notice is logged at
                                    ' most once per template.
                                    If TestGeneration = 1 And Not badtag Then ' if test mark it in the log once
                                        tempstringarray = Split(TemplateFileName, "\")
                                        LogOutput("PATCHED TEMPLATE: " & tempstringarray(UBound(tempstringarray)), True, True)
                                        badtag = True
                                    End If
                                ElseIf tempstring = "FNIS" Then
                                    ' FNIS and FNIS_AA blocks are kept only when TestGeneration is
                                    ' 0.
                                    InBlockMain = (TestGeneration <> 0)
                                ElseIf tempstring = "FNIS_AA" Then
                                    InBlockMain = (TestGeneration <> 0)
                                Else
                                    ' A patch name keeps its block only when that patch is active.
                                    ' A name matching no PatchID keeps the suppression set at the
                                    ' block start, so the block is dropped.
                                    For i = 0 To PatchCount - 1
                                        If tempstring = PatchID(i) Then
                                            InBlockMain = Not (isPatch(i))
                                            ' Setting the loop variable past its end stops the
                                            ' search at the first match.
                                            i = PatchCount
                                        End If
                                    Next i
                                End If
                            End If
                        End If

                        ' Misplaced main-block markers stop generation with error 2016. Marker
                        ' lines themselves are never written, and neither is any line of a
                        ' suppressed main block.
                        If WriteOutputLine Then
                            ErrString = Str$(TemplateLine) & " (" & TemplateFileName & ")"
                            Err.Raise(2016)
                        ElseIf InBlockMain Or Left$(NextLine, 7) = "<!-- $*" Then
                            Continue While
                        End If

                        ' End of a multiplication block: the buffered lines are repeated at top
                        ' level (Outerindex -1), and the optimized flag is cleared for the next
                        ' block. An end marker without a matching start raises error 2002.
                        If Left$(NextLine, 7) = "<!-- $$" Then
                            If InBlock Then
                                InBlock = False
                                MultiplyBlock(0, BehaviorTemplateIndex, Multiplier, tempstring2, -1, IsOptimizedBlock, OutArray, iOut, BehaviorType)
                                IsOptimizedBlock = 0
                            Else
                                ErrInt = TemplateLine
                                ErrString = TemplateFileName
                                Err.Raise(2002)
                            End If

                        ElseIf Left$(NextLine, 6) = "<!-- $" And Mid$(NextLine, 7, 1) <> "-" And Mid$(NextLine, 7, 1) <> "^" And Mid$(NextLine, 7, 2) <> "RI" And Mid$(NextLine, 7, 1) <> "*" And Mid$(NextLine, 7, 1) <> "#" Then
                            ' Any "<!-- $" line not handled elsewhere (not $-, $^, $RI, $* or $#)
                            ' starts a multiplication block. Blocks cannot nest, so a second start
                            ' raises error 2003.
                            If InBlock Then
                                ErrInt = TemplateLine
                                ErrString = TemplateFileName
                                Err.Raise(2003)
                            Else
                                BehaviorTemplateIndex = -1
                                InBlock = True

                                'User Template Marker Line, read memory address
                                tempstringarray = Split(NextLine, "$")
                                ' The marker needs at least two dollar signs so that there is
                                ' payload text between them.
                                If UBound(tempstringarray) <= 1 Then
                                    ErrInt = TemplateLine
                                    Err.Raise(2004)
                                Else
                                    BlockStartInTemplate = TemplateLine
                                    RecIncrement = 0
                                    ' The payload takes one of these forms: "count",
                                    ' "count/increment", "symbol:count/increment" or
                                    ' "symbol:RecIndex:count/increment".
                                    tempstring = tempstringarray(1)
                                    'check for symbolic address
                                    tempstringarray = Split(tempstring, ":")
                                    ' A colon means a symbolic address is defined. Its value is
                                    ' the RecIndex the block starts at, which later code can look
                                    ' up through SymAddr and SymAddrVal.
                                    If UBound(tempstringarray) >= 1 Then
                                        SymAddr(SymAddrInd) = tempstringarray(0)
                                        ' Three parts mean the middle one sets the start index: a
                                        ' number resets RecIndex, and "RI" keeps the current
                                        ' value. For example, "Sym:2000:b/3" sets RecIndex to
                                        ' 2000, records Sym at 2000, uses increment 3 and count
                                        ' expression "b".
                                        If UBound(tempstringarray) = 2 Then
                                            If IsNumeric(tempstringarray(1)) Then
                                                RecIndex = CInt(tempstringarray(1))
                                            ElseIf tempstringarray(1) = "RI" Then
                                                RecIndex = RecIndex + 0
                                            Else
                                                tempstring = "0"
                                            End If
                                            ' The count/increment part is moved into slot 1, so
                                            ' both the two-part and three-part forms continue the
                                            ' same way.
                                            tempstringarray(1) = tempstringarray(2)
                                        End If
                                        SymAddrVal(SymAddrInd) = RecIndex
                                        tempstringarray = Split(tempstringarray(1), "/")
                                        ' An "opt" increment marks an optimized block. Its
                                        ' RecIndex advance comes from OptimizedCount in
                                        ' MultiplyBlock and not from RecIncrement.
                                        If tempstringarray(1) = "opt" Then
                                            IsOptimizedBlock = 1
                                            RecIncrement = 1
                                        Else
                                            RecIncrement = EvalExpression(tempstringarray(1), 0, 0, tempstring2, BehaviorType)
                                        End If
                                        tempstring = tempstringarray(0)
                                        ' A block with a non-positive increment or an empty symbol
                                        ' name gets an empty count expression.
                                        If RecIncrement <= 0 Or SymAddr(SymAddrInd) = "" Then tempstring = ""
                                        If DebugOutput > 0 Then LogOutput("Symbolic:" & Str$(SymAddrInd) & " " & SymAddr(SymAddrInd) & " Addr:" & Str$(SymAddrVal(SymAddrInd)), False, True)
                                        SymAddrInd = SymAddrInd + 1
                                    Else
                                        ' Without a symbol, an optional "/increment" part is split
                                        ' off; otherwise RecIncrement stays 0.
                                        If InStr(tempstring, "/") > 0 Then
                                            tempstringarray = Split(tempstring, "/")
                                            tempstring = tempstringarray(0)
                                            RecIncrement = EvalExpression(tempstringarray(1), 0, 0, tempstring2, BehaviorType)
                                        End If
                                    End If

                                    ' The count expression decides how many times MultiplyBlock
                                    ' repeats the block; a negative result raises error 2005.
                                    Multiplier = EvalExpression(tempstring, 0, 0, tempstring2, BehaviorType)
                                    If Multiplier < 0 Then
                                        ErrInt = TemplateLine
                                        ErrString = TemplateFileName
                                        Err.Raise(2005)
                                    End If
                                    tempstring2 = ""
                                    ' A short non-numeric count expression, such as "b", also
                                    ' names the block type passed to MultiplyBlock, which uses it
                                    ' to find each repetition's animation options. Otherwise the
                                    ' type is empty.
                                    If Len(tempstring) <= 3 And Not IsNumeric(tempstring) Then tempstring2 = tempstring
                                End If
                            End If

                        ElseIf InBlock Then
                            ' Buffered lines are limited by the upper bound of BehaviorTemplate;
                            ' one line too many raises error 2006.
                            If BehaviorTemplateIndex >= UBound(BehaviorTemplate) Then
                                ErrInt = TemplateLine
                                ErrString = TemplateFileName
                                Err.Raise(2006)
                            Else
                                BehaviorTemplateIndex = BehaviorTemplateIndex + 1
                                BehaviorTemplate(BehaviorTemplateIndex) = NextLine
                            End If

                        Else
                            If InBlockMain Then Continue While
                            ' simple lines in the template without markers
                            If SubBlockMain And Left$(NextLine, 2) = "$B" Then  'skeleton bone lines
                                ' Bone lines are expanded only in normal generation. The line
                                ' writes one value per bone beyond SkeletonDefaultBones: "$B0"
                                ' writes zeros, "$B1" writes ones and "$Bn" writes the bone
                                ' numbers.
                                If TestGeneration = 0 Then
                                    strbones = ""
                                    For i = 0 To currBones - SkeletonDefaultBones - 1
                                        ' Values are grouped 16 per output line, each line
                                        ' starting with four tabs. For example, 20 extra bones
                                        ' give one line of 16 values and one of 4; zero extra
                                        ' bones write nothing.
                                        If i Mod 16 = 0 Then strbones = vbTab & vbTab & vbTab & vbTab
                                        If Mid$(NextLine, 3, 1) = "0" Then
                                            strbones = strbones & " 0.000000"
                                        ElseIf Mid$(NextLine, 3, 1) = "1" Then
                                            strbones = strbones & " 1.000000"
                                        ElseIf Mid$(NextLine, 3, 1) = "n" Then
                                            strbones = strbones & " " & (i + SkeletonDefaultBones).ToString("d")
                                        End If
                                        If i = currBones - SkeletonDefaultBones - 1 Or i Mod 16 = 15 Then
                                            If IsNothing(OutArray) Then
                                                BehaviorFile.WriteLine(strbones)
                                            Else
                                                OutArray(iOut) = strbones
                                                iOut += 1
                                            End If
                                            OutputLine = OutputLine + 1
                                        End If
                                    Next i

                                End If
                            ElseIf Left$(NextLine, 7) = "<!-- $#" Then
                                ' The text after "<!-- $#" is split on spaces into element name,
                                ' the =" token and the quoted value; fewer than three parts raise
                                ' error 2016.
                                tempstringarray = Split(Mid(NextLine, 8), " ")
                                If UBound(tempstringarray) < 2 Then
                                    ErrString = Str$(TemplateLine) & " (" & TemplateFileName & ")"
                                    Err.Raise(2016)
                                End If
                                ' tempstringarray(0):  element name with or without _ in front
                                ' tempstringarray(1):  ="
                                ' tempstringarray(2):  value in ""
                                tempstring = Replace(tempstringarray(2), "$", "")
                                ' The value has its dollar signs removed and is read as a number;
                                ' Val yields 0 for text that does not start with a number.
                                numArg = CInt(Val(tempstring))
                                ' Names starting with "_" add their count whenever TestGeneration
                                ' is not 2. Other names add only in normal generation: FNIS_AA
                                ' entries add the evaluated expression, and patch names add only
                                ' if that patch is active.
                                If Left(tempstringarray(0), 1) = "_" And TestGeneration <> 2 Then
                                    Patch_NumElement += numArg
                                ElseIf TestGeneration = 0 Then
                                    If Left(tempstringarray(0), 7) = "FNIS_AA" Then
                                        Patch_NumElement += EvalExpression(tempstring, 0, 0, tempstring2, BehaviorType)
                                    Else
                                        For i = 0 To PatchCount - 1
                                            If tempstringarray(0) = PatchID(i) Then
                                                If (isPatch(i)) Then Patch_NumElement += numArg
                                                i = PatchCount
                                            End If
                                        Next i
                                    End If
                                End If
                            Else
                                ' A pending element count must be absorbed by the next line that
                                ' reaches here; if that line has no numelements attribute, error
                                ' 2016 is raised.
                                If Patch_NumElement > 0 Then
                                    noNumElem = True
                                    i = InStr(NextLine, "numelements=")
                                    If i > 0 Then
                                        ' InStr returns the position of the "n", so position i+12
                                        ' holds the opening quote and i+13 the first digit;
                                        ' splitting on quotes isolates the old number.
                                        tempstringarray = Split(Mid(NextLine, i + 13), """")
                                        numArg = CInt(Val(tempstringarray(0)))
                                        ' The old number is replaced by the sum and the rest of
                                        ' the line is kept. For example, numelements="5" with 3
                                        ' pending becomes numelements="8", and the pending count
                                        ' is cleared.
                                        NextLine = Left(NextLine, i + 12) & (numArg + Patch_NumElement).ToString & Mid(NextLine, i + 13 + Len(tempstringarray(0)))
                                        noNumElem = False
                                        Patch_NumElement = 0
                                    End If
                                    If noNumElem Then
                                        ErrString = Str$(TemplateLine) & " (" & TemplateFileName & ")"
                                        Err.Raise(2016)
                                    End If
                                End If
                                ' In test generation, lines beginning with an XML comment are
                                ' dropped; in normal generation every remaining line is written.
                                If TestGeneration = 0 Or Left(NextLine, 5) <> "<!-- " Then
                                    If IsNothing(OutArray) Then
                                        BehaviorFile.WriteLine(NextLine)
                                    Else
                                        OutArray(iOut) = NextLine
                                        iOut += 1
                                    End If
                                    OutputLine = OutputLine + 1
                                End If
                            End If
                        End If   'END LINE PROCESSING
                    End While
                End Using
            End Using

            ' RecIndex now holds the first index after the last generated record.
            LogOutput("Max RecIndex: " & Str$(RecIndex), False, True)
            If IsNothing(OutArray) Then
                BehaviorFile.Close()
            Else
                ' In array mode the file is written only here, after all lines have been
                ' collected.
                WriteAFile(BehaviorFileName, OutArray, iOut)
            End If
        End Sub
        ''' <summary>
        ''' Writes BlockMult copies of the buffered template lines BlockFirst to BlockLast, where
        ''' each copy's BlockIndex selects the animation. GenerateBehavior calls it with Outerindex
        ''' -1 for top-level blocks; the method calls itself for $^ sub-blocks, passing the outer
        ''' BlockIndex. Inside the lines, $- markers act as conditional groups, $^ markers delimit
        ''' sub-blocks and $RI+ markers gate optimized lines.
        ''' </summary>
        Public Shared Sub MultiplyBlock(ByVal BlockFirst As Integer, ByVal BlockLast As Integer, ByVal BlockMult As Integer, ByVal Blocktype As String, ByVal Outerindex As Integer, ByVal isOptimizedBlock As Integer, ByRef OutArray() As String, ByRef iOut As Integer, ByVal BehaviorType As Integer)
            ' Input Files: none
            ' Output Files: behavior file
            ' purpose: multiply blocks
            Dim BlockIndex As Integer
            Dim Innerindex As Integer
            Dim Outerline As Integer
            Dim tlen As Integer
            Dim tempstring As String
            Dim tempstringarray() As String
            Dim BlockCount As Integer
            Dim Options As ULong
            Dim currentOption As ULong
            Dim WriteOutputLine As Boolean
            ' True inside a conditional group opened by a $- line and closed by $-$.
            Dim InBlock As Boolean
            ' True between a sub-block start $^ and its end $^$.
            Dim WriteSubBlock As Boolean
            ' When True, ordinary lines are skipped: a condition failed, an earlier branch already
            ' matched, or the lines belong to a sub-block that is written by the recursive call.
            Dim LastInner As Boolean
            ' Remembers whether lines were already being skipped when the current sub-block began,
            ' so that state can be restored at its end.
            Dim isSubBlock As Boolean
            Dim RIplusIndex As Integer
            Dim isAADefined As Boolean

            ' DEBUG ONLY
            If DebugOutput > 3 Then
                InputLine = BlockStartInTemplate
                If WriteDebug("MultipyBlock", 1, "BlockFirst:" & Str$(BlockFirst) & " BlockLast:" & Str$(BlockLast) & " BlockMult:" & Str$(BlockMult) & " Blocktype: " & Blocktype & " Outerindex:" & Str$(Outerindex), "") Then tlen = 0
            End If
            '
            '   OUTER LOOP BLOCKS NOT OPTIMIZED OR OPTIMIZED FIRST ANIMATION
            '
            For BlockIndex = 0 To BlockMult - 1
                ' For each top-level repetition of an optimized block, the record index the
                ' repetition starts at is stored per animation, and the optimized counters are
                ' cleared.
                If isOptimizedBlock > 0 And Outerindex = -1 Then
                    FurnitureID(BlockIndex) = RecIndex
                    OptimizedCount = 0
                    For BlockCount = 0 To UBound(OptimizedIndex)
                        OptimizedIndex(BlockCount) = 0
                    Next BlockCount
                End If
                InBlock = False
                WriteSubBlock = False
                LastInner = False
                ' Each pass walks every buffered line; marker lines change the skip state and only
                ' ordinary lines are written.
                For Innerindex = BlockFirst To BlockLast
                    ' processing logic: processing a line involves the following
                    ' decoding:                     retrieving symbolic variables, expressions etc.
                    InputLine = BlockStartInTemplate + Innerindex + 1
                    CurrentLine = InputLine
                    '
                    '   PASS-THROUGH for $-$ tagged records
                    '
                    If Left$(BehaviorTemplate(Innerindex), 9) = "<!-- $--$" Then
                        ' <!-- $--$ acts as an else branch: the lines after it are written only if
                        ' no earlier branch of the group matched. It is valid only inside a group,
                        ' otherwise error 2015 is raised.
                        If Not InBlock Then
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            LastInner = WriteOutputLine
                        End If

                    ElseIf Left$(BehaviorTemplate(Innerindex), 8) = "<!-- $-$" Then
                        ' <!-- $-$ closes the group, and output resumes.
                        If Not InBlock Then
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            InBlock = False
                            LastInner = False
                        End If
                    ElseIf Left$(BehaviorTemplate(Innerindex), 7) = "<!-- $-" Then
                        '
                        '   conditional output if animation flag is set
                        '   if condition is not met, skip the rest
                        '
                        If InBlock = False Then
                            ' The first $- line opens a group. Later $- lines in the same group
                            ' act as else-if branches.
                            InBlock = True
                            WriteOutputLine = False
                        End If
                        If WriteOutputLine Then
                            ' A branch already matched, so every later alternative in the group is
                            ' skipped.
                            LastInner = True
                        Else
                            tempstringarray = Split(BehaviorTemplate(Innerindex), "$")
                            ' A "-aa?.group" condition writes its lines only if that group has at
                            ' least one animation set. Each match is counted in AATotalAnimCount.
                            If Left(tempstringarray(1), 5) = "-aa?." Then
                                If FNISaa.isAADataRead Then
                                    tempstring = Mid(tempstringarray(1), 6)
                                    isAADefined = False
                                    For BlockCount = 0 To FNISaa.iAAGroup - 1
                                        If FNISaa.AAGroup(BlockCount) = tempstring Then
                                            WriteOutputLine = (FNISaa.AASetsPerGroup(BlockCount) > 0)
                                            If WriteOutputLine Then FNISaa.AATotalAnimCount += 1
                                            LastInner = Not WriteOutputLine 'skip this block as well as following blocks
                                            ' Setting the loop variable past its end stops the
                                            ' search at the first matching group.
                                            BlockCount = FNISaa.iAAGroup + 1
                                            isAADefined = True
                                        End If
                                    Next BlockCount
                                    If Not isAADefined Then LogOutput("AA group not found (-aa?): " & tempstring, True, True)
                                Else        ' skip this group as well as following groups
                                    ' Without alternate animation data, this branch and every
                                    ' later branch of the group are skipped.
                                    WriteOutputLine = False
                                    LastInner = True
                                End If
                            Else
                                ' Other conditions are option names, converted to a bit mask and
                                ' compared with the options of the animation this repetition
                                ' stands for.
                                currentOption = GetOptions(Mid(tempstringarray(1), 2), CurrentTemplate, is_template)
                                Options = AnimOption(GetAI(Blocktype, BlockIndex))
                                ' The line is kept only if every bit named by the condition is
                                ' also set in the animation's options. For example, currentOption=0101 and
                                ' Options=0111 match, but Options=0110 does not. A condition with no bits
                                ' always matches.
                                WriteOutputLine = (currentOption = (currentOption And Options))
                                ' A condition that is not met skips lines until the next branch or
                                ' the group end.
                                LastInner = Not WriteOutputLine
                            End If
                        End If
                        '
                    ElseIf Left$(BehaviorTemplate(Innerindex), 8) = "<!-- $^$" Then
                        ' A $^$ end marker without an open sub-block raises error 2015.
                        If Not WriteSubBlock Then
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            ' The sub-block is written by a recursive call with this repetition's
                            ' BlockIndex as Outerindex, unless its lines were being skipped when
                            ' it started or the optimized gate is closed. Because Outerindex is
                            ' then not negative, the nested call leaves RecIndex unchanged.
                            If isOptimizedBlock <> 2 And Not isSubBlock Then MultiplyBlock(FirstSubBlockLine, Innerindex - 1, SubBlockMult, Blocktype, BlockIndex, isOptimizedBlock, OutArray, iOut, BehaviorType)
                            WriteSubBlock = False
                            ' The skip state from before the sub-block is restored.
                            LastInner = isSubBlock
                        End If

                    ElseIf Left$(BehaviorTemplate(Innerindex), 7) = "<!-- $^" Then
                        ' Sub-blocks cannot nest, so a second $^ before the end marker raises
                        ' error 2015.
                        If WriteSubBlock Then
                            ErrString = Str(InputLine) & " (" & CurrentTemplate & ")"
                            Err.Raise(2015)
                        Else
                            WriteSubBlock = True
                            isSubBlock = LastInner
                            ' The sub-block lines are skipped during this pass, because the
                            ' recursive call at $^$ writes them.
                            LastInner = True
                            ' FirstSubBlockLine and SubBlockMult are shared fields and not locals;
                            ' they are passed as arguments when the sub-block ends.
                            FirstSubBlockLine = Innerindex + 1
                            tempstringarray = Split(BehaviorTemplate(Innerindex), "$")
                            ' The sub-block count is evaluated for the current repetition, so it
                            ' can differ per animation.
                            SubBlockMult = EvalExpression(Mid$(tempstringarray(1), 2), BlockIndex, 0, Blocktype, BehaviorType)
                        End If

                    ElseIf Left$(BehaviorTemplate(Innerindex), 9) = "<!-- $RI+" Then
                        tempstringarray = Split(BehaviorTemplate(Innerindex), "$")
                        tempstringarray = Split(tempstringarray(1), "+")
                        ' "<!-- $RI+n" reads slot n of OptimizedIndex, so n must lie within that
                        ' array's bounds.
                        RIplusIndex = CInt(tempstringarray(1))
                        If OptimizedIndex(RIplusIndex) = 0 Then
                            ' A zero slot closes the gate (value 2), and every following ordinary
                            ' line of this repetition is skipped. Comment lines beginning "<!--"
                            ' are also never written from a block.
                            isOptimizedBlock = 2
                        Else
                            isOptimizedBlock = 1
                        End If

                    ElseIf LastInner Or isOptimizedBlock = 2 Or Left$(BehaviorTemplate(Innerindex), 4) = "<!--" Then

                    Else
                        '
                        '   THE DEFAULT: Basic output line, can be multiplied or not )
                        '
                        If InStr(BehaviorTemplate(Innerindex), "$") > 0 Then
                            ' there are symbolic variables, we need to:
                            ' 1. decode/evaluate template characters $xxx$
                            ' 2. write the resulting string into Outputline
                            tempstringarray = Split(BehaviorTemplate(Innerindex), "$")
                            ' The dollar signs must come in pairs, so that the pieces at odd
                            ' positions are exactly the $...$ modifiers. For example, "a $x$ b"
                            ' splits into three pieces (upper bound 2, even); an odd number of
                            ' dollar signs raises error 2007.
                            If CBool(UBound(tempstringarray) Mod 2) Then
                                'multiples start and end maker are suppossed to be even
                                ErrInt = InputLine
                                ErrString = CurrentTemplate
                                Err.Raise(2007)
                            End If
                            For Outerline = 1 To UBound(tempstringarray) Step 2
                                ' Each modifier is replaced by its value for this repetition, and
                                ' the pieces are joined back without the dollar signs.
                                tempstringarray(Outerline) = EvalModifier(tempstringarray(Outerline), BlockIndex, Outerindex, Blocktype, InputLine, BehaviorType)
                            Next Outerline
                            tempstring = Join(tempstringarray, "")
                        Else    ' written to output for lines without any modifier
                            tempstring = BehaviorTemplate(Innerindex)
                        End If
                        If IsNothing(OutArray) Then
                            BehaviorFile.WriteLine(tempstring)
                        Else
                            OutArray(iOut) = tempstring
                            iOut += 1
                        End If
                        OutputLine = OutputLine + 1

                        'print this line if debug level 3 is specified
                        If (DebugOutput >= 3) Then
                            WriteDebug("", 99, tempstring, "")
                        End If
                    End If ' end limit block printing
                Next Innerindex
                ' Only top-level repetitions advance RecIndex. For example, RecIndex 1000 with
                ' RecIncrement 3 and BlockMult 4 ends at 1012; optimized blocks advance by
                ' OptimizedCount + 1 per repetition.
                If Outerindex < 0 Then
                    If isOptimizedBlock > 0 Then
                        RecIndex = RecIndex + OptimizedCount + 1
                    Else
                        RecIndex = RecIndex + RecIncrement
                    End If
                End If
                ' A closed optimized gate lasts only until the end of the current repetition.
                If isOptimizedBlock = 2 Then isOptimizedBlock = 1
            Next BlockIndex
            '
            If DebugOutput > 3 Then
                ' Ends the debug trace opened at the start of this call.
                If WriteDebug("MultipyBlock", 0, "", "") Then tlen = 0
            End If
        End Sub

    End Class
End Module
