''' <summary>
''' Hosts MainControl1 and forwards form lifetime and key events to it. Closing saves the map, then
''' releases the port and clears WMS temp data. Escape, on the form or the control, calls KillProc.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' KillPort and ClearWMSTemp run even when SaveMap fails; a failure in KillPort skips
    ''' ClearWMSTemp. Any failure is shown, and the form still closes.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Try
                MainControl1.SaveMap()
            Finally
                MainControl1.KillPort()
                MainControl1.ClearWMSTemp()
            End Try
        Catch ex As Exception
            ' If SaveMap and a cleanup call both throw, the later exception from the Finally block
            ' replaces the first, so only that one is shown.
            MsgBox(ex.Message & vbNewLine & ex.StackTrace)

        End Try
    End Sub
    Private Sub Form1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            MainControl1.KillProc()
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' PreviewKeyDown is raised before KeyDown for the same key, so one Escape press can call
    ''' KillProc here and again in Form1_KeyDown.
    ''' </summary>
    Private Sub Form1_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles MyBase.PreviewKeyDown
        If e.KeyCode = Keys.Escape Then
            Debug.Print("Closing")
            MainControl1.KillProc()
        End If

    End Sub

    Private Sub Form1_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

    End Sub

    Private Sub MainControl1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MainControl1.KeyDown
        If e.KeyCode = Keys.Escape Then
            MainControl1.KillProc()

        End If
    End Sub

    Private Sub MainControl1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MainControl1.Load

    End Sub

End Class
