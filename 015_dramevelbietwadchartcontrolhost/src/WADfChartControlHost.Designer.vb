<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class WADfChartControlHost
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(WADfChartControlHost))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdToggle = New dramevel.bi.et.wad.ui.Forms.Button()
        Me.cmdHelp = New dramevel.bi.et.wad.ui.Forms.Button()
        Me.cmdBack = New dramevel.bi.et.wad.ui.Forms.Button()
        Me.cmdNext = New dramevel.bi.et.wad.ui.Forms.Button()
        Me.ocxChartControl = New AxSAPCHARTCONTROLLib.AxChartControl()
        Me.cmdCancel = New dramevel.bi.et.wad.ui.Forms.Button()
        Me.cmdFinish = New dramevel.bi.et.wad.ui.Forms.Button()
        Me._lineDivider_0 = New dramevel.bi.et.wad.ui.Forms.Label()
        Me.lineDivider = New LableArray(Me)
        Me.pnlContent = New dramevel.bi.et.wad.ui.Forms.Panel()
        CType(Me.ocxChartControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdToggle
        '
        Me.cmdToggle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdToggle.Appearance = CType(1, Syncfusion.Windows.Forms.ButtonAppearance)
        Me.cmdToggle.BackColor = System.Drawing.SystemColors.Control
        Me.cmdToggle.ComboEditBackColor = System.Drawing.Color.Empty
        Me.cmdToggle.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdToggle.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdToggle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdToggle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdToggle.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdToggle.Location = New System.Drawing.Point(590, 530)
        Me.cmdToggle.Name = "cmdToggle"
        Me.cmdToggle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdToggle.Size = New System.Drawing.Size(90, 22)
        Me.cmdToggle.TabIndex = 1
        Me.cmdToggle.Text = "Toggle"
        Me.cmdToggle.UseVisualStyle = False
        '
        'cmdHelp
        '
        Me.cmdHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdHelp.Appearance = CType(1, Syncfusion.Windows.Forms.ButtonAppearance)
        Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdHelp.ComboEditBackColor = System.Drawing.Color.Empty
        Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdHelp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdHelp.Location = New System.Drawing.Point(8, 530)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdHelp.Size = New System.Drawing.Size(90, 22)
        Me.cmdHelp.TabIndex = 6
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.UseVisualStyle = False
        '
        'cmdBack
        '
        Me.cmdBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBack.Appearance = CType(1, Syncfusion.Windows.Forms.ButtonAppearance)
        Me.cmdBack.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBack.ComboEditBackColor = System.Drawing.Color.Empty
        Me.cmdBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBack.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdBack.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBack.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdBack.Location = New System.Drawing.Point(390, 530)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBack.Size = New System.Drawing.Size(90, 22)
        Me.cmdBack.TabIndex = 4
        Me.cmdBack.Text = "< Back"
        Me.cmdBack.UseVisualStyle = False
        '
        'cmdNext
        '
        Me.cmdNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNext.Appearance = CType(1, Syncfusion.Windows.Forms.ButtonAppearance)
        Me.cmdNext.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNext.ComboEditBackColor = System.Drawing.Color.Empty
        Me.cmdNext.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNext.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdNext.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdNext.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdNext.Location = New System.Drawing.Point(490, 530)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNext.Size = New System.Drawing.Size(90, 22)
        Me.cmdNext.TabIndex = 0
        Me.cmdNext.Text = "Next >"
        Me.cmdNext.UseVisualStyle = False
        '
        'ocxChartControl
        '
        Me.ocxChartControl.ContainingControl = Me
        Me.ocxChartControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ocxChartControl.Enabled = True
        Me.ocxChartControl.Location = New System.Drawing.Point(0, 0)
        Me.ocxChartControl.Name = "ocxChartControl"
        Me.ocxChartControl.OcxState = CType(resources.GetObject("ocxChartControl.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ocxChartControl.Size = New System.Drawing.Size(878, 508)
        Me.ocxChartControl.TabIndex = 5
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Appearance = CType(1, Syncfusion.Windows.Forms.ButtonAppearance)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.ComboEditBackColor = System.Drawing.Color.Empty
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCancel.Location = New System.Drawing.Point(790, 530)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(90, 22)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyle = False
        '
        'cmdFinish
        '
        Me.cmdFinish.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdFinish.Appearance = CType(1, Syncfusion.Windows.Forms.ButtonAppearance)
        Me.cmdFinish.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFinish.ComboEditBackColor = System.Drawing.Color.Empty
        Me.cmdFinish.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFinish.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdFinish.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdFinish.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFinish.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFinish.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdFinish.Location = New System.Drawing.Point(690, 530)
        Me.cmdFinish.Name = "cmdFinish"
        Me.cmdFinish.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFinish.Size = New System.Drawing.Size(90, 22)
        Me.cmdFinish.TabIndex = 2
        Me.cmdFinish.Text = "Finish"
        Me.cmdFinish.UseVisualStyle = False
        '
        '_lineDivider_0
        '
        Me._lineDivider_0.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._lineDivider_0.BackColor = System.Drawing.SystemColors.ControlDark
        Me.lineDivider.SetIndex(Me._lineDivider_0, CType(0, Short))
        Me._lineDivider_0.Location = New System.Drawing.Point(0, 520)
        Me._lineDivider_0.Name = "_lineDivider_0"
        Me._lineDivider_0.Size = New System.Drawing.Size(1000, 1)
        Me._lineDivider_0.TabIndex = 8
        Me._lineDivider_0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlContent
        '
        Me.pnlContent.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlContent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlContent.Controls.Add(Me.ocxChartControl)
        Me.pnlContent.Location = New System.Drawing.Point(5, 5)
        Me.pnlContent.Name = "pnlContent"
        Me.pnlContent.Size = New System.Drawing.Size(880, 510)
        Me.pnlContent.TabIndex = 9
        '
        'WADfChartControlHost
        '
        Me.AcceptButton = Me.cmdFinish
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(888, 557)
        Me.Controls.Add(Me.pnlContent)
        Me.Controls.Add(Me.cmdToggle)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdFinish)
        Me.Controls.Add(Me._lineDivider_0)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MinimizeBox = False
        Me.Name = "WADfChartControlHost"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Edit Chart"
        CType(Me.ocxChartControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlContent.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
	Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmdToggle As dramevel.bi.et.wad.ui.Forms.Button
    Public WithEvents cmdHelp As dramevel.bi.et.wad.ui.Forms.Button
    Public WithEvents cmdBack As dramevel.bi.et.wad.ui.Forms.Button
    Public WithEvents cmdNext As dramevel.bi.et.wad.ui.Forms.Button
    Public WithEvents ocxChartControl As AxSAPCHARTCONTROLLib.AxChartControl
    Public WithEvents cmdCancel As dramevel.bi.et.wad.ui.Forms.Button
    Public WithEvents cmdFinish As dramevel.bi.et.wad.ui.Forms.Button
    Public WithEvents _lineDivider_0 As dramevel.bi.et.wad.ui.Forms.Label
    Public WithEvents lineDivider As LableArray
    Friend WithEvents pnlContent As dramevel.bi.et.wad.ui.Forms.Panel
#End Region 
End Class
