<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChat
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChat))
        Me.PanelMsg = New System.Windows.Forms.Panel()
        Me.txtMsg = New HelpMe.MyRichTextBox()
        Me.cmdSendMsg = New C1.Win.C1Input.C1Button()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PanelWeb = New System.Windows.Forms.Panel()
        Me.WebMsg = New System.Windows.Forms.WebBrowser()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PanelMsg.SuspendLayout()
        CType(Me.cmdSendMsg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelWeb.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelMsg
        '
        Me.PanelMsg.BackColor = System.Drawing.Color.Transparent
        Me.PanelMsg.Controls.Add(Me.txtMsg)
        Me.PanelMsg.Controls.Add(Me.cmdSendMsg)
        Me.PanelMsg.Controls.Add(Me.ToolStrip1)
        Me.PanelMsg.Controls.Add(Me.Label1)
        Me.PanelMsg.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelMsg.Location = New System.Drawing.Point(0, 562)
        Me.PanelMsg.Name = "PanelMsg"
        Me.PanelMsg.Size = New System.Drawing.Size(484, 129)
        Me.PanelMsg.TabIndex = 1
        '
        'txtMsg
        '
        Me.txtMsg.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMsg.FileName = ""
        Me.txtMsg.HideSelection = False
        Me.txtMsg.Location = New System.Drawing.Point(0, 53)
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.PasteByPlainText = True
        Me.txtMsg.SecondTag = Nothing
        Me.txtMsg.Size = New System.Drawing.Size(390, 76)
        Me.txtMsg.TabIndex = 3
        Me.txtMsg.Text = ""
        '
        'cmdSendMsg
        '
        Me.cmdSendMsg.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSendMsg.Location = New System.Drawing.Point(396, 53)
        Me.cmdSendMsg.Name = "cmdSendMsg"
        Me.cmdSendMsg.Size = New System.Drawing.Size(82, 31)
        Me.cmdSendMsg.TabIndex = 2
        Me.cmdSendMsg.Text = "보내기"
        Me.cmdSendMsg.UseVisualStyleBackColor = True
        Me.cmdSendMsg.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdSendMsg.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 25)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(484, 25)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.SteelBlue
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.ForeColor = System.Drawing.Color.Yellow
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(484, 25)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "** 앱 실행 허용 대화상자(UAC)가 나오면 [예]를 눌러주세요."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label1.Visible = False
        Me.ToolTip1.SetToolTip(Me.Label1, "앱 실행 허용 여부를 묻는 대화상자가 나오면 원격 컴퓨터에서는 조작 불가 상태가 되오니 바로 [예] 눌러 실행되도록 해 주십시오.")
        '
        'PanelWeb
        '
        Me.PanelWeb.Controls.Add(Me.WebMsg)
        Me.PanelWeb.Controls.Add(Me.lblInfo)
        Me.PanelWeb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelWeb.Location = New System.Drawing.Point(0, 0)
        Me.PanelWeb.Name = "PanelWeb"
        Me.PanelWeb.Size = New System.Drawing.Size(484, 557)
        Me.PanelWeb.TabIndex = 2
        '
        'WebMsg
        '
        Me.WebMsg.AllowWebBrowserDrop = False
        Me.WebMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebMsg.Location = New System.Drawing.Point(0, 27)
        Me.WebMsg.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebMsg.Name = "WebMsg"
        Me.WebMsg.ScriptErrorsSuppressed = True
        Me.WebMsg.Size = New System.Drawing.Size(484, 530)
        Me.WebMsg.TabIndex = 0
        '
        'lblInfo
        '
        Me.lblInfo.BackColor = System.Drawing.Color.Gray
        Me.lblInfo.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblInfo.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblInfo.Location = New System.Drawing.Point(0, 0)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(484, 27)
        Me.lblInfo.TabIndex = 1
        Me.lblInfo.Text = "대화내용은 종료 시 자동 저장됩니다. ([원격지원] 메뉴에서 다시보기 가능)"
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(0, 557)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(484, 5)
        Me.Splitter1.TabIndex = 3
        Me.Splitter1.TabStop = False
        '
        'frmChat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 691)
        Me.Controls.Add(Me.PanelWeb)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.PanelMsg)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmChat"
        Me.Text = "상담원과 대화"
        Me.PanelMsg.ResumeLayout(False)
        Me.PanelMsg.PerformLayout()
        CType(Me.cmdSendMsg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelWeb.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PanelMsg As Panel
    Friend WithEvents cmdSendMsg As C1.Win.C1Input.C1Button
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents txtMsg As MyRichTextBox
    Friend WithEvents PanelWeb As Panel
    Friend WithEvents WebMsg As WebBrowser
    Friend WithEvents Splitter1 As Splitter
    Friend WithEvents lblInfo As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents ToolTip1 As ToolTip
End Class
