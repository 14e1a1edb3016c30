Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.MapEditor.MDIMainWindow
        End Sub

    End Class

End Namespace
