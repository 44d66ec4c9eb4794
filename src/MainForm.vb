''' <summary>
''' The grading window: creates the grader that the command line names, hands it the exam, runs
''' it and shows the score, the feedback and the grader's messages.
''' </summary>
Public Class MainForm
    Public Const Usage As String = "VelteFen.exe word|excel|ppt|access <answer folder> <answer files> <candidate folder> <candidate files> <answer key> [exam number]"

    ''' <summary>The command line, without the program's name.</summary>
    Public Arguments As String() = Environment.GetCommandLineArgs().Skip(1).ToArray()

    ''' <summary>The messages the grader writes through utility.set_data.</summary>
    Public ReadOnly msg_dt As New DataTable()

    Public ReadOnly Property Result As String
        Get
            Return txtResult.Text
        End Get
    End Property

    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' The file extension each grader's properties are named after.
        Dim kinds As New Dictionary(Of String, String) From {{"word", "Docx"}, {"excel", "Xlsx"}, {"ppt", "Pptx"}, {"access", "Acdb"}}
        If Arguments.Length < 6 OrElse Not kinds.ContainsKey(Arguments(0).ToLower()) Then
            txtResult.Text = Usage
            Return
        End If
        msg_dt.Columns.Add("id", GetType(Integer))
        msg_dt.Columns.Add("項目", GetType(String))
        msg_dt.Columns.Add("結果", GetType(String))
        dgvMessages.DataSource = msg_dt
        Dim ext As String = kinds(Arguments(0).ToLower())
        Dim grader As Object
        Try
            Select Case ext
                Case "Docx"
                    grader = New CSFWORD2013
                Case "Xlsx"
                    grader = New CSFEXCEL2013
                Case "Pptx"
                    grader = New CSFPPT2013
                Case Else
                    grader = New CSFACCESS2013
            End Select
            CallByName(grader, "a" & ext & "Path", CallType.Let, Arguments(1))
            CallByName(grader, "a" & ext & "File", CallType.Let, Arguments(2))
            CallByName(grader, "s" & ext & "Path", CallType.Let, Arguments(3))
            CallByName(grader, "s" & ext & "File", CallType.Let, Arguments(4))
            grader.ansFile = Arguments(5)
            grader.AppPath = Arguments(1)
            grader.AnsPath = Arguments(1) & "\"
            grader.examin_number = If(Arguments.Length > 6, Arguments(6), "")
            grader.progress = progress
            grader.msg_dt = msg_dt
            grader.execScore()
            txtResult.Text = grader.Score & " / " & grader.eScore & vbCrLf & grader.outputStr
            grader.Close()
        Catch ex As Exception
            utility.WriteErrorLog(ex)
            MessageBox.Show(ex.Message, Text)
        End Try
    End Sub
End Class
