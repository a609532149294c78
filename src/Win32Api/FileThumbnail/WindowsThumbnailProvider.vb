Imports System.Drawing

Namespace Win32Api.FileThumbnail
    ''' <summary>
    ''' Gives a file's thumbnail: an image file's own picture, any other file's associated icon,
    ''' shrunk to fit the size with its aspect ratio kept (ThumbnailOptions.None).
    ''' </summary>
    Public NotInheritable Class WindowsThumbnailProvider

        Public Shared Function GetThumbnail(fileName As String, width As Integer, height As Integer, options As ThumbnailOptions) As Bitmap
            Dim picture As Image
            Try
                picture = Image.FromFile(fileName)
            Catch ex As Exception
                ' Not an image: the icon the desktop associates with the file.
                Using ico = Icon.ExtractAssociatedIcon(fileName)
                    picture = ico.ToBitmap()
                End Using
            End Try

            Using picture
                Dim scale = Math.Min(1.0R, Math.Min(width / picture.Width, height / picture.Height))
                Dim thumb As New Bitmap(Math.Max(1, CInt(picture.Width * scale)), Math.Max(1, CInt(picture.Height * scale)))
                Using g = Graphics.FromImage(thumb)
                    g.DrawImage(picture, 0, 0, thumb.Width, thumb.Height)
                End Using
                Return thumb
            End Using
        End Function

    End Class
End Namespace
