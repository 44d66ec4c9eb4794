Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

Public Class MainFormTests
    ''' <summary>Shows MainForm with those arguments and waits until it shows a result.</summary>
    Private Shared Function Shown(ByVal ParamArray arguments() As String) As MainForm
        ' Shown only sets Arguments and calls Show. Grading must therefore start from the form's
        ' own load or show handling, since nothing else here triggers it.
        Dim form As New MainForm With {.Arguments = arguments}
        form.Show()
        ' The helper pumps the message loop until Result is non-empty or 30 seconds pass. On
        ' timeout the form is returned with an empty Result, and the asserts then fail.
        Dim until = DateTime.Now.AddSeconds(30)
        Do While form.Result = "" And DateTime.Now < until
            Application.DoEvents()
        Loop
        Return form
    End Function

    <Fact>
    Public Sub The_window_grades_the_sample_exam_and_shows_its_score()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
        Dim sample = Path.Combine(TestFiles.NewFolder(), "sample")
        ' The sample folder four levels above the build output is copied into a fresh temp folder.
        ' Grading runs on the copy, including the wolog.log it writes into ans.
        My.Computer.FileSystem.CopyDirectory(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../sample")), sample)
        Dim form = Shown("excel", Path.Combine(sample, "ans"), "book.xls_", Path.Combine(sample, "cand"), "book.xlsx", Path.Combine(sample, "key.anw"), "1")
        Assert.Equal("10 / 15" & vbCrLf & "第1題:Sales的cell,Font設定錯誤" & vbCrLf & "第2題:設定正確，得5分" & vbCrLf & "第3題:設定正確，得5分" & vbCrLf, form.Result)
        ' The grid's first column shows the same ids, in the same order, as the rows of msg_dt.
        Assert.Equal(form.msg_dt.Rows.Cast(Of DataRow)().Select(Function(r) r("id")), form.dgvMessages.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(0).Value))
        Assert.True(File.Exists(Path.Combine(sample, "ans", "wolog.log")))
    End Sub

    <Fact>
    Public Sub Too_few_arguments_or_an_unknown_kind_show_the_usage_line()
        ' Three arguments and an unknown kind with six arguments both end in the usage line.
        Assert.Equal(MainForm.Usage, Shown("excel", "a", "b").Result)
        Assert.Equal(MainForm.Usage, Shown("visio", "a", "b", "c", "d", "e").Result)
    End Sub
End Class
