' Stands in for the FMod modding library: Keen 1-3 levels and raw EGA graphics, as
' shared/FORMATS.md describes them.

Public Class VortLevel
    Public Width, Height As Integer
    Public Tiles, Sprites As UInt16(,)

    Public Sub New(Width As Integer, Height As Integer)
        Me.Width = Width
        Me.Height = Height
        ReDim Tiles(Width - 1, Height - 1)
        ReDim Sprites(Width - 1, Height - 1)
    End Sub

    Public Shared Function FromFile(FileName As String) As VortLevel
        Dim Data As Byte() = IO.File.ReadAllBytes(FileName)
        Dim Words = RlewExpand(ToWords(Data, 4, Data.Length - 4), 0, &HFEFE, BitConverter.ToInt32(Data, 0) \ 2)
        Dim Result As New VortLevel(Words(0), Words(1))
        For y = 0 To Result.Height - 1
            For x = 0 To Result.Width - 1
                Result.Tiles(x, y) = Words(16 + y * Result.Width + x)
                Result.Sprites(x, y) = Words(16 + Words(7) \ 2 + y * Result.Width + x)
            Next
        Next
        Return Result
    End Function

    ''' <summary>Writes the level: the expanded length, then its words, RLEW-compressed if Compress.</summary>
    Public Sub ToFile(FileName As String, Compress As Boolean)
        ' Each plane is padded to a multiple of 16 bytes; the 32-byte header is 16 words.
        Dim PlaneSize As Integer = ((Width * Height * 2 + 15) \ 16) * 16
        Dim Words(16 + PlaneSize - 1) As UInt16
        Words(0) = Width
        Words(1) = Height
        Words(2) = 2
        Words(7) = PlaneSize
        For y = 0 To Height - 1
            For x = 0 To Width - 1
                Words(16 + y * Width + x) = Tiles(x, y)
                Words(16 + PlaneSize \ 2 + y * Width + x) = Sprites(x, y)
            Next
        Next
        Using Writer As New IO.BinaryWriter(IO.File.Create(FileName))
            Writer.Write(Words.Length * 2)
            If Compress Then Words = RlewCompress(Words, &HFEFE).ToArray()
            For Each Word In Words
                Writer.Write(Word)
            Next
        End Using
    End Sub
End Class

Public Class VortGraphics
    Public Tiles As New List(Of SixteenColorBitmap)
    Public Sprites As New List(Of VortSprite)

    ''' <summary>Reads raw (uncompressed) EGAHEAD, EGALATCH and EGASPRIT files.</summary>
    Public Shared Function FromFiles(EgaHead As String, EgaLatch As String, EgaSprit As String) As VortGraphics
        Dim Head As Byte() = IO.File.ReadAllBytes(EgaHead)
        Dim Latch As Byte() = IO.File.ReadAllBytes(EgaLatch)
        Dim Sprit As Byte() = IO.File.ReadAllBytes(EgaSprit)
        Dim Result As New VortGraphics
        For n = 0 To BitConverter.ToUInt16(Head, 28) - 1
            Dim Start As Integer = BitConverter.ToInt32(Head, 30) + 32 * n
            Result.Tiles.Add(New SixteenColorBitmap(Planar(Latch, Start, BitConverter.ToInt32(Head, 0), 4, 2, 16)))
        Next
        For n = 0 To BitConverter.ToUInt16(Head, 40) - 1
            Dim Entry As Integer = BitConverter.ToInt32(Head, 12) + 128 * n
            Dim Start As Integer = BitConverter.ToInt32(Head, 42) + BitConverter.ToUInt16(Head, Entry + 6) * 16 + BitConverter.ToUInt16(Head, Entry + 4)
            Dim Pixels = Planar(Sprit, Start, BitConverter.ToInt32(Head, 4), 5, BitConverter.ToUInt16(Head, Entry), BitConverter.ToUInt16(Head, Entry + 2))
            Result.Sprites.Add(New VortSprite With {.Image = New MaskedSixteenColorBitmap(Pixels)})
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Reads a planar image: plane k, PlaneSize bytes after plane k-1, gives bit k of each pixel,
    ''' and the top bit of a byte is the leftmost of its 8 pixels.
    ''' </summary>
    Private Shared Function Planar(Data As Byte(), Start As Integer, PlaneSize As Integer, Planes As Integer, WidthBytes As Integer, Height As Integer) As Byte(,)
        Dim Result(WidthBytes * 8 - 1, Height - 1) As Byte
        For k = 0 To Planes - 1
            For y = 0 To Height - 1
                For x = 0 To WidthBytes * 8 - 1
                    If (Data(k * PlaneSize + Start + y * WidthBytes + x \ 8) >> (7 - x Mod 8) And 1) = 1 Then
                        Result(x, y) = Result(x, y) Or CByte(1 << k)
                    End If
                Next
            Next
        Next
        Return Result
    End Function
End Class

Public Class VortSprite
    Public Image As MaskedSixteenColorBitmap
End Class

''' <summary>An image of EGA palette indices.</summary>
Public Class SixteenColorBitmap
    Private Shared ReadOnly Palette As Integer() = {&H0, &HAA, &HAA00, &HAAAA, &HAA0000, &HAA00AA, &HAA5500, &HAAAAAA,
        &H555555, &H5555FF, &H55FF55, &H55FFFF, &HFF5555, &HFF55FF, &HFFFF55, &HFFFFFF}
    Protected Pixels As Byte(,)

    Public Sub New(Pixels As Byte(,))
        Me.Pixels = Pixels
    End Sub

    Public ReadOnly Property Width As Integer
        Get
            Return Pixels.GetLength(0)
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return Pixels.GetLength(1)
        End Get
    End Property

    ''' <summary>The pixel's red, green and blue.</summary>
    Public Function Color(X As Integer, Y As Integer) As Tuple(Of Integer, Integer, Integer)
        Dim RGB As Integer = Palette(Pixels(X, Y) And 15)
        Return Tuple.Create(RGB >> 16, RGB >> 8 And 255, RGB And 255)
    End Function
End Class

''' <summary>An EGA image whose fifth bit of each pixel is the mask: set means transparent.</summary>
Public Class MaskedSixteenColorBitmap
    Inherits SixteenColorBitmap

    Public Sub New(Pixels As Byte(,))
        MyBase.New(Pixels)
    End Sub

    Public Function Masked(X As Integer, Y As Integer) As Boolean
        Return (Pixels(X, Y) And 16) <> 0
    End Function
End Class
