' Stands in for the FMod modding library: Keen 4-6 GAMEMAPS and MAPHEAD files, as
' shared/FORMATS.md describes them.

Public Class GalaxyLevel
    Public Width, Height As Integer
    Public Background, Foreground, Infoplane As UInt16(,)
    Public Name As String = ""
    Public Sig As String = "!ID!"

    Public Sub New(Width As Integer, Height As Integer)
        Me.Width = Width
        Me.Height = Height
        ReDim Background(Width - 1, Height - 1)
        ReDim Foreground(Width - 1, Height - 1)
        ReDim Infoplane(Width - 1, Height - 1)
    End Sub
End Class

Public Class GalaxyLevels
    Private Const RlewTag As UInt16 = &HABCD

    ''' <summary>The levels by their number, 0-99, which is their MAPHEAD slot.</summary>
    Public Levels As New Dictionary(Of Integer, GalaxyLevel)

    Public Sub ToFiles(GameMapsFile As String, MapHeadFile As String, Carmackize As Boolean, Rlew As Boolean)
        Dim Offsets(99) As Integer
        Using Maps As New IO.BinaryWriter(IO.File.Create(GameMapsFile))
            Maps.Write(Text.Encoding.ASCII.GetBytes("TED5v1.0"))
            For Each Entry In Levels
                Dim Level As GalaxyLevel = Entry.Value
                Dim Starts(2) As Integer, Lengths(2) As Integer
                Dim Planes = {Level.Background, Level.Foreground, Level.Infoplane}
                For p = 0 To 2
                    Dim Chunk = Encode(Planes(p), Level.Width, Level.Height, Carmackize, Rlew)
                    Starts(p) = Maps.BaseStream.Position
                    Lengths(p) = Chunk.Length
                    Maps.Write(Chunk)
                Next
                Offsets(Entry.Key) = Maps.BaseStream.Position
                For Each Start In Starts
                    Maps.Write(Start)
                Next
                For Each Length In Lengths
                    Maps.Write(CUShort(Length))
                Next
                Maps.Write(CUShort(Level.Width))
                Maps.Write(CUShort(Level.Height))
                Maps.Write(Text.Encoding.ASCII.GetBytes(Level.Name.PadRight(16, Chr(0)).Substring(0, 16)))
                Maps.Write(Text.Encoding.ASCII.GetBytes(Level.Sig.PadRight(4, Chr(0)).Substring(0, 4)))
            Next
        End Using
        Using Head As New IO.BinaryWriter(IO.File.Create(MapHeadFile))
            Head.Write(RlewTag)
            For Each Offset In Offsets
                Head.Write(Offset)
            Next
        End Using
    End Sub

    ''' <summary>A plane's words, row by row, through the RLEW and then the Carmack layer.</summary>
    Private Shared Function Encode(Plane As UInt16(,), Width As Integer, Height As Integer, Carmackize As Boolean, Rlew As Boolean) As Byte()
        Dim Words(Width * Height - 1) As UInt16
        For y = 0 To Height - 1
            For x = 0 To Width - 1
                Words(y * Width + x) = Plane(x, y)
            Next
        Next
        Dim Data As New List(Of UInt16)(Words)
        If Rlew Then
            Data = RlewCompress(Words, RlewTag)
            Data.Insert(0, CUShort(Words.Length * 2))
        End If
        Using Stream As New IO.MemoryStream, Writer As New IO.BinaryWriter(Stream)
            ' Only literals: a word whose high byte is a pointer tag is escaped as tag*256, low byte.
            If Carmackize Then Writer.Write(CUShort(Data.Count * 2))
            For Each Word In Data
                If Carmackize AndAlso (Word >> 8 = &HA7 OrElse Word >> 8 = &HA8) Then
                    Writer.Write(CUShort(Word And &HFF00))
                    Writer.Write(CByte(Word And &HFF))
                Else
                    Writer.Write(Word)
                End If
            Next
            Return Stream.ToArray()
        End Using
    End Function

    ''' <summary>Reads every level that MAPHEAD points to; TileinfoFile is not read.</summary>
    Public Shared Function FromFiles(GameMapsFile As String, MapHeadFile As String, TileinfoFile As String, Carmackized As Boolean) As GalaxyLevels
        Dim Maps As Byte() = IO.File.ReadAllBytes(GameMapsFile)
        Dim Head As Byte() = IO.File.ReadAllBytes(MapHeadFile)
        Dim Result As New GalaxyLevels
        For n = 0 To 99
            Dim Offset As Integer = BitConverter.ToInt32(Head, 2 + n * 4)
            If Offset = 0 Then Continue For
            Dim Level As New GalaxyLevel(BitConverter.ToUInt16(Maps, Offset + 18), BitConverter.ToUInt16(Maps, Offset + 20))
            Level.Name = Text.Encoding.ASCII.GetString(Maps, Offset + 22, 16).Split(Chr(0))(0)
            Dim Planes = {Level.Background, Level.Foreground, Level.Infoplane}
            For p = 0 To 2
                Dim Words = Decode(Maps, BitConverter.ToInt32(Maps, Offset + p * 4), BitConverter.ToUInt16(Maps, Offset + 12 + p * 2), BitConverter.ToUInt16(Head, 0), Carmackized)
                For y = 0 To Level.Height - 1
                    For x = 0 To Level.Width - 1
                        Planes(p)(x, y) = Words(y * Level.Width + x)
                    Next
                Next
            Next
            Result.Levels.Add(n, Level)
        Next
        Return Result
    End Function

    ''' <summary>Expands a stored plane chunk: the Carmack layer, if Carmackized, then the RLEW layer.</summary>
    Private Shared Function Decode(Data As Byte(), Start As Integer, Length As Integer, Tag As UInt16, Carmackized As Boolean) As UInt16()
        Dim Words As New List(Of UInt16)
        If Carmackized Then
            Dim Size As Integer = BitConverter.ToUInt16(Data, Start)
            Dim i As Integer = Start + 2
            While Words.Count * 2 < Size
                Dim Word As UInt16 = BitConverter.ToUInt16(Data, i)
                Dim Count As Integer = Word And &HFF, Kind As Integer = Word >> 8
                i += 2
                If (Kind = &HA7 OrElse Kind = &HA8) AndAlso Count > 0 Then
                    ' A near pointer counts words back from here; a far one counts from the start.
                    Dim From As Integer
                    If Kind = &HA7 Then
                        From = Words.Count - Data(i)
                        i += 1
                    Else
                        From = BitConverter.ToUInt16(Data, i)
                        i += 2
                    End If
                    For k = 0 To Count - 1
                        Words.Add(Words(From + k))
                    Next
                ElseIf Kind = &HA7 OrElse Kind = &HA8 Then
                    Words.Add(CUShort(Word Or Data(i)))
                    i += 1
                Else
                    Words.Add(Word)
                End If
            End While
        Else
            Words.AddRange(ToWords(Data, Start, Length))
        End If
        Return RlewExpand(Words.ToArray(), 1, Tag, Words(0) \ 2)
    End Function
End Class
