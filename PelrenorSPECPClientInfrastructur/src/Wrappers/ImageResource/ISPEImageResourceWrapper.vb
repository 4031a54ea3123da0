' Maps an image name to either a path string or a WPF BitmapImage.
Imports System.Windows.Media.Imaging

Namespace Wrappers.ImageResource
    Public Interface ISPEImageResourceWrapper
        Function ImagePath(ByVal pstrImageName As String) As String
        Function BitmapImage(ByVal pstrImageName As String) As BitmapImage
    End Interface
End Namespace
