Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports GenerateFNISforUsers

Public Class UsersStartTests

    ''' <summary>
    ''' The patch list is a direct control of the form; the indexes used below follow the order of
    ''' PatchList.txt.
    ''' </summary>
    Private Shared Function Patches(form As Form) As CheckedListBox
        Return CType(form.Controls("Patch_ListBox"), CheckedListBox)
    End Function

    Private Shared Sub WriteLanguage(name As String)
        ' The file goes to the program folder's languages directory. Its three keys are enough to
        ' relabel Button1 and check that the saved language was applied.
        File.WriteAllLines("languages\" & name & ".txt", {"UIu1=Aktualisieren", "UIu4=Beenden", "Warn1=WARNUNG"})
    End Sub

    <Fact>
    Public Sub StartShowsVisiblePatchesCheckedFromMyPatchesAndTheSavedLanguage()
        Reset()
        WriteLanguage("german")
        ' The saved language is a "Language:" line in MyPatches.txt beside the patch ids.
        File.WriteAllLines("MyPatches.txt", {"Language:german", "PCEA"})
        Using form As New GenerateFNISUsers
            form.Show()
            Dim list = Patches(form)
            Assert.Equal(4, list.Items.Count)                       ' PSCD is hidden, SKELETON no patch
            Assert.Equal({"PCEA - Player Exclusive Animations"}, list.CheckedItems.Cast(Of String)())
            Assert.Equal("german", CType(form.Controls("LanguageBox"), ComboBox).SelectedItem)
            Assert.Equal("Aktualisieren", form.Controls("Button1").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExitKeepsPatchChoiceAndLanguageForTheNextStart()
        Reset()
        WriteLanguage("german")
        ' These are ten ids, EXTRA1 to EXTRA10. Together with the four shipped visible patches,
        ' they fill indexes 4 to 13.
        Dim extras As String() = Enumerable.Range(1, 10).Select(Function(i) "EXTRA" & i).ToArray()
        Dim list As List(Of String) = File.ReadAllLines("PatchList.txt").ToList()
        list.InsertRange(list.Count - 1, extras.Select(Function(id) id & "#0##0#Extra " & id))     ' visible ones before the hidden PSCD
        File.WriteAllLines("PatchList.txt", list)
        Using form As New GenerateFNISUsers
            form.Show()
            Patches(form).SetItemChecked(0, True)                   ' GENDER
            Patches(form).SetItemChecked(3, True)                   ' FILE_REDIR is never stored
            For i = 4 To 13
                Patches(form).SetItemChecked(i, True)
            Next
            CType(form.Controls("LanguageBox"), ComboBox).SelectedItem = "german"
            ' Button4 exits, and exiting is expected to write MyPatches.txt.
            CType(form.Controls("Button4"), Button).PerformClick()
        End Using
        ' The language line comes first, then the checked ids in list order, with FILE_REDIR left
        ' out.
        Assert.Equal({"Language:german", "GENDER"}.Concat(extras), File.ReadAllLines("MyPatches.txt"))
        Using form As New GenerateFNISUsers
            form.Show()
            ' On the next start the checked items show their display texts, not their ids.
            Assert.Equal({"Gender Specific Animations"}.Concat(extras.Select(Function(id) "Extra " & id)), Patches(form).CheckedItems.Cast(Of String)())
            Assert.Equal("german", CType(form.Controls("LanguageBox"), ComboBox).SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub DeInstallDeletesTheBehaviorFilesOfInstalledCreaturesOnly()
        Reset()
        ' Adds a bear creature whose files are never written, so de-installing must not name it.
        File.WriteAllLines("BehavioredObjects_more.txt", {"bear;actors\bear;characters\bear_master.hkx;behaviors\bearbehavior.hkx;;;;;2;0"})
        Dim master = WriteData("meshes\actors\canine\characters\wolf_master.hkx", "x")
        Dim behavior = WriteData("meshes\actors\canine\behaviors\wolfbehavior.hkx", "x")
        Using form As New GenerateFNISUsers
            form.Show()
            CType(form.Controls("Button3"), Button).PerformClick()
            ' Or makes the check fail if either file is left.
            Assert.False(File.Exists(master) Or File.Exists(behavior))
            Assert.Contains("canine\characters\wolf_master.hkx deleted", form.Controls("TextBox1").Text)
            Assert.Contains("canine\behaviors\wolfbehavior.hkx deleted", form.Controls("TextBox1").Text)
            Assert.DoesNotContain("bear", form.Controls("TextBox1").Text)
        End Using
    End Sub

    <Fact>
    Public Sub MissingPatchListIsReportedWithItsName()
        Reset()
        ' Both patch lists are removed so that neither edition finds one; the message is expected
        ' to name PatchList.txt.
        File.Delete("PatchList.txt")
        File.Delete("PatchListSE.txt")
        Using form As New GenerateFNISUsers
            form.Show()
            Assert.Contains("ERROR(2001): PatchList.txt does not exist", form.Controls("TextBox1").Text)
        End Using
    End Sub

End Class
