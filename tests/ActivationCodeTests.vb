''' <summary>
''' Drives the activation dialog through its controls and checks the message boxes, the dialog's
''' result and that nothing is stored. An untouched code box and "0" each get the same prompt with
''' the dialog left open. A wrong code is refused three times without closing, and a fourth try adds
''' the too-many-tries message and ends in Cancel. A code matching none of pro_yr's ten variants
''' maps to no name.
''' </summary>
Public Class ActivationCodeTests
    Inherits AppTest

    <Fact>
    Public Sub EmptyOrZeroCodeAsksForCorrectCode()
        Const askForCode As String = "کاربر گرامی کد فعال سازی را بصورت صحیح وارد نمایید"
        Dim result = UseDialog(Sub(dialog)
                                   Field(Of Button)(dialog, "Button3").PerformClick()
                                   Field(Of TextBox)(dialog, "lock_TextBox4").Text = "0"
                                   Field(Of Button)(dialog, "Button3").PerformClick()
                               End Sub)
        Assert.Equal(DialogResult.None, result)
        Assert.Equal({askForCode, askForCode}, Messages)
        Assert.Equal("", store.pro_af_read(""))
    End Sub

    <Fact>
    Public Sub WrongCodeIsRefusedAndTheFourthTryClosesTheDialog()
        Const notAllowed As String = "کاربر گرامی: کد فعال سازی وارد شده مجاز نیست.لطفا مجدادا تلاش کنید"
        Dim openAfterThree As DialogResult
        Dim result = UseDialog(Sub(dialog)
                                   Field(Of TextBox)(dialog, "lock_TextBox4").Text = "12345"
                                   For i As Integer = 1 To 3
                                       Field(Of Button)(dialog, "Button3").PerformClick()
                                   Next
                                   openAfterThree = dialog.DialogResult
                                   Field(Of Button)(dialog, "Button3").PerformClick()
                               End Sub)
        Assert.Equal(DialogResult.None, openAfterThree)
        Assert.Equal(DialogResult.Cancel, result)
        Assert.Equal({notAllowed, notAllowed, notAllowed, notAllowed, "تعداد دفعات تلاش شما بیش از 3 بار است. باید مجددا برنامه را اجرا کنید"}, Messages)
        Assert.Equal("", store.pro_af_read(""))
        Assert.Equal("none", store.pro_name("none"))
    End Sub

    <Fact>
    Public Sub CodeThatIsNoneOfTheTenHasNoVariant()
        ' For 45834 the smallest variant is 498349 at n = 1, so "1234" matches none.
        Assert.Equal("", store.pro_yr_rev("1234", 45834))
    End Sub
End Class
