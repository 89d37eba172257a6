''' <summary>
''' The main form: loads the settings file beside the program and opens the database connection,
''' with this form as the container of the connection banner.
''' </summary>
Public Class Form1
    Inherits Form

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Wide enough for the connection banner, which is 375 pixels wide at 10 from the left.
        Width = 400
        cINI.LoadFile(Application.StartupPath & "\PelsaTix.ini", True)
        cCNN = New clsCNN(cINI.Find("Database", "ConnectionString"), Me)
    End Sub

End Class
