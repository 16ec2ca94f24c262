Imports TINYLib

''' <summary>
''' Checks a TINYLib hardware dongle, either attached over HID or reached through a network server,
''' and derives ten candidate codes from its serial number. It compares them with the first field of
''' the dongle's data partition. On a match it writes a settings value and stores a checksummed pair
''' in a local random-access file, which IsActivated later reads. The ComputeWeightedCode and
''' ComputeSerialHash functions are digit-sum hashes built on MapCharToCode.
''' </summary>
Public Class font_reader

    ''' <summary>
    ''' Holds the numeric value of each character of the fifth data-partition field, as filled by
    ''' CalculateDigits. It stays Nothing until a check has parsed a partition that far.
    ''' </summary>
    Public Digits() As Int32
    ''' <summary>
    ''' A single ActivationForm instance shared by every check in this object. Its two text boxes
    ''' are filled from partition fields 1 and 2 before it is shown, and its _editionCode is read
    ''' after it closes with OK.
    ''' </summary>
    Dim licenseForm As New ActivationForm
    ''' <summary>
    ''' Placed before the numeric TinyErrCode in the message that VerifyPreviousLock shows when
    ''' writing the partition back fails.
    ''' </summary>
    Dim errorCodePrefix As String = "Error code: "
    ''' <summary>
    ''' Password passed to FirstTinyHID or UserPassWord. It is empty until LoadKeys runs, and every
    ''' dongle method calls LoadKeys first.
    ''' </summary>
    Dim dongleKey As String
    ''' <summary>
    ''' The dongle's special ID must equal this value before its serial number or partition is used.
    ''' It is set by LoadKeys.
    ''' </summary>
    Dim expectedSpecialId As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when ReadOrWriteRecord answers "hayyah", that is when record 5 of the
    ''' record file equals ComputeWeightedCodeA of record 1. Every other answer ends in False. The
    ''' file is opened and read twice, once for each comparison.
    ''' </summary>
    Public Function IsActivated() As Boolean
        If ReadOrWriteRecord("", "r") = "hayyah" Then
            Return True
        ElseIf ReadOrWriteRecord("", "r") = "youkh" Then
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Works on worker_income.rpt under the startup path as a random-access file of 200-byte
    ''' records. With s = "w" it stores A(s_title) in record 1 and A(A(s_title)) in record 5, so a
    ''' later "r" call can confirm that record 5 equals A(record 1). Example: writing "17" stores
    ''' "1150" (21*4 + 27*4 = 192, then 192*4 + 382) and "2470" (codes 21, 21, 25, 20 sum to 87,
    ''' times 6 is 522, then 522*4 + 382).
    ''' </summary>
    Public Function ReadOrWriteRecord(ByVal s_title As String, ByVal s As String) As String
        Dim recordValue As String = ""
        Dim checkValue As String = ""
        ' FreeFile returns the lowest file number not in use, so this handle does not clash with
        ' numbers other code already holds open.
        Dim ft As Integer = FreeFile()
        Dim fp As String
        fp = Application.StartupPath & "\" & "data" & "\" & "rep" & "\" & "worker_income.rpt"
        ' The 200-byte record length caps what each record can hold. Random mode with default
        ' access creates the file if it does not exist yet.
        FileOpen(ft, fp, OpenMode.Random, , , 200)
        If s = "w" Then
            recordValue = s_title
            FilePut(ft, ComputeWeightedCodeA(recordValue), 1)
            FilePut(ft, ComputeWeightedCodeA(ComputeWeightedCodeA(recordValue)), 5)
        End If
        ' For "r" the return value is a verdict, not the stored text: "hayyah" when the pair is
        ' consistent and "yokh" otherwise.
        If s = "r" Then
            FileGet(ft, recordValue, 1)
            FileGet(ft, checkValue, 5)
            FileClose(ft)
            ' Recomputes A from record 1 and compares it with record 5 as text. Editing either
            ' record alone therefore breaks the match.
            If checkValue = ComputeWeightedCodeA(recordValue) Then
                Return "hayyah"
            Else
                Return "yokh"
            End If
        Else
            ' Reached for "w" and for any other mode. It returns s_title after a write, and "" for
            ' an unknown mode because recordValue was never set.
            FileClose(ft)
            Return recordValue
        End If
    End Function

    ''' <summary>
    ''' Reads record l of the same file as a variable-length string. Record numbers are 1-based, and
    ''' records 1 and 5 hold the pair that ReadOrWriteRecord manages.
    ''' </summary>
    Public Function ReadRecordAt(ByVal l As Integer) As String
        Dim recordValue As String = ""
        Try
            Dim fileNumber As Integer = 0
optr:
            ' Closes file numbers 0 through 200 before opening, releasing any of those handles
            ' that are still open, including ones on this file. An exception ends the sweep early
            ' and is ignored.
            FileClose(fileNumber)
            fileNumber = fileNumber + 1
            If fileNumber <= 200 Then
                GoTo optr
            End If
        Catch ex As Exception

        End Try
        Dim ft As Integer = FreeFile()
        Dim fp As String
        fp = Application.StartupPath & "\" & "data" & "\" & "rep" & "\" & "worker_income.rpt"
        FileOpen(ft, fp, OpenMode.Random, , , 200)
        ' The False argument marks the string as not fixed-length, so the length descriptor stored
        ' in the record decides how many characters are read.
        FileGet(ft, recordValue, l, False)
        FileClose(ft)
        Return recordValue
    End Function

    ''' <summary>
    ''' Writes va into record l after the same handle sweep as ReadRecordAt. It always returns an
    ''' empty string, not the written value. Exceptions from FileOpen or FilePut are not caught here
    ''' and reach the caller.
    ''' </summary>
    Public Function WriteRecordAt(ByVal va As String, ByVal l As Integer) As String
        Dim recordValue As String = ""
        Try
            Dim fileNumber As Integer = 0
optr:
            FileClose(fileNumber)
            fileNumber = fileNumber + 1
            If fileNumber <= 200 Then
                GoTo optr
            End If
        Catch ex As Exception

        End Try
        Dim ft As Integer = FreeFile()
        Dim fp As String
        fp = Application.StartupPath & "\" & "data" & "\" & "rep" & "\" & "worker_income.rpt"
        FileOpen(ft, fp, OpenMode.Random, , , 200)
        FilePut(ft, va, l)
        FileClose(ft)
        Return recordValue
    End Function

    ''' <summary>
    ''' Fills the two key fields by passing string literals through
    ''' public_objects.major.date_from_string. FirstTinyHID, UserPassWord and every special-ID
    ''' comparison read these fields, so each dongle method calls this before touching the dongle.
    ''' </summary>
    Public Sub LoadKeys()
        dongleKey = public_objects.major.date_from_string("REQyQjF!OEI1QUI0]kUzRkE5NjNDREE3NUFFO[]0]jE=")
        expectedSpecialId = public_objects.major.date_from_string("U01UVlhX][Iw+0k1NkNE")
    End Sub

    ''' <summary>
    ''' Writes the fixed strings "17" and "760569" into records 1 and 5 exactly as given, with no
    ''' hashing, and returns "17".
    ''' </summary>
    Public Function WriteDefaultRecord() As String
        Dim recordValue As String = ""
        Dim checkValue As String = ""
        Dim ft As Integer = FreeFile()
        Dim fp As String
        fp = Application.StartupPath & "\" & "data" & "\" & "rep" & "\" & "worker_income.rpt"
        FileOpen(ft, fp, OpenMode.Random, , , 200)

        recordValue = "17"
        checkValue = "760569"
        FilePut(ft, recordValue, 1)
        FilePut(ft, checkValue, 5)
        FileClose(ft)
        Return recordValue
    End Function

    ''' <summary>
    ''' Converts each character of v to a number in Digits using Val, so non-digits become 0. "1203"
    ''' gives {1, 2, 0, 3}; an empty v gives an empty array because the upper bound is -1. A Nothing
    ''' v throws on v.Length.
    ''' </summary>
    Public Sub CalculateDigits(v As String)

        ReDim Digits(v.Length - 1)
        For i = 0 To v.Length - 1
            Digits(i) = Val(v.Substring(i, 1))
        Next i

    End Sub

    ''' <summary>
    ''' Validates a dongle attached over HID, in this order: open with dongleKey, match the special
    ''' ID, read and hash the serial, read the data partition and split it into at least five
    ''' fields, re-arm the counter through licenseForm if needed, then compare field 0 with ten
    ''' codes derived from the serial. On a match it writes setting 93, disconnects, stores the code
    ''' with ReadOrWriteRecord and returns True. licenseNumber receives Val of field 0 once the
    ''' partition parses.
    ''' </summary>
    Public Function CheckHidDongle(ByRef licenseNumber As Int64) As Boolean
        Dim x As Int32
        ' A new TINYLib.Tiny object is made for each call, so the class keeps no connection
        ' between checks.
        Dim Tiny As New TINYLib.Tiny
        ' DoEvents lets pending UI messages run before the dongle calls begin.
        Application.DoEvents()
        LoadKeys()
        Try

            Call Tiny.FirstTinyHID(dongleKey)

            ' The outcome of FirstTinyHID is read from TinyErrCode. Any value other than BER_OK
            ' jumps to pppp, which passes that code to lc_err_help.
            If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                GoTo pppp
            End If

            Dim serialNumber As String = ""
            Dim specialId As String = ""
            specialId = Tiny.GetSpecialIDHID
            ' The empty If branch means a match just continues. A mismatch reports error 50 and
            ' returns before the serial number is read.
            If specialId = expectedSpecialId Then
            Else
                public_objects.major.lc_err_help(50)
                Return False
            End If
            Dim serialHash As String
            Dim reversedCode As String
            Dim afResult As String
            Dim code1, code2, code3, code4, code5, code6, code7, code8, code9, code10 As String
            Dim newCounter As Int32
            Dim counterBase As Int32 = 400

            serialNumber = Tiny.GetSerialNumberHID

            ' Dashes are removed before hashing. If nothing is left, the check fails with error
            ' 50.
            serialNumber = serialNumber.Replace("-", "")

            If serialNumber = "" Then
                public_objects.major.lc_err_help(50)
                Return False
            End If

            ' serialHash is a decimal string. Each candidate code below is pro_yr(Val(serialHash),
            ' n) with n from 1 to 10, so the candidates follow from the serial number and n.
            serialHash = ComputeSerialHash(serialNumber)

            Dim multiplier As Int32
            Dim counter As Int32
            Dim maxCounter As Int32 = 630
            Dim partition As String
            partition = ""

            ' Reads the data partition with arguments 0 and Byte.MaxValue (255). The result is
            ' passed through date_from_string before it is split.
            partition = Tiny.GetDataPartitionHID(0, Byte.MaxValue)

            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            ' The dongle's counter value. It decides further down whether the activation dialog is
            ' shown.
            counter = Tiny.GetCounterHID
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            partition = public_objects.major.date_from_string(partition)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            Dim parts As String() = public_objects.major.string_splitter(partition)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            ' Rejects the partition with error 52 when it contains no '@' or splits into fewer
            ' than five fields. This guarantees that parts(0) through parts(4) can be indexed
            ' below.
            If parts.Length = 0 Or partition.Contains("@") = False Or parts.Length < 5 Then
                partition = "1000"
                code4 = public_objects.major.pro_yr(Val(serialHash), 4)
                reversedCode = public_objects.major.pro_yr_rev(partition, serialHash)
                code2 = public_objects.major.pro_yr(Val(serialHash), 2)
                public_objects.major.lc_err_help(52)
                Return False
            End If
            CalculateDigits(parts(4))

            ' From here on, partition holds only field 0, which is the value compared with the ten
            ' codes at the end.
            partition = parts(0)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code6 = public_objects.major.pro_yr(Val(serialHash), 6)

            ' Field 3, trimmed, becomes the multiplier for a new counter value. A non-numeric
            ' field gives 0, and then every new counter is 0.
            multiplier = Val(parts(3).Trim)

            ' Fields 1 and 2 are shown in the activation dialog before it may be opened.
            licenseForm.serial_TextBox1.Text = parts(1)
            code7 = public_objects.major.pro_yr(Val(serialHash), 7)
            ' Val reads only the leading number of field 0, so "1234abc" gives 1234 and a field
            ' with no leading digits gives 0.
            licenseNumber = Val(parts(0))

            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            licenseForm.barcode_TextBox2.Text = parts(2)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)
            ' reversedCode comes from pro_yr_rev applied to field 0 and serialHash. When it is not
            ' empty, it is passed to pro_name2 before the final comparison.
            reversedCode = public_objects.major.pro_yr_rev(partition, serialHash)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)
            code2 = public_objects.major.pro_yr(Val(serialHash), 2)

            ' Val(counter) - 1 < 0 is true for a counter of 0 or below, so only then is the
            ' activation dialog shown. A positive counter goes straight to the code comparison.
            If (Val(counter) - 1 < 0) Then
                code7 = public_objects.major.pro_yr(Val(serialHash), 7)
                Call public_objects.major.show_hide_progress(2, "")
                licenseForm.ShowDialog()
                ' If the dialog closes with any result other than OK, the check returns False
                ' without reporting an error code.
                If licenseForm.DialogResult = DialogResult.OK Then
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    code9 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)

                    ' x is a local Int32 that still holds its default 0 here, so this term is 0
                    ' and newCounter ends up as _editionCode * multiplier. For example, edition 3
                    ' with multiplier 20 gives 60.
                    newCounter = (counterBase \ 4) * x
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    newCounter = newCounter + licenseForm._editionCode
                    code9 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                    newCounter = newCounter * multiplier
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                    ' The connection is closed and reopened before the counter is written, and the
                    ' special ID is checked again on the new connection.
                    Call Tiny.DisconnectFromTinyHID

                    Call Tiny.FirstTinyHID(dongleKey)

                    If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                        GoTo pppp
                    End If

                    specialId = Tiny.GetSpecialIDHID
                    If specialId = expectedSpecialId Then
                    Else
                        public_objects.major.lc_err_help(50)
                        Return False
                    End If
                    code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)

                    ' Clamps the result: anything above 630 becomes 50 and anything below 0
                    ' becomes 0. Edition 40 with multiplier 20 gives 800, which is stored as 50;
                    ' edition 3 with multiplier 20 gives 60, which is kept.
                    If newCounter > maxCounter Then
                        newCounter = 50
                    End If
                    If newCounter < 0 Then
                        newCounter = 0
                    End If
                    code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                    Tiny.SetCounterHID(newCounter)
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    ' If writing the counter fails, TinyErrCode is reported and the method returns
                    ' False. On success it disconnects and goes on to the code comparison, even
                    ' though the dongle has just been disconnected.
                    If Tiny.TinyErrCode = TINYLib._DTiny.tagBerErrCode.BER_OK Then
                        Call Tiny.DisconnectFromTinyHID
                    Else
                        public_objects.major.lc_err_help(Tiny.TinyErrCode)
                        Return False
                    End If
                    licenseForm.barcode_TextBox2.Text = parts(2)
                Else
                    Return False
                End If
            End If
            code3 = public_objects.major.pro_yr(Val(serialHash), 3)

            If reversedCode = "" Then

            Else
                public_objects.major.pro_name2(reversedCode)
            End If
            afResult = public_objects.major.pro_af_read("")

            ' The codes compared below come from this block, so every candidate is computed again
            ' from serialHash right before the comparison.
            code1 = public_objects.major.pro_yr(Val(serialHash), 1)
            code2 = public_objects.major.pro_yr(Val(serialHash), 2)
            code3 = public_objects.major.pro_yr(Val(serialHash), 3)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code5 = public_objects.major.pro_yr(Val(serialHash), 5)
            code6 = public_objects.major.pro_yr(Val(serialHash), 6)
            code7 = public_objects.major.pro_yr(Val(serialHash), 7)
            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)

            ' Field 0 is compared with code1 through code10 in order, and the first equal code
            ' wins. Each branch writes its own value to setting 93, disconnects, and stores the
            ' code through ReadOrWriteRecord, which makes a later IsActivated return True. If
            ' nothing matches, error 52 is reported.
            If partition = code1 Then
                public_objects.major.sett_writer2_all(93, "olampus", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code1, "w")
                Return True
            ElseIf partition = code2 Then
                public_objects.major.sett_writer2_all(93, "olampus_color", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code2, "w")
                Return True
            ElseIf partition = code3 Then
                public_objects.major.sett_writer2_all(93, "olampus_font", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code3, "w")
                Return True
            ElseIf partition = code4 Then
                public_objects.major.sett_writer2_all(93, "olampus_forcolor", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code4, "w")
                Return True
            ElseIf partition = code5 Then
                public_objects.major.sett_writer2_all(93, "olampus_desktop", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code5, "w")
                Return True
            ElseIf partition = code6 Then
                public_objects.major.sett_writer2_all(93, "olampus_folder", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code6, "w")
                Return True
            ElseIf partition = code7 Then
                public_objects.major.sett_writer2_all(93, "olampus_site", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code7, "w")
                Return True
            ElseIf partition = code8 Then
                public_objects.major.sett_writer2_all(93, "olampus_titr", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code8, "w")
                Return True
            ElseIf partition = code9 Then
                public_objects.major.sett_writer2_all(93, "olampus_pnu", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code9, "w")
                Return True
            ElseIf partition = code10 Then
                public_objects.major.sett_writer2_all(93, "olampus_dpi", "olampus")
                Call Tiny.DisconnectFromTinyHID
                ReadOrWriteRecord(code10, "w")
                Return True
            Else
                public_objects.major.lc_err_help(52)
                Return False
            End If
' Reached only by GoTo after a failed FirstTinyHID. Every other path returns before this label.
pppp:
            public_objects.major.lc_err_help(Tiny.TinyErrCode)
            Return False
        Catch exc As Exception
            MsgBox(exc.ToString, MsgBoxStyle.Critical, "")
            public_objects.major.lc_err_help(Tiny.TinyErrCode)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Network version of CheckHidDongle, with the same partition parsing, counter re-arming and
    ''' code matching. It reaches the dongle through the address from net_server_ip and reads
    ''' SpecialID, SerialNumber, DataPartition and Counter as properties. It also fails with error
    ''' 54 when OnLineUsers exceeds NTUser, and an empty serial reports 51 instead of 50. This
    ''' method makes no disconnect call on any path.
    ''' </summary>
    Public Function CheckNetworkDongle(ByRef licenseNumber As Int64) As Boolean
        Dim x As Int32
        Dim Tiny As New TINYLib.Tiny
        Application.DoEvents()
        LoadKeys()

        Try
            ' ServerIP is assigned before NetWorkINIT is set to True, and the outcome of that
            ' initialization is read from TinyErrCode right after.
            Tiny.ServerIP = public_objects.major.net_server_ip()
            Tiny.NetWorkINIT = True

            If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                GoTo netetr
            End If
            ' The password and the two options are applied, and then checked together by a single
            ' TinyErrCode test.
            Tiny.UserPassWord = dongleKey
            Tiny.SetTrackingNtUser(False)
            Tiny.ShowTinyInfo = True
            If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                public_objects.major.lc_err_help(Tiny.TinyErrCode)
                Return False
            End If

            Dim serialNumber As String = ""
            Dim specialId As String = ""
            specialId = Tiny.SpecialID
            If specialId = expectedSpecialId Then
            Else
                public_objects.major.lc_err_help(50)
                Return False
            End If
            Dim serialHash As String
            Dim reversedCode As String
            Dim afResult As String
            Dim code1, code2, code3, code4, code5, code6, code7, code8, code9, code10 As String
            Dim newCounter As Int32
            Dim counterBase As Int32 = 400

            ' Unlike the HID path, reading the serial number is itself followed by a TinyErrCode
            ' check.
            serialNumber = Tiny.SerialNumber

            If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                public_objects.major.lc_err_help(Tiny.TinyErrCode)
                Return False
            End If

            serialNumber = serialNumber.Replace("-", "")

            If serialNumber = "" Then
                public_objects.major.lc_err_help(51)
                Return False
            End If

            ' Rejects the check with error 54 when more users are online than NTUser allows. Six
            ' online users against a limit of 5 fail, while five pass.
            If Tiny.OnLineUsers > Tiny.NTUser Then
                public_objects.major.lc_err_help(54)
                Return False
            End If

            serialHash = ComputeSerialHash(serialNumber)

            Dim multiplier As Int32
            Dim counter As Int32
            Dim maxCounter As Int32 = 630
            Dim partition As String
            partition = ""

            partition = Tiny.DataPartition

            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            counter = Tiny.Counter
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            partition = public_objects.major.date_from_string(partition)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            Dim parts As String() = public_objects.major.string_splitter(partition)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            ' Same rule as the HID path: without '@' or with fewer than five fields, error 52 is
            ' reported and no field is indexed.
            If parts.Length = 0 Or partition.Contains("@") = False Or parts.Length < 5 Then
                partition = "1000"
                code4 = public_objects.major.pro_yr(Val(serialHash), 4)
                reversedCode = public_objects.major.pro_yr_rev(partition, serialHash)
                code2 = public_objects.major.pro_yr(Val(serialHash), 2)
                public_objects.major.lc_err_help(52)
                Return False
            End If
            CalculateDigits(parts(4))

            partition = parts(0)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code6 = public_objects.major.pro_yr(Val(serialHash), 6)

            multiplier = Val(parts(3).Trim)

            licenseForm.serial_TextBox1.Text = parts(1)
            code7 = public_objects.major.pro_yr(Val(serialHash), 7)
            licenseNumber = Val(parts(0))

            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            licenseForm.barcode_TextBox2.Text = parts(2)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)
            reversedCode = public_objects.major.pro_yr_rev(partition, serialHash)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)
            code2 = public_objects.major.pro_yr(Val(serialHash), 2)

            ' Shows the dialog only for a counter of 0 or below, the same threshold as in
            ' CheckHidDongle.
            If (Val(counter) - 1 < 0) Then
                code7 = public_objects.major.pro_yr(Val(serialHash), 7)
                Call public_objects.major.show_hide_progress(2, "")
                licenseForm.ShowDialog()
                If licenseForm.DialogResult = DialogResult.OK Then
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    code9 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)

                    ' As in the HID path, x keeps its default 0, so newCounter becomes
                    ' _editionCode * multiplier before it is clamped.
                    newCounter = (counterBase \ 4) * x
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    newCounter = newCounter + licenseForm._editionCode
                    code9 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                    newCounter = newCounter * multiplier
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)

                    ' Before writing the counter, network initialization, the password, the
                    ' options and the special ID are all checked again. This takes the place of
                    ' the disconnect and reconnect pair used in the HID path.
                    Tiny.NetWorkINIT = True

                    If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                        GoTo netetr
                    End If
                    Tiny.UserPassWord = dongleKey
                    Tiny.SetTrackingNtUser(False)
                    Tiny.ShowTinyInfo = True
                    If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                        public_objects.major.lc_err_help(Tiny.TinyErrCode)
                        Return False
                    End If

                    specialId = Tiny.SpecialID
                    If specialId = expectedSpecialId Then
                    Else
                        public_objects.major.lc_err_help(50)
                        Return False
                    End If

                    code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)

                    ' Same clamp as the HID path: values above 630 become 50 and negative values
                    ' become 0.
                    If newCounter > maxCounter Then
                        newCounter = 50
                    End If
                    If newCounter < 0 Then
                        newCounter = 0
                    End If
                    code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                    code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                    ' Assigning Counter writes the value to the dongle. The TinyErrCode test after
                    ' it decides whether the check goes on or returns False.
                    Tiny.Counter = newCounter
                    code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                    If Tiny.TinyErrCode = TINYLib._DTiny.tagBerErrCode.BER_OK Then

                    Else
                        public_objects.major.lc_err_help(Tiny.TinyErrCode)
                        Return False
                    End If
                    licenseForm.barcode_TextBox2.Text = parts(2)
                Else
                    Return False
                End If
            End If
            code3 = public_objects.major.pro_yr(Val(serialHash), 3)

            If reversedCode = "" Then

            Else
                public_objects.major.pro_name2(reversedCode)
            End If
            afResult = public_objects.major.pro_af_read("")

            code1 = public_objects.major.pro_yr(Val(serialHash), 1)
            code2 = public_objects.major.pro_yr(Val(serialHash), 2)
            code3 = public_objects.major.pro_yr(Val(serialHash), 3)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code5 = public_objects.major.pro_yr(Val(serialHash), 5)
            code6 = public_objects.major.pro_yr(Val(serialHash), 6)
            code7 = public_objects.major.pro_yr(Val(serialHash), 7)
            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)

            ' Same first-match comparison of field 0 against code1 through code10, with setting 93
            ' and the record file updated. There is no disconnect here.
            If partition = code1 Then
                public_objects.major.sett_writer2_all(93, "olampus", "olampus")
                ReadOrWriteRecord(code1, "w")
                Return True
            ElseIf partition = code2 Then
                public_objects.major.sett_writer2_all(93, "olampus_color", "olampus")
                ReadOrWriteRecord(code2, "w")
                Return True
            ElseIf partition = code3 Then
                public_objects.major.sett_writer2_all(93, "olampus_font", "olampus")
                ReadOrWriteRecord(code3, "w")
                Return True
            ElseIf partition = code4 Then
                public_objects.major.sett_writer2_all(93, "olampus_forcolor", "olampus")
                ReadOrWriteRecord(code4, "w")
                Return True
            ElseIf partition = code5 Then
                public_objects.major.sett_writer2_all(93, "olampus_desktop", "olampus")
                ReadOrWriteRecord(code5, "w")
                Return True
            ElseIf partition = code6 Then
                public_objects.major.sett_writer2_all(93, "olampus_folder", "olampus")
                ReadOrWriteRecord(code6, "w")
                Return True
            ElseIf partition = code7 Then
                public_objects.major.sett_writer2_all(93, "olampus_site", "olampus")
                ReadOrWriteRecord(code7, "w")
                Return True
            ElseIf partition = code8 Then
                public_objects.major.sett_writer2_all(93, "olampus_titr", "olampus")
                ReadOrWriteRecord(code8, "w")
                Return True
            ElseIf partition = code9 Then
                public_objects.major.sett_writer2_all(93, "olampus_pnu", "olampus")
                ReadOrWriteRecord(code9, "w")
                Return True
            ElseIf partition = code10 Then
                public_objects.major.sett_writer2_all(93, "olampus_dpi", "olampus")
                ReadOrWriteRecord(code10, "w")
                Return True
            Else
                public_objects.major.lc_err_help(52)
                Return False
            End If
' Target of both GoTo jumps taken after a failed network initialization.
netetr:
            public_objects.major.lc_err_help(Tiny.TinyErrCode)
            Return False
        Catch exc As Exception
            ' Only the exception message is shown here, not the full ToString text that the HID
            ' methods show.
            MsgBox(exc.Message, MsgBoxStyle.Critical, "")
            public_objects.major.lc_err_help(Tiny.TinyErrCode)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Changes one digit of field 4 in the partition of a dongle attached over HID. It validates
    ''' the dongle as CheckHidDongle does, saves the raw partition once for VerifyPreviousLock, and
    ''' requires a counter above 0. It then puts soft_version_permission() at digitIndex in field 4,
    ''' returns the new field in updatedDigits, and writes all fields back through
    ''' JoinAndEncodeParts. A counter of 0 or below shows activate_main_first_message and returns
    ''' False.
    ''' </summary>
    Public Function CheckDongleWithUpdate(ByRef digitIndex As Integer, ByRef updatedDigits As String) As Boolean
        Dim x As Int32
        Dim Tiny As New TINYLib.Tiny
        Application.DoEvents()
        LoadKeys()
        Try

            Call Tiny.FirstTinyHID(dongleKey)

            If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                GoTo pppp
            End If

            Dim specialId As String = Tiny.GetSpecialIDHID
            If specialId = expectedSpecialId Then
            Else
                public_objects.major.lc_err_help(50)
                Return False
            End If

            Dim serialNumber As String
            Dim serialHash As String
            Dim reversedCode As String
            Dim code2, code4, code6, code7, code8, code9, code10 As String
            Dim newCounter As Int32
            Dim counterBase As Int32 = 400

            serialNumber = Tiny.GetSerialNumberHID

            serialNumber = serialNumber.Replace("-", "")

            If serialNumber = "" Then
                public_objects.major.lc_err_help(50)
                Return False
            End If

            serialHash = ComputeSerialHash(serialNumber)

            Dim multiplier As Int32
            Dim counter As Int32
            Dim maxCounter As Int32 = 630
            Dim partition As String
            partition = ""
            partition = Tiny.GetDataPartitionHID(0, Byte.MaxValue)

            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            ' Keeps the partition exactly as read from the dongle, before date_from_string, so it
            ' can be saved and later written back without change.
            Dim rawPartition As String = partition
            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            counter = Tiny.GetCounterHID
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            partition = public_objects.major.date_from_string(partition)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            Dim parts As String() = public_objects.major.string_splitter(partition)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            ' A raw partition longer than 100 characters is saved under main/monasebat in
            ' display_list.dll, but only when no value is stored there yet. The first one saved is
            ' therefore kept, and this method does not overwrite it.
            If rawPartition.Length > 100 Then
                Dim savedPartition As String = public_objects.major.form_stt_reader("main", "monasebat", "", "display_list.dll")
                If savedPartition = "" Then
                    public_objects.major.form_stt_saver("main", "monasebat", rawPartition, "display_list.dll")
                End If
            End If

            ' The same five-field and '@' test as the check methods. Note that the backup save
            ' above already runs before this test.
            If parts.Length = 0 Or partition.Contains("@") = False Or parts.Length < 5 Then
                partition = "1000"
                code4 = public_objects.major.pro_yr(Val(serialHash), 4)
                reversedCode = public_objects.major.pro_yr_rev(partition, serialHash)
                code2 = public_objects.major.pro_yr(Val(serialHash), 2)
                public_objects.major.lc_err_help(52)
                Return False
            End If
            partition = parts(0)
            code4 = public_objects.major.pro_yr(Val(serialHash), 4)
            code6 = public_objects.major.pro_yr(Val(serialHash), 6)

            multiplier = Val(parts(3).Trim)
            licenseForm.serial_TextBox1.Text = parts(1)
            code7 = public_objects.major.pro_yr(Val(serialHash), 7)

            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            licenseForm.barcode_TextBox2.Text = parts(2)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)
            reversedCode = public_objects.major.pro_yr_rev(partition, serialHash)
            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)
            code2 = public_objects.major.pro_yr(Val(serialHash), 2)

            ' The reverse of the check methods: the update runs only when the counter is above 0.
            ' Otherwise control falls through to the refusal message at the end.
            If (Val(counter) > 0) Then

                code7 = public_objects.major.pro_yr(Val(serialHash), 7)
                Call public_objects.major.show_hide_progress(2, "")
                code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                code9 = public_objects.major.pro_yr(Val(serialHash), 9)
                code10 = public_objects.major.pro_yr(Val(serialHash), 10)

                ' As in the check methods, x is 0, so newCounter is _editionCode * multiplier
                ' before the clamp further down.
                newCounter = (counterBase \ 4) * x
                code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                newCounter = newCounter + licenseForm._editionCode
                code9 = public_objects.major.pro_yr(Val(serialHash), 9)
                code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                newCounter = newCounter * multiplier
                code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                code10 = public_objects.major.pro_yr(Val(serialHash), 10)

                Call Tiny.DisconnectFromTinyHID

                Call Tiny.FirstTinyHID(dongleKey)

                If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                    GoTo pppp
                End If

                specialId = Tiny.GetSpecialIDHID
                If specialId = expectedSpecialId Then
                Else
                    public_objects.major.lc_err_help(50)
                    Return False
                End If
                code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                code10 = public_objects.major.pro_yr(Val(serialHash), 10)

                Dim permission As Int32 = public_objects.major.soft_version_permission()
                ' digitIndex is 0-based and must point inside field 4, otherwise Remove throws and
                ' the catch block reports it. Example: field "10110", index 2 and permission 0
                ' give "1010" after Remove and "10010" after Insert. A permission with more than
                ' one digit makes the field longer.
                Dim digitsWithoutOne As String = parts(4).Remove(digitIndex, 1)

                code9 = public_objects.major.pro_yr(Val(serialHash), 9)
                code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                parts(4) = digitsWithoutOne.Insert(digitIndex, CStr(permission))
                ' Digits is rebuilt from the edited field so it matches what is about to be
                ' written.
                CalculateDigits(parts(4))

                updatedDigits = parts(4)

                If newCounter > maxCounter Then
                    newCounter = 50
                End If

                If newCounter < 0 Then
                    newCounter = 0
                End If

                code10 = public_objects.major.pro_yr(Val(serialHash), 9)
                ' The fields are joined with '@' and passed through date_to_string, the
                ' counterpart of the date_from_string step applied when reading.
                Dim joinedParts As String = JoinAndEncodeParts(parts)
                code10 = public_objects.major.pro_yr(Val(serialHash), 10)
                ' Writes the whole re-encoded partition. Only a BER_OK result afterwards leads to
                ' a disconnect and True.
                Tiny.SetDataPartitionHID(joinedParts)
                code8 = public_objects.major.pro_yr(Val(serialHash), 8)
                If Tiny.TinyErrCode = TINYLib._DTiny.tagBerErrCode.BER_OK Then
                    Call Tiny.DisconnectFromTinyHID
                    Return True
                Else
                    public_objects.major.lc_err_help(Tiny.TinyErrCode)
                    Return False
                End If
            End If

            ' Reached when the counter is 0 or below. The message is shown, the dongle is
            ' disconnected and the update is refused.
            MsgBox(public_objects.activate_main_first_message, MsgBoxStyle.Information, "")
            Call Tiny.DisconnectFromTinyHID
            Return False
pppp:
            public_objects.major.lc_err_help(Tiny.TinyErrCode)
            Return False
        Catch exc As Exception
            MsgBox(exc.ToString, MsgBoxStyle.Critical, "")
            public_objects.major.lc_err_help(Tiny.TinyErrCode)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Restores the partition that CheckDongleWithUpdate saved. After the usual open, special-ID
    ''' and serial checks, it reads main/monasebat from display_list.dll, refuses a saved value
    ''' shorter than 100 characters, and writes the value back with SetDataPartitionHID. A failed
    ''' open, a failed write or an exception reports error 53; ID and serial failures report 50.
    ''' </summary>
    Public Function VerifyPreviousLock(ByRef licenseNumber As String, ByRef updatedDigits As String) As Boolean
        Dim Tiny As New TINYLib.Tiny
        Application.DoEvents()
        LoadKeys()
        Try

            Call Tiny.FirstTinyHID(dongleKey)

            If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                GoTo pppp
            End If

            Dim serialNumber As String = ""
            Dim specialId As String = ""
            specialId = Tiny.GetSpecialIDHID
            If specialId = expectedSpecialId Then
            Else
                public_objects.major.lc_err_help(50)
                Return False
            End If
            Dim serialHash As String

            serialNumber = Tiny.GetSerialNumberHID

            serialNumber = serialNumber.Replace("-", "")

            If serialNumber = "" Then
                public_objects.major.lc_err_help(50)
                Return False
            End If

            serialHash = ComputeSerialHash(serialNumber)

            Dim savedPartition As String
            Dim code4 As String
            Dim code7 As String
            Dim code8 As String
            Dim code9 As String
            Dim code10 As String

            code4 = public_objects.major.pro_yr(Val(serialHash), 4)

            code9 = public_objects.major.pro_yr(Val(serialHash), 9)

            ' Reads the backup stored by CheckDongleWithUpdate. With "" as the third argument, an
            ' absent entry is expected to come back empty and then fails the length test below.
            savedPartition = public_objects.major.form_stt_reader("main", "monasebat", "", "display_list.dll")

            ' A saved value under 100 characters shows a message and returns False without writing
            ' to the dongle.
            If savedPartition.Length < 100 Then
                MsgBox("کاربر گرامی: اطلاعات قبلی قفل شما در دسترس نیست", MsgBoxStyle.MsgBoxHelp, "")
                Return False
            End If

            code9 = public_objects.major.pro_yr(Val(serialHash), 9)
            code7 = public_objects.major.pro_yr(Val(serialHash), 7)

            ' TinyErrCode still holds the result of the last dongle call, so this rechecks that
            ' state before the second special-ID check. A failure returns False without reporting
            ' anything.
            If Tiny.TinyErrCode <> TINYLib._DTiny.tagBerErrCode.BER_OK Then
                Return False
            End If

            specialId = Tiny.GetSpecialIDHID
            If specialId = expectedSpecialId Then
            Else
                public_objects.major.lc_err_help(50)
                Return False
            End If

            ' code9 is reused to hold the saved raw partition. It is written exactly as stored,
            ' with no re-encoding, because it was saved before date_from_string was applied.
            code9 = savedPartition
            code10 = public_objects.major.pro_yr(Val(serialHash), 10)

            Dim permission As Int32 = public_objects.major.soft_version_permission()

            Tiny.SetDataPartitionHID(code9)

            code8 = public_objects.major.pro_yr(Val(serialHash), 8)
            If Tiny.TinyErrCode = TINYLib._DTiny.tagBerErrCode.BER_OK Then
                Call Tiny.DisconnectFromTinyHID
                Return True
            Else
                ' A failed write reports both the numeric TinyErrCode, after errorCodePrefix, and
                ' error 53.
                MsgBox(errorCodePrefix & Tiny.TinyErrCode.ToString, MsgBoxStyle.Information, "نرم افزار")
                public_objects.major.lc_err_help(53)
                Return False
            End If
pppp:
            public_objects.major.lc_err_help(53)
            Return False
        Catch exc As Exception
            MsgBox(exc.ToString, MsgBoxStyle.Critical, "")
            public_objects.major.lc_err_help(53)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Joins the fields with '@', drops the trailing separator, and passes the text to
    ''' date_to_string. {"12","ab","x"} becomes "12@ab@x" before encoding. An empty array gives ""
    ''' and skips the trim.
    ''' </summary>
    Public Function JoinAndEncodeParts(ByVal a() As String) As String
        Dim rt As String = ""
        For i = 0 To a.Length - 1
            rt = rt & a(i) & "@"
        Next i
        ' Every element adds a trailing '@', so for a non-empty array this always removes exactly
        ' that last separator. Empty fields inside the array are kept as "@@".
        If rt.EndsWith("@") = True Then
            rt = rt.Substring(0, rt.Length - 1)
        End If

        rt = public_objects.major.date_to_string(rt)

        Return rt
    End Function

    ''' <summary>
    ''' Digit-sum hash. Each character goes through MapCharToCode, is multiplied by length + 2, and
    ''' the sum becomes sum * 4 + 382. "17" gives (21 + 27) * 4 = 192, and 192 * 4 + 382 = 1150; an
    ''' empty string gives 382. Character order does not change the result, so "71" also gives 1150.
    ''' </summary>
    Public Function ComputeWeightedCodeA(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            ' gp is a String running total. Each step turns it back into a number with Val, adds
            ' the weighted code, and stores the sum as text again. Unmapped characters map to
            ' "nil", which Val reads as 0, so they add nothing.
            gp = Val(gp) + (Val(MapCharToCode(character)) * (length + 2))
        Next
        total = Val(gp)
        total = (total * 4) + 382
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Same digit-sum scheme with weight length + 1 and final sum * 5 + 713. "ab" gives 30*3 + 31*3
    ''' = 183, and 183*5 + 713 = 1628.
    ''' </summary>
    Public Function ComputeWeightedCodeB(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * (length + 1))
        Next
        total = Val(gp)
        total = (total * 5) + 713
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Same scheme with weight length + 3 and final sum * 7 + 901. "ab" gives 30*5 + 31*5 = 305,
    ''' and 305*7 + 901 = 3036.
    ''' </summary>
    Public Function ComputeWeightedCodeC(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * (length + 3))
        Next
        total = Val(gp)
        total = (total * 7) + 901
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Stores the flag as lowercase "true" or "false" under font_setting/font_is_bold in
    ''' forms_stt.mdf. Any exception from the save is discarded.
    ''' </summary>
    Public Sub font_is_bold_write(ByVal font_is_bold As Boolean)
        Try
            public_objects.major.form_stt_saver("font_setting", "font_is_bold", font_is_bold.ToString.ToLower, "forms_stt.mdf")
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Uses the same weight as ComputeWeightedCodeA (length + 2) but finishes with sum * 8 + 649.
    ''' "17" gives 192 * 8 + 649 = 2185.
    ''' </summary>
    Public Function ComputeWeightedCodeD(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * (length + 2))
        Next
        total = Val(gp)
        total = (total * 8) + 649
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Each character's code is weighted by the string length itself, and the result is sum * 3 +
    ''' 422; "ab" gives (60 + 62) * 3 + 422 = 788. Every pro_yr call in the dongle methods starts
    ''' from this value, so changing it changes every code derived from a serial.
    ''' </summary>
    Public Function ComputeSerialHash(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Because * binds tighter than +, each character contributes code * length + 134, so the
    ''' offset is added once per character. "ab" gives (60 + 134) + (62 + 134) = 390, and 390 * 3 +
    ''' 422 = 1592; an empty string gives 422.
    ''' </summary>
    Public Function ComputeSerialHashVariant1(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 134)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Same as Variant1 with a per-character offset of 416. "ab" gives 122 + 832 = 954, and 954 * 3
    ''' + 422 = 3284.
    ''' </summary>
    Public Function ComputeSerialHashVariant2(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 416)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 175. "ab" gives 122 + 350 = 472, then 1838.
    ''' </summary>
    Public Function ComputeSerialHashVariant3(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 175)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 975. "ab" gives 122 + 1950 = 2072, then 6638.
    ''' </summary>
    Public Function ComputeSerialHashVariant4(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 975)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 811. "ab" gives 122 + 1622 = 1744, then 5654.
    ''' </summary>
    Public Function ComputeSerialHashVariant5(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 811)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 355. "ab" gives 122 + 710 = 832, then 2918.
    ''' </summary>
    Public Function ComputeSerialHashVariant6(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 355)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 293. "ab" gives 122 + 586 = 708, then 2546.
    ''' </summary>
    Public Function ComputeSerialHashVariant7(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 293)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 532. "ab" gives 122 + 1064 = 1186, then 3980.
    ''' </summary>
    Public Function ComputeSerialHashVariant8(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 532)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 681. "ab" gives 122 + 1362 = 1484, then 4874.
    ''' </summary>
    Public Function ComputeSerialHashVariant9(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 681)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Per-character offset 767. "ab" gives 122 + 1534 = 1656, then 5390.
    ''' </summary>
    Public Function ComputeSerialHashVariant10(ByVal sh As String) As String
        Dim total As Long
        Dim position As Long
        Dim character As String
        Dim length As Long
        Dim gp As String
        character = ""
        gp = ""
        length = sh.Length
        For position = 1 To length
            character = Mid(sh, position, 1)
            gp = Val(gp) + (Val(MapCharToCode(character)) * length + 767)
        Next
        total = Val(gp)
        total = (total * 3) + 422
        gp = total.ToString
        Return gp
    End Function

    ''' <summary>
    ''' Lowercases one character and maps it to a two-digit code: '0' to '9' become 20 to 29 and 'a'
    ''' to 'z' become 30 to 55, so 'A' and 'a' both give 30. Any other single character returns
    ''' "nil", and longer strings also fall through to "nil". The hash callers read the result with
    ''' Val, so "nil" counts as 0 there.
    ''' </summary>
    Public Function MapCharToCode(ByVal a As String) As String
        Dim return_string As String = "nil"
        a = a.ToLower
        Select Case a

            Case "0"
                return_string = "20"

            Case "1"
                return_string = "21"

            Case "2"
                return_string = "22"

            Case "3"
                return_string = "23"

            Case "4"
                return_string = "24"

            Case "5"
                return_string = "25"

            Case "6"
                return_string = "26"

            Case "7"
                return_string = "27"

            Case "8"
                return_string = "28"

            Case "9"
                return_string = "29"

            Case "a"
                return_string = "30"

            Case "b"
                return_string = "31"

            Case "c"
                return_string = "32"

            Case "d"
                return_string = "33"

            Case "e"
                return_string = "34"

            Case "f"
                return_string = "35"

            Case "g"
                return_string = "36"

            Case "h"
                return_string = "37"

            Case "i"
                return_string = "38"

            Case "j"
                return_string = "39"

            Case "k"
                return_string = "40"

            Case "l"
                return_string = "41"

            Case "m"
                return_string = "42"

            Case "n"
                return_string = "43"

            Case "o"
                return_string = "44"

            Case "p"
                return_string = "45"

            Case "q"
                return_string = "46"

            Case "r"
                return_string = "47"

            Case "s"
                return_string = "48"

            Case "t"
                return_string = "49"

            Case "u"
                return_string = "50"

            Case "v"
                return_string = "51"

            Case "w"
                return_string = "52"

            Case "x"
                return_string = "53"

            Case "y"
                return_string = "54"

            Case "z"
                return_string = "55"

            ' The hash loops call Mid only with positions 1 to length, so they never pass an empty
            ' string here. The message text is returned only to direct callers, and Val would read
            ' it as 0.
            Case ""
                return_string = "سیستم مورد نظر با قفل سازگاری ندارد.لطفا با بخش خدمات شرکت تماس حاصل نمایید"
        End Select

        Return return_string

    End Function

End Class
