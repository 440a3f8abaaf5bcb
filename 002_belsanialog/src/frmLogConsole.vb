''' <summary>
''' Form whose Load handler is empty, so it holds no logic yet.
''' </summary>
Public Class frmLogConsole

    Private Sub frmLogConsole_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
