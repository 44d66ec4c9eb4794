Namespace Global.BELVIFEN_rsa
    ''' <summary>
    ''' Reads an answer key: a UTF-8 text file whose first line names the exam's files and whose
    ''' later lines are rules with "|" between their fields. A line ending in " _" goes on on the
    ''' next line.
    ''' </summary>
    Public Class anw
        Public SrcFile As String
        ''' <summary>How many continuation lines the last record read by get_ans_data took.</summary>
        Public lines As Integer

        Public ReadOnly Property files As String
            Get
                Return get_ans_data(1)
            End Get
        End Property

        ''' <summary>
        ''' The record that starts at line (1-based), continuation lines joined without the " _";
        ''' Nothing past the end.
        ''' </summary>
        Public Function get_ans_data(ByVal line As Integer) As String
            Dim allLines() As String = IO.File.ReadAllLines(SrcFile, Text.Encoding.UTF8)
            lines = 0
            If line < 1 Or line > allLines.Length Then
                Return Nothing
            End If
            Dim record As String = allLines(line - 1)
            Do While record.EndsWith(" _") And line + lines < allLines.Length
                record = record.Substring(0, record.Length - 2) & allLines(line + lines)
                lines += 1
            Loop
            Return record
        End Function
    End Class
End Namespace
