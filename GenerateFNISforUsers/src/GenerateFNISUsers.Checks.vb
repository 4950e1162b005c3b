' Runs post-generation checks and load-calculation reporting for the form. ConsistenceCheck opens
' the log for appending, reports duplicate animation-event names per actor and duplicate or
' missing animation files, then prints the warning count and calls FinishSub. CALcalc is called
' with type 1 for a percentage string, type 2 once per mod to accumulate per-type totals and
' inspect that mod's behavior file, and type 3 to combine the class-level counters into an overall
' load figure. Type 3 depends on the counters that earlier type 2 calls build up.
' DisplayLoadCTDrelevantData writes system and installation details to the same CAL file.
Imports System.IO
Imports System.Environment
Imports System.Text

Partial Public Class GenerateFNISUsers
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public Sub ConsistenceCheck()
        Dim NbrWarnings As Integer = 0
        ' The log is opened in append mode, so lines from earlier runs stay in the file; a
        ' DebugOutput above 1 flushes every write at once.
        LogFile = New IO.StreamWriter("temporary_logs\GenerateFNIS_LogFile.txt", True)
        If DebugOutput > 1 Then LogFile.AutoFlush = True
        LogOpen = True
        LogOutput("", True, True)
        Dim lastact As Integer = -1
        Dim lastplaneme As String = ""
        Dim lastmodname As String = ""
        ' The single-pass duplicate test relies on this sort: each entry is compared only with the
        ' one just before it, so a pair is reported only when it ends up adjacent with the same
        ' actor and the same event name ignoring case.
        AEList.Sort(Function(x, y) x.comp.CompareTo(y.comp))
        For Each ae In AEList
            Dim actor As Integer = ae.actor
            Dim aename As String = LCase(ae.AE)
            If actor = lastact Then
                If aename = LCase(lastplaneme) Then
                    ' Placeholders are filled with the event name, the actor label from BO_List,
                    ' the earlier entry's mod and the current entry's mod.
                    LogOutput(Replace(Replace(Replace(Replace(tMsgu(23), "<1>", ae.AE), "<2>", BO_List(ae.actor)), "<3>", lastmodname), "<4>", ae.modname), True, True)
                    NbrWarnings += 1
                End If
            End If
            lastact = ae.actor
            lastplaneme = ae.AE
            lastmodname = ae.modname
        Next
        ' Entries flagged isbsa are not checked on disk; the others are looked up at animpath &
        ' modname & "\" & animfile.
        For Each animf In AnimFileList
            If Not animf.isbsa Then
                If Not My.Computer.FileSystem.FileExists(animf.animpath & animf.modname & "\" & animf.animfile) Then
                    LogOutput(Replace(Replace(Replace(tMsgu(19), "<1>", animf.animfile), "<2>", BO_List(animf.actor)), "<3>", animf.modname), True, True)
                    NbrWarnings += 1
                End If
            End If
        Next

        ' The trackers are reset so the first file of the re-sorted list cannot match the last
        ' event entry from the previous loop.
        lastact = -1
        lastplaneme = ""
        lastmodname = ""
        AnimFileList.Sort(Function(x, y) x.comp.CompareTo(y.comp))
        For Each af In AnimFileList
            If af.actor = lastact And LCase(af.animfile) = LCase(lastplaneme) Then
                LogOutput(Replace(Replace(Replace(Replace(tMsgu(18), "<1>", af.animfile), "<2>", BO_List(af.actor)), "<3>", lastmodname), "<4>", af.modname), True, True)
                NbrWarnings += 1
            End If
            lastact = af.actor
            lastplaneme = af.animfile
            lastmodname = af.modname
        Next
        ' Str puts a leading space before a non-negative count, which separates it from the
        ' message text.
        LogOutput(Replace(tMsgu(30), "<1>", Str(NbrWarnings)), True, True)
        FinishSub()
    End Sub

    ''' <summary>
    ''' Builds one line of the load calculation. For type 1, if CALMaxAnimsWithoutCTD were 10000 and
    ''' n were 250, the result would be "(CTD:2.5%)"; n = 0 returns an empty string.
    ''' </summary>
    Private Function CALcalc(ByVal type As Integer, ByVal ModName As String, ByVal n As Integer, ByVal AnimPerType() As Integer) As String
        Dim s As String = ""
        Dim sOptimize As String = ""
        ' Starts at the running total of wasted AA clips; type 2 subtracts the previous snapshot,
        ' leaving this mod's share (for example 7 - 5 = 2, which triggers the note).
        Dim local_AAclipsWasted As Integer = FNISaa.nAAclipsWasted
        Dim countPatch As Integer = 0
        Dim countTotal As Single = 0.0F
        Dim CountToCompare As Single = 0.0F
        Dim countGroupChar As Integer = 0
        If type = 1 Then
            If n = 0 Then Return "" Else Return "(CTD:" & Format(CSng(100 * n / CALMaxAnimsWithoutCTD), "F1") & "%)"
        ElseIf type = 2 Then
            s = "'Mod:" & ModName
            ' The AA count added since the previous mod goes into the CALxaa slot: with Anz_aa 40
            ' and CALcountAA 32 it is 8. The snapshot taken next makes the following mod's
            ' difference start from here.
            CALanimPerType(CALxaa) = Anz_aa - CALcountAA
            If Not CALisFNISmod Then
                CALcountEmptyMod += 1
            End If
            CALcountAA = Anz_aa '  save current value 
            local_AAclipsWasted -= FNISaa.nAAclipsWastedLast
            If local_AAclipsWasted > 0 Then sOptimize = vbCrLf & "        NOTE: " & ModName & " has at least one AASet definition without any animation files provided"
            If AnimPerType(CALxxavopt) > 0 Then sOptimize &= vbCrLf & "        NOTE: " & ModName & " has at least one identical -AV defined in both 's' and '+' line"
            If AnimPerType(CALxs) + AnimPerType(CALxso) > 0 Then CALcountSAMod += 1
            If INI.isLoadCTDCalculation = True Then
                ' The mod's behavior file is FNIS_<ModName>_Behavior.hkx; ReadAllBytes throws if
                ' it does not exist.
                Dim fileName As String = "..\..\meshes\actors\character\behaviors\" & Replace("FNIS_*_Behavior.hkx", "*", ModName)
                Dim fileBytes() As Byte = My.Computer.FileSystem.ReadAllBytes(fileName)
                Dim bytesToFind() As Byte = System.Text.Encoding.UTF8.GetBytes(".hHkKxX")
                Dim foundInd As Integer = 0
                ' foundInd counts how many characters of the pattern dot, h/H, k/K, x/X have
                ' matched so far; a dot always restarts at 1 and any other mismatch resets to 0.
                ' For the bytes ".HkX" it goes 1, 2, 3 and then adds one to countGroupChar.
                For Each [bYte] As Byte In fileBytes
                    If [bYte] = bytesToFind(0) Then
                        foundInd = 1
                    ElseIf foundInd > 0 Then
                        If foundInd = 1 And ([bYte] = bytesToFind(1) Or [bYte] = bytesToFind(2)) Then
                            foundInd = 2
                        ElseIf foundInd = 2 And ([bYte] = bytesToFind(3) Or [bYte] = bytesToFind(4)) Then
                            foundInd = 3
                        ElseIf foundInd = 3 And ([bYte] = bytesToFind(5) Or [bYte] = bytesToFind(6)) Then
                            foundInd = 0
                            countGroupChar += 1
                        Else
                            foundInd = 0
                        End If
                    End If
                Next
                ' This check runs only when CALanimPerType(CALxxmd) is positive and equals the sum of
                ' types 0 to 2. Zeroing it below drops that type from the later load numbers.
                If CALanimPerType(CALxxmd) > 0 And CALanimPerType(CALxb) + CALanimPerType(CALxs) + CALanimPerType(CALxso) = CALanimPerType(CALxxmd) Then
                    Dim bzBSIsActiveModifier As Byte() = System.Text.Encoding.ASCII.GetBytes("BSIsActiveModifier")
                    Dim foundBsiam As Boolean = False
                    ' The start index is capped at UBound - 20, so i + j stays inside the array
                    ' for the 18-byte name, and at 2000, so only the start of the file is
                    ' searched.
                    For i As Integer = 0 To Math.Min(UBound(fileBytes) - 20, 2000)
                        If fileBytes(i) = bzBSIsActiveModifier(0) Then
                            foundBsiam = True
                            For j As Integer = 1 To UBound(bzBSIsActiveModifier)
                                If fileBytes(i + j) <> bzBSIsActiveModifier(j) Then

                                    foundBsiam = False
                                    ' Setting j past the loop bound ends the inner comparison at
                                    ' the first mismatching byte.
                                    j = 999
                                End If
                            Next

                            If foundBsiam Then Exit For
                        End If

                    Next
                    If foundBsiam = False Then
                        ' This replaces any earlier note in sOptimize rather than appending to it.
                        sOptimize = vbCrLf & "        NOTE: " & ModName & " uses outdated behavior file (may invalidate CTD Load calculation)"
                        CALanimPerType(CALxxmd) = 0
                    End If
                End If
            End If


        ElseIf type = 3 Then
            s = ""
        End If
        ' Each type appends " name:count" to the line, and each count is weighted by CALCTDc into
        ' countTotal; type 2 also adds the counts to the overall per-type totals used later.
        For i As Integer = 0 To CALType.Length - 1
            s &= " " & CALType(i) & ":" & Format(AnimPerType(i))
            If type = 2 Then
                CALanimPerTypeTotal(i) += AnimPerType(i)
            End If
            countTotal += CALCTDc(i) * AnimPerType(i)
            If i <= 10 Then countPatch += CALanimPerType(i)
        Next

        ' The pOpt figure takes only the CALxxmd weight, the CALxxavopt count weighted by
        ' CALCTDc2(6), and this call's wasted AA clips.
        CountToCompare = CALCTDc(CALxxmd) * AnimPerType(CALxxmd)
        CountToCompare += CALCTDc2(6) * AnimPerType(CALxxavopt)
        CountToCompare += local_AAclipsWasted
        LogOutput(s, False, True)
        If INI.isLoadCTDCalculation = True Then CALfile.WriteLine(s)

        If type = 2 Then
            If INI.isLoadCTDCalculation = True Then
                Dim nBsFiles = CALanimPerType(CALxb) + CALanimPerType(CALxs) + CALanimPerType(CALxso) + CALanimPerType(CALxxsplus)
                ' The number of ".hkx" references counted in the behavior file is expected to
                ' equal these four type counts; a mismatch is logged as a warning naming the mod,
                ' the expected count and the found count.
                If countGroupChar <> nBsFiles Then
                    LogOutput("", True, True)
                    WriteWarning(Replace(Replace(Replace(tWarn(24), "<1>", MyMod(AnzMod)), "<2>", Format(nBsFiles)), "<3>", Format(countGroupChar)))
                End If
            End If
            countTotal += CALanimPerType(CALxaa_clip) ' include total FACEs
            countTotal += CALCTDc2(1)        ' 1 character in character.txt
            ' With n > 0, a weighted total of 1000 becomes 1200.
            If n > 0 Then countTotal = 1.2F * countTotal ' for now a 20% increase
            AnzAnimCharLast = AnzAnimChar
            ' AnzAnimCharLast keeps the previous value, so the ChAnims figure returned below is
            ' only this mod's increase.
            AnzAnimChar = AnzAnim + Anz_aa - Anz_sG - Anz_fuG - Anz_chG
            s = ""
            ' The number of AA animations added since the last call is shown in parentheses;
            ' nothing is shown when there was no increase.
            If Anz_aa > Anz_aaLast Then s = "(" & Format(Anz_aa - Anz_aaLast) & ")"
            Anz_aaLast = Anz_aa
            If INI.isLoadCTDCalculation = True Then
                Return vbTab & "ChAnims:" & Format(AnzAnimChar - AnzAnimCharLast) & s & vbTab & " CTD:" & Format(100.0F * countTotal / CALMaxAnimsWithoutCTD, "F1") & "%" & vbTab & " pOpt:" & Format(100.0F * CountToCompare / CALMaxAnimsWithoutCTD, "F1") & "%" & sOptimize
            Else : Return ""
            End If
        ElseIf type = 3 Then
            If My.Computer.FileSystem.DirectoryExists("..\..\meshes\actors\character\animations\DD") Then
                ' CALcountPatch is a class field, so each type 3 call adds CALCTDc2(5) again while
                ' the DD folder exists.
                CALcountPatch += CALCTDc2(5)
            End If
            countTotal += CALcountPatch
            ' Mods with content count CALCTDc2(1) each, and empty mods count CALCTDc2(2) each.
            countTotal += CALCTDc2(1) * (AnzModChar - CALcountEmptyMod)
            countTotal += CALCTDc2(8) * CALcountSAMod
            countTotal += CALcountEmptyMod * CALCTDc2(2)
            If Anz_ch > 0 Then countTotal += CALCTDc2(7)
            If CALanimPerTypeTotal(CALxofa) > 0 Then countTotal += CALCTDc2(9)
            If INI.isLoadCTDCalculation = True Then CALfile.WriteLine(s)
            Dim countActorSelectors As Integer
            Dim countAASetsAnimLoc As Integer
            ' Only used AA groups contribute: their anim locations count once as selectors and
            ' once more for each AA set in the group.
            For ind As Integer = 0 To FNISaa.AAGroupIsUsed.Length - 1
                If FNISaa.AAGroupIsUsed(ind) Then
                    countActorSelectors += FNISaa.AAAnimLocationsInGroup(ind)
                    countAASetsAnimLoc += FNISaa.AASetsPerGroup(ind) * FNISaa.AAAnimLocationsInGroup(ind)
                End If
            Next
            If countActorSelectors > 0 Then
                countTotal += countActorSelectors + countAASetsAnimLoc
                countTotal += CALCTDc2(0) ' 1 character in ActorSelector.txt
                If CALmagmtAA > 0 Then countTotal += (CALmagmtAA + 1) * CALCTDc2(3)
                If CALmagcastmtAA > 0 Then countTotal += (CALmagcastmtAA + 1) * CALCTDc2(4)
            End If
            s = " patch:" & Format(CALcountPatch) & " Fmods:" & Format(AnzModChar - CALcountEmptyMod) & " Emods:" & Format(CALcountEmptyMod) & " SAfiles:" & Format(CALcountSAMod) & " selectors:" & Format(countActorSelectors) & " magmt:" & Format(CALmagmtAA) & " magcastmt:" & Format(CALmagcastmtAA)
            LogOutput(s, False, True)
            If INI.isLoadCTDCalculation = True Then CALfile.WriteLine(s)
            Dim CTD_Possible_new = CALMaxAnimsWithoutCTD
            ' Scales the maximum by the ratio of actual to weighted animations; with AnzAnimChar
            ' 2000 and countTotal 4000 the maximum is halved. The guard keeps a zero total from
            ' dividing.
            If countTotal > 0 Then CTD_Possible_new = CTD_Possible_new * AnzAnimChar / countTotal
            s = ""
            If Anz_aa > 0 Then s = "(" & Format(Anz_aa) & ")"
            s = "ChAnims:" & Str(AnzAnimChar) & s & "  CTD:" & Format(100.0F * countTotal / CALMaxAnimsWithoutCTD, "F1") & "%  pOpt:" & Format(100.0F * CountToCompare / CALMaxAnimsWithoutCTD, "F1") & "%  max:" & Str(CTD_Possible_new) & "  LC:" & Str(countTotal) & " (max. 26162)"
            ' The summary gets True as its first LogOutput argument when calculation is enabled or
            ' the load is above 99% of the limit.
            If INI.isLoadCTDCalculation Or (countTotal / CALMaxAnimsWithoutCTD) > 0.99 Then
                LogOutput(s, True, True)
            Else
                LogOutput(s, False, True)
            End If
            ' The final weighted total is kept in a class field after this call.
            CALcountTotal = countTotal
            Return ""
        Else : Return ""
        End If

    End Function

    Public Sub DisplayLoadCTDrelevantData()
        If INI.isLoadCTDCalculation = True Then
            Dim myComputerInfo = My.Computer.Info
            ' Memory figures are divided by 2^30 and formatted with one decimal.
            Dim kb As ULong = 2 ^ 30
            CALfile.WriteLine("'OS: " & myComputerInfo.OSFullName & " " & myComputerInfo.OSPlatform & " " & myComputerInfo.OSVersion)
            CALfile.WriteLine("'Avail. PhysicalMemory: " & Format(myComputerInfo.AvailablePhysicalMemory / kb, "0.0") & " (" & Format(myComputerInfo.TotalPhysicalMemory / kb, "0.0") & ")")
            CALfile.WriteLine("'Avail. VirtualMemory: " & Format(myComputerInfo.AvailableVirtualMemory / kb, "0.0") & " (" & Format(myComputerInfo.TotalVirtualMemory / kb, "0.0") & ")")
            myComputerInfo = Nothing

            Dim fs1 = My.Computer.FileSystem
            Dim folder As String = "..\..\SKSE\"
            If fs1.DirectoryExists(folder) Then
                If fs1.FileExists(folder & "SKSE.ini") Then
                    Dim contents() As String = ReadAFile(folder & "SKSE.ini")
                    For Each line As String In contents
                        CALfile.WriteLine("'SKSE.ini: " & line)
                    Next

                End If
                If fs1.DirectoryExists(folder & "plugins") Then
                    Dim filenames As String() = Directory.GetFiles(folder & "plugins")
                    For Each filename In filenames
                        CALfile.WriteLine("'SKSE plugin: " & filename & Str(Get_FileLength(filename)))
                    Next
                End If
            End If
            folder = "..\..\meshes\actors\character\_1stperson\behaviors\"
            If fs1.DirectoryExists(folder) Then
                Dim filenames As String() = Directory.GetFiles(folder, "*.hkx")
                For Each filename In filenames
                    CALfile.WriteLine("'1stp behavior: " & filename & Str(Get_FileLength(filename)))
                Next
            End If
            ' SkyrimEdition 2 and 3 add a suffix to the folder name; any other value uses the base
            ' folder.
            folder = "C:\Users\" & UserName & "\AppData\Local\Skyrim"
            If SkyrimEdition = 2 Then folder &= " Special Edition"
            If SkyrimEdition = 3 Then folder &= " VR"
            If fs1.DirectoryExists(folder) Then
                If fs1.FileExists(folder & "\plugins.txt") Then
                    Dim contents() As String = ReadAFile(folder & "\plugins.txt")
                    For Each line As String In contents
                        CALfile.WriteLine("'plugins: " & line)
                    Next
                End If
            End If
            fs1 = Nothing
        End If

    End Sub
    ''' <summary>
    ''' The signature matches an unhandled-exception event handler; it shows the exception message
    ''' in a message box and does nothing else.
    ''' </summary>
    Public Sub MyHandler(ByVal sender As Object, ByVal args As System.UnhandledExceptionEventArgs)
        Dim MyE As Exception = CType(args.ExceptionObject, Exception)
        MsgBox("FNIS generator caught unhandled exception : " & MyE.Message)
    End Sub

    Private Sub RichTextBox1_LinkClicked(sender As Object, e As System.Windows.Forms.LinkClickedEventArgs) Handles RichTextBox1.LinkClicked
        ' Process.Start hands the clicked link text to the shell, which opens it with its default
        ' handler.
        System.Diagnostics.Process.Start(e.LinkText)
    End Sub

    ''' <summary>
    ''' With no Handles clause, this runs only if it is attached with AddHandler.
    ''' </summary>
    Private Sub FNISSM2_RichTextBox_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs)
        System.Diagnostics.Process.Start(e.LinkText)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block runs the base Dispose even when disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
