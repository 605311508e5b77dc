Imports System.Web

''' <summary>
''' Image and button URLs for the store's controls and mails, and image sizes read from the files.
''' Theme images live in an images folder beside the store's current style sheet.
''' </summary>
Public NotInheritable Class ImageHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Width and height in pixels; 0 x 0 when no size is known.
    ''' </summary>
    <Serializable()> _
    Public Structure ImageInfo
        Public Width As Integer
        Public Height As Integer
    End Structure

    Private Shared Function ThemeImagesFolder() As String
        Dim styleSheet As String = WebAppSettings.CurrentStyleSheet.Replace("\", "/")
        Dim folder As String = ""
        If styleSheet.LastIndexOf("/") >= 0 Then folder = styleSheet.Substring(0, styleSheet.LastIndexOf("/") + 1)
        Return folder & "images/"
    End Function

    Public Shared Function GetThemedButton(ByVal buttonName As String) As String
        Return ThemeImagesFolder() & "buttons/" & buttonName
    End Function

    Public Shared Function GetLogoImageURL() As String
        Return ThemeImagesFolder() & "logo.gif"
    End Function

    ''' <summary>
    ''' The product's small image under the store's standard root, or an empty string when the
    ''' product has none.
    ''' </summary>
    Public Shared Function GetSmallImageForProduct(ByVal productID As String) As String
        Dim p As Catalog.Product = CatalogServices.Products.GetProduct(productID)
        If p Is Nothing OrElse p.ImageFileSmall.Trim.Length < 1 Then Return String.Empty
        Return System.IO.Path.Combine(WebAppSettings.SiteStandardRoot, p.ImageFileSmall.Replace("\", "/"))
    End Function

    ''' <summary>
    ''' Reads the size of an image file given relative to the application's folder. A missing or
    ''' unreadable file gives 0 x 0.
    ''' </summary>
    Public Shared Function GetImageInformation(ByVal imageFile As String) As ImageInfo
        Dim result As New ImageInfo
        Try
            Dim fullPath As String = System.IO.Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, imageFile.Replace("\", "/").TrimStart("/"c))
            If System.IO.File.Exists(fullPath) Then
                Using img As System.Drawing.Image = System.Drawing.Image.FromFile(fullPath)
                    result.Width = img.Width
                    result.Height = img.Height
                End Using
            End If
        Catch ex As Exception
            result.Width = 0
            result.Height = 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Scales the image down, keeping its proportions, to fit within maxWidth x maxHeight. An image
    ''' that already fits keeps its size.
    ''' </summary>
    Public Shared Function GetProportionalImageDimensionsForImage(ByVal image As ImageInfo, ByVal maxWidth As Integer, ByVal maxHeight As Integer) As ImageInfo
        Dim result As ImageInfo = image
        If image.Width <= 0 OrElse image.Height <= 0 Then Return result
        Dim scale As Double = Math.Min(maxWidth / image.Width, maxHeight / image.Height)
        If scale < 1 Then
            result.Width = CInt(Math.Round(image.Width * scale))
            result.Height = CInt(Math.Round(image.Height * scale))
        End If
        Return result
    End Function

End Class
