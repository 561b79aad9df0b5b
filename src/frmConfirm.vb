' A dialog that collects a customer number and company name, prefilling them from the public
' Biznumber field or saved settings. On OK it checks both inputs, stores them in the public fields
' and in My.Settings, then builds a LicenseInfo into LI. The form reports DialogResult.OK only
' when the home page answers and no NotAvailableReason is given; every other path just closes.
Imports System.Text

Public Class frmConfirm

    Public Biznumber As String
    Public Subnumber As String
    Public CompanyName As String
    Public InitMsg As String


    Private Sub frmConfirm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            txtBiznumber.Text = Biznumber

            ' With no number passed in, both boxes fall back to the saved settings; a passed-in
            ' number leaves the company name empty.
            If IsNothingOrEmpty(Biznumber) Then
                txtBiznumber.Text = My.Settings.biznumber
                txtCompanyName.Text = My.Settings.companyname
            End If

        Catch ex As Exception

        End Try


    End Sub

    Private Sub frmConfirm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            ' Focus goes to the first box the user still has to fill.
            If txtBiznumber.TextLength = 0 Then
                txtBiznumber.Select()
            Else
                txtCompanyName.Select()
            End If
            HanOn(txtCompanyName.Handle)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click

        ' The length rule matches the one in TextChanged, so a typed number passes this check only
        ' when OK was already enabled.
        If txtBiznumber.TextLength <> CheckBiznumberFormat.Length Then
            MsgBox("HelpMe 고객번호를 확인하여 주시기 바랍니다.", MsgBoxStyle.OkOnly)
            txtBiznumber.Select()
            Return
        End If

        If txtCompanyName.TextLength = 0 Then
            MsgBox("회사명을 확인하여 주시기 바랍니다.", MsgBoxStyle.OkOnly)
            txtCompanyName.Select()
            Return
        End If

        ' An exact match with CheckBiznumberFormat closes the dialog without DialogResult set to
        ' OK.
        If txtBiznumber.Text = CheckBiznumberFormat Then
            Dim _result As MsgBoxResult = MsgBox("Sorry! / 개발중입니다.", MsgBoxStyle.OkOnly)
            Me.Close()
            Return
        End If

        Biznumber = txtBiznumber.Text
        Subnumber = "00"
        InitMsg = "SoftManager"

        CompanyName = txtCompanyName.Text

        ' Settings are saved before the online check, so the entered values persist even if that
        ' check later fails.
        Try
            My.Settings.biznumber = txtBiznumber.Text
            My.Settings.companyname = txtCompanyName.Text
            My.Settings.Save()
        Catch ex As Exception

        End Try

        ' A new instance is built on each accepted OK, always with Subnumber "00".
        LI = New LicenseInfo(Biznumber, Subnumber)

        '홈페이지 연결 실패
        If LI.IsHomePageAlive = False Then
            MsgBox("사용을 위해서 인터넷 연결이 필요합니다." & vbCrLf &
                   "인터넷 상태를 확인하세요!", MsgBoxStyle.OkOnly)
            Me.Close()
            Return
        End If

        '정상처리 불가능 문제가 있으면
        If Not IsNothingOrEmpty(LI.NotAvailableReason) Then
            Dim _result As MsgBoxResult = MsgBox(String.Format("{0}: {1}" & vbCrLf &
                                                               "서비스가 제한되었습니다.", "정상처리 불가", LI.NotAvailableReason), MsgBoxStyle.OkOnly)
            Me.Close()
            Return
        End If

        ' On a modal form, setting DialogResult also closes it.
        Me.DialogResult = DialogResult.OK
    End Sub


    Private Sub txtBiznumber_TextChanged(sender As Object, e As EventArgs) Handles txtBiznumber.TextChanged
        cmdOK.Enabled = txtBiznumber.TextLength = CheckBiznumberFormat.Length
    End Sub

    Private Sub txtBiznumber_LostFocus(sender As Object, e As EventArgs) Handles txtBiznumber.LostFocus

        Dim _no As String = GetOnlyNumber(txtBiznumber.Text)

        ' Ten digits are regrouped 4-2-4, e.g. "1234567890" becomes "1234-56-7890".
        If _no.Length = 10 Then
            txtBiznumber.Text = _no.Substring(0, 4) & "-" & _no.Substring(4, 2) & "-" & _no.Substring(6)
        End If


    End Sub

    Private Function GetOnlyNumber(str As String) As String
        Dim _onlyNumber As New StringBuilder
        Dim _num As String
        ' Each character is kept only if IsNumeric accepts it, so "12-34 a5" yields "12345".
        For i As Integer = 0 To str.Length - 1 Step 1
            _num = str.Substring(i, 1)
            If IsNumeric(_num) Then
                _onlyNumber.Append(_num)
            End If
        Next
        If _onlyNumber.Length = 0 Then Return ""
        Return _onlyNumber.ToString
    End Function

    Public Function UrlEncoding(str As String) As String
        ' Uses the system's default ANSI code page rather than UTF-8.
        Return System.Web.HttpUtility.UrlEncode(str, System.Text.Encoding.Default)
    End Function

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            Process.Start("https://support.example/customer-number")
        Catch ex As Exception

        End Try
    End Sub
End Class
