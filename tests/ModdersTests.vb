Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports GenerateFNISforModders

Public Class ModdersTests

    ''' <summary>
    ''' The path is relative to the Data folder; WriteData turns its backslashes into slashes before
    ''' writing.
    ''' </summary>
    Const ModList As String = "meshes\actors\character\animations\MyMod\FNIS_MyMod_List.txt"

    ''' <summary>
    ''' Looks a control up by name among the form's direct controls only; an absent name gives
    ''' Nothing, so a later CType or .Text fails with a null reference.
    ''' </summary>
    Private Shared Function Control(form As Form, name As String) As Control
        Return form.Controls(name)
    End Function

    ''' <summary>
    ''' Writes four animation files that each hold the single line "hkx", and a list with two basic
    ''' entries and a two-member sequence. These four entries are the "4 animations" that the
    ''' command-line test expects. Returns the list's full path.
    ''' </summary>
    Private Shared Function WriteModList() As String
        For Each animation In {"myidle1", "myidle2", "myseq1", "myseq2"}
            WriteData("meshes\actors\character\animations\MyMod\" & animation & ".hkx", "hkx")
        Next
        Return WriteData(ModList, "Version V1.2", "b -a MyIdle1 myidle1.hkx", "b -o MyIdle2 myidle2.hkx MyObject", "s MySeq1 myseq1.hkx", "+ MySeq2 myseq2.hkx")
    End Function

    <Fact>
    Public Sub StartShowsVersionLanguagesTextsOfTheEditionAndAMissingList()
        ' Reset makes the program folder current, so relative names used below, such as languages,
        ' PatchList.txt and the log, resolve there.
        Reset()
        Using form As New GenerateFNISModders
            form.Show()
            ' With PatchList.txt in place and no list argument, the form is expected to name the
            ' 32bit edition.
            Assert.Equal("GenerateFNISforModders V7.5 (Skyrim 32bit)", form.Text)
            Dim languages = CType(Control(form, "LanguageBox"), ComboBox)
            ' After Reset, the languages folder holds only what the repository data ships, and
            ' that is expected to be english alone.
            Assert.Equal({"english"}, languages.Items.Cast(Of String)())
            Assert.Equal("english", languages.SelectedItem)
            Assert.Equal("Generate Mod Behavior", Control(form, "Button1").Text)
            Assert.StartsWith("Generate FNIS Behavior file for Modders V7.5 (Skyrim 32bit)", Control(form, "TextBox1").Text)
        End Using
        ' Reset restores PatchList.txt for the next test; with it gone, the second form is
        ' expected to name the SE 64bit edition.
        File.Delete("PatchList.txt")
        Dim missing As String = Path.Combine(DataFolder, "FNIS_Missing_List.txt")
        ' WithCommandLine sets this process's arguments to the program path plus the missing list
        ' while the form loads. It restores the runner's arguments even when an assertion fails.
        WithCommandLine(Sub()
                            Using form As New GenerateFNISModders
                                form.Show()
                                Assert.Equal("GenerateFNISforModders V7.5 (Skyrim SE 64bit)", form.Text)
                                Assert.EndsWith("File doesn't exist: " & missing & "<<" & vbCrLf, Control(form, "TextBox1").Text)
                            End Using
                        End Sub, missing)
    End Sub

    <Fact>
    Public Sub AnotherLanguageRelabelsTheForm()
        Reset()
        ' The file goes to the program folder's languages directory. Its "<v>" is expected to be
        ' replaced by the version, giving "Verhaltensdatei V7.5 (Skyrim 32bit)".
        File.WriteAllLines("languages\deutsch.txt", {"' test language", "UIm1=Mod-Verhalten erzeugen", "UIm2=Beenden", "UIm3=Verhaltensdatei <v>"})
        Using form As New GenerateFNISModders
            form.Show()
            CType(Control(form, "LanguageBox"), ComboBox).SelectedItem = "deutsch"
            Assert.Equal("Mod-Verhalten erzeugen", Control(form, "Button1").Text)
            Assert.Equal("Beenden", Control(form, "Button2").Text)
            Assert.StartsWith("Verhaltensdatei V7.5 (Skyrim 32bit)", Control(form, "TextBox1").Text)
        End Using
    End Sub

    <Fact>
    Public Sub GenerateButtonWritesTheModBehaviorThroughTheConverter()
        Reset()
        Dim list As String = WriteModList()
        ' An optimized sequence whose last member adds only the object new to it, and a furniture group.
        File.AppendAllLines(list, {"so -o MyOpt1 myopt1.hkx ObjB ObjC ObjD", "+ -o MyOpt2 myopt2.hkx ObjB", "+ -o MyOpt3 myopt3.hkx ObjB ObjE", "fu -a MyFu1 myfu1.hkx", "+ MyFu2 myfu2.hkx", "+ -a MyFu3 myfu3.hkx"})
        ' Each animation named in the appended lines needs its file, like the four that
        ' WriteModList writes.
        For Each animation In {"myopt1", "myopt2", "myopt3", "myfu1", "myfu2", "myfu3"}
            WriteData("meshes\actors\character\animations\MyMod\" & animation & ".hkx", "hkx")
        Next
        Using form As New GenerateFNISModders
            form.Show()
            For Each run In {1, 2}                                      ' the second run counts as the first
                ' The click opens a file dialog; AnswerDialog types the list path into the
                ' dialog's editable combo box and presses Open.
                AnswerDialog(Sub() CType(Control(form, "Button1"), Button).PerformClick(), DialogResult.OK, list)
                ' MyFu1, MyFu2 and MyFu3 make three furniture animations in one group.
                Assert.Contains("  fu: 3  fuG: 1", ReadLog())
            Next
            Assert.Contains(" 7: s MyOpt3 myopt3.hkx options 1B0010 ObjE" & Environment.NewLine, ReadLog())
            ' The converter writes the XML text after a short binary header, so a text search of
            ' the .hkx still finds the generated elements.
            Dim behavior As String = ReadData("meshes\actors\character\behaviors\FNIS_MyMod_Behavior.hkx")
            Assert.Contains("event=""MyIdle2"" animation=""Animations\MyMod\myidle2.hkx""", behavior)
            Assert.Contains("objectname=""MyObject""", behavior)
            Assert.Contains("FNIS_MyMod_Behavior.hkx successfully created.", Control(form, "TextBox1").Text)
        End Using
    End Sub

    <Fact>
    Public Sub CommandLineGeneratesAndEndsWithReturnCodeZero()
        Reset()
        Dim list As String = WriteModList()
        ' RunProgram quotes each argument and returns the exit code of a separate process, so this
        ' checks the command-line path rather than the form.
        Assert.Equal(0, RunProgram("GenerateFNISforModders.exe", list))
        Assert.Contains("event=""MySeq1_REENTER"" animation=""Animations\MyMod\myseq1.hkx"" first=""1""", ReadData("meshes\actors\character\behaviors\FNIS_MyMod_Behavior.hkx"))
        ' The four animations are the two basic entries and the two sequence members written by
        ' WriteModList.
        Assert.Contains(" 4 animations for 1 mods successfully included", ReadLog())
    End Sub

    <Fact>
    Public Sub CreatureListGivesTheCreatureBehaviorWithItsDefaultEvent()
        Reset()
        ' The list sits below the canine folder with "_wolf" after the mod name. The behavior file
        ' is expected under canine\behaviors with the same name part. No .hkx files are written
        ' for it.
        Dim list As String = WriteData("meshes\actors\canine\animations\WolfMod\FNIS_WolfMod_wolf_List.txt", "b -h WolfIdle wolfidle.hkx", "b -o WolfEat wolfeat.hkx WolfBowl")
        Using form As New GenerateFNISModders
            form.Show()
            AnswerDialog(Sub() CType(Control(form, "Button1"), Button).PerformClick(), DialogResult.OK, list)
        End Using
        Dim behavior As String = ReadData("meshes\actors\canine\behaviors\FNIS_WolfMod_wolf_Behavior.hkx")
        Assert.Contains("mod=""WolfMod"" defaultevent=""returnToDefault""", behavior)
        Assert.Contains("event=""WolfEat"" animation=""Animations\WolfMod\wolfeat.hkx""", behavior)
    End Sub

    <Fact>
    Public Sub ExitOffersTheShortcutOnceUntilCancelled()
        Reset()
        Dim desktop As String = Path.Combine(DataFolder, "Desktop")
        ' Points the desktop folder at a folder inside Data for this process, so the shortcut
        ' lands where the test can read and delete it.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", desktop)
        Dim shortcut As String = Path.Combine(desktop, "GenerateFNISforModders.lnk")
        ' Reset does not clear the Desktop folder, so a shortcut left by an earlier run is removed
        ' first.
        If File.Exists(shortcut) Then File.Delete(shortcut)
        Using form As New GenerateFNISModders
            form.Show()
            ' Yes answers the shortcut question, and the form is expected to close and dispose
            ' itself.
            AnswerDialog(Sub() CType(Control(form, "Button2"), Button).PerformClick(), DialogResult.Yes)
            Assert.True(form.IsDisposed)
        End Using
        ' The shortcut is read as text and must name this test's executable as its target.
        Assert.Contains("TargetPath=" & Application.ExecutablePath, File.ReadAllText(shortcut))
        File.Delete(shortcut)
        Using form As New GenerateFNISModders
            form.Show()
            ' Cancel is expected to leave DontAskAgainForLink.txt in the program folder. Reset
            ' removes it again, because it deletes every .txt there.
            AnswerDialog(Sub() CType(Control(form, "Button2"), Button).PerformClick(), DialogResult.Cancel)
        End Using
        Assert.True(File.Exists("DontAskAgainForLink.txt"))
        Using form As New GenerateFNISModders
            form.Show()
            CType(Control(form, "Button2"), Button).PerformClick()    ' no question any more
            Assert.True(form.IsDisposed)
        End Using
        ' The third exit asked nothing, so no shortcut was written after the one deleted above.
        Assert.False(File.Exists(shortcut))
    End Sub

    <Theory>
    <InlineData(2020, "FNIS_OtherMod_List.txt", "b MyIdle myidle.hkx", "No match between folder name and filename")>
    <InlineData(2011, "FNIS_MyMod_List.txt", "b MyIdle", "Wrong line in Animation List  2 (")>
    <InlineData(2010, "FNIS_MyMod_List.txt", "b -x MyIdle myidle.hkx", "Bad option in Animation List")>
    <InlineData(2001, "FNIS_MyMod_List.txt", "templates", "templates\FNIS_Behavior_Template.txt does not exist")>
    <InlineData(2019, "FNIS_MyMod_List.txt", "temporary_logs", "")>
    <InlineData(2023, "FNIS_MyMod_List.txt", "hkxcmd.exe", "hkxcmd.exe missing")>
    Public Sub ErrorsAreReportedAndEndTheCommandLineRunWithTheirNumber(number As Integer, listName As String, lineOrMissing As String, message As String)
        Reset()
        ' A value with a space is a list line placed after a version line. Otherwise the value
        ' names a folder or file to remove, and the list holds one valid line.
        Dim lines As String() = If(lineOrMissing.Contains(" "), {"Version 1.0", lineOrMissing}, {"b MyIdle myidle.hkx"})
        Dim list As String = WriteData("meshes\actors\character\animations\MyMod\" & listName, lines)
        ' These names are relative to the program folder that Reset made current: templates and
        ' temporary_logs are folders, hkxcmd.exe is a file.
        If Directory.Exists(lineOrMissing) Then Directory.Delete(lineOrMissing, True)
        If File.Exists(lineOrMissing) Then File.Delete(lineOrMissing)
        ' RunProgram yields only the low 8 bits of the return code, so error 2020 is expected as
        ' 2020 And 255 = 228.
        Assert.Equal(number And 255, RunProgram("GenerateFNISforModders.exe", list))
        ' An empty message skips the log check: for 2019 the log's own folder, temporary_logs, was
        ' deleted, so there is no log to read.
        If message <> "" Then Assert.Contains("ERROR(" & number & "): " & message, ReadLog())
    End Sub

End Class
