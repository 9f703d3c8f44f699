' Stand-in for the outside SWF-writing library (namespace SWFScout), which can't be had here:
' only the members the program calls, writing a real SWF file.

Public Enum SWFSystemCoord
    coordBottomLeft
End Enum

' The value is the SWF fill style it writes: a clipped bitmap fill.
Public Enum SWFFillImageMode
    imgFillImage = &H41
End Enum

Public MustInherit Class FlashMovie
    Private ReadOnly body As New SwfWriter
    Private ReadOnly fontSizes As New Dictionary(Of Integer, Integer)
    Private ReadOnly imageSizes As New Dictionary(Of Integer, Integer())
    Private stage(), shapeRect() As Integer
    Private stageHeight, frameRate, version, frames, lastId, maxDepth, fillImage, rectFill As Integer
    Private fillMode As SWFFillImageMode
    Private bottomLeft As Boolean

    Public Property Compressed As Boolean

    ' The library's registration call: the stand-in makes no key and checks none.
    Public Sub InitLibrary(name As String, key As String)
    End Sub

    ' The stage in pixels; a pixel is 20 twips.
    Public Sub BeginMovie(x As Integer, y As Integer, width As Integer, height As Integer, coordSystem As SWFSystemCoord, frameRate As Integer, version As Integer)
        stage = {x * 20, (x + width) * 20, y * 20, (y + height) * 20}
        stageHeight = height
        bottomLeft = coordSystem = SWFSystemCoord.coordBottomLeft
        Me.frameRate = frameRate
        Me.version = version
    End Sub

    Public Sub SetBackgroundColor(r As Integer, g As Integer, b As Integer)
        Dim t As New SwfWriter
        t.UI(r, 1) : t.UI(g, 1) : t.UI(b, 1)
        Tag(9, t)
    End Sub

    ' A DefineFont2 with no glyphs, so the player uses the device font.
    Public Function AddFont(name As String, size As Integer, bold As Boolean, italic As Boolean, ParamArray unused() As Object) As Integer
        Dim id = NextId(), t As New SwfWriter
        fontSizes(id) = size
        t.UI(id, 2) : t.Bits(0, 6) : t.Bits(CInt(italic), 1) : t.Bits(CInt(bold), 1) : t.UI(1, 1) ' Latin
        t.Str(name, True)
        t.UI(0, 2) : t.UI(2, 2) ' no glyphs; the code table starts after its offset
        Tag(48, t)
        Return id
    End Function

    ' A DefineEditText, read-only and not selectable.
    Public Function AddText(text As String, r As Integer, g As Integer, b As Integer, alpha As Integer, fontId As Integer, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer) As Integer
        Dim id = NextId(), t As New SwfWriter
        t.UI(id, 2) : t.Rect(Box(x1, y1, x2, y2))
        t.UI(&H8D, 1) : t.UI(&H10, 1) ' HasText, ReadOnly, HasTextColor, HasFont; NoSelect
        t.UI(fontId, 2) : t.UI(fontSizes(fontId) * 20, 2)
        t.UI(r, 1) : t.UI(g, 1) : t.UI(b, 1) : t.UI(alpha, 1)
        t.UI(0, 1) : t.Str(text) : t.UI(0, 1) ' no variable name, then the text
        Tag(37, t)
        Return id
    End Function

    ' A DefineBitsLossless2 of 32-bit ARGB pixels, premultiplied by alpha.
    Friend Function AddBitmap(width As Integer, height As Integer, argb As Byte()) As Integer
        Dim id = NextId(), t As New SwfWriter
        imageSizes(id) = {width, height}
        t.UI(id, 2) : t.UI(5, 1) : t.UI(width, 2) : t.UI(height, 2)
        t.Data.AddRange(SwfWriter.Zlib(argb))
        Tag(36, t)
        Return id
    End Function

    Public Function AddShape() As Integer
        Return NextId()
    End Function

    ' The rectangle takes the fill set before it.
    Public Sub SHAPE_Rectangle(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        shapeRect = Box(x1, y1, x2, y2)
        rectFill = If(fillImage > 0, 1, 0)
    End Sub

    Public Sub SHAPE_SetImageFill(imageId As Integer, mode As SWFFillImageMode)
        fillImage = imageId
        fillMode = mode
    End Sub

    Public Sub PlaceText(id As Integer, depth As Integer)
        Place(id, depth)
    End Sub

    ' Writes the shape begun by AddShape as a DefineShape3, then places it.
    Public Sub PlaceShape(id As Integer, depth As Integer)
        Dim t As New SwfWriter, r = shapeRect, size = imageSizes(fillImage), w = r(1) - r(0), h = r(3) - r(2)
        t.UI(id, 2) : t.Rect(r)
        t.UI(1, 1) : t.UI(fillMode, 1) : t.UI(fillImage, 2)
        ' The matrix scales the image to the rectangle and moves it to its top-left corner.
        Dim sx = CInt(w * 65536L \ size(0)), sy = CInt(h * 65536L \ size(1)), e = SwfWriter.Width(w, h)
        t.Bits(1, 1) : t.Fields(sx, sy) : t.Bits(0, 1) : t.Fields(r(0), r(2)) : t.Align()
        t.UI(0, 1) : t.Bits(1, 4) : t.Bits(0, 4) ' no line styles; one fill bit
        t.Bits(5, 6) : t.Fields(r(0), r(2)) : t.Bits(rectFill, 1) ' move to the corner, in that fill
        Dim edges = {w, 0, 0, h, -w, 0, 0, -h}
        For i = 0 To 6 Step 2
            t.Bits(&H3, 2) : t.Bits(e - 2, 4) : t.Bits(1, 1) : t.Bits(edges(i), e) : t.Bits(edges(i + 1), e)
        Next
        t.Bits(0, 6) : t.Align()
        Tag(32, t)
        Place(id, depth)
    End Sub

    ' A depth above every depth placed so far.
    Public ReadOnly Property CurrentMaxDepth As Integer
        Get
            Return maxDepth + 1
        End Get
    End Property

    Public Sub ShowFrame(count As Integer)
        For i = 1 To count
            Tag(1, New SwfWriter)
        Next
        frames += count
    End Sub

    Public Sub EndMovie()
        Tag(0, New SwfWriter)
    End Sub

    Public Sub SaveToFile(path As String)
        Dim h As New SwfWriter
        h.Rect(stage) : h.UI(frameRate << 8, 2) : h.UI(frames, 2)
        h.Data.AddRange(body.Data)
        Dim rest = h.Data.ToArray(), f As New SwfWriter
        f.Str(If(Compressed, "CWS", "FWS")) : f.UI(version, 1) : f.UI(rest.Length + 8, 4)
        f.Data.AddRange(If(Compressed, SwfWriter.Zlib(rest), rest))
        System.IO.File.WriteAllBytes(path, f.Data.ToArray())
    End Sub

    ' A PlaceObject2 with the character and an identity matrix.
    Private Sub Place(id As Integer, depth As Integer)
        Dim t As New SwfWriter
        t.UI(6, 1) : t.UI(depth, 2) : t.UI(id, 2) : t.UI(0, 1)
        Tag(26, t)
        maxDepth = Math.Max(maxDepth, depth)
    End Sub

    ' One counter gives the ids of fonts, texts, images and shapes.
    Private Function NextId() As Integer
        lastId += 1
        Return lastId
    End Function

    ' A box in twips, from the edges in the movie's coordinates.
    Private Function Box(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer) As Integer()
        If bottomLeft Then y1 = stageHeight - y1 : y2 = stageHeight - y2
        Return {Math.Min(x1, x2) * 20, Math.Max(x1, x2) * 20, Math.Min(y1, y2) * 20, Math.Max(y1, y2) * 20}
    End Function

    Private Sub Tag(code As Integer, content As SwfWriter)
        Dim n = content.Data.Count
        If n < 63 Then
            body.UI(code << 6 Or n, 2)
        Else
            body.UI(code << 6 Or 63, 2) : body.UI(n, 4)
        End If
        body.Data.AddRange(content.Data)
    End Sub
End Class

Public Class FlashMovieClass
    Inherits FlashMovie
End Class

' Bytes and bit fields as SWF writes them.
Friend Class SwfWriter
    Public ReadOnly Data As New List(Of Byte)
    Private acc, used As Integer

    ' The low n bits of v, highest first.
    Public Sub Bits(v As Integer, n As Integer)
        For i = n - 1 To 0 Step -1
            acc = acc << 1 Or (v >> i And 1)
            used += 1
            If used = 8 Then Data.Add(CByte(acc)) : acc = 0 : used = 0
        Next
    End Sub

    Public Sub Align()
        If used > 0 Then Bits(0, 8 - used)
    End Sub

    ' An unsigned little-endian integer of the given byte count.
    Public Sub UI(v As Long, count As Integer)
        For i = 0 To count - 1
            Bits(CInt(v >> 8 * i And 255), 8)
        Next
    End Sub

    ' A string's UTF-8 bytes, after their count where the field is counted.
    Public Sub Str(s As String, Optional counted As Boolean = False)
        Dim b = System.Text.Encoding.UTF8.GetBytes(s)
        If counted Then UI(b.Length, 1)
        For Each x In b
            UI(x, 1)
        Next
    End Sub

    ' Signed values after the bit count that holds them all.
    Public Sub Fields(ParamArray values() As Integer)
        Dim n = Width(values)
        Bits(n, 5)
        For Each v In values
            Bits(v, n)
        Next
    End Sub

    ' A RECT, which ends on a whole byte.
    Public Sub Rect(r As Integer())
        Fields(r) : Align()
    End Sub

    ' The bits a signed field needs to hold every value.
    Public Shared Function Width(ParamArray values() As Integer) As Integer
        Dim n = 1
        For Each v In values
            While v >= 1 << n - 1 OrElse v < -(1 << n - 1)
                n += 1
            End While
        Next
        Return n
    End Function

    ' zlib data: a 2-byte header, deflate, then the Adler-32 of the data.
    Public Shared Function Zlib(data As Byte()) As Byte()
        Dim ms As New System.IO.MemoryStream
        ms.WriteByte(&H78) : ms.WriteByte(&H9C)
        Using d As New System.IO.Compression.DeflateStream(ms, System.IO.Compression.CompressionMode.Compress, True)
            d.Write(data, 0, data.Length)
        End Using
        Dim a = 1, b = 0
        For Each x In data
            a = (a + x) Mod 65521
            b = (b + a) Mod 65521
        Next
        For Each x In {b >> 8, b, a >> 8, a}
            ms.WriteByte(CByte(x And 255))
        Next
        Return ms.ToArray()
    End Function
End Class
