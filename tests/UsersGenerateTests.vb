Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports GenerateFNISforUsers

Public Class UsersGenerateTests

    ''' <summary>
    ''' Both constants end in a backslash so that a mod or file name can be appended; WriteData and
    ''' ReadData turn backslashes into slashes.
    ''' </summary>
    Const Animations As String = "meshes\actors\character\animations\"
    Const Behaviors As String = "meshes\actors\character\behaviors\"

    ' A mod's list below folder (character animations by default), with every .hkx it names.
    Private Shared Sub WriteMod(name As String, lines As String(), Optional folder As String = Animations, Optional listName As String = "")
        ' For example, name ModA gives FNIS_ModA_List.txt; creature lists pass their own name.
        If listName = "" Then listName = "FNIS_" & name & "_List.txt"
        WriteData(folder & name & "\" & listName, lines)
        ' Every space-separated word ending in .hkx gets a one-line file. So "pa -D3.5 ModBPaired
        ' b_paired.hkx" yields b_paired.hkx, while options and event names yield none.
        For Each word In String.Join(" ", lines).Split(" "c).Where(Function(w) w.EndsWith(".hkx"))
            WriteData(folder & name & "\" & word, "hkx")
        Next
    End Sub

    ''' <summary>
    ''' ModA has three animations and ModB four; together they make the 7 animations in 2 mods that
    ''' the first test expects.
    ''' </summary>
    Private Shared Sub WriteTwoMods()
        WriteMod("ModA", {"Version 1.0", "b -a ModAIdle a_idle.hkx", "s ModASeq a_seq1.hkx", "+ ModASeq2 a_seq2.hkx"})
        WriteMod("ModB", {"Version 2.5", "fu -a ModBChair b_chair1.hkx", "+ ModBChair2 b_chair2.hkx", "+ -a ModBChair3 b_chair3.hkx", "pa -D3.5 ModBPaired b_paired.hkx"})
    End Sub

    ' Starts the form, clicks the buttons and returns the text box.
    Private Shared Function Click(ParamArray buttons() As String) As String
        ' Each call builds a new form, so every click sequence starts from a fresh Load. The text
        ' is read before Using disposes the form.
        Using form As New GenerateFNISUsers
            form.Show()
            For Each button In buttons
                CType(form.Controls(button), Button).PerformClick()
            Next
            Return form.Controls("TextBox1").Text
        End Using
    End Function

    <Fact>
    Public Sub CharacterModsGiveTheCharacterBehaviorFiles()
        Reset()
        WriteTwoMods()
        Dim box As String = Click("Button1")
        Assert.Contains("Reading ModA V1.0 ...", box)
        Assert.Contains("Reading ModB V2.5 ...", box)
        Assert.Contains(" 7 animations for  2 mods successfully included", box)
        ' Sequence and furniture members are expected in mt_behavior.hkx, and the paired animation
        ' in 0_master.hkx.
        Dim mt As String = ReadData(Behaviors & "mt_behavior.hkx")
        Assert.Contains("animation=""Animations\ModA\a_seq2.hkx""", mt)
        Assert.Contains("event=""ModBChair3"" animation=""Animations\ModB\b_chair3.hkx""", mt)
        Assert.Contains("event=""ModBPaired"" animation=""Animations\ModB\b_paired.hkx""", ReadData(Behaviors & "0_master.hkx"))
        Dim male As String = ReadData("meshes\actors\character\characters\defaultmale.hkx")
        Assert.Contains("<hkcstring>Animations\ModA\a_idle.hkx</hkcstring>", male)
        ' Both default character files must keep their names count consistent after names are
        ' added.
        AssertCountedNames(male)
        AssertCountedNames(ReadData("meshes\actors\character\characters female\defaultfemale.hkx"))
    End Sub

    ' The animationNames count equals the names written after it.
    Private Shared Sub AssertCountedNames(file As String)
        ' Takes the first numelements attribute in the file. With none, the group value is empty
        ' and the comparison below fails.
        Dim count As String = Text.RegularExpressions.Regex.Match(file, "numelements=""(\d+)""").Groups(1).Value
        ' Splitting on the tag gives one more part than there are tags: three names give four
        ' parts and the expected count "3".
        Assert.Equal((file.Split({"<hkcstring>"}, StringSplitOptions.None).Length - 1).ToString(), count)
    End Sub

    <Fact>
    Public Sub CreatureModRegeneratesTheCreatureFiles()
        Reset()
        ' Creature mods live below the creature's animations folder, and the list name carries the
        ' creature part after the mod name.
        WriteMod("WolfMod", {"b WolfIdle wolfidle.hkx", "b WolfEat wolfeat.hkx"}, "meshes\actors\canine\animations\", "FNIS_WolfMod_wolf_List.txt")
        WriteData("meshes\actors\canine\behaviors\FNIS_WolfMod_wolf_Behavior.hkx", "hkx")
        Dim box As String = Click("Button1")
        Assert.Contains("Reading WolfMod", box)
        ' The creature's behavior and master files are expected to be rewritten with the mod's
        ' events and animation names.
        Assert.Contains("event=""WolfEat"" animation=""Animations\WolfMod\wolfeat.hkx""", ReadData("meshes\actors\canine\behaviors\wolfbehavior.hkx"))
        Dim master As String = ReadData("meshes\actors\canine\characters\wolf_master.hkx")
        Assert.Contains("<hkcstring>Animations\WolfMod\wolfidle.hkx</hkcstring>", master)
        AssertCountedNames(master)
    End Sub

    <Fact>
    Public Sub CheckedGenderAndPCEAGiveTheirDefaultFiles()
        Reset()
        WriteTwoMods()
        WriteData(Animations & "female\mt_idle.hkx", "hkx")
        ' MyPatches.txt in the program folder holds the ids of the patches that are checked when
        ' the form starts.
        File.WriteAllLines("MyPatches.txt", {"GENDER", "PCEA"})
        Dim box As String = Click("Button1")
        ' This counts the one file written to the female folder.
        Assert.Contains(" 1 animations found in Animations\female", box)
        Dim female As String = ReadData("meshes\actors\character\characters female\defaultfemale.hkx")
        ' The female animation is expected with a lower-case "animations" prefix, and the default
        ' one below with "Animations".
        Assert.Contains("<hkcstring>animations\female\mt_idle.hkx</hkcstring>", female)
        Assert.Contains("<hkcstring>Animations\mt_walkforward.hkx</hkcstring>", female)
        ' With PCEA checked, an XML file for the female default file is expected in the log
        ' folder.
        Assert.True(File.Exists("temporary_logs\PCEAdefaultfemale.xml"))
    End Sub

    <Fact>
    Public Sub InstalledPatchFolderAddsItsAnimations()
        Reset()
        WriteTwoMods()
        WriteData(Animations & "FNISPatches\patch_idle.hkx", "hkx")
        WriteData(Animations & "FNISPatches\patch_walk.hkx", "hkx")
        ' The appended entry names only patch_walk.hkx; patch_idle.hkx just lies in FNISPatches,
        ' yet both are expected in mt_behavior.hkx.
        File.AppendAllLines("PatchAnimationFiles.txt", {"* 1/4 FNISPatches patch_walk.hkx", "MD 1.0 0 0 5", "RD 1.0 90"})
        Click("Button1")
        Assert.Contains("animation=""Animations\FNISPatches\patch_idle.hkx""", ReadData(Behaviors & "mt_behavior.hkx"))
        Assert.Contains("animation=""Animations\FNISPatches\patch_walk.hkx""", ReadData(Behaviors & "mt_behavior.hkx"))
    End Sub

    <Fact>
    Public Sub AlternateAnimationSetsAreCountedAndWrittenToThePex()
        Reset()
        ' The alternate set uses prefix Xyz. Xyz0_mt_idle.hkx is written separately because
        ' WriteMod only creates files named in the list.
        WriteMod("ModAA", {"Version 1.0", "AAprefix Xyz", "AAset mtidle 1", "b ModAAIdle aa_idle.hkx"})
        WriteData(Animations & "ModAA\Xyz0_mt_idle.hkx", "hkx")
        Click("Button1")
        Assert.Contains("AAgroup ModAA mtidle: 0:1/1", ReadLog())
        Assert.Contains("alternate=""1""", ReadData(Behaviors & "mt_behavior.hkx"))
        ' The script written to Data\scripts is checked at fixed byte positions for the prefix and
        ' two number strings.
        Dim pex As Byte() = File.ReadAllBytes(Path.Combine(DataFolder, "scripts", "FNIS_aa2.pex"))
        Assert.Equal("Xyz", Text.Encoding.ASCII.GetString(pex, 388, 3))
        Assert.Equal("01", Text.Encoding.ASCII.GetString(pex, 617, 2))
        Assert.Equal("001", Text.Encoding.ASCII.GetString(pex, 621, 3))
    End Sub

    ' A pre-cache file with one entry that a custom entry of ModA refers to; returns its path.
    Private Shared Function WritePreCache() As String
        ' 1039225057 is the file checksum of "mt_idle".
        File.AppendAllLines("CustomPreCacheFiles.txt", {"ModA", "1234567", "1039225057", "555", "1", "999"})
        ' Index 6 holds the entry count, here 1, followed by one three-number entry,
        ' EndOfFirstPart and a second part of zeros. Returns the file's full path.
        Return WriteData("meshes\animationsetdatasinglefile.txt", "_MTSolo.txt", "V3", "1", "anyline", "0", "0", "1", "1234567", "1039225057", "7891816", "EndOfFirstPart", "V3", "0", "0", "0", "0")
    End Function

    <Fact>
    Public Sub PreCacheGetsTheGenderAndCustomEntriesOnce()
        Reset()
        WriteTwoMods()
        WriteData(Animations & "female\mt_idle.hkx", "hkx")
        File.WriteAllLines("MyPatches.txt", {"GENDER"})
        Dim asdsf As String = WritePreCache()
        Click("Button1")
        Dim lines As String() = File.ReadAllLines(asdsf)
        ' Skip(6) starts at the count line, which rises from 1 to 3: the original entry followed
        ' by two added ones, each of three numbers.
        Assert.Equal({"3", "1234567", "1039225057", "7891816", "3729484155", "1039225057", "7891816", "555", "999", "7891816", "EndOfFirstPart"}, lines.Skip(6).Take(11))
        Dim firstRun As Byte() = File.ReadAllBytes(asdsf)
        Click("Button1")                                                ' the added entries are references too
        ' The file must be byte for byte the same as after the first run, not grown by further
        ' entries.
        Assert.Equal(firstRun, File.ReadAllBytes(asdsf))
    End Sub

    <Fact>
    Public Sub RedirectedInstantRunWritesBelowTheRedirectFolderAndKeepsTheOriginals()
        Reset()
        WriteTwoMods()
        WriteMod("WolfMod", {"b WolfIdle wolfidle.hkx"}, "meshes\actors\canine\animations\", "FNIS_WolfMod_wolf_List.txt")
        WriteData("meshes\actors\canine\behaviors\FNIS_WolfMod_wolf_Behavior.hkx", "hkx")
        ' WriteAllLines ends each line with the platform newline, a line feed on Linux, hence the
        ' vbLf in the check below.
        Dim originals As String() = {WriteData(Behaviors & "mt_behavior.hkx", "original"), WriteData("meshes\actors\canine\characters\wolf_master.hkx", "original")}
        ' The Data copy's bytes are kept so the test can show the runs leave it unchanged.
        Dim asdsf As String = WritePreCache(), asdsfBytes As Byte() = File.ReadAllBytes(asdsf)
        Dim redirect As String = Path.Combine(DataFolder, "redirected")
        Directory.CreateDirectory(redirect)
        For Each run In {1, 2}                                          ' the second run replaces the first one's files
            ' Each run passes the redirect folder and InstantExecute=1 on the command line; exit
            ' code 0 is expected both times.
            Assert.Equal(0, RunProgram("GenerateFNISforUsers.exe", "RedirectFiles=" & redirect, "InstantExecute=1"))
        Next
        Assert.All(originals, Sub(original) Assert.Equal("original" & vbLf, File.ReadAllText(original)))
        Assert.Equal(asdsfBytes, File.ReadAllBytes(asdsf))
        ' The redirected copy's count line, index 6, is expected as 2, one less than in the gender
        ' test above.
        Assert.Equal("2", File.ReadAllLines(Path.Combine(redirect, "meshes/animationsetdatasinglefile.txt"))(6))
        Assert.Contains("Animations\ModB\b_chair1.hkx", File.ReadAllText(Path.Combine(redirect, "meshes/actors/character/behaviors/mt_behavior.hkx")))
        Assert.Contains("Animations\WolfMod\wolfidle.hkx", File.ReadAllText(Path.Combine(redirect, "meshes/actors/canine/characters/wolf_master.hkx")))
    End Sub

    <Fact>
    Public Sub TicksCheckTheModsHkxFilesAndRedirectOnlyToAGivenFolder()
        Reset()
        WriteTwoMods()
        File.WriteAllLines("MyPatches.txt", {"HKX_COMPAT", "FILE_REDIR"})           ' no folder given: nothing redirected
        Assert.Equal(0, RunProgram("GenerateFNISforUsers.exe", "InstantExecute=1"))
        ' Seven messages are expected, one per .hkx file of ModA and ModB; the split yields one
        ' more part than there are matches.
        Assert.Equal(7, ReadLog().Split({"not Skyrim compatible"}, StringSplitOptions.None).Length - 1)
        Assert.True(File.Exists(Path.Combine(DataFolder, "meshes/actors/character/behaviors/mt_behavior.hkx")))
        ' The folder is now given in Data\FNIS.ini, so FILE_REDIR sends the output below it.
        ' HKX_COMPAT is no longer listed, so no compatibility messages are expected.
        WriteData("FNIS.ini", "RedirectFiles=" & Path.Combine(DataFolder, "redirected"))
        File.WriteAllLines("MyPatches.txt", {"FILE_REDIR"})
        Assert.Equal(0, RunProgram("GenerateFNISforUsers.exe", "InstantExecute=1"))
        Assert.DoesNotContain("not Skyrim compatible", ReadLog())
        Assert.True(File.Exists(Path.Combine(DataFolder, "redirected/meshes/actors/character/behaviors/mt_behavior.hkx")))
    End Sub

    <Fact>
    Public Sub FNISiniPSCDKeepsThePSCDSection()
        Reset()
        WriteTwoMods()
        ' Both the comment line and the comment after the value must be ignored when PSCD=1 is
        ' read.
        WriteData("FNIS.ini", "' settings", "PSCD=1 ' a comment after the value")
        Click("Button1")
        Assert.Contains("id=""PSCD""", ReadData(Behaviors & "mt_behavior.hkx"))
    End Sub

    <Fact>
    Public Sub ConsistenceCheckReportsSharedEventsAndMissingFiles()
        Reset()
        WriteTwoMods()
        ' ModC reuses ModA's event name. WriteMod creates c_gone.hkx, and it is deleted below to
        ' make a missing file.
        WriteMod("ModC", {"b ModAIdle c_idle.hkx", "b ModCIdle c_gone.hkx"})
        ' Animations is built with backslashes, so they are replaced before the path reaches the
        ' file system.
        File.Delete(Path.Combine(DataFolder, Animations.Replace("\", "/") & "ModC/c_gone.hkx"))
        ' Both buttons are clicked on the same form: generation first, then the consistence check.
        Dim box As String = Click("Button1", "Button2")
        Assert.Contains("Animation event ModAIdle (character) used twice: mods ModA and ModC", box)
        Assert.Contains("Animation file c_gone.hkx (character) of mod ModC is missing", box)
        Assert.Contains("Consistence check:  2 problem(s) found.", box)
    End Sub

    <Theory>
    <InlineData("b -a", "ERROR(2011): Wrong line in Animation List  2 (")>
    <InlineData("PatchAnimationFiles.txt", "ERROR(2001): PatchAnimationFiles.txt does not exist")>
    Public Sub ErrorsAreReported(lineOrMissing As String, message As String)
        Reset()
        WriteTwoMods()
        ' PatchAnimationFiles.txt exists after Reset, so it is deleted. "b -a" is no file, so it
        ' becomes the second line of a ModBad list, the number in the expected message.
        If File.Exists(lineOrMissing) Then File.Delete(lineOrMissing) Else WriteMod("ModBad", {"Version 1.0", lineOrMissing})
        Assert.Contains(message, Click("Button1"))
        ' The same error must appear in both the text box and the log file.
        Assert.Contains(message, ReadLog())
    End Sub

End Class
