''' <summary>
''' Runs font_reader's dongle checks against the TINYLib in stubs, where TinyErrCode is always
''' BER_NOT_FOUND (1). Each check is therefore expected to return False after exactly one message
''' box carrying error code 1. The last two tests pin the helpers that need no lock, using fixed
''' inputs and outputs.
''' </summary>
Public Class LockTests
    Inherits AppTest
    Const noLock As String = "کاربر گرامی: قفل سخت افزاری یافت نشد یا با خطا مواجه شد. کد خطا: 1"
    ReadOnly reader As New font_reader
    Dim found As Boolean

    <Fact>
    Public Sub HidDongleCheckFindsNoLock()
        Dim licenseNumber As Int64 = 0
        Answering(Sub() found = reader.CheckHidDongle(licenseNumber))
        Assert.False(found)
        Assert.Equal({noLock}, Messages)
        ' A failed dongle check must leave the program not activated.
        Assert.False(reader.IsActivated())
    End Sub

    <Fact>
    Public Sub NetworkDongleCheckFindsNoLock()
        Dim licenseNumber As Int64 = 0
        Answering(Sub() found = reader.CheckNetworkDongle(licenseNumber))
        Assert.False(found)
        Assert.Equal({noLock}, Messages)
    End Sub

    <Fact>
    Public Sub DongleUpdateFindsNoLockAndKeepsDigits()
        Dim digits As String = "4501"
        Answering(Sub() found = reader.CheckDongleWithUpdate(1, digits))
        Assert.False(found)
        ' digits is passed to the check and must come back unchanged on failure.
        Assert.Equal("4501", digits)
        Assert.Equal({noLock}, Messages)
    End Sub

    <Fact>
    Public Sub PreviousLockCannotBePutBack()
        Dim licenseNumber As String = "", digits As String = ""
        Answering(Sub() found = reader.VerifyPreviousLock(licenseNumber, digits))
        Assert.False(found)
        ' The expected text is lc_err_help's code 53 message with its prefix.
        Assert.Equal({"کاربر گرامی: اطلاعات قبلی قفل بازگردانده نشد"}, Messages)
    End Sub

    <Fact>
    Public Sub HashesAndCharacterCodes()
        Assert.Equal("728", reader.ComputeSerialHash("a1"))
        Assert.Equal("1150", reader.ComputeWeightedCodeA("17"))
        Assert.Equal("27", reader.MapCharToCode("7"))
        Assert.Equal("31", reader.MapCharToCode("B"))
        Assert.Equal("nil", reader.MapCharToCode("#"))
    End Sub

    <Fact>
    Public Sub LockDataPartsAreEncodedAndReadBack()
        Dim parts = {"12", "SN1", "BC7", "3", "4501"}
        ' Joined and encoded parts must decode and split on "@" back into the same five parts.
        Assert.Equal(parts, store.string_splitter(store.date_from_string(reader.JoinAndEncodeParts(parts))))
        reader.CalculateDigits("4501")
        Assert.Equal({4, 5, 0, 1}, reader.Digits)
    End Sub
End Class
