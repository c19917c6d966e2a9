' Starts the application through its entry point on an STA thread and checks the main window, its
' shutdown output and Escape handling through captured console lines. Each test's constructor
' redirects Console and waits for a visible Form1, and Dispose closes it on its own thread.
' Parallel runs are off because Console output and Application.OpenForms are process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts SARGIS through its own entry point, as "mono SARGIS.exe" does, on a thread of its own,
''' and reads what the map control's stand-in prints.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly output As New StringWriter()
    Private ReadOnly program As Thread
    Private ReadOnly mainForm As Form

    Public Sub New()
        Console.SetOut(output)
        ' The outer array's single element is the empty argument array that Main receives.
        program = New Thread(Sub() GetType(SAR_GIS.Form1).Assembly.EntryPoint.Invoke(Nothing, {New String() {}}))
        program.SetApartmentState(ApartmentState.STA)
        program.Start()
        Dim waited As Integer = 0
        ' Polls every 100 ms for up to 20 s; if no visible Form1 appears, the NotNull check fails.
        Do While mainForm Is Nothing AndAlso waited < 20000
            Thread.Sleep(100)
            waited += 100
            For Each open As Form In Application.OpenForms
                If TypeOf open Is SAR_GIS.Form1 AndAlso open.Visible Then mainForm = open
            Next
        Loop
        Assert.NotNull(mainForm)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form belongs to the program thread, so Close goes through Invoke; this is skipped
        ' once a test has already ended the program.
        If program.IsAlive Then mainForm.Invoke(Sub() mainForm.Close())
        program.Join(10000)
    End Sub

    Private ReadOnly Property Map As MapWindow.MainControl
        Get
            Return DirectCast(mainForm.Controls("MainControl1"), MapWindow.MainControl)
        End Get
    End Property

    Private Function Printed() As String()
        ' Empty entries are dropped, so three WriteLine calls yield exactly three items.
        Return output.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub StartOpensTheGisModuleWindowWithItsIconAndTheMapFillingIt()
        Assert.Equal("GIS Module", mainForm.Text)
        Assert.Equal(16, mainForm.Icon.Width)
        Assert.Equal(DockStyle.Fill, Map.Dock)
        Assert.Equal(mainForm.ClientSize, Map.Size)
    End Sub

    <Fact>
    Public Sub ClosingSavesTheMapKillsThePortAndClearsTheWmsTempInOrder()
        mainForm.Invoke(Sub() mainForm.Close())
        Assert.True(program.Join(10000))
        Assert.Equal({"SaveMap", "KillPort", "ClearWMSTemp"}, Printed())
    End Sub

    ''' <summary>
    ''' Hands one Escape key-down to target as the message loop does with a key press: first the
    ''' pre-processing, then the control's own window procedure.
    ''' </summary>
    Private Sub PressEscape(target As Control)
        mainForm.Invoke(Sub()
                            Dim keyDown As Message = Message.Create(target.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero)
                            If target.PreProcessControlMessage(keyDown) <> PreProcessControlState.MessageProcessed Then
                                ' WndProc is protected, so reflection calls it, and only when
                                ' pre-processing left the key unhandled.
                                GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {keyDown})
                            End If
                        End Sub)
    End Sub

    <Fact>
    Public Sub EscapeOnTheMapOrTheWindowKillsTheProcess()
        PressEscape(Map)
        Dim fromMap As String() = Printed()
        PressEscape(mainForm)
        Assert.Contains("KillProc", fromMap)
        Assert.True(Printed().Length > fromMap.Length)
        Assert.All(Printed(), Sub(line) Assert.Equal("KillProc", line))
    End Sub

End Class
