''' <summary>
''' Pairs an image's raw bytes with a coordinates string; the constructor sets both, and either can
''' be replaced later.
''' </summary>
Public Class CachedFrame

    Public Property ImageBytes As Byte()
    Public Property Coordinates As String

    Public Sub New(imageBytes As Byte(), coordinates As String)
        Me.ImageBytes = imageBytes
        Me.Coordinates = coordinates
    End Sub

End Class
