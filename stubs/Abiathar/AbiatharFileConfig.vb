' Stands in for Abiathar's project settings: the members that Tharify sets and reads, kept in an
' ADEPS file as one "Name=Value" line each.

Namespace Core
    Public Class AbiatharFileConfig
        Public MapType As String
        Public MapFiles As New MapFileConfig
        Public TileInfoLoader As New TileinfoUsageConfig
        Public GraphicsFiles As New GraphFileConfig
        Public EgaSettings As New GraphSettings
        Public MapEdgeTile As Integer
        Public InfoplaneTileCount As Integer

        Public Class MapFileConfig
            Public GameMaps, MapHead As String
        End Class

        Public Class TileinfoUsageConfig
            Public UseTileinfo As Boolean
        End Class

        Public Class GraphFileConfig
            Public UseBitmap As Boolean
            Public UnmaskedBmp, MaskedBmp, InfoplaneBmp As String
        End Class

        Public Class GraphSettings
            Public BackTileCount, ForeTileCount As Integer
        End Class

        Public Sub Save(Writer As IO.StreamWriter)
            Writer.WriteLine("MapType=" & MapType)
            Writer.WriteLine("GameMaps=" & MapFiles.GameMaps)
            Writer.WriteLine("MapHead=" & MapFiles.MapHead)
            Writer.WriteLine("UseTileinfo=" & TileInfoLoader.UseTileinfo)
            Writer.WriteLine("UseBitmap=" & GraphicsFiles.UseBitmap)
            Writer.WriteLine("UnmaskedBmp=" & GraphicsFiles.UnmaskedBmp)
            Writer.WriteLine("MaskedBmp=" & GraphicsFiles.MaskedBmp)
            Writer.WriteLine("InfoplaneBmp=" & GraphicsFiles.InfoplaneBmp)
            Writer.WriteLine("BackTileCount=" & EgaSettings.BackTileCount)
            Writer.WriteLine("ForeTileCount=" & EgaSettings.ForeTileCount)
            Writer.WriteLine("MapEdgeTile=" & MapEdgeTile)
            Writer.WriteLine("InfoplaneTileCount=" & InfoplaneTileCount)
        End Sub

        ''' <summary>Reads the lines that Save wrote, up to the closing "}" line.</summary>
        Public Sub Load(Reader As IO.StreamReader)
            Dim Line As String = Reader.ReadLine()
            While Line <> "}"
                Dim Value As String = Line.Substring(Line.IndexOf("=") + 1)
                Select Case Line.Substring(0, Line.IndexOf("="))
                    Case "MapType" : MapType = Value
                    Case "GameMaps" : MapFiles.GameMaps = Value
                    Case "MapHead" : MapFiles.MapHead = Value
                    Case "UseTileinfo" : TileInfoLoader.UseTileinfo = Value
                    Case "UseBitmap" : GraphicsFiles.UseBitmap = Value
                    Case "UnmaskedBmp" : GraphicsFiles.UnmaskedBmp = Value
                    Case "MaskedBmp" : GraphicsFiles.MaskedBmp = Value
                    Case "InfoplaneBmp" : GraphicsFiles.InfoplaneBmp = Value
                    Case "BackTileCount" : EgaSettings.BackTileCount = Value
                    Case "ForeTileCount" : EgaSettings.ForeTileCount = Value
                    Case "MapEdgeTile" : MapEdgeTile = Value
                    Case "InfoplaneTileCount" : InfoplaneTileCount = Value
                End Select
                Line = Reader.ReadLine()
            End While
        End Sub
    End Class
End Namespace
