''' <summary>
''' Checks the mission-number dialog through its designer-named controls: it opens showing 0,
''' Button1 sets OkPressed and hides the form without disposing it so TextBox1 still holds the
''' number, and a plain Close leaves OkPressed false.
''' </summary>
Public Class MissionNumberTests

    Private Shared Function Field(dialog As SAR_GIS.frmTempMission, name As String) As Control
        ' A name not found returns Nothing, so a renamed control fails at run time.
        Return dialog.Controls(name)
    End Function

    <Fact>
    Public Sub OpensWithZeroAndAcceptHidesItWithTheNumberStillReadable()
        Dim dialog As New SAR_GIS.frmTempMission()
        dialog.Show()
        Assert.Equal("0", Field(dialog, "TextBox1").Text)
        Field(dialog, "TextBox1").Text = "42"
        DirectCast(Field(dialog, "Button1"), Button).PerformClick()
        Assert.True(dialog.OkPressed)
        Assert.False(dialog.Visible)
        Assert.False(dialog.IsDisposed)
        Assert.Equal("42", Field(dialog, "TextBox1").Text)
        dialog.Dispose()
    End Sub

    <Fact>
    Public Sub ClosingWithoutAcceptLeavesOkPressedFalse()
        Dim dialog As New SAR_GIS.frmTempMission()
        dialog.Show()
        dialog.Close()
        Assert.False(dialog.OkPressed)
    End Sub

End Class
