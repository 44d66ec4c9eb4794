''' <summary>Files and tables the tests set up: folders, encoded answers, keys.</summary>
Public Module TestFiles
    Public Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "veltefen-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Encodes as DecodeAnswer reads: the key after the first byte, every byte XORed with it.</summary>
    Public Function Encode(ByVal plain() As Byte, ByVal key As Byte) As Byte()
        Dim result As New List(Of Byte) From {plain(0) Xor key, key}
        result.AddRange(plain.Skip(1).Select(Function(b) b Xor key))
        Return result.ToArray()
    End Function

    Public Function Write(ByVal dir As String, ByVal name As String, ByVal ParamArray lines() As String) As String
        File.WriteAllLines(Path.Combine(dir, name), lines)
        Return Path.Combine(dir, name)
    End Function

    ''' <summary>The table that set_data writes and a DataGridView shows.</summary>
    Public Function MessageTable() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("項目", GetType(String))
        dt.Columns.Add("結果", GetType(String))
        Return dt
    End Function
End Module
