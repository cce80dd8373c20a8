Imports Microsoft.Win32

''' <summary>
''' Texts come from Localization\LANGUAGE.lng beside the assembly when the registry names a
''' language other than English.
''' </summary>
Public Class LocalizationTests
    Implements IDisposable

    Private Const OptionsKey As String = "SOFTWARE\Lantario Software\CustomOptions"
    ''' <summary>
    ''' The language file sits in a Localization folder beside the assembly and is named after the
    ''' language, Test.
    ''' </summary>
    Private ReadOnly file As String = Path.Combine(Path.GetDirectoryName(GetType(Localization).Assembly.Location), "Localization", "Test.lng")

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' Each entry is a key followed by its <v> value. The first Cancel starts with a form tag
        ' and spans lines, and a second Cancel follows it.
        IO.File.WriteAllText(file, "<e>Convert<v>Umwandeln</v></e>" & vbCrLf &
                                   "<e><form=ATRISKForm/>Cancel" & vbCrLf & "<v>Abbrechen</v></e>" & vbCrLf &
                                   "<e>Cancel<v>Nicht dieses</v></e>" & vbCrLf &
                                   "<e>success<v>erfolgreich mit ModelRisk</v></e>" & vbCrLf &
                                   "<e>Conversion report<v>Bericht</v></e>")
        ' This registry value names the language the texts are looked up in.
        Registry.CurrentUser.CreateSubKey(OptionsKey).SetValue("ModelRisk_Lang", "Test")
        ' Cached texts are dropped so the file is read again.
        Localization.dictionary.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseForms()
        ' Removing the language value and the file brings back the English texts for later tests.
        Registry.CurrentUser.CreateSubKey(OptionsKey).DeleteValue("ModelRisk_Lang")
        Localization.dictionary.Clear()
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub DialogAndReport_TakeTheirTextsFromTheLanguageFile()
        OpenBook("Sheet1!A1" & vbTab & "=RiskNormal(0,1)")
        ConverterStart.Open(False)
        Dim form As ATRISKForm = OpenForm(Of ATRISKForm)()
        ' The form tag does not stop the first Cancel entry from applying, and a text with no
        ' entry stays English.
        Assert.Equal({"Umwandeln", "Abbrechen", "Only the active worksheet"}, {form.convertBtn.Text, form.cancelBtn.Text, form.activeSheetRadio.Text})
        form.activeSheetRadio.Checked = True
        form.convertBtn.PerformClick()

        Dim report As reportForm = OpenForm(Of reportForm)()
        Assert.Equal("Bericht", report.Text)
        ' The product name inside a value is replaced when it is shown.
        Assert.Equal("erfolgreich mit CYDAZO", report.DataGridView1.Rows(0).Cells(4).Value)
    End Sub

    <Fact>
    Public Sub GetLS_FirstEntryWins_FormTagIsCut_ProductNameIsReplaced_UnknownKeyComesBack()
        Localization.LoadStrings()
        ' The first Cancel entry wins over the later one.
        Assert.Equal("Abbrechen", Localization.GetLS("Cancel"))
        Assert.Equal("erfolgreich mit CYDAZO", Localization.GetLS("success"))
        ' A key with no entry comes back with the product name replaced as well.
        Assert.Equal("Open a CYDAZO file", Localization.GetLS("Open a ModelRisk file"))
        Registry.CurrentUser.CreateSubKey(OptionsKey).DeleteValue("ModelRisk_Lang")
        ' With no language value, the key comes back unchanged.
        Assert.Equal("Convert", Localization.GetLS("Convert"))
        ' Restored so Dispose finds the value to delete.
        Registry.CurrentUser.CreateSubKey(OptionsKey).SetValue("ModelRisk_Lang", "Test")
    End Sub

End Class
