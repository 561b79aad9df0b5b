' At startup, when IsRunAsAdministrator returns False, the application relaunches its own
' executable through the shell's runas verb so Windows can request elevation, then ends this
' unelevated instance.
Namespace My
    Partial Friend Class MyApplication
        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            If IsRunAsAdministrator() = False Then
                Dim startinfo As New ProcessStartInfo()
                Dim pth As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase.Replace("file:///", "").Replace("/", "\")
                ' Fallback path is the assembly name plus ".exe" in the current directory.
                If Not System.IO.File.Exists(pth) Then pth = System.Environment.CurrentDirectory & "\" & My.Application.Info.AssemblyName & ".exe"
                startinfo.FileName = pth
                startinfo.WorkingDirectory = System.Environment.CurrentDirectory
                ' Verb only takes effect through shell execution.
                startinfo.UseShellExecute = True
                startinfo.Verb = "runas"
                Try
                    Process.Start(startinfo)
                Catch ex As Exception
                    ' Reached when the launch fails, such as when the elevation prompt is
                    ' declined.
                    MessageBox.Show("Error! Cannot load the application as admin user.", "Permission Restrictions", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                ' Runs after success or failure alike.
                Environment.Exit(0)
            End If
        End Sub

        Private Sub MyApplication_UnhandledException(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        End Sub
    End Class
End Namespace
