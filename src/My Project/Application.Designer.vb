Namespace My

    ' The application framework (MyType WindowsForms) starts Form_Main as the main form.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.QualaVio.Form_Main
        End Sub

    End Class

End Namespace
