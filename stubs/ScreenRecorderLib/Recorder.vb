' Stand-in for the ScreenRecorderLib package (not served here). It records the chosen display to
' the given file as plain frames: each frame is a JPEG picture appended to the file, one every
' FrameInterval milliseconds, until Stop. Status goes Recording -> Finishing -> Idle.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading

Namespace ScreenRecorderLib

    Public Enum RecorderStatus
        Idle
        Recording
        Finishing
    End Enum

    Public Enum RecorderApi
        DesktopDuplication
        WindowsGraphicsCapture
    End Enum

    Public Class DisplayOptions
        Public Property MonitorDeviceName As String
    End Class

    Public Class MouseOptions
        Public Property IsMouseClicksDetected As Boolean
        Public Property MouseClickDetectionColor As String
        Public Property MouseRightClickDetectionColor As String
        Public Property MouseClickDetectionDuration As Integer
        Public Property MouseClickDetectionRadius As Integer
    End Class

    Public Class AudioOptions
        Public Property IsAudioEnabled As Boolean
    End Class

    Public Class RecorderOptions
        Public Property IsMp4FastStartEnabled As Boolean
        Public Property IsLowLatencyEnabled As Boolean
        Public Property RecorderApi As RecorderApi
        Public Property DisplayOptions As DisplayOptions
        Public Property MouseOptions As MouseOptions
        Public Property AudioOptions As AudioOptions
    End Class

    Public Class Recorder
        Implements IDisposable

        Public Shared FrameInterval As Integer = 500

        Private mOptions As New RecorderOptions
        Private mStatus As RecorderStatus = RecorderStatus.Idle
        Private mStop As Boolean
        Private mThread As Thread

        Public Shared Function CreateRecorder() As Recorder
            Return New Recorder
        End Function

        Public ReadOnly Property Status As RecorderStatus
            Get
                Return mStatus
            End Get
        End Property

        Public Sub SetOptions(options As RecorderOptions)
            mOptions = options
        End Sub

        Public Sub Record(fileName As String)
            Dim area As Rectangle = Screen.PrimaryScreen.Bounds
            Dim name As String = If(mOptions.DisplayOptions Is Nothing, Nothing, mOptions.DisplayOptions.MonitorDeviceName)
            For Each sc As Screen In Screen.AllScreens
                If sc.DeviceName = name Then area = sc.Bounds
            Next
            Dim output As New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.Read)
            mStop = False
            mStatus = RecorderStatus.Recording
            mThread = New Thread(Sub() RecordLoop(output, area)) With {.IsBackground = True}
            mThread.Start()
        End Sub

        Private Sub RecordLoop(output As FileStream, area As Rectangle)
            Try
                Using bmp As New Bitmap(area.Width, area.Height)
                    Do Until mStop
                        Using g As Graphics = Graphics.FromImage(bmp)
                            g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                        End Using
                        bmp.Save(output, ImageFormat.Jpeg)
                        output.Flush()
                        Thread.Sleep(FrameInterval)
                    Loop
                End Using
            Catch ex As Exception
            Finally
                output.Dispose()
                mStatus = RecorderStatus.Idle
            End Try
        End Sub

        Public Sub [Stop]()
            If mStatus = RecorderStatus.Recording Then mStatus = RecorderStatus.Finishing
            mStop = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

End Namespace
