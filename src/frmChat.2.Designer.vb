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
        Me.PanelMsg.Location = New System.Drawing.Point(0, 468)
        Me.PanelMsg.Name = "PanelMsg"
        Me.PanelMsg.Size = New System.Drawing.Size(440, 172)
        Me.PanelMsg.TabIndex = 16
        '
        'txtMsg
        '
        Me.txtMsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtMsg.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMsg.FileName = ""
        Me.txtMsg.HideSelection = False
        Me.txtMsg.Location = New System.Drawing.Point(6, 20)
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.PasteByPlainText = True
        Me.txtMsg.SecondTag = Nothing
        Me.txtMsg.Size = New System.Drawing.Size(332, 148)
        Me.txtMsg.TabIndex = 8
        Me.txtMsg.Text = ""
        '
        'cmdSendMsg
        '
        Me.cmdSendMsg.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSendMsg.Location = New System.Drawing.Point(364, 136)
        Me.cmdSendMsg.Name = "cmdSendMsg"
        Me.cmdSendMsg.Size = New System.Drawing.Size(72, 32)
        Me.cmdSendMsg.TabIndex = 7
        Me.cmdSendMsg.Text = "Send"
        Me.cmdSendMsg.UseVisualStyleBackColor = True
        Me.cmdSendMsg.VisualStyle = C1.Win.C1Input.VisualStyle.Control
        Me.cmdSendMsg.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Control
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(440, 16)
        Me.ToolStrip1.TabIndex = 4
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.SteelBlue
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.ForeColor = System.Drawing.Color.Yellow
        Me.Label1.Location = New System.Drawing.Point(0, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(440, 1)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Message"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.Label1, "To send message, press 'Send' button or press CTRL+S")
        '
        'PanelWeb
        '
        Me.PanelWeb.Controls.Add(Me.WebMsg)
        Me.PanelWeb.Controls.Add(Me.lblInfo)
        Me.PanelWeb.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelWeb.Location = New System.Drawing.Point(0, 0)
        Me.PanelWeb.Name = "PanelWeb"
        Me.PanelWeb.Size = New System.Drawing.Size(440, 468)
        Me.PanelWeb.TabIndex = 17
        '
        'WebMsg
        '
        Me.WebMsg.AllowWebBrowserDrop = False
        Me.WebMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebMsg.Location = New System.Drawing.Point(0, 0)
        Me.WebMsg.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebMsg.Name = "WebMsg"
        Me.WebMsg.ScriptErrorsSuppressed = True
        Me.WebMsg.Size = New System.Drawing.Size(440, 468)
        Me.WebMsg.TabIndex = 0
        '
        'lblInfo
        '
        Me.lblInfo.BackColor = System.Drawing.Color.Gray
        Me.lblInfo.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblInfo.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblInfo.Location = New System.Drawing.Point(0, 452)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(440, 16)
        Me.lblInfo.TabIndex = 2
        Me.lblInfo.Text = "Welcome"
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(0, 462)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(440, 6)
        Me.Splitter1.TabIndex = 18
        Me.Splitter1.TabStop = False
        '
        'frmChat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(440, 640)
        Me.Controls.Add(Me.PanelWeb)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.PanelMsg)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmChat"
        Me.Text = "Chat dialog"
        Me.PanelMsg.ResumeLayout(False)
        Me.PanelMsg.PerformLayout()
        CType(Me.cmdSendMsg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelWeb.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
