''' <summary>
''' An image whose Source is a path or an address, loaded as a bitmap.
''' </summary>
Public Class MyImage
    Inherits Image

    Public Shadows Property Source As String
        Get
            Return MyBase.Source?.ToString()
        End Get
        Set(Value As String)
            MyBase.Source = New Imaging.BitmapImage(New Uri(Value, UriKind.RelativeOrAbsolute))
        End Set
    End Property

End Class
