' Builds a 640 by 480 compressed Flash movie on form load, with a white background, a caption and
' a rectangle filled with a PNG image, then saves its single frame to a file.
Option Explicit On 
Imports SWFScout
Imports SWFScoutImgAddon

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim movieWidth As Integer = 640
        Dim movieHeight As Integer = 480
        Dim FlashMovie As FlashMovie
        FlashMovie = New FlashMovieClass()
        Dim imgLoader As ImageLoader
        imgLoader = New ImageLoaderClass()
        FlashMovie.InitLibrary("demo", "demo")
        FlashMovie.BeginMovie(0, 0, movieWidth, movieHeight, SWFSystemCoord.coordBottomLeft, 12, 6)
        FlashMovie.Compressed = True
        FlashMovie.SetBackgroundColor(255, 255, 255)
        Dim fontIndex As Integer
        fontIndex = FlashMovie.AddFont("Arial", 12, True, False, False, False, 0)

        Dim textindex As Integer
        textindex = FlashMovie.AddText("PNG with transparency Sample", 0, 0, 0, 255, fontIndex, 50, 130, 380, 200)
        FlashMovie.PlaceText(textindex, FlashMovie.CurrentMaxDepth)

        ' The loader is connected to this movie before the PNG is added, so the returned index can
        ' be used by the shape fill below, and it is disconnected once loading is done.
        imgLoader.ConnectToSWFLibrary(FlashMovie)


        Dim ImageIndex As Integer
        ImageIndex = imgLoader.AddImageFromFileNameEx("TransparentPNG.png")
        imgLoader.DisconnectFromSWFLibrary()


        Dim ShapeIndex As Integer
        ShapeIndex = FlashMovie.AddShape()
        ' The fill is set first, so the rectangle drawn next takes it.
        FlashMovie.SHAPE_SetImageFill(ImageIndex, SWFFillImageMode.imgFillImage)
        FlashMovie.SHAPE_Rectangle(0, 0, 188, 170)
        FlashMovie.PlaceShape(ShapeIndex, FlashMovie.CurrentMaxDepth)
        FlashMovie.ShowFrame(1)

        ' The movie is ended only after its one frame is shown, and then saved.
        FlashMovie.EndMovie()
        FlashMovie.SaveToFile("PNGtoSWFSample.swf")
    End Sub
End Class
