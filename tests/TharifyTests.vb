''' <summary>
''' Runs Tharify.exe end to end: each test fills a temporary folder with hand-built EGA and level
''' files using the Tool helpers, runs the program there as a child process, and checks what it
''' printed or wrote. Galaxy output is read back with GalaxyLevels.FromFiles and Vorticons output
''' with VortLevel.FromFile. Where both directions are tested, /thar runs first, because /vort is
''' given the ADEPS file that /thar wrote.
''' </summary>
Public Class TharifyTests
    ''' <summary>
    ''' Reads the output expecting the Carmack layer and no tileinfo file, so a GAMEMAPS written
    ''' without Carmack compression would not decode here.
    ''' </summary>
    Private Shared Function Maps(Folder As String, Ext As String) As GalaxyLevels
        Return GalaxyLevels.FromFiles(Path.Combine(Folder, "GAMEMAPS." & Ext), Path.Combine(Folder, "MAPHEAD." & Ext), Nothing, True)
    End Function

    Private Shared Function ImageSize(Folder As String, Name As String) As Size
        Using Picture As Image = Image.FromFile(Path.Combine(Folder, Name))
            Return Picture.Size
        End Using
    End Function

    <Fact>
    Public Sub TharConvertsLevelsAndDrawsTilesets()
        Dim Folder As String = GameFolder()
        Run(Folder, "/thar /ext CK1 /adeps K1.ABA")
        Dim Levels As GalaxyLevels = Maps(Folder, "CK1")
        Assert.Equal("Level 1", Levels.Levels(1).Name)
        Assert.Equal("World Map", Levels.Levels(80).Name)
        ' Tile 14 is row 1, column 1 of 13; in rows of 18 it is 19.
        Assert.Equal(19, CInt(Levels.Levels(1).Foreground(2, 2)))
        ' WriteLevel's &H02FE at (3, 2) carries offsets (-2, +2), which reach (1, 4), and the
        ' converted level is expected to store that target as x*256 + y.
        Assert.Equal(1 * 256 + 4, CInt(Levels.Levels(1).Infoplane(3, 2)))
        ' &H505 points outside the 6x5 map, so it must stay as written.
        Assert.Equal(&H505, CInt(Levels.Levels(1).Infoplane(5, 4)))
        Assert.Equal(&H2FE, CInt(Levels.Levels(80).Infoplane(3, 2)))
        ' Each tileset is 288 = 18 tiles of 16 pixels wide, and heights of 16, 32 and 240 mean 1,
        ' 2 and 15 rows.
        Assert.Equal(New Size(288, 16), ImageSize(Folder, "TCK1BACK.BMP"))
        Assert.Equal(New Size(288, 32), ImageSize(Folder, "TCK1FORE.BMP"))
        Assert.Equal(New Size(288, 240), ImageSize(Folder, "TCK1INFO.BMP"))
        Dim Adeps As String() = File.ReadAllLines(Path.Combine(Folder, "K1.ABA"))
        Assert.Equal({"VERSION v2.3.2", "Core"}, Adeps.Take(2))
        Assert.Contains(Adeps, Function(Line) Line.Contains("GAMEMAPS.CK1"))
    End Sub

    <Fact>
    Public Sub TharUsesNamedEgaFilesWithoutSpriteData()
        Dim Folder As String = NewFolder()
        WriteEga(Folder, "H.EGA", "L.EGA", "S.EGA")
        Dim Output As String = Run(Folder, "/thar /ext CK4 /ega H.EGA L.EGA S.EGA /adeps K4.ABA")
        Assert.Contains("not applicable", Output)
        Assert.True(File.Exists(Path.Combine(Folder, "TCK4FORE.BMP")))
        Assert.False(File.Exists(Path.Combine(Folder, "TCK4INFO.BMP")))
    End Sub

    <Fact>
    Public Sub LevelsOnlyCopiesValuesUnchanged()
        Dim Folder As String = NewFolder()
        WriteLevel(Folder, "LEVEL01.CK1")
        Assert.Contains("Done.", Run(Folder, "/thar /ext CK1 /levelsonly"))
        Dim Level As GalaxyLevel = Maps(Folder, "CK1").Levels(1)
        ' 14 = 2 + 6*2 is the raw tile rather than the 19 a full /thar run gives, and &H2FE is not
        ' rewritten to a target.
        Assert.Equal(14, CInt(Level.Foreground(2, 2)))
        Assert.Equal(&H2FE, CInt(Level.Infoplane(3, 2)))
        Assert.Empty(Directory.GetFiles(Folder, "*.BMP"))
        Assert.Empty(Directory.GetFiles(Folder, "*.ABA"))
    End Sub

    <Fact>
    Public Sub VortWritesTheLevelsBack()
        Dim Folder As String = GameFolder()
        ' A raw world map value whose two bytes fall inside the map must also come back as it was.
        Dim World As VortLevel = VortLevel.FromFile(Path.Combine(Folder, "LEVEL80.CK1"))
        ' &H102 has the bytes 1 and 2, which name a spot inside the 6x5 map.
        World.Sprites(0, 0) = &H102
        World.ToFile(Path.Combine(Folder, "LEVEL80.CK1"), True)
        Run(Folder, "/thar /ext CK1 /adeps K1.ABA")
        ' Read after /thar, including the edited world map, then deleted so that /vort must
        ' recreate them.
        Dim Originals = {"LEVEL01.CK1", "LEVEL80.CK1"}.ToDictionary(Function(Name) Name, Function(Name) VortLevel.FromFile(Path.Combine(Folder, Name)))
        For Each Name In Originals.Keys
            File.Delete(Path.Combine(Folder, Name))
        Next
        Run(Folder, "/vort /adeps K1.ABA /ext CK1")
        For Each Original In Originals
            Dim Back As VortLevel = VortLevel.FromFile(Path.Combine(Folder, Original.Key))
            ' /thar changed level 1's values, so equality here shows that /vort undoes those
            ' changes.
            Assert.Equal(Original.Value.Tiles, Back.Tiles)
            Assert.Equal(Original.Value.Sprites, Back.Sprites)
        Next
    End Sub

    <Fact>
    Public Sub SavedConfigRunsBothWays()
        Dim Folder As String = GameFolder()
        Run(Folder, "/thar /ext CK1 /adeps K1.ABA /saveconf ""k 1.cfg""")
        File.Delete(Path.Combine(Folder, "GAMEMAPS.CK1"))
        Run(Folder, "/thar /conf ""k 1.cfg""")
        Assert.True(File.Exists(Path.Combine(Folder, "GAMEMAPS.CK1")))
        File.Delete(Path.Combine(Folder, "LEVEL01.CK1"))
        ' Given only the config path and no mode switch, the run must recreate LEVEL01, which is
        ' the /vort direction.
        Run(Folder, """k 1.cfg""")
        Assert.True(File.Exists(Path.Combine(Folder, "LEVEL01.CK1")))
    End Sub

    <Fact>
    Public Sub MistakesAreReportedAndNothingIsWritten()
        Dim Folder As String = NewFolder()
        Dim Cases As New Dictionary(Of String, String) From {
            {"", "Invalid parameters."},
            {"/thar /ega H L S /adeps K.ABA", "No level extension specified!"},
            {"/thar /adeps K.ABA", "No EGA files specified!"},
            {"/thar /ext CK1", "No ADEPS name specified!"},
            {"/vort /ext CK1", "No ADEPS name specified!"},
            {"/thar /ega H L S /ext CK1", "/ext must be specified before /ega"},
            {"/thar /conf k.cfg /ext CK1", "/ext cannot be used with /conf"},
            {"/thar /conf k.cfg /ega H L S", "/ega cannot be used with /conf"},
            {"/thar /conf k.cfg /adeps K.ABA", "/adeps cannot be used with /conf"},
            {"/thar /bogus", "Unknown option /bogus"}}
        For Each Mistake In Cases
            Assert.Contains(Mistake.Value, Run(Folder, Mistake.Key))
        Next
        ' The three files are the ones NewFolder copied, so no mistake may leave an ADEPS, config
        ' or map file behind.
        Assert.Equal(3, Directory.GetFiles(Folder).Length)
    End Sub
End Class
