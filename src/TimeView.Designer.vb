Partial Class TimeView

#Region " Component Design Code "

    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Private WithEvents RowViewPort As System.Windows.Forms.Panel
    Private WithEvents RowView As System.Windows.Forms.Panel
    Private WithEvents TimeBar As System.Windows.Forms.Panel
    Private WithEvents ItemViewPort As System.Windows.Forms.Panel
    Private WithEvents ItemView As System.Windows.Forms.Panel
    Private WithEvents ViewSplitter As System.Windows.Forms.Splitter
    Private WithEvents lblStart As System.Windows.Forms.Label

    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()    'dispose all controls held in component
            End If
        End If

        MyBase.Dispose(disposing)   'call base object dispose
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.RowViewPort = New System.Windows.Forms.Panel()
        Me.lblStart = New System.Windows.Forms.Label()
        Me.RowView = New System.Windows.Forms.Panel()
        Me.TimeBar = New System.Windows.Forms.Panel()
        Me.ItemViewPort = New System.Windows.Forms.Panel()
        Me.ItemView = New System.Windows.Forms.Panel()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ViewSplitter = New System.Windows.Forms.Splitter()
        Me.RowViewPort.SuspendLayout()
        Me.ItemViewPort.SuspendLayout()
        Me.SuspendLayout()
        '
        'RowViewPort
        '
        Me.RowViewPort.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.RowViewPort.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblStart, Me.RowView})
        Me.RowViewPort.Dock = System.Windows.Forms.DockStyle.Left
        Me.RowViewPort.Name = "RowViewPort"
        Me.RowViewPort.Size = New System.Drawing.Size(50, 261)
        Me.RowViewPort.TabIndex = 1
        '
        'lblStart
        '
        Me.lblStart.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStart.Location = New System.Drawing.Point(-2, -2)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(46, 20)
        Me.lblStart.TabIndex = 4
        Me.lblStart.Text = "Start"
        Me.lblStart.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RowView
        '
        Me.RowView.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RowView.Location = New System.Drawing.Point(0, 18)
        Me.RowView.Name = "RowView"
        Me.RowView.Size = New System.Drawing.Size(46, 432)
        Me.RowView.TabIndex = 0
        '
        'TimeBar
        '
        Me.TimeBar.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.TimeBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.TimeBar.Location = New System.Drawing.Point(52, 0)
        Me.TimeBar.Name = "TimeBar"
        Me.TimeBar.Size = New System.Drawing.Size(441, 20)
        Me.TimeBar.TabIndex = 1
        '
        'ItemViewPort
        '
        Me.ItemViewPort.AutoScroll = True
        Me.ItemViewPort.AutoScrollMinSize = New System.Drawing.Size(2400, 432)
        Me.ItemViewPort.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ItemViewPort.Controls.AddRange(New System.Windows.Forms.Control() {Me.ItemView})
        Me.ItemViewPort.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ItemViewPort.Location = New System.Drawing.Point(52, 20)
        Me.ItemViewPort.Name = "ItemViewPort"
        Me.ItemViewPort.Size = New System.Drawing.Size(441, 241)
        Me.ItemViewPort.TabIndex = 0
        '
        'ItemView
        '
        Me.ItemView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ItemView.Name = "ItemView"
        Me.ItemView.Size = New System.Drawing.Size(2400, 432)
        Me.ItemView.TabIndex = 0
        '
        'ViewSplitter
        '
        Me.ViewSplitter.Location = New System.Drawing.Point(50, 0)
        Me.ViewSplitter.Name = "ViewSplitter"
        Me.ViewSplitter.Size = New System.Drawing.Size(2, 261)
        Me.ViewSplitter.TabIndex = 3
        Me.ViewSplitter.TabStop = False
        '
        'TimeView
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ItemViewPort, Me.TimeBar, Me.ViewSplitter, Me.RowViewPort})
        Me.Name = "TimeView"
        Me.Size = New System.Drawing.Size(493, 261)
        Me.RowViewPort.ResumeLayout(False)
        Me.ItemViewPort.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
