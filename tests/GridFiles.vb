''' <summary>
''' Writes single cells of the .rdm grids (fixed-length records numbered from 1) into a temporary
''' folder; the rest of a record reads as zeros. FileGet leaves its buffer as it was for a record
''' past the end of the file, so a test of an annual mean writes the last month too.
''' </summary>
Public Module GridFiles

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "rdm_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Sub PutShort(file As String, recordLength As Integer, record As Integer, index As Integer, value As Short)
        Put(file, recordLength, record, index * 2, BitConverter.GetBytes(value))
    End Sub

    Public Sub PutSingle(file As String, recordLength As Integer, record As Integer, index As Integer, value As Single)
        Put(file, recordLength, record, index * 4, BitConverter.GetBytes(value))
    End Sub

    Private Sub Put(file As String, recordLength As Integer, record As Integer, offset As Integer, bytes As Byte())
        Using stream As New FileStream(file, FileMode.OpenOrCreate, FileAccess.Write)
            Dim recordEnd As Long = CLng(record) * recordLength
            If stream.Length < recordEnd Then stream.SetLength(recordEnd)
            stream.Seek(recordEnd - recordLength + offset, SeekOrigin.Begin)
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

End Module
