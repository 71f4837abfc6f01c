<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGDbroker
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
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

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGDbroker))
        Me.pnl_top = New DevComponents.DotNetBar.PanelEx()
        Me.lblNowTime = New System.Windows.Forms.Label()
        Me.btnConnect = New DevComponents.DotNetBar.ButtonX()
        Me.pb_con = New System.Windows.Forms.PictureBox()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.gdTimer = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.MenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.종료ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnl_top.SuspendLayout()
        CType(Me.pb_con, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnl_top
        '
        Me.pnl_top.CanvasColor = System.Drawing.SystemColors.Control
        Me.pnl_top.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.pnl_top.Controls.Add(Me.lblNowTime)
        Me.pnl_top.Controls.Add(Me.btnConnect)
        Me.pnl_top.Controls.Add(Me.pb_con)
        Me.pnl_top.Controls.Add(Me.LabelX1)
        Me.pnl_top.DisabledBackColor = System.Drawing.Color.Empty
        Me.pnl_top.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl_top.Location = New System.Drawing.Point(0, 0)
        Me.pnl_top.Name = "pnl_top"
        Me.pnl_top.Size = New System.Drawing.Size(335, 62)
        Me.pnl_top.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.pnl_top.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.pnl_top.Style.BackColor2.Color = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.pnl_top.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.pnl_top.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.pnl_top.Style.GradientAngle = 90
        Me.pnl_top.TabIndex = 0
        '
        'lblNowTime
        '
        Me.lblNowTime.AutoSize = True
        Me.lblNowTime.Location = New System.Drawing.Point(182, 27)
        Me.lblNowTime.Name = "lblNowTime"
        Me.lblNowTime.Size = New System.Drawing.Size(65, 12)
        Me.lblNowTime.TabIndex = 531
        Me.lblNowTime.Text = "2020-01-01"
        '
        'btnConnect
        '
        Me.btnConnect.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnConnect.BackColor = System.Drawing.Color.DodgerBlue
        Me.btnConnect.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnConnect.Location = New System.Drawing.Point(265, 6)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor()
        Me.btnConnect.Size = New System.Drawing.Size(62, 50)
        Me.btnConnect.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnConnect.TabIndex = 527
        Me.btnConnect.Text = "재연결"
        Me.btnConnect.TextColor = System.Drawing.Color.White
        '
        'pb_con
        '
        Me.pb_con.Location = New System.Drawing.Point(78, 6)
        Me.pb_con.Name = "pb_con"
        Me.pb_con.Size = New System.Drawing.Size(70, 50)
        Me.pb_con.TabIndex = 526
        Me.pb_con.TabStop = False
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Font = New System.Drawing.Font("굴림", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.LabelX1.Location = New System.Drawing.Point(13, 20)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(59, 24)
        Me.LabelX1.TabIndex = 525
        Me.LabelX1.Text = "연결상태"
        '
        'gdTimer
        '
        Me.gdTimer.Enabled = True
        Me.gdTimer.Interval = 5000
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Text = "Goodoc"
        Me.NotifyIcon1.Visible = True
        '
        'MenuStrip
        '
        Me.MenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.종료ToolStripMenuItem})
        Me.MenuStrip.Name = "MenuStrip"
        Me.MenuStrip.Size = New System.Drawing.Size(99, 26)
        '
        '종료ToolStripMenuItem
        '
        Me.종료ToolStripMenuItem.Name = "종료ToolStripMenuItem"
        Me.종료ToolStripMenuItem.Size = New System.Drawing.Size(98, 22)
        Me.종료ToolStripMenuItem.Text = "종료"
        '
        'frmGDbroker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(335, 62)
        Me.Controls.Add(Me.pnl_top)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmGDbroker"
        Me.Text = "굿닥 연결 브로커"
        Me.pnl_top.ResumeLayout(False)
        Me.pnl_top.PerformLayout()
        CType(Me.pb_con, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnl_top As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblNowTime As Windows.Forms.Label
    Friend WithEvents btnConnect As DevComponents.DotNetBar.ButtonX
    Friend WithEvents pb_con As Windows.Forms.PictureBox
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents gdTimer As System.Windows.Forms.Timer
    Friend WithEvents NotifyIcon1 As Windows.Forms.NotifyIcon
    Friend WithEvents MenuStrip As Windows.Forms.ContextMenuStrip
    Friend WithEvents 종료ToolStripMenuItem As Windows.Forms.ToolStripMenuItem
End Class
