Namespace My.Resources
    ''' <summary>
    ''' The files in src/Resources, embedded in the assembly under their own names.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' Gives Nothing if no resource has exactly this name, and the StreamReader or Bitmap built
        ''' on it then throws.
        ''' </summary>
        Private Function Open(Name As String) As IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(Name)
        End Function

        ''' <summary>
        ''' Disposing the reader also closes the stream that Open returned.
        ''' </summary>
        Private Function Text(Name As String) As String
            Using Reader As New IO.StreamReader(Open(Name))
                Return Reader.ReadToEnd()
            End Using
        End Function

        ''' <summary>
        ''' Each read builds a new Bitmap for the caller to dispose. Its stream stays open because
        ''' GDI+ needs it for as long as the Bitmap lives.
        ''' </summary>
        Friend ReadOnly Property NotALink As Bitmap
            Get
                Return New Bitmap(Open("NotALink.png"))
            End Get
        End Property

        ''' <summary>
        ''' Every read opens the resource again and reads it from the start.
        ''' </summary>
        Friend ReadOnly Property SpriteCK1 As String
            Get
                Return Text("SpriteCK1.txt")
            End Get
        End Property

        Friend ReadOnly Property SpriteCK2 As String
            Get
                Return Text("SpriteCK2.txt")
            End Get
        End Property

        Friend ReadOnly Property SpriteCK3 As String
            Get
                Return Text("SpriteCK3.txt")
            End Get
        End Property
    End Module
End Namespace
