Public Class Form1Test
    ' The SWF's bytes after its header, and where the reader stands in them.
    Private data As Byte(), pos, bit As Integer

    <Fact>
    Public Sub LoadingForm1WritesTheSampleMovie()
        File.Delete("PNGtoSWFSample.swf")
        Using form As New WindowsApplication1.Form1()
            form.Show()
        End Using
        Dim swf = File.ReadAllBytes("PNGtoSWFSample.swf")
        Assert.Equal("CWS", Text.Encoding.ASCII.GetString(swf, 0, 3))
        Assert.Equal(6, swf(3))
        data = Inflate(swf, 8)
        Assert.Equal(BitConverter.ToInt32(swf, 4) - 8, data.Length)
        Assert.Equal({0, 640 * 20, 0, 480 * 20}, Rect())
        Assert.Equal(12 << 8, U(2))
        Assert.Equal(1, U(2))

        Dim tags As New List(Of Integer()), code As Integer
        Do
            Dim h = U(2), length = h And 63
            code = h >> 6
            If length = 63 Then length = U(4)
            tags.Add({code, pos, length})
            pos += length
        Loop Until code = 0
        Dim at = Function(c As Integer) tags.Where(Function(t) t(0) = c).ToList()

        ' The text's box, given from the bottom-left corner, stands 480 - 200 to 480 - 130 from the top.
        Dim edit = at(37).Single()
        pos = edit(1)
        Dim textId = U(2)
        Assert.Equal({50 * 20, 380 * 20, 280 * 20, 350 * 20}, Rect())
        Assert.Contains("PNG with transparency Sample", Text.Encoding.UTF8.GetString(data, edit(1), edit(2)))

        Dim bitmap = at(36).Single()
        pos = bitmap(1)
        Dim bitmapId = U(2)
        Assert.Equal({5, 188, 170}, {U(1), U(2), U(2)})
        Dim argb = Inflate(data, pos)
        Assert.Equal(188 * 170 * 4, argb.Length)
        Assert.Contains(argb.Where(Function(b, i) i Mod 4 = 0), Function(alpha) alpha < 255)

        pos = at(32).Single()(1)
        Dim shapeId = U(2)
        Assert.Equal({0, 188 * 20, 310 * 20, 480 * 20}, Rect())
        Assert.Equal({1, &H41, bitmapId}, {U(1), U(1), U(2)})
        ' Past the matrix and the style counts, the rectangle's fill.
        Bits(1) : Bits(Bits(5) * 2) : Bits(1) : Bits(Bits(5) * 2) : Bits((8 - bit) Mod 8)
        Bits(22) : Bits(Bits(5) * 2)
        Assert.Equal(1, Bits(1))

        ' PlaceObject2: flags, depth, character.
        Dim placed = at(26).Select(Function(t) BitConverter.ToInt32(data, t(1) + 1))
        Assert.Equal({textId, shapeId}, placed.Select(Function(p) p >> 16))
        Assert.Equal(2, placed.Select(Function(p) p And &HFFFF).Distinct().Count())
    End Sub

    ' zlib data from the offset on: its 2-byte header, then deflate.
    Private Shared Function Inflate(bytes As Byte(), offset As Integer) As Byte()
        Using z As New Compression.DeflateStream(New MemoryStream(bytes, offset + 2, bytes.Length - offset - 2), Compression.CompressionMode.Decompress), result As New MemoryStream
            z.CopyTo(result)
            Return result.ToArray()
        End Using
    End Function

    ' An unsigned field of n bits, highest first.
    Private Function Bits(n As Integer) As Integer
        Dim v = 0
        For i = 1 To n
            v = v << 1 Or (data(pos) >> 7 - bit And 1)
            bit += 1
            If bit = 8 Then bit = 0 : pos += 1
        Next
        Return v
    End Function

    ' A little-endian integer of the given byte count.
    Private Function U(count As Integer) As Integer
        Dim v = 0
        For i = 0 To count - 1
            v = v Or CInt(data(pos + i)) << 8 * i
        Next
        pos += count
        Return v
    End Function

    ' A RECT, which ends on a whole byte.
    Private Function Rect() As Integer()
        Dim n = Bits(5), r = {Bits(n), Bits(n), Bits(n), Bits(n)}
        If bit > 0 Then bit = 0 : pos += 1
        Return r
    End Function
End Class
