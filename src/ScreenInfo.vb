' Returns the full screen bounds from modScreenSize each time the property is read.
Public Class ScreenInfo
    Public ReadOnly Property ScreenBounds() As Rectangle
        Get
            Return modScreenSize.GetFullScreenBounds()
        End Get
    End Property
End Class
