' Builds a behavior file for one mod: the user picks the mod's animation list, whose lines are
' parsed into parallel animation tables, and a behavior template is then expanded against those
' tables into an xml file that an external converter turns into the .hkx placed in the behaviors
' folder. Main drives the run; ReadAnimationFile fills the tables and counters, and
' GenerateBehavior copies the template and hands each marked block to MultiplyBlock. MultiplyBlock
' repeats each block once per counted item and resolves its placeholders through
' GetBehaviorElement, AnalyzeExpression and GetOptions. Failures are raised as numbered errors
' whose context sits in ErrString or ErrInt, and Main's handler turns them into log text through
' WriteError. The template, log and output paths are relative to the working directory.
Imports System.IO

Imports IWshRuntimeLibrary

Public Class GenFNISModderForm
	''' <summary>
	''' Each table below is declared with these as upper bounds, so indices run from 0 to the
	''' constant.
	''' </summary>
	Private Const MAXANIM = 2000
	Private Const MAXANIMFILES = 10000
	Private Const MAXMODS = 200
	Private Const MAXBLOCKLEN = 400

	''' <summary>
	''' Relative to the working directory, so the tool must run two folder levels below the folder
	''' that holds meshes.
	''' </summary>
	Private Const PathToCharacter = "..\..\meshes\actors\character\"
	Private Const PathToBehavior = PathToCharacter & "behaviors\"
	Private Const PathToMale = PathToCharacter & "characters\"
	Private Const PathToFemale = PathToCharacter & "characters female\"
	Private Const PathToAnimation = PathToCharacter & "animations\"

	Private Const PathToTemplate = "templates\"
	Private Const PathToTempLog = "temporary_logs\"

	Private Const AnimListName = "FNIS_*_List.txt"

	Private Const FNISTemplateFile = PathToTemplate & "FNIS_Behavior_Template.txt"
	Private Const FNISRootTemplateFile = PathToTemplate & "FNISRoot_Behavior_Template.txt"
	Private Const DefaultMaleTemplateFile = PathToTemplate & "defaultmale_Template.txt"
	Private Const DefaultFeMaleTemplateFile = PathToTemplate & "defaultfemale_Template.txt"
	Private Const FNISUserLog = PathToTempLog & "GenerateFNIS_LogFile.txt"

	Private Const FNISBehaviorName = "FNIS_*_Behavior.hkx"
	Private Const FNISRootBehaviorFile = "FNISRoot_Behavior.hkx"
	Private Const DefaultMaleFile = "defaultmale.hkx"
	Private Const DefaultFemaleFile = "defaultfemale.hkx"

	Private Const FNISRootBehaviorXMLFile = "FNISRoot_Behavior.xml"
	Private Const DefaultMaleXMLFile = "defaultmale.xml"
	Private Const DefaultFemaleXMLFile = "defaultfemale.xml"

	Private Const DontAskFile = "DontAskAgainForLink.txt"
	Private Const DontAskText = "This file prevents being asked again, if you want a link on your desktop."

	''' <summary>
	''' The asterisk is replaced by the input xml path and # by the output hkx path; the quotes keep
	''' paths with spaces together.
	''' </summary>
	Private Const hkxConvert = "hkxcmd.exe convert -v:WIN32 ""*"" ""#"""

	''' <summary>
	''' Late-bound text streams created by oFS: BehaviorFile receives the xml written by
	''' GenerateBehavior and MultiplyBlock, and LogFile receives LogOutput text.
	''' </summary>
	Private BehaviorFile As Object
	Private LogFile As Object
	Private oFS As Object = CreateObject("Scripting.FileSystemObject")

	''' <summary>
	''' Parallel animation tables indexed 0 to AnzAnim-1 in list order; AnimMod holds the MyMod
	''' index of each animation's folder, and MyMod is filled from index 1.
	''' </summary>
	Private AnimType(MAXANIM) As Char
	Private AnimOption(MAXANIM) As UInt16
	Private AnimBlend(MAXANIM) As String
	Private AnimEvent(MAXANIM) As String
	Private AnimObject(MAXANIM) As String
	Private AnimFile(MAXANIMFILES) As String
	Private AnimMod(MAXANIMFILES) As Int32
	Private MyMod(MAXMODS) As String
	''' <summary>
	''' Holds the lines of the block GenerateBehavior is currently buffering, starting at index 0.
	''' </summary>
	Private BehaviorTemplate(MAXBLOCKLEN) As String

	''' <summary>
	''' Total animations, mod folders, and animations of type b and type o; AnalyzeExpression reads
	''' them as block counts.
	''' </summary>
	Private AnzAnim As Int32
	Private AnzMod As Int32
	Private Anz_b As Int32
	Private Anz_o As Int32

	''' <summary>
	''' Number of the template line last read; MultiplyBlock derives the template line of a buffered
	''' line from it for error messages.
	''' </summary>
	Private TemplateLine As Int32
	''' <summary>
	''' Context for the numbered errors, read by WriteError when building the message.
	''' </summary>
	Private ErrString As String
	Private ErrInt As Int32

	Private oFile 'object


	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		Main()
	End Sub

	''' <summary>
	''' Offers the desktop shortcut before closing the form.
	''' </summary>
	Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
		CreateShortCut("GenerateFNISforModders")
		Me.Close()
	End Sub

	Public Sub Main()
		On Error GoTo err_main

		Dim Animlist As String
		Dim oldDirectory As String

		oldDirectory = System.Environment.CurrentDirectory
		With OpenFileDialog1
			.Filter = "FNIS File List (FNIS_*_List.txt)|FNIS_*_List.txt|All Files (*.*)|*.*"
			.FilterIndex = 1
			.InitialDirectory = PathToAnimation
			.Title = "Select FNIS Animation List of your mod"
			' A cancelled dialog clears FileName, so the empty check below ends the run.
			If .ShowDialog() <> DialogResult.OK Then .FileName = ""
			Animlist = .FileName.ToString
		End With
		If Animlist = "" Then Exit Sub
		' The constant paths are relative, so the working directory from before the dialog is
		' restored.
		ChDir(oldDirectory)
		With My.Computer.FileSystem
			' The old log is removed first; LogOutput and FinishSub only touch LogFile while this
			' file exists.
			If .FileExists(FNISUserLog) Then .DeleteFile(FNISUserLog)
			If Not .DirectoryExists(PathToTempLog) Then Err.Raise(2019)
		End With
		LogFile = oFS.CreateTextFile(FNISUserLog, False)
		Dim Split2() As String
		' The list's parent folder is the mod name: ...\animations\MyMod\FNIS_MyMod_List.txt gives
		' MyMod, and the file name must then be FNIS_MyMod_List.txt, compared without case, or
		' 2020 is raised.
		Split2 = Split(Animlist, "\")
		MyMod(1) = Split2(UBound(Split2) - 1)

		If LCase(Split2(UBound(Split2))) = LCase(Replace(AnimListName, "*", MyMod(1))) Then
			LogOutput("Animlist used: " & Animlist, True)

		Else
			ErrString = MyMod(1) & "/" & Split2(UBound(Split2))
			Err.Raise(2020)
		End If

		' One mod folder per run, stored at index 1, so ReadAnimationFile tags every animation
		' with 1.
		AnzAnim = 0 : AnzMod = 1
		Anz_b = 0 : Anz_o = 0

		TextBox1.Text = ""

		LogOutput("Reading Animation File List ...", True)
		ReadAnimationFile(Animlist, 1)

		Dim FName As String
		Dim JName As String
		LogOutput("Generating FNIS mod Behavior File xml...", True)
		' For mod MyMod this gives FNIS_MyMod_Behavior.hkx, with the xml written as
		' temporary_logs\FNIS_MyMod_Behavior.xml.
		FName = Replace(FNISBehaviorName, "*", MyMod(1))
		JName = Replace(FName, ".hkx", ".xml")
		If My.Computer.FileSystem.FileExists(PathToTempLog & JName) Then My.Computer.FileSystem.DeleteFile(PathToTempLog & JName)
		GenerateBehavior(FNISTemplateFile, PathToTempLog & JName)
		LogOutput("Converting mod Behavior xml to hkx ...", True)
		If My.Computer.FileSystem.FileExists(FName) Then My.Computer.FileSystem.DeleteFile(FName)
		' Runs the converter hidden and waits for it to end; it writes the hkx into the working
		' directory, and the file's absence afterwards is the failure check, raising 2012.
		Shell(Replace(Replace(hkxConvert, "*", PathToTempLog & JName), "#", FName), AppWinStyle.Hide, True)
		ErrString = ""
		If Not My.Computer.FileSystem.FileExists(FName) Then ErrString = FName : Err.Raise(2012)
		LogOutput("Removing old behavior file ...", False)
		If My.Computer.FileSystem.FileExists(PathToBehavior & FName) Then My.Computer.FileSystem.DeleteFile(PathToBehavior & FName)
		LogOutput("Coying new behavior files to standard location ...", False)
		My.Computer.FileSystem.CopyFile(FName, PathToBehavior & FName)

		LogOutput(vbNewLine & FName & " successfully created.", True)
		FinishSub()
		Exit Sub

' Every raised error lands here: the message is logged, the log is closed, and the behavior xml
' stream is closed if its file was created.
err_main:
		WriteError()
		FinishSub()
		If My.Computer.FileSystem.FileExists(PathToTempLog & JName) Then BehaviorFile.close()

	End Sub

	''' <summary>
	''' Appends each line of a template file to BehaviorTemplate, continuing after the current
	''' TemplateLine value; a missing file raises 2001.
	''' </summary>
	Public Sub ReadBehaviorTemplate(ByVal TemplateFile As String)
		Dim oFile As FileInfo
		oFile = New FileInfo(TemplateFile)
		If Not oFile.Exists Then
			ErrString = TemplateFile
			Err.Raise(2001)
		End If
		Using fs As FileStream = oFile.Open(FileMode.Open, FileAccess.Read)
			Using sr As StreamReader = New StreamReader(fs)
				Do While Not sr.EndOfStream
					TemplateLine = TemplateLine + 1
					BehaviorTemplate(TemplateLine) = sr.ReadLine()
				Loop
			End Using
		End Using
	End Sub

	''' <summary>
	''' Copies the template to the output file, buffering each block between a header line starting
	''' &lt;!-- $ with a count and a &lt;!-- $$ end line and passing it to MultiplyBlock, which
	''' writes the expanded copies in place. The end marker is tested first because it also begins
	''' with &lt;!-- $; lines starting &lt;!-- $- are sub-block markers and are buffered like
	''' ordinary block lines.
	''' </summary>
	Public Sub GenerateBehavior(ByVal TemplateFileName As String, ByVal BehaviorFileName As String)
		Dim oFile As FileInfo
		Dim TLine As String
		Dim BlockCount As Int32
		Dim BlockType As Int32
		Dim Splitter() As String
		oFile = New FileInfo(TemplateFileName)
		If Not oFile.Exists Then
			ErrString = TemplateFileName
			Err.Raise(2001)
		End If
		BehaviorFile = oFS.CreateTextFile(BehaviorFileName, False)
		TemplateLine = 0
		Dim SType As String
		SType = ""
		Dim InBlock As Boolean = False
		Using fs As FileStream = oFile.Open(FileMode.Open, FileAccess.Read)
			Using sr As StreamReader = New StreamReader(fs)
				Do While Not sr.EndOfStream
					TemplateLine = TemplateLine + 1
					TLine = sr.ReadLine
					If Strings.Left(TLine, 7) = "<!-- $$" Then
						' An end marker with no open block raises 2002.
						If InBlock Then InBlock = False : MultiplyBlock(BlockCount, BlockType, SType) _
						Else ErrInt = TemplateLine : Err.Raise(2002)
					ElseIf Strings.Left(TLine, 6) = "<!-- $" And Not Mid(TLine, 7, 1) = "-" Then
						If InBlock Then
							ErrInt = TemplateLine
							Err.Raise(2003)
						Else
							BlockCount = -1
							InBlock = True
							' Example: header <!-- $b$ --> splits into three parts, repeats the
							' block Anz_b times and sets SType to b; <!-- $b+2$ --> counts Anz_b+2
							' but leaves SType empty.
							Splitter = Split(TLine, "$")
							' Fewer than two $ signs means the count is not closed, raising 2004.
							If UBound(Splitter) <= 1 Then
								ErrInt = TemplateLine
								Err.Raise(2004)
							Else
								BlockType = AnalyzeExpression(Splitter(1))
								If BlockType < 0 Then ErrInt = TemplateLine : Err.Raise(2005)
								SType = ""
								' Only a single-letter count such as b or o names the animation
								' type the block's placeholders read from.
								If Len(Splitter(1)) = 1 And Not IsNumeric(Splitter(1)) Then SType = Splitter(1)
							End If
						End If
					Else
						If InBlock Then
							' BlockCount is the last filled index, starting at -1; a block longer
							' than the array raises 2006, typically from a missing end marker.
							If BlockCount >= UBound(BehaviorTemplate) Then
								ErrInt = TemplateLine
								Err.Raise(2006)
							Else
								BlockCount = BlockCount + 1
								BehaviorTemplate(BlockCount) = TLine
							End If
						Else
							' Lines outside blocks are copied unchanged.
							BehaviorFile.WriteLine(TLine)
						End If
					End If
				Loop
			End Using
		End Using
		BehaviorFile.Close()
	End Sub

	''' <summary>
	''' Evaluates a block count as a sum of terms split on +: numbers, b and o for the type counts,
	''' ?b and ?o for 1 when that type exists, and m for the mod count; any other term returns -1.
	''' Example: with Anz_b = 3 and Anz_o = 2, ?b+o+1 gives 1+2+1 = 4.
	''' </summary>
	Public Function AnalyzeExpression(ByVal CountString As String) As Int32
		Dim SplitArray() As String
		Dim SplitBuffer As String
		Dim Index As Int32
		Dim oReturn As Int32
		oReturn = 0
		SplitArray = Split(CountString, "+")
		For Index = 0 To UBound(SplitArray)
			SplitBuffer = SplitArray(Index)
			If IsNumeric(SplitBuffer) Then
				oReturn = oReturn + Val(SplitBuffer)
			ElseIf SplitBuffer = "b" Then
				oReturn = oReturn + Anz_b
			ElseIf SplitBuffer = "o" Then
				oReturn = oReturn + Anz_o
			ElseIf SplitBuffer = "?b" Then
				If Anz_b > 0 Then oReturn = oReturn + 1
			ElseIf SplitBuffer = "?o" Then
				If Anz_o > 0 Then oReturn = oReturn + 1
			ElseIf SplitBuffer = "m" Then
				oReturn = oReturn + AnzMod
			Else
				Return -1
			End If
		Next
		Return oReturn
	End Function

	Public Sub MultiplyBlock(ByVal BlockLast As Int32, ByVal BlockMult As Int32, ByVal blocktype As String)
		Dim Multiplier As Int32
		Dim Block As Int32               'counter for current block (0..BlockLast)
		Dim S_index As Int32             'counter for multiplying block (0.. ) BlockMult
		Dim SplitCount As Int32           'counter for split arrays
		Dim MItemText As String           'current selection string
		Dim ItemReplace As String         'Replacement for MItemText
		Dim SplitArray() As String        'Array returned from Split command for MItemText
		Dim SelectionString As String = ""    'option string for current animation
		Dim SubBlockActivated As Boolean  'true if current animation was selected in sub block
		Dim AnimOption As UInt16          'Options for this animation...need to be all set for selection
		Dim NotInContained As Boolean
		Dim SelectionArray() As String
		Dim MAnimOption As UInt16
		Dim BlendOut As Boolean
		Multiplier = 0
		'For each additional generation
		For S_index = Multiplier To BlockMult - 1
			'For each Block element
			SubBlockActivated = False
			BlendOut = False
			For Block = 0 To BlockLast
				'Filter accordingly
				If Strings.Left(BehaviorTemplate(Block), 8) = "<!-- $-$" Then
					If Not SubBlockActivated Then ErrInt = TemplateLine - BlockLast - 1 + Block : Err.Raise(2015) _
					Else SubBlockActivated = False : BlendOut = False
				ElseIf Strings.Left(BehaviorTemplate(Block), 9) = "<!-- $--$" Then
					' $--$ switches to the alternative part of the sub-block by inverting whether
					' lines are written.
					If Not SubBlockActivated Then ErrInt = TemplateLine - BlockLast - 1 + Block : Err.Raise(2015) _
					Else BlendOut = Not BlendOut
				ElseIf Strings.Left(BehaviorTemplate(Block), 7) = "<!-- $-" Then
					If SubBlockActivated Then
						ErrInt = TemplateLine - BlockLast - 1 + Block
						Err.Raise(2015)
					Else
						SubBlockActivated = True
						SelectionArray = Split(BehaviorTemplate(Block), "$")
						' The required options follow the $- prefix; lines are hidden when the
						' current animation lacks any of those bits. Example: a,h requires 3, and
						' an animation with options 1 gives 3 And 1 = 1, so BlendOut becomes true.
						AnimOption = GetOptions(Mid(SelectionArray(1), 2), TemplateLine - BlockLast - 1 + Block, SelectionString, 1)
						MAnimOption = Val(GetBehaviorElement(4, blocktype, S_index))
						BlendOut = (AnimOption <> (AnimOption And MAnimOption))
					End If	 'If SubBlockActivated
					'Not a block start or end
				ElseIf Not BlendOut Then
					If InStr(BehaviorTemplate(Block), "$") Then
						SelectionArray = Split(BehaviorTemplate(Block), "$")
						' The text between the first two $ signs picks the replacement by its
						' first letter.
						MItemText = SelectionArray(1)
						ItemReplace = ""
						If Strings.Left(MItemText, 1) = "E" Then
							'event
							ItemReplace = GetBehaviorElement(1, Mid(MItemText, 2, 1), S_index)
						ElseIf Strings.Left(MItemText, 1) = "F" Then
							'file
							If Len(MItemText) > 1 Then
								ItemReplace = GetBehaviorElement(2, Mid(MItemText, 2, 1), S_index)
							Else
								' Plain F indexes AnimFile by S_index across all animations
								' regardless of type; a leading ..\ is stripped, otherwise the mod
								' folder name is prefixed.
								If Strings.Left(AnimFile(S_index), 3) = "..\" Then
									ItemReplace = Mid(AnimFile(S_index), 4)
								Else
									ItemReplace = MyMod(AnimMod(S_index)) & "\" & AnimFile(S_index)
								End If
							End If
						ElseIf Strings.Left(MItemText, 1) = "O" Then
							'object
							ItemReplace = GetBehaviorElement(3, "o", S_index)
						ElseIf Strings.Left(MItemText, 1) = "M" Then
							'My folder
							ItemReplace = MyMod(S_index + 1)
						ElseIf Strings.Left(MItemText, 1) = "-" Then
							'SelectBasedOnAnimOptions (- or -a,h,Tn/folder/-a,Tn,Ts,/folder/folder)
							MAnimOption = Val(GetBehaviorElement(4, blocktype, S_index))  'Option bits for current animation
							' Fields after the - alternate option sets and texts and end with a
							' default text, as in -a/X/h/Y/Z.
							SplitArray = Split(Mid(MItemText, 2), "/")
							If UBound(SplitArray) Mod 1 = 1 Then
								ItemReplace = ""
							ElseIf UBound(SplitArray) = 0 Then
								' A single field only yields text when it is exactly the blend
								' option B (bit 16) and the animation has B; it is then replaced
								' by the animation's blend value, otherwise it stays empty and
								' raises 2008 below.
								AnimOption = GetOptions(SplitArray(0), TemplateLine - BlockLast - 1 + Block, SelectionString, 2)
								ItemReplace = SplitArray(UBound(SplitArray))
								If UBound(SplitArray) = 0 Then
									If AnimOption = 16 And (MAnimOption And 16) = 16 Then
										ItemReplace = GetBehaviorElement(5, blocktype, S_index)
									Else
										ItemReplace = ""
									End If
								End If
							Else
								NotInContained = False
								If MAnimOption > 0 Then
									' The first pair whose options are all present wins, and
									' setting SplitCount past the end stops the loop. For
									' -a/X/h/Y/Z and an animation with only h (2): a needs 1, and
									' 1 And 2 = 0, so it fails; h matches and gives Y. With no
									' options or no match, Z is used.
									For SplitCount = 0 To UBound(SplitArray) - 2 Step 2
										AnimOption = GetOptions(SplitArray(SplitCount), TemplateLine - BlockLast - 1 + Block, SelectionString, 2)
										If AnimOption = (AnimOption And MAnimOption) Then
											ItemReplace = SplitArray(SplitCount + 1)
											SplitCount = UBound(SplitArray) + 1
											NotInContained = True
										End If
									Next
								End If
								If Not NotInContained Then
									ItemReplace = SplitArray(UBound(SplitArray))
								End If
							End If
						ElseIf InStr(MItemText, "/") > 0 Then
							'TextRange "A/B"
							SplitArray = Split(MItemText, "/")
							' A/B counts from A in steps of B: 3/2 gives 3, 5, 7 for S_index 0, 1,
							' 2.
							SplitCount = AnalyzeExpression(SplitArray(0))
							If SplitCount >= 0 And IsNumeric(SplitArray(1)) Then
								ItemReplace = Format((SplitCount + S_index * Val(SplitArray(1))), "0")
							Else
								ErrInt = TemplateLine - BlockLast - 1 + Block
								Err.Raise(2007)
							End If
						End If
						' An empty replacement, including an unknown first letter or no matching
						' animation, raises 2008.
						If ItemReplace = "" Then ErrInt = TemplateLine - BlockLast - 1 + Block : Err.Raise(2008)
						SelectionArray(1) = ItemReplace
						MItemText = Join(SelectionArray, "")
						BehaviorFile.WriteLine(MItemText)
					Else
						BehaviorFile.WriteLine(BehaviorTemplate(Block))
					End If
				End If	 'If sub block
			Next 'Next Block
		Next 'Next count_generation
	End Sub

	''' <summary>
	''' Scans the tables in list order counting only entries of type CAnimType and returns the
	''' element of the Index-th one, counted from 0; if fewer exist it returns an empty string.
	''' Example: with types b, o, b, type b index 1 is entry 2. Options come back through Str, so
	''' callers convert them with Val.
	''' </summary>
	Public Function GetBehaviorElement(ByVal BEtype As Int32, ByVal CAnimType As Char, ByVal Index As Int32) As String
		'called from behavior template during event replacement
		'BEtype = 1: Event
		'BEtype = 2: file
		'BEtype = 3: object
		'BEtype = 4: options
		'BEtype = 5: blend
		'returns requested element of animation arrays
		Dim i As Int32
		Dim j As Int32
		i = 0
		j = 0
		Dim SwReturn As Boolean = False
		Do While i < AnzAnim And Not SwReturn
			If CAnimType = AnimType(i) Then
				If Index = j Then
					'found it
					SwReturn = True
					If BEtype = 1 Then
						Return AnimEvent(i)
					ElseIf BEtype = 2 Then
						Return MyMod(AnimMod(i)) & "\" & AnimFile(i)
					ElseIf BEtype = 3 Then
						Return AnimObject(i)
					ElseIf BEtype = 4 Then
						Return Str(AnimOption(i))
					ElseIf BEtype = 5 Then
						Return AnimBlend(i)
					End If
				Else
					j = j + 1	 'next one
				End If
			End If
			i = i + 1
		Loop
		Return ""
	End Function
	''' <summary>
	''' Parses each line not starting with ' as a type letter, optional -options, event and file,
	''' plus an object for type o. Only lines of 3 to 5 words are parsed; others, such as blank
	''' lines, are skipped without error. Example: o -a,B1.5 Ev anim.hkx Obj gives option bits 17,
	''' blend 1.5, event Ev, file anim.hkx and object Obj.
	''' </summary>
	Public Sub ReadAnimationFile(ByVal AnimListFile As String, ByVal n As Int32)
		'called for each selected Animlist
		'core routine of FNIS. Results stored in tables
		Dim oFile As FileInfo
		oFile = New FileInfo(AnimListFile)
		If Not oFile.Exists Then
			ErrString = AnimListFile
			Err.Raise(2001)
		End If
		Dim TLine As String
		Dim Line As Int32
		Dim i As Int32
		Dim HasBlend As Boolean

		'Read whole file and place in TS array
		Dim TS As New List(Of String)
		Using fs As FileStream = oFile.Open(FileMode.Open, FileAccess.Read)
			Using sr As StreamReader = New StreamReader(fs)
				Do While Not sr.EndOfStream
					'read and put in array
					TS.Add(sr.ReadLine())
				Loop
			End Using
		End Using

		'loop through array
		Line = 0
		For Each TLine In TS
			Line = Line + 1
			If Strings.Left(TLine, 1) = "'" Then
				'comment: do nothing
			Else
				'replace all bunches of spaces by one space
				Dim SplitBuffer1, SplitBuffer2() As String
				Dim SplitCount As Int32
				' Tabs count as separators; the loop below moves non-empty words to the front, so
				' SplitCount becomes the word count.
				SplitBuffer1 = Replace(TLine, vbTab, " ")
				SplitBuffer1 = Replace(SplitBuffer1, vbLf, " ")
				SplitBuffer2 = Split(SplitBuffer1, " ")
				SplitCount = 0
				For i = 0 To UBound(SplitBuffer2)
					If Len(SplitBuffer2(i)) > 0 Then SplitBuffer2(SplitCount) = SplitBuffer2(i) : SplitCount = SplitCount + 1
				Next

				If SplitCount >= 3 And SplitCount <= 5 Then
					' A type longer than one character forces SplitCount to 1, so the line is
					' rejected with 2011.
					If Len(SplitBuffer2(0)) <> 1 Then
						SplitCount = 1
					Else
						If Strings.Left(SplitBuffer2(1), 1) = "-" Then
							HasBlend = True
							' The options word is not counted, so b needs 3 and o needs 4
							' remaining words.
							SplitCount = SplitCount - 1
							AnimBlend(AnzAnim) = ""
							AnimOption(AnzAnim) = GetOptions(Mid(SplitBuffer2(1), 2), Line, AnimBlend(AnzAnim), 0)
						Else
							HasBlend = False
							AnimOption(AnzAnim) = 0
						End If

						If SplitCount = 3 And SplitBuffer2(0) = "b" Then
							'b event anim
							Anz_b = Anz_b + 1
						ElseIf SplitCount = 4 And SplitBuffer2(0) = "o" Then
							'o object event anim
							Anz_o = Anz_o + 1
							If HasBlend Then AnimObject(AnzAnim) = SplitBuffer2(4) Else AnimObject(AnzAnim) = SplitBuffer2(3)
						Else
							'wrong count or type
							SplitCount = 1
						End If

						' The tables are written at index AnzAnim before validation ends; AnzAnim
						' only advances for accepted lines.
						AnimType(AnzAnim) = CChar(SplitBuffer2(0))
						If HasBlend Then
							AnimEvent(AnzAnim) = SplitBuffer2(2)
							AnimFile(AnzAnim) = SplitBuffer2(3)
						Else
							AnimEvent(AnzAnim) = SplitBuffer2(1)
							AnimFile(AnzAnim) = SplitBuffer2(2)
						End If
						' n is the MyMod index of the folder this list belongs to.
						AnimMod(AnzAnim) = n
					End If

					If SplitCount >= 3 Then
						AnzAnim = AnzAnim + 1
					Else
						ErrString = Str(Line) & "  " & TLine
						Err.Raise(2011)
					End If
				End If
			End If
		Next

	End Sub

	''' <summary>
	''' Turns a comma-separated option list into bits by prefix: a=1, h=2, Tn=4, Ts=8, B=16, so a
	''' longer word such as Tnx also counts as Tn; an unmatched entry raises 2010 with the entry and
	''' line number. At Location 0, the animation list, B must be followed by number.number,
	''' returned through valReturn; a,B1.5 gives 17 and 1.5.
	''' </summary>
	Public Function GetOptions(ByVal OptionString As String, ByVal nline As Int32, ByRef valReturn As String, ByVal Location As Int32) As UInt16
		Dim AllPossibleOptions() As String
		Dim SplitArray() As String
		Dim SplitCount As Int32
		Dim AOcount As Int32
		Dim FoundOne As Boolean
		Dim TPivot() As String
		Dim Returnval As UInt16

		'define ptions prefixes
		AllPossibleOptions = {"a", "h", "Tn", "Ts", "B"}

		SplitArray = Split(OptionString, ",")
		Returnval = 0
		For SplitCount = 0 To UBound(SplitArray)
			FoundOne = False
			For AOcount = 0 To UBound(AllPossibleOptions)
				If Strings.Left(SplitArray(SplitCount), Len(AllPossibleOptions(AOcount))) = AllPossibleOptions(AOcount) Then
					FoundOne = True
					'add option to returnvalue
					Returnval = Returnval Or 2 ^ AOcount
					If Location = 0 AndAlso AOcount = 4 Then
						'blend
						TPivot = Split(Mid(SplitArray(SplitCount), 2), ".")
						If UBound(TPivot) = 1 And IsNumeric(TPivot(0)) And IsNumeric(TPivot(1)) Then
							valReturn = Mid(SplitArray(SplitCount), 2)
						Else
							' A malformed blend value counts as unmatched, and AOcount 999 ends
							' the prefix loop so 2010 is raised.
							FoundOne = False : AOcount = 999
						End If
					End If
				End If
			Next
			If Not FoundOne Then
				ErrString = Chr(34) & SplitArray(SplitCount) & Chr(34) & " in Line" & Str(nline)
				Err.Raise(2010)
			End If
		Next
		Return Returnval
	End Function


	''' <summary>
	''' Maps the number of the error being handled to a message, filling in the ErrString or ErrInt
	''' set where it was raised; other numbers use the runtime description.
	''' </summary>
	Public Sub WriteError()
		Dim ErrorString As String
		ErrorString = ""
		If Err.Number Then
			Select Case Err.Number
				Case 2001
					ErrorString = ErrString & " does not exist"
				Case 2002
					ErrorString = "Line " & Str(ErrInt) & ": Block Header missing in Behavior Template"
				Case 2003
					ErrorString = "Line " & Str(ErrInt) & ": Previos Block not finished in Behavior Template"
				Case 2004
					ErrorString = "Line " & Str(ErrInt) & ": Bad Block Head in Behavior Template"
				Case 2005
					ErrorString = "Line " & Str(ErrInt) & ": Bad Block Count in Behavior Template"
				Case 2006
					ErrorString = "Line " & Str(ErrInt) & ": too long. Forgotten ""<!-- $$ -->""?"
				Case 2007
					ErrorString = "Line " & Str(ErrInt) & ": Bad Modifier (count) in Behavior Template"
				Case 2008
					ErrorString = "Line " & Str(ErrInt) & ": Bad Modifier (behavior element) in Behavior Template"
				Case 2009
					ErrorString = "Too many animations defined (max. 500 per type): " & ErrString
				Case 2010
					ErrorString = "Bad option in Animation List: " & ErrString
				Case 2011
					ErrorString = "Wrong line in Behavior Template: " & ErrString
				Case 2012
					ErrorString = "Could not generate " & ErrString
				Case 2013
					ErrorString = "DefaultMale.xml: not a (complete) default file"
				Case 2014
					ErrorString = "Bad line in DefaultMale.xml:" & Str(ErrInt)
				Case 2015
					ErrorString = "Wrong subblock header or end, line:" & Str(ErrInt)
				Case 2019
					ErrorString = "Temporary directory does not exist. Bad Installation?"
				Case 2020
					ErrorString = "No match between folder name and filename: " & ErrString
				Case Else
					ErrorString = Err.Description
			End Select
			LogOutput("ERROR(" & Format(Err.Number, "0") & "): " & ErrorString, True)
		End If

	End Sub
	''' <summary>
	''' Appends to the text box when asked and writes to the log file while it exists, so messages
	''' before Main creates it go only to the text box.
	''' </summary>
	Public Sub LogOutput(ByVal LogText As String, ByVal ToTextBox As Boolean)
		If ToTextBox Then TextBox1.Text = TextBox1.Text & vbNewLine & LogText
		If My.Computer.FileSystem.FileExists(FNISUserLog) Then LogFile.WriteLine(LogText)
	End Sub

	''' <summary>
	''' Scrolls the text box to the latest message and closes the log stream; Main's success path
	''' and error handler both end here.
	''' </summary>
	Public Sub FinishSub()
		TextBox1.SelectionStart = TextBox1.Text.Length
		TextBox1.ScrollToCaret()
		If My.Computer.FileSystem.FileExists(FNISUserLog) Then LogFile.close()
	End Sub


	''' <summary>
	''' Offers a desktop shortcut to this program unless one already exists or the marker file is
	''' present in the working directory. Yes creates it through the Windows Script Host, No only
	''' skips it for now, and Cancel writes the marker so the question is not asked again while that
	''' file exists.
	''' </summary>
	Public Shared Sub CreateShortCut(ByVal ProgramName As String)
		Dim ShortcutLocation As String, oReturn As DialogResult
		ShortcutLocation = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), ProgramName & ".lnk")
		With My.Computer.FileSystem
			If Not (.FileExists(ShortcutLocation) Or .FileExists(DontAskFile)) Then
				oReturn = MessageBox.Show("Create a program shortcut on your desktop?" & vbNewLine & "(Cancel: No, and don't ask me again!)", ProgramName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
				If oReturn = System.Windows.Forms.DialogResult.Yes Then
					Dim shortcut As IWshShortcut
					Dim wShell As WshShell
					Try
						wShell = New WshShell()
						shortcut = CType(wShell.CreateShortcut(ShortcutLocation), IWshShortcut)
						With shortcut
							.TargetPath = Application.ExecutablePath
							.WindowStyle = 1
							.Description = ProgramName
							.WorkingDirectory = System.Windows.Forms.Application.StartupPath
							' The suffix , 0 selects the first icon in the executable.
							.IconLocation = System.Windows.Forms.Application.ExecutablePath & ", 0"
							.Arguments = String.Empty
							.Save()
						End With
					Catch ex As Exception
						MessageBox.Show("Could not create the shortcut" & Environment.NewLine & ex.Message)
					End Try
				ElseIf oReturn = System.Windows.Forms.DialogResult.Cancel Then
					Dim oFile
					oFile = New StreamWriter(DontAskFile, False)
					oFile.WriteLine(DontAskText)
					oFile.close()
				End If
			End If
		End With
	End Sub

End Class
