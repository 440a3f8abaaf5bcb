Namespace My

    ''' <summary>
    ''' The start of the updater: the form main is its main form.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.belsania.upgrade.file.main
        End Sub
    End Class
End Namespace
