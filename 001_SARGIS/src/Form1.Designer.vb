<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.MainControl1 = New MapWindow.MainControl
        Me.hlpProvider1 = New System.Windows.Forms.HelpProvider
        Me.SuspendLayout()
        '
        'MainControl1
        '
        Me.MainControl1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.MainControl1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.MainControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hlpProvider1.SetHelpKeyword(Me.MainControl1, "GIS")
        Me.MainControl1.Location = New System.Drawing.Point(0, 0)
        Me.MainControl1.MapTooltipsAtLeastOneLayer = False
        Me.MainControl1.Name = "MainControl1"
        Me.hlpProvider1.SetShowHelp(Me.MainControl1, True)
        Me.MainControl1.Size = New System.Drawing.Size(796, 545)
        Me.MainControl1.TabIndex = 0
        '
        'hlpProvider1
        '
        Me.hlpProvider1.HelpNamespace = "Help\IncidentCommanderHelp.chm"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(796, 545)
        Me.Controls.Add(Me.MainControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "Form1"
        Me.Text = "GIS Module"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainControl1 As MapWindow.MainControl
    Friend WithEvents hlpProvider1 As System.Windows.Forms.HelpProvider

End Class
