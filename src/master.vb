Namespace olampus_ns
    ''' <summary>
    ''' Storage, encodings, licence codes and messages that the lock checks and the activation dialog use.
    ''' It must not reach public_objects: that module creates it first.
    ''' </summary>
    Public Class master
        ''' <summary>
        ''' Caption saved by show_hide_object_progress in mode 0 and restored by any other mode;
        ''' there is one slot, so a second save before a restore overwrites it.
        ''' </summary>
        Dim object_text As String = ""
        ''' <summary>
        ''' Read by pro_yr_rev at index n − 1 for n from 1 to 10, so the count must stay ten.
        ''' </summary>
        Dim pro_names() As String = {"olampus", "olampus_color", "olampus_font", "olampus_forcolor", "olampus_desktop", "olampus_folder", "olampus_site", "olampus_titr", "olampus_pnu", "olampus_dpi"}
        ''' <summary>
        ''' Shared, so every master instance uses one generator.
        ''' </summary>
        Shared rnd As New Random

        ''' <summary>
        ''' No separator is added, so p must begin with one, as in "\data\x".
        ''' </summary>
        Public Function pathh(ByVal p As String) As String
            Return Application.StartupPath & p
        End Function

        ''' <summary>
        ''' Keeps an INI-like file. It finds the first "[section]" line and scans to the next
        ''' header. It then replaces the "key=" line or inserts one at that point, so "[a]", "x=1",
        ''' "[b]" with key y and value 2 gets "y=2" at index 2. A missing file or section gets the
        ''' header appended, and the whole file is rewritten as UTF-8.
        ''' </summary>
        Public Sub form_stt_saver(ByVal section As String, ByVal key As String, ByVal value As String, ByVal file As String)
            Dim fp As String = pathh("\data\" & file)
            Dim lines As New List(Of String)
            If IO.File.Exists(fp) Then lines.AddRange(IO.File.ReadAllLines(fp, System.Text.Encoding.UTF8))
            Dim i As Integer = lines.IndexOf("[" & section & "]") + 1
            If i = 0 Then
                lines.Add("[" & section & "]")
                i = lines.Count
            End If
            Do While i < lines.Count AndAlso Not lines(i).StartsWith("[") AndAlso Not lines(i).StartsWith(key & "=")
                i += 1
            Loop
            If i < lines.Count AndAlso lines(i).StartsWith(key & "=") Then
                lines(i) = key & "=" & value
            Else
                lines.Insert(i, key & "=" & value)
            End If
            IO.File.WriteAllLines(fp, lines, System.Text.Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Tracks whether the latest header is "[section]" and returns the text after the first
        ''' "key=" found there; a missing file, section or key gives default_value.
        ''' </summary>
        Public Function form_stt_reader(ByVal section As String, ByVal key As String, ByVal default_value As String, ByVal file As String) As String
            Dim fp As String = pathh("\data\" & file)
            If Not IO.File.Exists(fp) Then Return default_value
            Dim inSection As Boolean = False
            For Each line As String In IO.File.ReadAllLines(fp, System.Text.Encoding.UTF8)
                If line.StartsWith("[") Then
                    inSection = (line = "[" & section & "]")
                ElseIf inSection AndAlso line.StartsWith(key & "=") Then
                    Return line.Substring(key.Length + 1)
                End If
            Next
            Return default_value
        End Function

        ''' <summary>
        ''' Uses a random-access file of 200-byte records under the startup folder; n is the 1-based
        ''' record number, and the file is opened and closed within each call.
        ''' </summary>
        Public Sub sett_writer2_all(ByVal n As Integer, ByVal value As String, ByVal file As String)
            Dim ft As Integer = FreeFile()
            FileOpen(ft, pathh("\" & file), OpenMode.Random, , , 200)
            FilePut(ft, value, n)
            FileClose(ft)
        End Sub

        Public Function sett_reader2_all(ByVal n As Integer, ByVal file As String) As String
            Dim value As String = ""
            Dim ft As Integer = FreeFile()
            FileOpen(ft, pathh("\" & file), OpenMode.Random, , , 200)
            FileGet(ft, value, n)
            FileClose(ft)
            If value Is Nothing Then value = ""
            Return value
        End Function

        ''' <summary>
        ''' Maps each code c from 32 to 126 to 158 − c, which mirrors that range onto itself ("0",
        ''' 48, becomes "n", 110), so applying it twice restores the input; other characters pass
        ''' unchanged.
        ''' </summary>
        Public Function rgb(ByVal s As String) As String
            Dim turned As New System.Text.StringBuilder
            For Each c As Char In s
                If AscW(c) >= 32 And AscW(c) <= 126 Then
                    turned.Append(ChrW(158 - AscW(c)))
                Else
                    turned.Append(c)
                End If
            Next
            Return turned.ToString
        End Function

        Public Function string_splitter(ByVal s As String) As String()
            ' There is no escaping, so a part containing "@" splits further, and "" gives one
            ' empty element.
            Return s.Split("@"c)
        End Function

        Public Function date_to_string(ByVal s As String) As String
            ' Encodes UTF-8 bytes as Base64, so "ab" gives "YWI=".
            Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(s))
        End Function

        Public Function date_from_string(ByVal s As String) As String
            Try
                Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(s))
            Catch ex As FormatException
                Return ""
            End Try
        End Function

        Public Function rnd_generator(ByVal min As Integer, ByVal max As Integer) As Integer
            ' Random.Next excludes its upper bound, so the +1 makes max inclusive.
            Return rnd.Next(min, max + 1)
        End Function

        Public Sub show_hide_object_progress(ByVal mode As Integer, ByVal control As Control, ByVal text As String)
            If mode = 0 Then
                object_text = control.Text
                control.Text = text
                control.Enabled = False
                Cursor.Current = Cursors.WaitCursor
            Else
                control.Text = object_text
                control.Enabled = True
                Cursor.Current = Cursors.Default
            End If
        End Sub

        Public Sub show_hide_progress(ByVal mode As Integer, ByVal text As String)
            ' Only mode 2 has an effect.
            If mode = 2 Then Cursor.Current = Cursors.Default
        End Sub

        ''' <summary>
        ''' Codes 50 to 54 have their own texts; any other code, such as 1, gets the generic text
        ''' with the number appended.
        ''' </summary>
        Public Sub lc_err_help(ByVal code As Integer)
            Dim message As String
            Select Case code
                Case 50
                    message = "قفل متصل شده متعلق به این نرم افزار نیست یا شماره سریال آن خوانده نشد"
                Case 51
                    message = "شماره سریال قفل شبکه خوانده نشد"
                Case 52
                    message = "اطلاعات قفل برای این نرم افزار معتبر نیست"
                Case 53
                    message = "اطلاعات قبلی قفل بازگردانده نشد"
                Case 54
                    message = "تعداد کاربران متصل به قفل شبکه بیش از حد مجاز است"
                Case Else
                    message = "قفل سخت افزاری یافت نشد یا با خطا مواجه شد. کد خطا: " & code.ToString
            End Select
            MsgBox("کاربر گرامی: " & message, MsgBoxStyle.Critical, "نرم افزار نمونه")
        End Sub

        Public Function net_server_ip() As String
            Return form_stt_reader("lock_setting", "server_ip", "127.0.0.1", "forms_stt.mdf")
        End Function

        Public Function soft_version_permission() As Integer
            Return Val(Application.ProductVersion.Split("."c)(0))
        End Function

        Public Function pro_yr(ByVal number As Double, ByVal n As Integer) As String
            ' Truncates |number| and returns it times 7n + 3, plus 40009n, computed in Long; for
            ' 45834 and n = 1 that is 458340 + 40009 = 498349.
            Return (CLng(Fix(Math.Abs(number))) * (n * 7 + 3) + n * 40009).ToString
        End Function

        Public Function pro_yr_rev(ByVal code As String, ByVal number As Double) As String
            ' The first n from 1 to 10 whose code matches picks pro_names(n − 1), so "498349" with
            ' 45834 gives "olampus"; no match gives "".
            For n As Integer = 1 To 10
                If pro_yr(number, n) = code Then Return pro_names(n - 1)
            Next
            Return ""
        End Function

        Public Sub pro_af_write(ByVal code As String, ByVal file As String)
            ' An empty file name selects forms_stt.mdf, under [activation], key code.
            form_stt_saver("activation", "code", code, If(file = "", "forms_stt.mdf", file))
        End Sub

        Public Function pro_af_read(ByVal file As String) As String
            Return form_stt_reader("activation", "code", "", If(file = "", "forms_stt.mdf", file))
        End Function

        Public Sub pro_name2(ByVal name As String)
            form_stt_saver("activation", "pro_name", name, "forms_stt.mdf")
        End Sub

        Public Function pro_name(ByVal default_value As String) As String
            ' public_objects calls this with "" at start-up to fill soft_title.
            Return form_stt_reader("activation", "pro_name", default_value, "forms_stt.mdf")
        End Function
    End Class
End Namespace
