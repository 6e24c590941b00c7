' Converts Commander Keen levels and graphics between the Vorticons layout and Galaxy-format
' levels plus an Abiathar ADEPS project file, in either direction, as chosen by the command line.
' Main parses the options into a TharifyConfig, optionally loads and saves it, validates it, then
' hands it to Tharify or Detharify. Tharify builds three tileset bitmaps, remaps each level's tile
' numbers from 13-wide to 18-wide rows, and turns relative sprite offsets into absolute map
' coordinates; Detharify reverses both mappings. ErrorAbort and SpewHelp end the process after a
' key press, so no code after a call to them runs.
Imports System.IO
Imports FMod
Imports Abiathar
Imports Abiathar.Core

Module Main

    Public Sub Main()
        Console.WriteLine("Tharify v1.0 by Norvara - Keen Day 2015")
        Try

            If My.Application.CommandLineArgs.Count > 0 Then
                If My.Application.CommandLineArgs.Count = 1 AndAlso System.IO.File.Exists(My.Application.CommandLineArgs(0)) Then
                    Dim p As Process = Process.Start("Tharify.exe", "/vort /conf """ & My.Application.CommandLineArgs(0) & """")
                    p.WaitForExit()
                    End
                End If

                If My.Application.CommandLineArgs(0) = "/thar" Then
                    Dim i As Integer = 1
                    Dim Command As String
                    Dim SaveConf As String = ""
                    Dim LoadConf As String = ""
                    Dim Result As New TharifyConfig()
                    ' Options that take values read the arguments after them and skip them by
                    ' advancing i. A missing value indexes past the end of the argument
                    ' collection, and the Catch blocks below turn that into the help message.
                    While i < My.Application.CommandLineArgs.Count
                        Command = My.Application.CommandLineArgs(i)
                        Select Case Command
                            Case "/saveconf"
                                SaveConf = My.Application.CommandLineArgs(i + 1)
                                i += 1
                            Case "/conf"
                                LoadConf = My.Application.CommandLineArgs(i + 1)
                                i += 1
                            Case "/ega"
                                ' These /conf checks only see options parsed so far, so "/ega ...
                                ' /conf x" gets through while "/conf x /ega ..." aborts.
                                If LoadConf <> "" Then ErrorAbort("/ega cannot be used with /conf")
                                Result.EgaHead = My.Application.CommandLineArgs(i + 1)
                                Result.EgaLatch = My.Application.CommandLineArgs(i + 2)
                                Result.EgaSprit = My.Application.CommandLineArgs(i + 3)
                                i += 3
                            Case "/ext"
                                If LoadConf <> "" Then ErrorAbort("/ext cannot be used with /conf")
                                ' /ext overwrites all three EGA names, so it has to come before
                                ' /ega. For example, "/ext ck1" sets LevelExt "CK1" and
                                ' EGAHEAD.CK1, EGALATCH.CK1 and EGASPRIT.CK1.
                                If Result.EgaHead <> "" Then ErrorAbort("/ext must be specified before /ega")
                                Dim Ext As String = UCase(My.Application.CommandLineArgs(i + 1))
                                Result.LevelExt = Ext
                                Result.EgaHead = "EGAHEAD." & Ext
                                Result.EgaLatch = "EGALATCH." & Ext
                                Result.EgaSprit = "EGASPRIT." & Ext
                                i += 1
                            Case "/adeps"
                                If LoadConf <> "" Then ErrorAbort("/adeps cannot be used with /conf")
                                Result.AdepsFile = My.Application.CommandLineArgs(i + 1)
                                i += 1
                            Case "/levelsonly"
                                Result.LevelsOnly = True
                            Case Else
                                ErrorAbort("Unknown option " & Command)
                        End Select
                        i += 1
                    End While

                    ' The config file is loaded only after every option has been read, so the
                    ' checks below test whatever state Load leaves behind.
                    If LoadConf <> "" Then Result.Load(LoadConf)

                    ' With /levelsonly, the EGA files and the ADEPS name may be left out, but a
                    ' level extension is still required.
                    If (Result.EgaHead = "" Or Result.EgaLatch = "" Or Result.EgaSprit = "") And Result.LevelsOnly = False Then
                        ErrorAbort("No EGA files specified! Use ""/ega <HEAD> <LATCH> <SPRIT>"" or ""/ext <fileext>""")
                    ElseIf Result.LevelExt = "" Then
                        ErrorAbort("No level extension specified! Use ""/ext <extension>""")
                    ElseIf Result.AdepsFile = "" And Result.LevelsOnly = False Then
                        ErrorAbort("No ADEPS name specified! Use ""/adeps <filename>""")
                    End If

                    If SaveConf <> "" Then Result.Save(SaveConf)

                    Console.WriteLine("Parameters OK. Tharifying:")
                    Tharify(Result)
                ElseIf My.Application.CommandLineArgs(0) = "/vort" Then
                    Dim i As Integer = 1
                    Dim Command As String
                    Dim LoadConf As String = ""
                    Dim Result As New TharifyConfig()
                    Dim SaveConf As String = ""
                    While i < My.Application.CommandLineArgs.Count
                        Command = My.Application.CommandLineArgs(i)
                        Select Case Command
                            Case "/conf"
                                LoadConf = My.Application.CommandLineArgs(i + 1)
                                i += 1
                            Case "/adeps"
                                Result.AdepsFile = My.Application.CommandLineArgs(i + 1)
                                i += 1
                            Case "/ext"
                                ' Unlike the /thar branch, the extension is kept as typed, and
                                ' Detharify uses it verbatim in the output level names.
                                Result.LevelExt = My.Application.CommandLineArgs(i + 1)
                                i += 1
                            Case "/saveconf"
                                ' When /saveconf follows /conf it takes no value and means "write
                                ' back to the loaded file". For example, "/vort /conf a.cfg
                                ' /saveconf" saves to a.cfg. If /saveconf comes first, the next
                                ' argument is its file name.
                                If LoadConf = "" Then
                                    SaveConf = My.Application.CommandLineArgs(i + 1)
                                    i += 1
                                Else
                                    SaveConf = "*"
                                End If
                            Case "/levelsonly"
                                Result.LevelsOnly = True
                        End Select
                        i += 1
                    End While

                    If LoadConf <> "" Then Result.Load(LoadConf)

                    If Result.AdepsFile = "" Then
                        ErrorAbort("No ADEPS name specified! Use ""/adeps <filename>""")
                    ElseIf Result.LevelExt = "" Then
                        ErrorAbort("No level extension specified! Use ""/ext <extension>""")
                    End If

                    If SaveConf <> "" Then Result.Save(IIf(SaveConf = "*", LoadConf, SaveConf))

                    Console.WriteLine("Parameters OK. Detharifying:")
                    Detharify(Result)
                Else
                    SpewHelp()
                End If

                ' Only reached if the conversion returns. A full Tharify run ends the process
                ' itself, so this prompt appears after Detharify or after a /levelsonly Tharify.
                ErrorAbort("Done.")

            Else
                SpewHelp()
            End If
        Catch IOOR As IndexOutOfRangeException
            SpewHelp()
        Catch AOOR As ArgumentOutOfRangeException
            SpewHelp()
        Catch Ex As Exception
            ' Any other failure prints its type, message and stack trace and waits for a key. Main
            ' then returns normally instead of calling End.
            Console.WriteLine(Ex.GetType().Name & ": " & Ex.Message)
            Console.WriteLine(Ex.StackTrace)
            Console.ReadKey(True)
        End Try
    End Sub

    ''' <summary>
    ''' End stops the process right away, so every caller can treat this call as not returning.
    ''' </summary>
    Public Sub SpewHelp()
        Console.WriteLine("Invalid parameters. Press any key to exit.")
        Console.ReadKey(True)
        End
    End Sub

    Public Sub ErrorAbort(ErrorText As String)
        Console.WriteLine(ErrorText)
        Console.WriteLine("Press any key to exit.")
        Console.ReadKey(True)
        End
    End Sub

    ''' <summary>
    ''' Builds the background, foreground and infoplane bitmaps from the EGA files, converts every
    ''' LEVEL##.&lt;ext&gt; file in the current directory, writes GAMEMAPS/MAPHEAD, and finally
    ''' writes the ADEPS file that points Abiathar at all of them. With LevelsOnly set, only the
    ''' level files are produced.
    ''' </summary>
    Public Sub Tharify(Settings As TharifyConfig)
        Dim VortLevelExt As String = Settings.LevelExt

        Dim Levels As GalaxyLevels
        Dim Graphics As VortGraphics = Nothing

        If Settings.LevelsOnly = False Then
            Console.Write("Extracting Vorticons graphics... ")
            Graphics = VortGraphics.FromFiles(Settings.EgaHead, Settings.EgaLatch, Settings.EgaSprit)
            Console.WriteLine("OK.")
        End If

        Dim cfg As New AbiatharFileConfig() With {.MapType = "Carmack"}

        ' All output names come from the extension. With CK1 they are GAMEMAPS.CK1, MAPHEAD.CK1,
        ' TCK1BACK.BMP, TCK1FORE.BMP and TCK1INFO.BMP.
        cfg.MapFiles = New AbiatharFileConfig.MapFileConfig With {.GameMaps = "GAMEMAPS." & VortLevelExt, .MapHead = "MAPHEAD." & VortLevelExt}
        cfg.TileInfoLoader = New AbiatharFileConfig.TileinfoUsageConfig With {.UseTileinfo = False}
        cfg.GraphicsFiles = New AbiatharFileConfig.GraphFileConfig With {.UseBitmap = True, .UnmaskedBmp = "T" & UCase(VortLevelExt) & "BACK.BMP", .MaskedBmp = "T" & UCase(VortLevelExt) & "FORE.BMP", .InfoplaneBmp = "T" & UCase(VortLevelExt) & "INFO.BMP"}
        ' The foreground sheet keeps the Vorticons rows of 13 tiles but widens each to 18 slots.
        ' With 650 tiles that gives 50 rows and 900 foreground tiles. Tiles left over after the
        ' last full row of 13 are dropped by the integer division.
        If Graphics IsNot Nothing Then cfg.EgaSettings = New AbiatharFileConfig.GraphSettings With {.BackTileCount = 2, .ForeTileCount = ((Graphics.Tiles.Count \ 13) * 18)}
        cfg.MapEdgeTile = 144

        If Settings.LevelsOnly = False Then
            Console.Write("Assembling background tileset... ")
            ' The 288-pixel-wide background sheet holds two real tiles, Vorticons tile 0 and the
            ' NotALink resource image. Slots 2 to 17 are painted black, which matches
            ' BackTileCount = 2.
            Dim UnmaskedBmp As New Bitmap(288, 16)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(UnmaskedBmp)
                g.DrawImage(Bitmap16ToImage(Graphics.Tiles(0)), 0, 0)
                g.DrawImage(My.Resources.NotALink, 16, 0)
                g.FillRectangle(Brushes.Black, 32, 0, 256, 16)
            End Using
            UnmaskedBmp.Save(cfg.GraphicsFiles.UnmaskedBmp)
            Console.WriteLine("OK.")

            Console.Write("Assembling foreground tileset... ")
            ' Tile t goes to row t \ 13, column t Mod 13. This is the same layout the level remap
            ' below assumes when it computes (t \ 13) * 18 + t Mod 13.
            Dim MaskedBmp As New Bitmap(288, (Graphics.Tiles.Count \ 13) * 16)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(MaskedBmp)
                For r = 1 To Graphics.Tiles.Count \ 13
                    For i = 1 To 13
                        g.DrawImage(Bitmap16ToImage(Graphics.Tiles((r - 1) * 13 + i - 1)), (i - 1) * 16, (r - 1) * 16)
                    Next
                Next
                ' Columns 13 to 17 of every row (x 208 to 288) hold no Vorticons tile and are
                ' filled with a solid colour.
                g.FillRectangle(Brushes.DarkSalmon, 208, 0, 80, ((Graphics.Tiles.Count \ 13) * 16))
            End Using
            MaskedBmp.Save(cfg.GraphicsFiles.MaskedBmp)
            Console.WriteLine("OK.")

            Console.Write("Assembling infoplane tileset... ")
            ' 288 by 240 pixels gives 18 by 15 slots, which is enough for the 256 infoplane tiles
            ' declared below.
            Dim InfoPlaneBmp As New Bitmap(288, 240)
            Dim TilesetData As String = ""
            ' Only the CK1, CK2 and CK3 extensions have a sprite description resource. Any other
            ' extension falls to the Else branch, which declares a single infoplane tile and
            ' clears the bitmap name.
            Select Case UCase(VortLevelExt)
                Case "CK1"
                    TilesetData = My.Resources.SpriteCK1
                Case "CK2"
                    TilesetData = My.Resources.SpriteCK2
                Case "CK3"
                    TilesetData = My.Resources.SpriteCK3
            End Select
            If TilesetData <> "" Then
                cfg.InfoplaneTileCount = 256
                Using g As Drawing.Graphics = Drawing.Graphics.FromImage(InfoPlaneBmp)
                    ' SourceCopy makes transparent pixels replace what is already in a slot
                    ' instead of blending over it.
                    g.CompositingMode = Drawing.Drawing2D.CompositingMode.SourceCopy
                    ' Every infoplane slot from 1 to 255 first gets a hex-number tile, and slot 0
                    ' stays empty. Slot i sits at column i Mod 18, row i \ 18.
                    ' Each draw is clipped to its own slot: libgdiplus (Mono) otherwise clears the
                    ' rest of the bitmap on a SourceCopy DrawImage.
                    For i = 1 To 255
                        Dim basetile As Bitmap = Abiathar.Main.HexComposite(2, i)
                        g.SetClip(New Rectangle((i Mod 18) * 16, (i \ 18) * 16, 16, 16))
                        g.DrawImage(basetile, (i Mod 18) * 16, (i \ 18) * 16)
                    Next
                    Dim CurrentTile As Integer = 0
                    ' Each resource line holds a name, a key into Graphics.Sprites, and any number
                    ' of segment fields. In each field, characters 1 to 4 are digits for x1, y1,
                    ' x2 and y2, scaled by 4, so a digit of 4 lands on pixel 16. Lines fill slots
                    ' 1, 2, 3 and so on in order, except the "Commander_Keen" line, which always
                    ' goes to slot 255.
                    For Each Tile As String In Split(TilesetData, vbCrLf)
                        CurrentTile += 1
                        Dim Columns As String() = Split(Tile, " ")
                        If Columns(0) = "Commander_Keen" Then CurrentTile = 255
                        Dim sprite As Bitmap = MaskBitmap16ToImage(Graphics.Sprites(Columns(1)).Image)
                        Dim tilegraphics As Bitmap = New Bitmap(16, 16)
                        Using tilegraphicsObj As Drawing.Graphics = Drawing.Graphics.FromImage(tilegraphics)
                            Using tilepen As Pen = New Pen(Brushes.Red, 2)
                                ' The sprite is squeezed or stretched to 16 by 16 whatever its
                                ' size, and the red segments are drawn over it.
                                tilegraphicsObj.DrawImage(sprite, 0, 0, 16, 16)
                                For d = 2 To Columns.Length - 1
                                    Dim Point1 = New Point(CInt(Columns(d).Substring(1, 1)) * 4, CInt(Columns(d).Substring(2, 1)) * 4)
                                    Dim Point2 = New Point(CInt(Columns(d).Substring(3, 1)) * 4, CInt(Columns(d).Substring(4, 1)) * 4)
                                    tilegraphicsObj.DrawLine(tilepen, Point1, Point2)
                                Next
                            End Using
                        End Using
                        g.SetClip(New Rectangle((CurrentTile Mod 18) * 16, (CurrentTile \ 18) * 16, 16, 16))
                        ' Under SourceCopy this fill clears the hex tile already in the slot, so
                        ' the masked sprite pixels stay transparent instead of showing the number
                        ' behind them.
                        g.FillRectangle(Brushes.Transparent, (CurrentTile Mod 18) * 16, (CurrentTile \ 18) * 16, 16, 16)
                        g.DrawImage(tilegraphics, (CurrentTile Mod 18) * 16, (CurrentTile \ 18) * 16)
                    Next
                End Using
                InfoPlaneBmp.Save(cfg.GraphicsFiles.InfoplaneBmp)
                Console.WriteLine("OK.")
            Else
                cfg.InfoplaneTileCount = 1
                cfg.GraphicsFiles.InfoplaneBmp = ""
                Console.WriteLine("not applicable for this extension.")
            End If
        End If

            ' This part runs in both modes; LevelsOnly only switches off the tile and sprite
            ' remapping inside it.
            Levels = New GalaxyLevels()

            ' Levels are looked for in the current directory, and the level number comes from
            ' characters 5 and 6 of the name, so LEVEL07.CK1 becomes level 7.
            For Each LevelFile As FileInfo In New DirectoryInfo(CurDir).GetFiles
                If LevelFile.Name Like "LEVEL##." & VortLevelExt Then
                    Console.Write("Converting " & LevelFile.Name & "... ")
                    Dim LevelNum As Integer = CInt(LevelFile.Name.Substring(5, 2))

                    Dim Orig = VortLevel.FromFile(LevelFile.Name)
                    Dim Galaxy = New GalaxyLevel(Orig.Width, Orig.Height)
                    For yy As Integer = 1 To Galaxy.Height
                        For xx As Integer = 1 To Galaxy.Width
                            Dim Tile As UInt16 = Orig.Tiles(xx - 1, yy - 1)
                            If Settings.LevelsOnly = False Then
                                ' Moves each tile into the 18-wide foreground sheet. Vorticons
                                ' tile 30 (row 2, column 4) becomes 2 * 18 + 4 = 40.
                                Tile = ((Tile \ 13) * 18) + (Tile Mod 13)
                            End If
                            Galaxy.Foreground(xx - 1, yy - 1) = Tile

                            Dim Sprite As UInt16 = Orig.Sprites(xx - 1, yy - 1)
                            ' On every level except 80, infoplane values of at least 32 other than
                            ' 255 are read as offsets from the current cell. The low byte is a
                            ' signed X delta and the high byte a signed Y delta. They are stored
                            ' as absolute target X * 256 + Y, but only when the target lies inside
                            ' the map; otherwise the value is left unchanged. With deltas -2 and
                            ' +2 at cell (10,5), the stored value is 8 * 256 + 7 = 2055.
                            If (Settings.LevelsOnly = False AndAlso LevelNum <> 80) And
                               Sprite >= 32 And Sprite <> 255 Then
                                Dim SpriteX As Integer = Sprite Mod 256
                                Dim SpriteY As Integer = Sprite >> 8
                                SpriteX = BaseOps.ByteToSByte(SpriteX) + (xx - 1)
                                SpriteY = BaseOps.ByteToSByte(SpriteY) + (yy - 1)
                                If SpriteX >= 0 And SpriteX < Galaxy.Width And
                                   SpriteY >= 0 And SpriteY < Galaxy.Height Then
                                    Sprite = SpriteX * 256 + SpriteY
                                End If
                            End If
                            Galaxy.Infoplane(xx - 1, yy - 1) = Sprite
                        Next
                    Next
                    ' Levels 80, 81 and 90 get fixed display names; every other level is named by
                    ' its number.
                    Select Case LevelNum
                        Case 80 : Galaxy.Name = "World Map"
                        Case 81 : Galaxy.Name = "Finale Scene"
                        Case 90 : Galaxy.Name = "UI Scenes"
                        Case Else : Galaxy.Name = "Level " & LevelNum
                    End Select
                    Galaxy.Sig = "THFY"

                    Console.WriteLine("OK.")

                    Levels.Levels.Add(LevelNum, Galaxy)
                End If
            Next

            Console.Write("Saving Galaxy levels... ")
            Levels.ToFiles(cfg.MapFiles.GameMaps, cfg.MapFiles.MapHead, True, True)
            Console.WriteLine("OK.")

        If Settings.LevelsOnly = False Then
            Console.Write("Saving ADEPS compound... ")
            ' The ADEPS file is a version line and a "Core" line, then the config body, a closing
            ' brace and a "~." terminator. Detharify skips exactly the first two lines before
            ' loading, so the two layouts must stay in step.
            Using output As New StreamWriter(Settings.AdepsFile)
                output.WriteLine("VERSION v2.3.2")
                output.WriteLine("Core")
                cfg.Save(output)
                output.WriteLine("}")
                output.WriteLine("~.")
            End Using
            Console.WriteLine("OK.")

            Console.Write("Launch Abiathar (Y/N)? ")
            ' After the optional launch the process ends here, so control never returns to Main
            ' for a full conversion.
            If Console.ReadKey(True).Key = ConsoleKey.Y Then
                Process.Start("Abiathar.exe", """" & Settings.AdepsFile & """")
            End If
            End
        End If
    End Sub

    ''' <summary>
    ''' Reads back an ADEPS file in the layout Tharify writes and loads the Galaxy maps it names.
    ''' Each level is then written as a Vorticons LEVEL file in the current directory, with the
    ''' extension taken from the settings.
    ''' </summary>
    Public Sub Detharify(Settings As TharifyConfig)
        Console.Write("Opening ADEPS compound... ")
        Dim Config As New AbiatharFileConfig()
        Using input As New StreamReader(Settings.AdepsFile)
            input.ReadLine()
            input.ReadLine()
            Config.Load(input)
        End Using
        Console.WriteLine("OK.")

        Console.Write("Opening Galaxy levels... ")
        Dim Levels = GalaxyLevels.FromFiles(Config.MapFiles.GameMaps, Config.MapFiles.MapHead, Nothing, True)
        Console.WriteLine("OK.")
        For Each Level In Levels.Levels
            Console.Write("Converting level " & Level.Key & "... ")
            Dim Galaxy = Level.Value
            Dim Orig As New VortLevel(Galaxy.Width, Galaxy.Height)
            For yy As Integer = 1 To Galaxy.Height
                For xx As Integer = 1 To Galaxy.Width
                    Dim Tile As UInt16 = Galaxy.Foreground(xx - 1, yy - 1)
                    If Settings.LevelsOnly = True Then
                        Orig.Tiles(xx - 1, yy - 1) = Tile
                    Else
                        ' This inverts the 18-wide remap: tile 40 gives 40 \ 18 = 2 and 40 Mod 18
                        ' = 4, so 2 * 13 + 4 = 30.
                        Orig.Tiles(xx - 1, yy - 1) = (Tile \ 18) * 13 + (Tile Mod 18)
                    End If

                    Dim Sprite As UInt16 = Galaxy.Infoplane(xx - 1, yy - 1)
                    ' This inverts the relocation done in Tharify: the high byte is absolute X and
                    ' the low byte is absolute Y. Level 80 and cells whose background tile is 1 keep
                    ' their infoplane value as it stands.
                    If (Settings.LevelsOnly = False AndAlso Level.Key <> 80 AndAlso Sprite >= &H100) And
                       Galaxy.Background(xx - 1, yy - 1) <> 1 Then
                        ' Values below &H100 (absolute X of 0) never reach this point and are
                        ' copied unchanged.
                        Dim SpriteX As UInt16 = Sprite >> 8
                        Dim SpriteY As Integer = Sprite Mod 256
                        If SpriteX >= 0 And SpriteY >= 0 And
                           SpriteX < Galaxy.Width And SpriteY < Galaxy.Height Then
                            ' Each delta is target minus cell. CSByte raises OverflowException if
                            ' a delta falls outside -128 to 127. The result is packed with the Y
                            ' delta in the high byte and the X delta in the low byte, the order
                            ' Tharify reads. Value 2055 at cell (10,5) gives X 8 and Y 7, so the
                            ' deltas are -2 and +2.
                            SpriteX = BaseOps.SByteToByte(CSByte(SpriteX - (xx - 1)))
                            SpriteY = BaseOps.SByteToByte(CSByte(SpriteY - (yy - 1)))
                            Sprite = SpriteY * 256 + SpriteX
                        End If
                    End If
                    Orig.Sprites(xx - 1, yy - 1) = Sprite
                Next
            Next
            Console.WriteLine("OK.")

            Console.Write("Saving Vorticons level " & Level.Key & "... ")
            ' Level numbers below 10 are zero-padded to two digits: key 7 becomes LEVEL07.<ext>,
            ' key 80 becomes LEVEL80.<ext>.
            Orig.ToFile("LEVEL" & IIf(Level.Key >= 10, CStr(Level.Key), "0" & Level.Key) & "." & Settings.LevelExt, True)
            Console.WriteLine("OK.")
        Next

    End Sub

    ''' <summary>
    ''' Copies the image pixel by pixel. Each colour tuple supplies the red, green and blue values,
    ''' and FromArgb with three arguments makes every pixel fully opaque.
    ''' </summary>
    Public Function Bitmap16ToImage(Bitmap As SixteenColorBitmap) As Bitmap
        Dim Result = New Bitmap(CInt(Bitmap.Width), CInt(Bitmap.Height))
        For x As Long = 0 To Bitmap.Width - 1
            For y As Long = 0 To Bitmap.Height - 1
                Dim c = Bitmap.Color(x, y)
                Result.SetPixel(x, y, Color.FromArgb(c.Item1, c.Item2, c.Item3))
            Next
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Same pixel copy, but masked pixels become Color.Transparent, so sprites drawn from this
    ''' image leave those pixels of the infoplane tile empty.
    ''' </summary>
    Public Function MaskBitmap16ToImage(Bitmap As MaskedSixteenColorBitmap) As Bitmap
        Dim Result = New Bitmap(CInt(Bitmap.Width), CInt(Bitmap.Height))
        For x As Long = 0 To Bitmap.Width - 1
            For y As Long = 0 To Bitmap.Height - 1
                If Not Bitmap.Masked(x, y) Then
                    Dim c = Bitmap.Color(x, y)
                    Result.SetPixel(x, y, Color.FromArgb(c.Item1, c.Item2, c.Item3))
                Else
                    Result.SetPixel(x, y, Color.Transparent)
                End If
            Next
        Next
        Return Result
    End Function

End Module
