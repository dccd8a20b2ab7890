Partial Public Class TimeBar
    Inherits System.Windows.Forms.UserControl

	'Control overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	
    Friend WithEvents MsgBar As System.Windows.Forms.Label
    Private WithEvents LeftHandle As System.Windows.Forms.CheckBox
    Private WithEvents RightHandle As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.LeftHandle = New System.Windows.Forms.CheckBox
        Me.MsgBar = New System.Windows.Forms.Label
        Me.RightHandle = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'LeftHandle
        '
        Me.LeftHandle.Appearance = System.Windows.Forms.Appearance.Button
        Me.LeftHandle.AutoCheck = False
        Me.LeftHandle.BackColor = System.Drawing.SystemColors.Control
        Me.LeftHandle.Cursor = System.Windows.Forms.Cursors.SizeWE
        Me.LeftHandle.Dock = System.Windows.Forms.DockStyle.Left
        Me.LeftHandle.Name = "LeftHandle"
        Me.LeftHandle.Size = New System.Drawing.Size(10, 20)
        Me.LeftHandle.TabIndex = 1
        Me.LeftHandle.TabStop = False
        '
        'MsgBar
        '
        Me.MsgBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MsgBar.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.MsgBar.ImageAlign = System.Drawing.ContentAlignment.TopRight
        Me.MsgBar.Location = New System.Drawing.Point(82, -2)
        Me.MsgBar.Name = "MsgBar"
        Me.MsgBar.Size = New System.Drawing.Size(124, 24)
        Me.MsgBar.TabIndex = 0
        Me.MsgBar.Text = "Time Bar"
        Me.MsgBar.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RightHandle
        '
        Me.RightHandle.Appearance = System.Windows.Forms.Appearance.Button
        Me.RightHandle.AutoCheck = False
        Me.RightHandle.BackColor = System.Drawing.SystemColors.Control
        Me.RightHandle.Cursor = System.Windows.Forms.Cursors.SizeWE
        Me.RightHandle.Dock = System.Windows.Forms.DockStyle.Right
        Me.RightHandle.Location = New System.Drawing.Point(284, 0)
        Me.RightHandle.Name = "RightHandle"
        Me.RightHandle.Size = New System.Drawing.Size(10, 20)
        Me.RightHandle.TabIndex = 2
        Me.RightHandle.TabStop = False
        '
        'TimeBar
        '
        Me.BackColor = System.Drawing.SystemColors.Info
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.RightHandle, Me.LeftHandle, Me.MsgBar})
        Me.ForeColor = System.Drawing.SystemColors.InfoText
        Me.Name = "TimeBar"
        Me.Size = New System.Drawing.Size(294, 20)
        Me.ResumeLayout(False)

    End Sub

End Class
