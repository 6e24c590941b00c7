''' <summary>
''' The settings of one conversion, saved with /saveconf and read back with /conf: one member a
''' line, in the order they are declared.
''' </summary>
Public Class TharifyConfig
    Public EgaHead As String = ""
    Public EgaLatch As String = ""
    Public EgaSprit As String = ""
    Public LevelExt As String = ""
    Public AdepsFile As String = ""
    Public LevelsOnly As Boolean

    Public Sub Save(Path As String)
        IO.File.WriteAllLines(Path, {EgaHead, EgaLatch, EgaSprit, LevelExt, AdepsFile, LevelsOnly.ToString()})
    End Sub

    Public Sub Load(Path As String)
        Dim Lines As String() = IO.File.ReadAllLines(Path)
        EgaHead = Lines(0)
        EgaLatch = Lines(1)
        EgaSprit = Lines(2)
        LevelExt = Lines(3)
        AdepsFile = Lines(4)
        LevelsOnly = CBool(Lines(5))
    End Sub
End Class
