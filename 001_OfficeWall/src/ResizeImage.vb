Imports System.Drawing

Public Class ResizeImage

    ''' <summary>
    ''' Writes the image at source to target, no larger than size and in the source's format;
    ''' keepProportions keeps its width to height ratio.
    ''' </summary>
    Public Shared Sub Resize(source As String, target As String, size As Size, keepProportions As Boolean)
        Using img As Image = Image.FromFile(source)
            Dim width As Integer = Math.Min(size.Width, img.Width)
            Dim height As Integer = Math.Min(size.Height, img.Height)
            If keepProportions Then
                Dim scale As Double = Math.Min(1.0, Math.Min(size.Width / img.Width, size.Height / img.Height))
                width = Math.Max(1, CInt(img.Width * scale))
                height = Math.Max(1, CInt(img.Height * scale))
            End If
            Using resized As New Bitmap(img, width, height)
                resized.Save(target, img.RawFormat)
            End Using
        End Using
    End Sub

End Class
