''' <summary>
''' Dialog whose text box starts at "0". Button1 sets OkPressed and hides the form rather than
''' closing it, so callers can still read its fields.
''' </summary>
Public Class frmTempMission
    Public OkPressed As Boolean = False
    Private Sub frmTempMission_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text = "0"

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        OkPressed = True
        Me.Hide()

    End Sub
End Class
