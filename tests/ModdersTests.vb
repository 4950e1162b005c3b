Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports GenerateFNISforModders

Public Class ModdersTests

    Const ModList As String = "meshes\actors\character\animations\MyMod\FNIS_MyMod_List.txt"

    Private Shared Function Control(form As Form, name As String) As Control
        Return form.Controls(name)
    End Function

    <Fact>
    Public Sub StartShowsVersionLanguagesAndTexts()
        Reset()
        Using form As New GenerateFNISModders
            form.Show()
            Assert.Equal("GenerateFNISforModders V7.5 (Skyrim 32bit)", form.Text)
            Dim languages = CType(Control(form, "LanguageBox"), ComboBox)
            Assert.Equal({"english"}, languages.Items.Cast(Of String)())
            Assert.Equal("english", languages.SelectedItem)
            Assert.Equal("Generate Mod Behavior", Control(form, "Button1").Text)
            Assert.StartsWith("Generate FNIS Behavior file for Modders V7.5 (Skyrim 32bit)", Control(form, "TextBox1").Text)
        End Using
    End Sub

    <Fact>
    Public Sub GenerateButtonWritesTheModBehaviorThroughTheConverter()
        Reset()
        Dim list As String = WriteData(ModList, "Version V1.2", "b -a MyIdle1 myidle1.hkx", "b -o MyIdle2 myidle2.hkx MyObject", "s MySeq1 myseq1.hkx", "+ MySeq2 myseq2.hkx")
        Using form As New GenerateFNISModders
            form.Show()
            AnswerDialog(Sub() CType(Control(form, "Button1"), Button).PerformClick(), DialogResult.OK, list)
            Dim behavior As String = ReadData("meshes\actors\character\behaviors\FNIS_MyMod_Behavior.hkx")
            Assert.Contains("event=""MyIdle2"" animation=""Animations\MyMod\myidle2.hkx""", behavior)
            Assert.Contains("objectname=""MyObject""", behavior)
            Assert.Contains("FNIS_MyMod_Behavior.hkx successfully created.", Control(form, "TextBox1").Text)
        End Using
    End Sub

End Class
