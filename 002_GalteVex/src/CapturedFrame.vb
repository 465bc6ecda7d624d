''' <summary>
''' Holds image bytes and a coordinates string, shaped like CachedFrame; the constructor stores the
''' caller's array reference without copying it.
''' </summary>
Public Class CapturedFrame

    Public Property ImageBytes As Byte()
    Public Property Coordinates As String

    Public Sub New(imageBytes As Byte(), coordinates As String)
        Me.ImageBytes = imageBytes
        Me.Coordinates = coordinates
    End Sub

End Class
