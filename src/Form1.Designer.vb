Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cmdSimulate As System.Windows.Forms.Button
    Friend WithEvents cmdGenerate As System.Windows.Forms.Button

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboYear As System.Windows.Forms.ComboBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdApply As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmdSimulate = New System.Windows.Forms.Button
        Me.cmdApply = New System.Windows.Forms.Button
        Me.cmdGenerate = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboYear = New System.Windows.Forms.ComboBox
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'cmdSimulate
        '
        Me.cmdSimulate.Location = New System.Drawing.Point(240, 56)
        Me.cmdSimulate.Name = "cmdSimulate"
        Me.cmdSimulate.Size = New System.Drawing.Size(168, 23)
        Me.cmdSimulate.TabIndex = 54
        Me.cmdSimulate.Text = "Simulate Closed Loop Process"
        '
        'cmdApply
        '
        Me.cmdApply.Location = New System.Drawing.Point(240, 16)
        Me.cmdApply.Name = "cmdApply"
        Me.cmdApply.Size = New System.Drawing.Size(168, 23)
        Me.cmdApply.TabIndex = 53
        Me.cmdApply.Text = "Apply Shipment Schedules"
        '
        'cmdGenerate
        '
        Me.cmdGenerate.Location = New System.Drawing.Point(40, 56)
        Me.cmdGenerate.Name = "cmdGenerate"
        Me.cmdGenerate.Size = New System.Drawing.Size(168, 23)
        Me.cmdGenerate.TabIndex = 52
        Me.cmdGenerate.Text = "Generate Purchases"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(32, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 23)
        Me.Label1.TabIndex = 39
        Me.Label1.Text = "Processing Year:"
        '
        'cboYear
        '
        Me.cboYear.Items.AddRange(New Object() {"2000", "2001", "2002", "2003"})
        Me.cboYear.Location = New System.Drawing.Point(136, 16)
        Me.cboYear.Name = "cboYear"
        Me.cboYear.Size = New System.Drawing.Size(72, 21)
        Me.cboYear.TabIndex = 38
        Me.cboYear.Text = "2002"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(16, 96)
        Me.ProgressBar1.Maximum = 182
        Me.ProgressBar1.Minimum = 1
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(400, 23)
        Me.ProgressBar1.TabIndex = 37
        Me.ProgressBar1.Value = 1
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(424, 134)
        Me.Controls.Add(Me.cmdSimulate)
        Me.Controls.Add(Me.cmdApply)
        Me.Controls.Add(Me.cmdGenerate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboYear)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Name = "Form1"
        Me.Text = "Load Sample Data - Chapter 6"
        Me.ResumeLayout(False)

    End Sub

End Class
