' Stands in for the FMod modding library: the byte helpers that Tharify calls, and the word and
' RLEW helpers that the level readers and writers below share.

Public Module BaseOps
    Public Function ByteToSByte(Value As Byte) As SByte
        Return CSByte(If(Value > 127, Value - 256, Value))
    End Function

    Public Function SByteToByte(Value As SByte) As Byte
        Return CByte(Value And &HFF)
    End Function

    ''' <summary>Length bytes from Start, as little-endian words.</summary>
    Friend Function ToWords(Data As Byte(), Start As Integer, Length As Integer) As UInt16()
        Dim Result(Length \ 2 - 1) As UInt16
        Buffer.BlockCopy(Data, Start, Result, 0, Result.Length * 2)
        Return Result
    End Function

    ''' <summary>Expands RLEW words from Start until Count words are out: Tag, count, value is a run.</summary>
    Friend Function RlewExpand(Data As UInt16(), Start As Integer, Tag As UInt16, Count As Integer) As UInt16()
        Dim Result As New List(Of UInt16)
        Dim i As Integer = Start
        While Result.Count < Count
            If Data(i) = Tag Then
                Result.AddRange(Enumerable.Repeat(Data(i + 2), Data(i + 1)))
                i += 3
            Else
                Result.Add(Data(i))
                i += 1
            End If
        End While
        Return Result.ToArray()
    End Function

    ''' <summary>Writes runs of more than 3 words, and every word equal to Tag, as Tag, count, value.</summary>
    Friend Function RlewCompress(Data As UInt16(), Tag As UInt16) As List(Of UInt16)
        Dim Result As New List(Of UInt16)
        Dim i As Integer = 0
        While i < Data.Length
            Dim Run As Integer = 1
            While i + Run < Data.Length AndAlso Data(i + Run) = Data(i) AndAlso Run < &HFFFF
                Run += 1
            End While
            If Run > 3 OrElse Data(i) = Tag Then
                Result.AddRange({Tag, CUShort(Run), Data(i)})
            Else
                Result.AddRange(Enumerable.Repeat(Data(i), Run))
            End If
            i += Run
        End While
        Return Result
    End Function
End Module
