Imports public_objects
''' <summary>
''' Collects owner details and the system id, sends them to the activation page named in LinkLabel1
''' or takes a manually typed code, and routes either result through ApplyActivationCode.
''' ActivationForm_Load reads the system id from slot 200 of the settings file, generating a new
''' random one when it is zero or missing. A successful activation writes slot 200 and appends the
''' id to a record file. ContainsLicenseRecord checks that file so regeneration never reuses a
''' listed id. LoadeSiteContent stores the support days in remain_supp_days, which
''' ApplyActivationCode reads afterwards, so the download must come first.
''' </summary>
Public Class ActivationForm
    ''' <summary>
    ''' Set from the last digit of an accepted code, with 0 mapped to 1; public so callers can read
    ''' it after the dialog closes.
    ''' </summary>
    Public _editionCode As Integer = 1
    ''' <summary>
    ''' Counts rejected codes for the life of the form; it is never reset.
    ''' </summary>
    Dim e_c As Integer = 0
    ''' <summary>
    ''' Holds -422422422 when no day count is known, which suppresses the support line in the
    ''' success message.
    ''' </summary>
    Dim remain_supp_days As Integer
    ''' <summary>
    ''' Relative path passed to the sett_reader2_all and sett_writer2_all calls for slot 200.
    ''' </summary>
    Dim _settingsFile As String = "data\base\main"
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            System.Diagnostics.Process.Start(LinkLabel1.Text)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Rejects input when the mobile number has fewer than 11 characters or either trimmed name
        ' has fewer than 3.
        If Val(mobile1.Text.Length < 11) Or (f_name_tb.Text.Trim.Length < 3) Or (l_TextBox1.Text.Trim.Length < 3) Then
            MsgBox("لطفا اطلاعات بالا را بدرستی وارد کنید", MsgBoxStyle.Information, "نرم افزار نمونه")
            Exit Sub
        End If
        ' Called with 0 here and with 1 after the request, bracketing the blocking download on
        ' Button2.
        major.show_hide_object_progress(0, Button2, "صبور باشید...")
        Try
            major.form_stt_saver("owner_info", "owner_mobile", mobile1.Text, "forms_stt.mdf")
            major.form_stt_saver("owner_info", "owner_lname", l_TextBox1.Text, "forms_stt.mdf")
            major.form_stt_saver("owner_info", "owner_fname", f_name_tb.Text, "forms_stt.mdf")
            major.form_stt_saver("owner_info", "owner_email", email_TextBox1.Text, "forms_stt.mdf")
        Catch ex As Exception

        End Try
        ' Only the names and email are escaped; serial, barcode, system id and mobile go into the
        ' query as typed.
        Dim requestUrl As String = LinkLabel1.Text & "/act_page.aspx?sn=" & serial_TextBox1.Text & "&bc=" & barcode_TextBox2.Text & "&sh=" & shenasai_TextBox3.Text & "&fn=" & Uri.EscapeDataString(f_name_tb.Text) & "&ln=" & Uri.EscapeDataString(l_TextBox1.Text) & "&mobilee=" & mobile1.Text & "&emaill=" & Uri.EscapeDataString(email_TextBox1.Text)
        ' Never throws to here: on failure the returned text is an error message lacking the "ok_"
        ' prefix, so ApplyActivationCode just displays it.
        Dim lck As String = LoadeSiteContent(requestUrl)
        ApplyActivationCode(lck)
        major.show_hide_object_progress(1, Button2, "صبور باشید...")
    End Sub
    Public Sub ApplyActivationCode(ByVal lock_number As String)
        If lock_number.StartsWith("ok_") = False Then
            MsgBox(lock_number, MsgBoxStyle.Information, "نرم افزار نمونه")

            Exit Sub
        End If

        ' The last character is the edition digit and the rest is the code, e.g. "ok_123452" gives
        ' edition 2 and code "12345".
        Dim codeText As String = lock_number.Replace("ok_", "")
        _editionCode = CInt(codeText.Substring(codeText.Length - 1, 1))
        If Val(_editionCode) = 0 Then _editionCode = 1
        codeText = codeText.Substring(0, codeText.Length - 1)


        ' Normalises the code through Val, so "0012345" becomes "12345" and non-numeric text
        ' becomes "0".
        codeText = Val(codeText).ToString

        Dim pro_nam As String
        Try
            If Val(codeText) = 0 Then
                MsgBox("کاربر گرامی لطفا کد فعال سازی خود را وارد نمایید", MsgBoxStyle.Information, "")
                Exit Sub
            End If
            ' An empty result from pro_yr_rev means the code does not match this system id.
            pro_nam = major.pro_yr_rev(Val(codeText), Val(shenasai_TextBox3.Text))

            If pro_nam = "" Then
                MsgBox("کاربر گرامی: کد فعال سازی وارد شده مجاز نیست.لطفا مجدادا تلاش کنید", MsgBoxStyle.Information, "")
                e_c += 1
                ' On the fourth rejection the DialogResult is set, which closes a modally shown
                ' form.
                If e_c > 3 Then
                    MsgBox("تعداد دفعات تلاش شما بیش از 3 بار است. باید مجددا برنامه را اجرا کنید", MsgBoxStyle.Information, "")
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End If
                Exit Sub
            End If
            major.pro_af_write(CStr(Val(codeText)), "")
            major.pro_name2(pro_nam)
        Catch ex As Exception
            MsgBox(ex.ToString & "بروز خطای ناخواسته ", MsgBoxStyle.Information, "")
            Exit Sub
        End Try
        Try
            ' Overwrites slot 200, the same slot ActivationForm_Load reads the system id from.
            major.sett_writer2_all(200, major.rgb(""), _settingsFile)
            ' Lists the id that was just used, so the id generator in ActivationForm_Load will not
            ' hand it out again.
            AppendLicenseRecord(shenasai_TextBox3.Text)
        Catch ex As Exception
            MsgBox("بروز خطا در ذخیره کد فعال سازی" & ex.Message, MsgBoxStyle.Critical, "نرم افزار نمونه")
        End Try
        Try
            Dim des As String

            Try
                If remain_supp_days <> -422422422 Then
                    des = "پشتیبانی باقیمانده شما: " & remain_supp_days.ToString & " روز دیگر"
                    des = des & vbCrLf & "تمدید در : " & LinkLabel1.Text
                Else
                    des = ""
                End If
            Catch ex As Exception
                des = ""
            End Try
            MsgBox("کد فعال سازی شما با موفقیت ذخیره شد" & vbCrLf & des, MsgBoxStyle.Information, "")
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            MsgBox("بروز خطا " & ex.Message, MsgBoxStyle.Critical, "نرم افزار نمونه")
        End Try
    End Sub

    Public Function LoadeSiteContent(ByVal url As String) As String
        Dim clnt As New System.Net.WebClient
        Dim utf8 As New System.Text.UTF8Encoding

        Dim loadedData As String
        Try
            clnt.Headers.Add("user-agent", "MyRSSReader/2.0")
            clnt.UseDefaultCredentials = True
            clnt.Encoding = utf8

            loadedData = clnt.DownloadString(url)

            ' Piece 0 is the lock or message text; an optional piece 1 is the remaining support
            ' days.
            Dim splitted() As String = major.string_splitter(loadedData)
            loadedData = splitted(0)
            Try
                If splitted.Length > 1 Then
                    remain_supp_days = CInt(Val(splitted(1)))
                Else
                    remain_supp_days = -422422422
                End If
            Catch ex As Exception
                remain_supp_days = -422422422
            End Try

            Return loadedData
        Catch ex As Exception
            loadedData = "متاسفانه در حال حاضر امکان دریافت قفل از این روش وجود ندارد" & vbCrLf & "لطفا مطمئن باشید به اینترنت متصل هستید و مجدد تلاش کنید" & vbCrLf & " یا از روش دیگر دریافت کد فعال سازی استفاده کنید" & vbCrLf & ex.Message
        End Try
        Return loadedData
    End Function

    ''' <summary>
    ''' Fills in the system id and restores the owner fields saved by Button2_Click; read failures
    ''' leave the fields blank.
    ''' </summary>
    Private Sub ActivationForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim systemId As String
        Try
            systemId = major.sett_reader2_all(200, _settingsFile)
            systemId = major.rgb(systemId)
            If Val(systemId) = 0 Then
AAB:
                Dim eb As Integer = 100
                ' Draws until the id is not already listed; the 2001 and 99999 bounds go straight
                ' to rnd_generator.
                systemId = major.rnd_generator(2001, 99999).ToString
                If ContainsLicenseRecord(systemId) Then GoTo AAB
                major.sett_writer2_all(200, major.rgb(systemId), _settingsFile)
            End If
        Catch ex As Exception
            ' Any failure while reading or generating falls back to the fixed id "422".
            systemId = "422"
        End Try

        shenasai_TextBox3.Text = systemId

        Try
            mobile1.Text = major.form_stt_reader("owner_info", "owner_mobile", "", "forms_stt.mdf")
            l_TextBox1.Text = major.form_stt_reader("owner_info", "owner_lname", "", "forms_stt.mdf")
            f_name_tb.Text = major.form_stt_reader("owner_info", "owner_fname", "", "forms_stt.mdf")
            email_TextBox1.Text = major.form_stt_reader("owner_info", "owner_email", "", "forms_stt.mdf")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Re-processes the whole file through rgb on each call: the existing content is passed through
    ''' rgb, then ln and a comma are appended and the result goes through rgb again before writing.
    ''' A missing file starts from an empty string.
    ''' </summary>
    Public Sub AppendLicenseRecord(ByVal ln As String)
        Try
            Dim d As String
            Dim recordFile As String = major.pathh("\data\base\main.dll")
            If IO.File.Exists(recordFile) = True Then
                d = IO.File.ReadAllText(recordFile)
            Else
                d = ""
            End If
            d = major.rgb(d)

            d = major.rgb(d & ln & ",")
            IO.File.WriteAllText(recordFile, d)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Matches by substring, so "2001" is also found inside "12001,"; a missing or unreadable file
    ''' gives False.
    ''' </summary>
    Public Function ContainsLicenseRecord(ByVal sh As String) As Boolean
        Try
            Dim d As String
            Dim recordFile As String = major.pathh("\data\base\main.dll")
            If IO.File.Exists(recordFile) = True Then
                d = IO.File.ReadAllText(recordFile)
                d = major.rgb(d)
                If d.Contains(sh) Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' A zero or non-numeric entry is refused before any processing.
        If Val(lock_TextBox4.Text.Trim) = 0 Then
            MsgBox("کاربر گرامی کد فعال سازی را بصورت صحیح وارد نمایید", MsgBoxStyle.Information, "")
            Exit Sub
        End If
        remain_supp_days = -422422422
        ' Adding the prefix lets typed codes pass the same path as downloaded ones, including the
        ' trailing edition digit.
        ApplyActivationCode("ok_" & lock_TextBox4.Text)
    End Sub

    Private Sub shenasai_TextBox3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles shenasai_TextBox3.TextChanged

    End Sub

    Private Sub Label12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label12.Click

    End Sub
End Class
