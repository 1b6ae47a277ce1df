''' <summary>
''' One mode that a display offers.
''' </summary>
Public Class Mode
    Public Sub New(ByVal Size As Size, ByVal BitsPerPixel As Integer, ByVal Frequency As Integer)
        Me.Size = Size
        Me.BitsPerPixel = BitsPerPixel
        Me.Frequency = Frequency
    End Sub

    Public ReadOnly Property Size As Size
    Public ReadOnly Property BitsPerPixel As Integer
    Public ReadOnly Property Frequency As Integer
End Class
