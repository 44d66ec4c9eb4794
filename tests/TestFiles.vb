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

    ''' <summary>The item numbers of a grader's outputStr that earned no points (of 5).</summary>
    Public Function Failed(ByVal outputStr As String) As String
        Return String.Join(",", outputStr.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(l) l.StartsWith("第") And Not l.Contains("得5分")).Select(Function(l) l.Substring(1, l.IndexOf("題") - 1)))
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

''' <summary>An exam on disk: the answer encoded as DecodeAnswer reads it, the candidate's file and the key.</summary>
Public Class Exam
    Public ReadOnly Folder As String = TestFiles.NewFolder()
    Public ReadOnly AnswerFolder As String = Path.Combine(Folder, "ans")
    Public ReadOnly CandidateFolder As String = Path.Combine(Folder, "cand")
    Public ReadOnly Key As String = Path.Combine(Folder, "key.anw")

    Public Sub New(ByVal answerName As String, ByVal answerXml As String, ByVal candidateName As String, ByVal candidateXml As String, ByVal ParamArray keyLines() As String)
        Directory.CreateDirectory(AnswerFolder)
        Directory.CreateDirectory(CandidateFolder)
        File.WriteAllBytes(Path.Combine(AnswerFolder, answerName), TestFiles.Encode(Text.Encoding.UTF8.GetBytes(answerXml), 173))
        If candidateXml IsNot Nothing Then
            File.WriteAllText(Path.Combine(CandidateFolder, candidateName), candidateXml)
        End If
        File.WriteAllLines(Key, {answerName}.Concat(keyLines))
    End Sub
End Class
