' Stand-in for the outside SWF library's image add-on (namespace SWFScoutImgAddon), which can't
' be had here: only the members the program calls.
Namespace Global.SWFScoutImgAddon

    Public MustInherit Class ImageLoader
        Private movie As SWFScout.FlashMovie

        ' The images added next go into this movie.
        Public Sub ConnectToSWFLibrary(movie As SWFScout.FlashMovie)
            Me.movie = movie
        End Sub

        Public Sub DisconnectFromSWFLibrary()
            movie = Nothing
        End Sub

        ' Adds the picture to the connected movie and returns its id.
        Public Function AddImageFromFileNameEx(path As String) As Integer
            Using bmp As New System.Drawing.Bitmap(path)
                Dim argb As New List(Of Byte)
                For y = 0 To bmp.Height - 1
                    For x = 0 To bmp.Width - 1
                        Dim c = bmp.GetPixel(x, y), a As Integer = c.A
                        argb.AddRange({c.A, CByte(c.R * a \ 255), CByte(c.G * a \ 255), CByte(c.B * a \ 255)})
                    Next
                Next
                Return movie.AddBitmap(bmp.Width, bmp.Height, argb.ToArray())
            End Using
        End Function
    End Class

    Public Class ImageLoaderClass
        Inherits ImageLoader
    End Class
End Namespace
