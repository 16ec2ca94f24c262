' The host's part: the licence check that a program runs at its start.
Module Program
    Sub Main(ByVal args() As String)
        ' An empty or missing first argument selects the default branch.
        Dim mode As String = If(args.Length > 0, args(0), "")
        Dim licenseNumber As Int64 = 0
        Dim licensed As Boolean
        If mode = "activate" Then
            ' Only an OK result counts as licensed; Cancel or closing the dialog leaves licensed
            ' False.
            licensed = (New ActivationForm().ShowDialog() = System.Windows.Forms.DialogResult.OK)
        ElseIf mode = "network" Then
            licensed = New font_reader().CheckNetworkDongle(licenseNumber)
        Else
            Dim reader As New font_reader
            ' OrElse skips the dongle check once stored activation passes, so licenseNumber then
            ' stays 0.
            licensed = reader.IsActivated() OrElse reader.CheckHidDongle(licenseNumber)
        End If
        Console.WriteLine(If(licensed, "licensed", "not licensed") & ", licence number: " & licenseNumber)
    End Sub
End Module
