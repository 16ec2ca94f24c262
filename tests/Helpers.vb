' Each test starts from a fresh install's data and answers the message boxes that it raises.
Public MustInherit Class AppTest
    Protected ReadOnly store As New olampus_ns.master
    Protected ReadOnly Messages As New List(Of String)

    Protected Sub New()
        For Each leftover As String In {"data/forms_stt.mdf", "data/display_list.dll", "data/base/main.dll"}
            IO.File.Delete(IO.Path.Combine(Application.StartupPath, leftover))
        Next
        For Each emptied As String In {"data/base/main", "data/rep/worker_income.rpt"}
            IO.File.WriteAllBytes(IO.Path.Combine(Application.StartupPath, emptied), New Byte() {})
        Next
    End Sub

    ''' <summary>Runs the action; every message box it shows is read into Messages and closed.</summary>
    Protected Sub Answering(ByVal action As Action)
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                    Dim text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    If text IsNot Nothing Then
                        Messages.Add(text.GetValue(box))
                        box.Close()
                    End If
                Next
            End Sub
        closer.Start()
        Try
            action()
        Finally
            closer.Stop()
        End Try
    End Sub

    ''' <summary>Opens the dialog as the host does, lets the user act on it, and gives its DialogResult then; a dialog still open is closed after.</summary>
    Protected Function UseDialog(ByVal user As Action(Of ActivationForm)) As DialogResult
        Dim dialog As New ActivationForm
        Dim result As DialogResult
        Dim failure As Exception = Nothing
        AddHandler dialog.Shown,
            Sub()
                Try
                    Answering(Sub() user(dialog))
                Catch ex As Exception
                    failure = ex
                End Try
                result = dialog.DialogResult
                If result = DialogResult.None Then dialog.Close()
            End Sub
        dialog.ShowDialog()
        If failure IsNot Nothing Then Throw failure
        Return result
    End Function

    Protected Shared Function Field(Of T As Control)(ByVal dialog As Form, ByVal name As String) As T
        Return CType(dialog.Controls.Find(name, True)(0), T)
    End Function
End Class
