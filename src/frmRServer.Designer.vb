<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRServer
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRServer))
        Me.RServer = New JRemote2.JRemoteServer2()
        Me.cmdConnect = New C1.Win.C1Input.C1Button()
        Me.cmdDisconnect = New C1.Win.C1Input.C1Button()
        Me.lvAgent = New System.Windows.Forms.ListView()
        Me.col_agent = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.col_state = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.cmdRefresh = New C1.Win.C1Input.C1Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtInitMsg = New C1.Win.C1Input.C1TextBox()
        Me.cmdChat = New C1.Win.C1Input.C1Button()
        Me.cmdChatHistory = New C1.Win.C1Input.C1Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.C1SuperLabel4 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.C1SuperLabel3 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.C1SuperLabel2 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.C1SuperLabel1 = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.lblBiznumber = New System.Windows.Forms.Label()
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.TimerReRun = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.C1SuperTooltip1 = New C1.Win.C1SuperTooltip.C1SuperTooltip(Me.components)
        CType(Me.cmdConnect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdDisconnect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdRefresh, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtInitMsg, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdChat, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmdChatHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RServer
        '
        Me.RServer.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.RServer.CaptureSize = New System.Drawing.Size(1024, 768)
        Me.RServer.CaptureStartPoint = New System.Drawing.Point(0, 0)
        Me.RServer.FileTransPort = ""
        Me.RServer.IsReverseConnection = False
        Me.RServer.Location = New System.Drawing.Point(0, 0)
        Me.RServer.Name = "RServer"
        Me.RServer.SavePath = Nothing
        Me.RServer.Size = New System.Drawing.Size(859, 516)
        Me.RServer.TabIndex = 0
        '
        'cmdConnect
        '
        Me.cmdConnect.Font = New System.Drawing.Font("Microsoft JhengHei", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdConnect.Location = New System.Drawing.Point(212, 44)
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(189, 84)
        Me.cmdConnect.TabIndex = 4
        Me.cmdConnect.Text = "連  線"
        Me.C1SuperTooltip1.SetToolTip(Me.cmdConnect, " ")
        Me.cmdConnect.UseVisualStyleBackColor = True
        Me.cmdConnect.VisualStyle = C1.Win.C1Input.VisualStyle.Office
        Me.cmdConnect.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        '
        'cmdDisconnect
        '
        Me.cmdDisconnect.Location = New System.Drawing.Point(244, 50)
        Me.cmdDisconnect.Name = "cmdDisconnect"
        Me.cmdDisconnect.Size = New System.Drawing.Size(162, 94)
        Me.cmdDisconnect.TabIndex = 8
        Me.cmdDisconnect.Text = "斷 線"
        Me.C1SuperTooltip1.SetToolTip(Me.cmdDisconnect, " ")
        Me.cmdDisconnect.UseVisualStyleBackColor = True
        Me.cmdDisconnect.VisualStyle = C1.Win.C1Input.VisualStyle.Office
        Me.cmdDisconnect.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        '
        'lvAgent
        '
        Me.lvAgent.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.col_agent, Me.col_state})
        Me.lvAgent.Dock = System.Windows.Forms.DockStyle.Top
        Me.lvAgent.FullRowSelect = True
        Me.lvAgent.HideSelection = False
        Me.lvAgent.Location = New System.Drawing.Point(0, 162)
        Me.lvAgent.MultiSelect = False
        Me.lvAgent.Name = "lvAgent"
        Me.lvAgent.Size = New System.Drawing.Size(592, 156)
        Me.lvAgent.TabIndex = 11
        Me.lvAgent.UseCompatibleStateImageBehavior = False
        Me.lvAgent.View = System.Windows.Forms.View.Details
        '
        'col_agent
        '
        Me.col_agent.Text = "技 術 員"
        Me.col_agent.Width = 136
        '
        'col_state
        '
        Me.col_state.Text = "狀態"
        Me.col_state.Width = 300
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.Color.Lavender
        Me.lblTitle.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft JhengHei", 13.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblTitle.Image = CType(resources.GetObject("lblTitle.Image"), System.Drawing.Image)
        Me.lblTitle.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Padding = New System.Windows.Forms.Padding(10, 2, 10, 2)
        Me.lblTitle.Size = New System.Drawing.Size(592, 34)
        Me.lblTitle.TabIndex = 19
        Me.lblTitle.Text = "客戶請求服務"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Location = New System.Drawing.Point(478, 100)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(100, 26)
        Me.cmdRefresh.TabIndex = 20
        Me.cmdRefresh.Text = "更新清單"
        Me.C1SuperTooltip1.SetToolTip(Me.cmdRefresh, "點[ 更新清單 ] ~ 更新線上的支援人員")
        Me.cmdRefresh.UseVisualStyleBackColor = True
        Me.cmdRefresh.VisualStyle = C1.Win.C1Input.VisualStyle.Office
        Me.cmdRefresh.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        '
        'Label3
        '
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label3.Location = New System.Drawing.Point(0, 318)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(592, 20)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = "請選擇線上支援人員 ... 再 </> 按連線按鈕"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtInitMsg
        '
        Me.txtInitMsg.BackColor = System.Drawing.Color.WhiteSmoke
        Me.txtInitMsg.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.txtInitMsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtInitMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtInitMsg.Font = New System.Drawing.Font("Microsoft JhengHei", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.txtInitMsg.ForeColor = System.Drawing.Color.Gray
        Me.txtInitMsg.Location = New System.Drawing.Point(0, 338)
        Me.txtInitMsg.Multiline = True
        Me.txtInitMsg.Name = "txtInitMsg"
        Me.txtInitMsg.ReadOnly = True
        Me.txtInitMsg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtInitMsg.Size = New System.Drawing.Size(592, 193)
        Me.txtInitMsg.TabIndex = 23
        Me.txtInitMsg.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtInitMsg.TextDetached = True
        Me.txtInitMsg.VerticalAlign = C1.Win.C1Input.VerticalAlignEnum.Middle
        Me.txtInitMsg.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        '
        'cmdChat
        '
        Me.cmdChat.Location = New System.Drawing.Point(106, 85)
        Me.cmdChat.Name = "cmdChat"
        Me.cmdChat.Size = New System.Drawing.Size(104, 43)
        Me.cmdChat.TabIndex = 24
        Me.cmdChat.Text = "對話"
        Me.C1SuperTooltip1.SetToolTip(Me.cmdChat, " ")
        Me.cmdChat.UseVisualStyleBackColor = True
        Me.cmdChat.VisualStyle = C1.Win.C1Input.VisualStyle.Office
        Me.cmdChat.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        '
        'cmdChatHistory
        '
        Me.cmdChatHistory.Location = New System.Drawing.Point(106, 136)
        Me.cmdChatHistory.Name = "cmdChatHistory"
        Me.cmdChatHistory.Size = New System.Drawing.Size(104, 23)
        Me.cmdChatHistory.TabIndex = 25
        Me.cmdChatHistory.Text = "對話記錄"
        Me.C1SuperTooltip1.SetToolTip(Me.cmdChatHistory, " ")
        Me.cmdChatHistory.UseVisualStyleBackColor = True
        Me.cmdChatHistory.VisualStyle = C1.Win.C1Input.VisualStyle.Office
        Me.cmdChatHistory.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.System
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.C1SuperLabel4)
        Me.GroupBox1.Controls.Add(Me.C1SuperLabel3)
        Me.GroupBox1.Controls.Add(Me.C1SuperLabel2)
        Me.GroupBox1.Controls.Add(Me.C1SuperLabel1)
        Me.GroupBox1.Controls.Add(Me.PictureBox1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(790, 127)
        Me.GroupBox1.TabIndex = 26
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "目 前 顯 示 器"
        '
        'C1SuperLabel4
        '
        Me.C1SuperLabel4.ForeColor = System.Drawing.Color.Fuchsia
        Me.C1SuperLabel4.Location = New System.Drawing.Point(221, 67)
        Me.C1SuperLabel4.Name = "C1SuperLabel4"
        Me.C1SuperLabel4.Size = New System.Drawing.Size(371, 27)
        Me.C1SuperLabel4.TabIndex = 28
        Me.C1SuperLabel4.Text = "C1SuperLabel4"
        Me.C1SuperLabel4.UseMnemonic = False
        '
        'C1SuperLabel3
        '
        Me.C1SuperLabel3.Location = New System.Drawing.Point(221, 40)
        Me.C1SuperLabel3.Name = "C1SuperLabel3"
        Me.C1SuperLabel3.Size = New System.Drawing.Size(371, 27)
        Me.C1SuperLabel3.TabIndex = 27
        Me.C1SuperLabel3.Text = "C1SuperLabel3"
        Me.C1SuperLabel3.UseMnemonic = False
        '
        'C1SuperLabel2
        '
        Me.C1SuperLabel2.Location = New System.Drawing.Point(221, 12)
        Me.C1SuperLabel2.Name = "C1SuperLabel2"
        Me.C1SuperLabel2.Size = New System.Drawing.Size(371, 27)
        Me.C1SuperLabel2.TabIndex = 26
        Me.C1SuperLabel2.Text = "C1SuperLabel2"
        Me.C1SuperLabel2.UseMnemonic = False
        '
        'C1SuperLabel1
        '
        Me.C1SuperLabel1.Location = New System.Drawing.Point(221, -15)
        Me.C1SuperLabel1.Name = "C1SuperLabel1"
        Me.C1SuperLabel1.Size = New System.Drawing.Size(371, 27)
        Me.C1SuperLabel1.TabIndex = 25
        Me.C1SuperLabel1.Text = "C1SuperLabel1"
        Me.C1SuperLabel1.UseMnemonic = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(5, -26)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(210, 181)
        Me.PictureBox1.TabIndex = 27
        Me.PictureBox1.TabStop = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Timer2
        '
        Me.Timer2.Interval = 500
        '
        'lblBiznumber
        '
        Me.lblBiznumber.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblBiznumber.AutoSize = True
        Me.lblBiznumber.BackColor = System.Drawing.Color.Transparent
        Me.lblBiznumber.Font = New System.Drawing.Font("Microsoft JhengHei", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblBiznumber.Location = New System.Drawing.Point(369, 3)
        Me.lblBiznumber.Name = "lblBiznumber"
        Me.lblBiznumber.Size = New System.Drawing.Size(85, 53)
        Me.lblBiznumber.TabIndex = 28
        Me.lblBiznumber.Text = "---"
        Me.lblBiznumber.Visible = False
        '
        'Timer3
        '
        '
        'TimerReRun
        '
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.LightCyan
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Location = New System.Drawing.Point(0, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.Label1.Size = New System.Drawing.Size(592, 128)
        Me.Label1.TabIndex = 36
        Me.Label1.Text = "請輸入<問題簡述>及注意事項,或留空件 </>按 [連線] 按鈕 ... 可開始連線  "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'C1SuperTooltip1
        '
        Me.C1SuperTooltip1.Font = New System.Drawing.Font("cwTeXYen", 9.0!)
        Me.C1SuperTooltip1.RightToLeft = System.Windows.Forms.RightToLeft.No
        '
        'frmRServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 531)
        Me.Controls.Add(Me.txtInitMsg)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblBiznumber)
        Me.Controls.Add(Me.RServer)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lvAgent)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.cmdChatHistory)
        Me.Controls.Add(Me.cmdChat)
        Me.Controls.Add(Me.cmdDisconnect)
        Me.Controls.Add(Me.cmdConnect)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmRServer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "{客服中心-主畫面}  < 不正當使用,將被追查 Hack No!>"
        CType(Me.cmdConnect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdDisconnect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdRefresh, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtInitMsg, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdChat, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmdChatHistory, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents RServer As JRemote2.JRemoteServer2
    Friend WithEvents cmdConnect As C1.Win.C1Input.C1Button
    Friend WithEvents cmdDisconnect As C1.Win.C1Input.C1Button
    Friend WithEvents lvAgent As ListView
    Friend WithEvents col_agent As ColumnHeader
    Friend WithEvents col_state As ColumnHeader
    Friend WithEvents lblTitle As Label
    Friend WithEvents cmdRefresh As C1.Win.C1Input.C1Button
    Friend WithEvents Label3 As Label
    Friend WithEvents txtInitMsg As C1.Win.C1Input.C1TextBox
    Friend WithEvents cmdChat As C1.Win.C1Input.C1Button
    Friend WithEvents cmdChatHistory As C1.Win.C1Input.C1Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents C1SuperLabel4 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents C1SuperLabel3 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents C1SuperLabel2 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents C1SuperLabel1 As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents lblBiznumber As Label
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents TimerReRun As System.Windows.Forms.Timer
    Friend WithEvents Label1 As Label
    Friend WithEvents C1SuperTooltip1 As C1.Win.C1SuperTooltip.C1SuperTooltip
End Class
