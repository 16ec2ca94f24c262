''' <summary>
''' Checks the storage that font_reader and the dialog build on master. This covers the bold setting
''' as lower-case text under [font_setting] and records written and read by number. It also covers
''' the dialog's system ID, which is made once, kept through rgb in record 200 of data\base\main and
''' remade when that record is blanked. The rest pins rgb, bad Base64 and the settings reader's
''' defaults.
''' </summary>
Public Class StorageTests
    Inherits AppTest

    <Fact>
    Public Sub FontBoldSettingIsStoredAndReadBack()
        Dim reader As New font_reader
        reader.font_is_bold_write(True)
        Assert.Equal("true", store.form_stt_reader("font_setting", "font_is_bold", "", "forms_stt.mdf"))
        reader.font_is_bold_write(False)
        Assert.Equal("false", store.form_stt_reader("font_setting", "font_is_bold", "", "forms_stt.mdf"))
        Assert.Contains("font_is_bold=false", IO.File.ReadAllText(IO.Path.Combine(Application.StartupPath, "data/forms_stt.mdf")))
    End Sub

    <Fact>
    Public Sub LicenceRecordReadsBackAndDefaultIsNotActivated()
        Dim reader As New font_reader
        reader.WriteRecordAt("record 42", 7)
        Assert.Equal("record 42", reader.ReadRecordAt(7))
        reader.WriteDefaultRecord()
        Assert.False(reader.IsActivated())
    End Sub

    <Fact>
    Public Sub DialogMakesSystemIdOnceAndShowsOwner()
        store.form_stt_saver("owner_info", "owner_fname", "علی", "forms_stt.mdf")
        store.form_stt_saver("owner_info", "owner_mobile", "09121234567", "forms_stt.mdf")
        Dim firstId As String = Nothing
        UseDialog(Sub(dialog)
                      firstId = Field(Of TextBox)(dialog, "shenasai_TextBox3").Text
                      Assert.Equal("علی", Field(Of TextBox)(dialog, "f_name_tb").Text)
                      Assert.Equal("09121234567", Field(Of MaskedTextBox)(dialog, "mobile1").Text)
                  End Sub)
        ' A fresh ID must be a number from 2001 to 99999.
        Assert.InRange(CInt(firstId), 2001, 99999)
        Dim kept As String = store.sett_reader2_all(200, "data\base\main")
        Assert.NotEqual(firstId, kept)
        ' The record holds the ID through rgb, so applying rgb again gives the shown ID.
        Assert.Equal(firstId, store.rgb(kept))
        UseDialog(Sub(dialog) Assert.Equal(firstId, Field(Of TextBox)(dialog, "shenasai_TextBox3").Text))
        ' rgb("") is "", so this blanks record 200 and the next dialog must make a new ID.
        store.sett_writer2_all(200, store.rgb(""), "data\base\main")
        UseDialog(Sub(dialog) Assert.InRange(CInt(Field(Of TextBox)(dialog, "shenasai_TextBox3").Text), 2001, 99999))
    End Sub

    <Fact>
    Public Sub RgbUndoesItselfAndHidesText()
        Assert.Equal("", store.rgb(""))
        Assert.NotEqual("45834,", store.rgb("45834,"))
        ' 158 − (158 − c) is c, so two passes restore the text.
        Assert.Equal("45834,", store.rgb(store.rgb("45834,")))
    End Sub

    <Fact>
    Public Sub TextThatIsNotBase64DecodesToEmpty()
        Assert.Equal("", store.date_from_string("not base64!"))
    End Sub

    <Fact>
    Public Sub SettingsReaderGivesDefaultForMissingFileSectionAndKey()
        Assert.Equal("d", store.form_stt_reader("owner_info", "owner_fname", "d", "forms_stt.mdf"))
        store.form_stt_saver("owner_info", "owner_lname", "x", "forms_stt.mdf")
        ' A key present only in another section still gives the default.
        Assert.Equal("d", store.form_stt_reader("other", "owner_lname", "d", "forms_stt.mdf"))
        ' An existing file whose section lacks the key gives the default too.
        Assert.Equal("d", store.form_stt_reader("owner_info", "owner_fname", "d", "forms_stt.mdf"))
    End Sub
End Class
