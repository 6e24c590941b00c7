' Stands in for the Abiathar level editor, a whole program that is not rebuilt here: it holds
' only the ADEPS settings block and the hex tile that Tharify uses, and as Abiathar.exe it
' reports which files a real editor would open from an ADEPS file.

Public Class Main
    ' Hex digits 0-F, 3 pixels wide and 5 high, one bit a pixel, the top-left pixel in bit 14.
    Private Shared ReadOnly Glyphs As Integer() = {&H7B6F, &H2C97, &H73E7, &H73CF, &H5BC9, &H79CF, &H79EF, &H7249, &H7BEF, &H7BCF, &H7BED, &H6BAE, &H7927, &H6B6E, &H79E7, &H79E4}

    Public Shared Sub Main(Args As String())
        Dim Config As New Core.AbiatharFileConfig()
        Using Input As New IO.StreamReader(Args(0))
            Input.ReadLine()
            Input.ReadLine()
            Config.Load(Input)
        End Using
        Console.WriteLine("Maps: " & Config.MapFiles.GameMaps & ", " & Config.MapFiles.MapHead)
        With Config.GraphicsFiles
            Console.WriteLine("Tilesets: " & String.Join(", ", .UnmaskedBmp, .MaskedBmp, .InfoplaneBmp))
        End With
    End Sub

    ''' <summary>A 16x16 tile that shows Value as a hex number of Digits digits, black on white.</summary>
    Public Shared Function HexComposite(Digits As Integer, Value As Integer) As Drawing.Bitmap
        Dim Result As New Drawing.Bitmap(16, 16)
        Dim Text As String = Hex(Value).PadLeft(Digits, "0"c)
        Dim Scale As Integer = Math.Max(1, 16 \ Digits \ 4)
        For x = 0 To 15
            For y = 0 To 15
                Dim Digit As Integer = x \ (4 * Scale), GlyphX As Integer = (x Mod (4 * Scale)) \ Scale, GlyphY As Integer = (y - 3) \ Scale
                Dim Ink As Boolean = Digit < Text.Length AndAlso GlyphX < 3 AndAlso y >= 3 AndAlso GlyphY < 5 AndAlso
                    (Glyphs(Convert.ToInt32(Text(Digit), 16)) >> (14 - GlyphY * 3 - GlyphX) And 1) = 1
                Result.SetPixel(x, y, If(Ink, Drawing.Color.Black, Drawing.Color.White))
            Next
        Next
        Return Result
    End Function
End Class
