Imports System.Globalization
Imports System.Threading

Public Class ExcelTests
    Private Const Answer As String =
        "<Workbook><Sheets><Sheet Name=""S1"">" &
        "<Cell Address=""A1"" Value=""Total"" Text=""Total""><Font Bold=""True""/></Cell>" &
        "<Cell Address=""B1"" Value=""10.5"" Text=""10.5""><Font Bold=""True""/></Cell>" &
        "<Cell Address=""A2"" Value=""x"" Text=""x"" NumberFormat=""0.0""><Font Bold=""True""/></Cell>" &
        "<Cell Address=""C1"" Value=""a"" Text=""a"" NumberFormat=""0.00""/><Cell Address=""C2"" Value=""a"" Text=""a"" NumberFormat=""0.00""/>" &
        "<Cell Address=""D1""><FormatConditions><FormatCondition Type=""2"" Formula1=""=A1&gt;5""/></FormatConditions></Cell>" &
        "<Cell Address=""D2""><FormatConditions><FormatCondition Type=""1"" Formula1=""=4""/></FormatConditions></Cell>" &
        "<Cell Address=""D3""><FormatConditions><FormatCondition Type=""6"" ID=""5""><IconSet ID=""5""><Icon ID=""1""/></IconSet></FormatCondition></FormatConditions></Cell>" &
        "<Cell Address=""AA1"" Value=""p"" Text=""p""/><Cell Address=""AB2"" Value=""q"" Text=""q""/>" &
        "<Shapes><Shape AlternativeText=""Sales chart"" TopLeftCell=""C3"" BottomRightCell=""E8"" Type=""3""><Chart>" &
        "<SeriesCollection><Series><Values Array=""True""><i Value=""1""/><i Value=""2""/></Values><XValues Array=""True""><i Value=""1""/><i Value=""2""/><i Value=""3""/></XValues>" &
        "<Points><Point HasDataLabel=""True""><DataLabel Text=""1""/></Point></Points></Series></SeriesCollection>" &
        "<CategoryNames Array=""True""><i Value=""Jan""/><i Value=""Feb""/></CategoryNames></Chart></Shape>" &
        "<Shape AlternativeText=""logo"" TopLeftCell=""G1"" BottomRightCell=""G1"" Type=""13""/>" &
        "<Shape AlternativeText=""arrow"" TopLeftCell=""A1"" BottomRightCell=""A1"" Type=""1""/></Shapes>" &
        "</Sheet><Sheet Name=""S2"" HasPassword=""False""/></Sheets></Workbook>"

    ''' <summary>
    ''' The candidate's workbook: A1 differs in case, B1 by 0.3, A2, C2 and AB2 in text, A2 in its number
    ''' format and boldness, D2's condition in its formula, the arrow by a row, the chart in its
    ''' second category and its XValues; its sheet has a password.
    ''' </summary>
    Private Shared ReadOnly Candidate As String = Answer.Replace("""Total""", """total""").Replace("10.5", "10.8").
        Replace("""x""", """y""").Replace("<Cell Address=""C2"" Value=""a"" Text=""a""", "<Cell Address=""C2"" Value=""b"" Text=""b""").
        Replace("=4", "=3").Replace("TopLeftCell=""A1"" BottomRightCell=""A1""", "TopLeftCell=""A2"" BottomRightCell=""A2""").
        Replace("NumberFormat=""0.0""><Font Bold=""True""/>", "NumberFormat=""0.00""><Font Bold=""False""/>").
        Replace("""Feb""", """Mar""").Replace("""q""", """r""").Replace("<i Value=""3""/>", "").Replace("<Sheet Name=""S1"">", "<Sheet Name=""S1"" HasPassword=""True"" Password=""pw"">")

    ''' <summary>
    ''' Every grader test runs from the build output folder under the zh-TW culture, which is why
    ''' the expected feedback strings below are in Traditional Chinese.
    ''' </summary>
    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
    End Sub

    ''' <summary>
    ''' The answer workbook sits encoded as book.xls_ in the answer folder. candidateFiles may be a
    ''' comma-separated list, and each name is looked up in the candidate folder. The grader is
    ''' returned still open, so callers call Close before checking files on disk.
    ''' </summary>
    Private Shared Function Grade(ByVal exam As Exam, Optional ByVal candidateFiles As String = "book.xlsx") As CSFEXCEL2013
        Dim grader As New CSFEXCEL2013 With {.AppPath = exam.Folder, .AnsPath = exam.AnswerFolder, .msg_dt = TestFiles.MessageTable(), .examin_number = "1"}
        grader.aXlsxPath = exam.AnswerFolder
        grader.aXlsxFile = "book.xls_"
        grader.sXlsxPath = exam.CandidateFolder
        grader.sXlsxFile = candidateFiles
        grader.ansFile = exam.Key
        grader.execScore()
        Return grader
    End Function

    <Fact>
    Public Sub An_exam_grades_to_its_score_and_feedback()
        ' Items 2 to 4 carry 5 points each and item 1 carries 0. That gives an eScore of 5+5+5 =
        ' 15. Item 3 uses kind 4 with tolerance 0.5: B1 moves from 10.5 to 10.8, a gap of 0.3, so
        ' it passes.
        Dim exam As New Exam("book.xls_", Answer, "book.xlsx", Candidate,
            "1|1|0|1|1|S1|A1|cell|Text",
            "1|2|5|1|1|S1|A1|cell,Font|Bold",
            "2|3|5|4|1|S1|B1|cell|Value|0.5",
            "3|4|5|1|1|S1|A2|cell|Text")
        Dim grader = Grade(exam)
        grader.Close()
        Assert.Equal(10, grader.Score)
        Assert.Equal(15, grader.eScore)
        ' The zero-point item 1 gets no feedback line. Item 4, whose first field is 3, reports
        ' that the cell was not found instead of reporting a wrong setting.
        Assert.Equal("第2題:設定正確，得5分" & vbCrLf & "第3題:設定正確，得5分" & vbCrLf & "第4題:找不到cell" & vbCrLf, grader.outputStr)
        ' After Close, neither book.xxxx is left in the answer folder nor book.abcd in the
        ' candidate folder.
        Assert.False(File.Exists(Path.Combine(exam.AnswerFolder, "book.xxxx")))
        Assert.False(File.Exists(Path.Combine(exam.CandidateFolder, "book.abcd")))
    End Sub

    <Fact>
    Public Sub A_failed_zero_point_item_withholds_the_next_points_and_apostrophe_items_are_skipped()
        ' Only items 2 and 5 count toward eScore, 5+5 = 10. Item 3, whose first field is 9, adds
        ' neither points nor a feedback line. Items 1 and 4 are worth 0 and print nothing.
        Dim grader = Grade(New Exam("book.xls_", Answer, "book.xlsx", Candidate,
            "1|1|0|1|1|S1|A2|cell|Text",
            "1|2|5|1|1|S1|A1|cell|Text",
            "9|3|5|1|1|S1|A2|cell|Text",
            "1|4|0|1|1|S1|A1|cell|Text",
            "1|5|5|1|1|S1|C1|cell|Text"))
        Assert.Equal(5, grader.Score)
        Assert.Equal(10, grader.eScore)
        Assert.Equal("第2題:S1的cell設定錯誤" & vbCrLf & "第5題:設定正確，得5分" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_second_candidate_on_the_same_grader_is_graded_afresh()
        Dim exam As New Exam("book.xls_", Answer, "book.xlsx", Candidate,
            "1|1|5|1|1|S1|A1|cell,Font|Bold",
            "1|2|0|1|1|S1|A2|cell|Text")
        Dim grader = Grade(exam)
        ' Close runs between the two calls to execScore, and the same candidate file is graded
        ' again.
        grader.Close()
        grader.sXlsxFile = "book.xlsx"
        grader.execScore()
        grader.Close()
        ' The score is 5, not 10, and only one feedback line appears. So the second run starts
        ' from a zero score and an empty output instead of adding to the first run.
        Assert.Equal(5, grader.Score)
        Assert.Equal("第1題:設定正確，得5分" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_missing_candidate_file_ends_grading_with_its_message_and_Close_keeps_the_other_workbook()
        Dim exam As New Exam("book.xls_", Answer, "book.xlsx", Candidate, "1|1|5|1|1|S1|A1|cell|Text")
        ' a.xlsx does not exist, so grading stops at the first listed file. It reports the missing
        ' name, and eScore stays 0.
        Dim grader = Grade(exam, "a.xlsx,book.xlsx")
        grader.Close()
        Assert.Equal(0, grader.eScore)
        Assert.Equal("找不到a.xlsx檔案，無法評分", grader.outputStr)
        ' Close must not delete the candidate workbook that was opened.
        Assert.True(File.Exists(Path.Combine(exam.CandidateFolder, "book.xlsx")))
    End Sub

    <Fact>
    Public Sub A_rule_on_a_sheet_the_candidate_renamed_fails_and_grading_goes_on()
        ' Only the candidate's S2 is renamed to S3. The sheet-name rule on S2 fails, but item 2,
        ' on S1, still earns its 5 points.
        Dim grader = Grade(New Exam("book.xls_", Answer, "book.xlsx", Candidate.Replace("<Sheet Name=""S2""", "<Sheet Name=""S3"""),
            "1|1|5|1|1|S2|x|sheet|Name",
            "1|2|5|1|1|S1|A1|cell,Font|Bold"))
        grader.Close()
        Assert.Equal(5, grader.Score)
        Assert.Equal("1", TestFiles.Failed(grader.outputStr))
    End Sub

    <Fact>
    Public Sub Ranges_are_compared_cell_by_cell_unless_All_and_modifiers_change_kind_2()
        ' Trace: item 1 fails on C2 (a against b), yet NumberFormat over C1:C2 with All passes.
        ' Kind 2 splits on ^: TOT and al both occur in total, but x does not (item 4). With Not,
        ' x^q passes while q^to fails on to. A2's format 0.0 against 0.00 fails item 8. A1:A2
        ' fails Bold with All because A2 turns unbold. Z1:AA1 passes, but AA1:AB2 fails on AB2 (q
        ' against r).
        Dim grader = Grade(New Exam("book.xls_", Answer, "book.xlsx", Candidate,
            "1|1|5|1|1|S1|C1:C2|cell|Text",
            "1|2|5|1|1|S1|C1:C2|cell|NumberFormat|All",
            "1|3|5|2|1|S1|A1|cell|Text|TOT^al",
            "1|4|5|2|1|S1|A1|cell|Text|tot^x",
            "1|5|5|2|1|S1|A1|cell|Text|x^q|Not",
            "1|6|5|2|1|S1|A1|cell|Text|q^to|Not",
            "1|7|5|2|1|S1|A1|cell|Text|tot|compare_origion",
            "1|8|5|1|1|S1|A2|cell|NumberFormat",
            "1|9|5|1|1|S1|A1:B1|cell,Font|Bold|All",
            "1|10|5|1|1|S1|A1:A2|cell,Font|Bold|All",
            "1|11|5|2|1|S1|A1|cell|Text|q^|Not",
            "1|12|5|1|1|S1|Z1:AA1|cell|Text",
            "1|13|5|1|1|S1|AA1:AB2|cell|Text"))
        Assert.Equal("1,4,6,7,8,10,13", TestFiles.Failed(grader.outputStr))
    End Sub

    <Fact>
    Public Sub Each_compare_kind_passes_and_fails()
        ' Pairs follow one pattern: the odd item passes and the even one fails. Examples are
        ' tolerance 0.5 against 0.1 on the 0.3 gap, the D1 condition against D2 (=4 against =3),
        ' XValues losing a point, and the second category changing Feb to Mar. Past item 28, item
        ' 29 fails because S2 has no password. Item 31 fails because F1 holds no image, while G1
        ' holds the logo. Item 33's tot^to fails.
        Dim grader = Grade(New Exam("book.xls_", Answer, "book.xlsx", Candidate,
            "1|1|5|8|1|S1|A1|cell,Font|Bold",
            "1|2|5|8|1|S1|A1|cell|Text",
            "1|3|5|15|1|S1|A1:A1|cell|Text|tot^al",
            "1|4|5|15|1|S1|C1:C2|cell|Text|a",
            "1|5|5|3|1|S1|A1|cell|has_data",
            "1|6|5|3|1|S1|F1:F2|cell|has_data",
            "1|7|5|3|1|S1|G1:G1|cell|has_image",
            "1|8|5|3|1|S1|F1:F1|cell|has_image",
            "1|9|5|4|1|S1|B1|cell|Value|0.5",
            "1|10|5|4|1|S1|B1|cell|Value|0.1",
            "1|11|5|5|1|S1|x|shape,sales|Type|cell",
            "1|12|5|5|1|S1|x|shape,arrow|Type|cell",
            "1|13|5|6|1|S1|x|Shapes|AlternativeText|x|logo",
            "1|14|5|6|1|S1|x|Shapes|AlternativeText|Not|logo",
            "1|15|5|7|1|S1|D1|cell,format_cal_condition|x|x|x|Formula1",
            "1|16|5|7|1|S1|D2|cell,format_condition|x|x|x|Formula1",
            "1|17|5|9|1|S1|x|sheet|x|pw",
            "1|18|5|9|1|S1|x|sheet|x|bad",
            "1|19|5|10|1|S1|3:10,2:8|x|AlternativeText",
            "1|20|5|10|1|S1|1:1,1:1|x|AlternativeText",
            "1|21|5|11|1|S1|x|shape,sales,Chart,SeriesCollection,1|Values",
            "1|22|5|11|1|S1|x|shape,sales,Chart,SeriesCollection,1|XValues",
            "1|23|5|12|1|S1|A1|cell,Font|Bold",
            "1|24|5|12|1|S1|B1|cell|Value",
            "1|25|5|13|1|S1|x|shape,sales,Chart|CategoryNames|1",
            "1|26|5|13|1|S1|x|shape,sales,Chart|CategoryNames|2",
            "1|27|5|14|1|S1|x|shape,sales,Chart|x",
            "1|28|5|14|1|S1|x|shape,arrow|x",
            "1|29|5|9|1|S2|x|sheet|x|pw",
            "1|30|5|3|1|S1|G1|cell|has_image",
            "1|31|5|3|1|S1|F1|cell|has_image",
            "1|32|5|3|1|S1|B1:B1|cell|has_data",
            "1|33|5|15|1|S1|A1|cell|Text|tot^to",
            "1|34|5|7|1|S1|D3|cell,format_icon_condition1|x|x|x|ID"))
        Assert.Equal("2,4,6,8,10,12,14,16,18,20,22,24,26,28,29,31,33", TestFiles.Failed(grader.outputStr))
    End Sub
End Class
