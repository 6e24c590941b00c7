''' <summary>Runs the built Tharify.exe under mono in a folder of input files that it writes.</summary>
Module Tool
    Const TileCount As Integer = 26, SpriteCount As Integer = 101

    ''' <summary>A fresh folder that holds Tharify.exe and the stand-in assemblies.</summary>
    Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        For Each Name In {"Tharify.exe", "FMod.dll", "Abiathar.exe"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name), Path.Combine(Folder, Name))
        Next
        Return Folder
    End Function

    ''' <summary>What the tool printed, run with its standard input closed.</summary>
    Function Run(Folder As String, Arguments As String) As String
        Dim Info As New ProcessStartInfo("mono", "Tharify.exe " & Arguments) With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        Using Child As Process = Process.Start(Info)
            Child.StandardInput.Close()
            Dim Output As String = Child.StandardOutput.ReadToEnd()
            Child.WaitForExit()
            Return Output
        End Using
    End Function

    ''' <summary>Raw EGA files: 26 tiles, then 101 sprites of 8x1 pixels, enough for every key in SpriteCK1.</summary>
    Sub WriteEga(Folder As String, Head As String, Latch As String, Sprit As String)
        Using Writer As New BinaryWriter(File.Create(Path.Combine(Folder, Head)))
            Writer.Write(TileCount * 32)
            Writer.Write(SpriteCount)
            Writer.Write(48)
            Writer.Write(48)
            Writer.Write(New Byte(11) {})
            For Each Count In {TileCount, 0, SpriteCount}
                Writer.Write(CShort(Count))
                Writer.Write(0)
            Next
            Writer.Write(CShort(0))
            For n = 0 To SpriteCount - 1
                For Each Field In {1, 1, n Mod 16, n \ 16}
                    Writer.Write(CShort(Field))
                Next
                Writer.Write(New Byte(119) {})
            Next
        End Using
        File.WriteAllBytes(Path.Combine(Folder, Latch), Pattern(4 * TileCount * 32))
        File.WriteAllBytes(Path.Combine(Folder, Sprit), Pattern(5 * SpriteCount))
    End Sub

    Private Function Pattern(Length As Integer) As Byte()
        Return Enumerable.Range(0, Length).Select(Function(i) CByte(i * 37 Mod 256)).ToArray()
    End Function

    ''' <summary>
    ''' A 6x5 level whose tile at (x, y) is x + 6y: tile 14 at (2, 2). Sprites: 1 and 255 at (0, 1)
    ''' and (1, 1); &amp;H02FE at (3, 2), offsets (-2, +2) that point to (1, 4); &amp;H0505 at
    ''' (5, 4), which points outside.
    ''' </summary>
    Sub WriteLevel(Folder As String, Name As String)
        Dim Level As New VortLevel(6, 5)
        For y = 0 To Level.Height - 1
            For x = 0 To Level.Width - 1
                Level.Tiles(x, y) = x + Level.Width * y
            Next
        Next
        Level.Sprites(0, 1) = 1
        Level.Sprites(1, 1) = 255
        Level.Sprites(3, 2) = &H2FE
        Level.Sprites(5, 4) = &H505
        Level.ToFile(Path.Combine(Folder, Name), True)
    End Sub

    ''' <summary>The EGA files and LEVEL01 and LEVEL80 for extension CK1.</summary>
    Function GameFolder() As String
        Dim Folder As String = NewFolder()
        WriteEga(Folder, "EGAHEAD.CK1", "EGALATCH.CK1", "EGASPRIT.CK1")
        WriteLevel(Folder, "LEVEL01.CK1")
        WriteLevel(Folder, "LEVEL80.CK1")
        Return Folder
    End Function
End Module
