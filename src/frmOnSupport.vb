' The on-support marker: a small topmost window that frmRServer.MarkOnSupport places at the
' bottom right of the supported screen while an agent is connected.
Public Class frmOnSupport
    Inherits Form

    Public Sub New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        BackColor = Color.FromArgb(185, 28, 28)
        Size = New Size(180, 36)
        Controls.Add(New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleCenter,
                                       .Font = New Font(Font.FontFamily, 10.0F, FontStyle.Bold), .Text = "遠端支援中"})
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property
End Class
