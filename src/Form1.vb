''' <summary>
''' The main form: on Load it starts the update check, against the server given as the first argument if any.
''' </summary>
Public Class Form1
    Inherits Form

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If My.Application.CommandLineArgs.Count > 0 Then Update_URL = My.Application.CommandLineArgs(0)
        Check_Update()
    End Sub

End Class
