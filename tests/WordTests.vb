Imports System.Globalization
Imports System.Threading

Public Class WordTests
    Private Const Answer As String =
        "<Document><Styles><Style Name=""Heading 1""/><Style Name=""Normal""/></Styles>" &
        "<Paragraphs Style=""Heading 1""><Paragraph Style=""Heading 1""><Range Text=""Annual report""><Font Bold=""True"" Size=""16""/>" &
        "<Information><i Index=""3"" Value=""1""/><i Index=""4"" Value=""2""/></Information>" &
        "<Characters><Character Text=""A""/><Character Text=""n""/><Character Text=""n""/></Characters></Range></Paragraph>" &
        "<Paragraph Style=""Normal""><Range Text=""Sales rose.""><Font Size=""12""/></Range></Paragraph></Paragraphs>" &
        "<Tables><Table><Range><Cells><Cell><Range Text=""Q1""/></Cell><Cell><Range Text=""Q2""/></Cell><Cell><Range Text=""Q3""/></Cell></Cells></Range></Table></Tables>" &
        "<Fields Text=""PAGE""><Field><Code Text=""DATE""/></Field></Fields>" &
        "<Hyperlinks><Hyperlink Address=""C:\docs\a.htm""/><Hyperlink Address=""C:\docs\x.htm""/></Hyperlinks>" &
        "<Shapes><Shape AlternativeText=""logo"" Width=""100""/></Shapes>" &
        "<BuiltInDocumentProperties><Property Index=""14"" Value=""2""/></BuiltInDocumentProperties></Document>"

    ''' <summary>
    ''' The candidate's document: its title reads "Annual Report" at size 16.4 with characters
    ''' "Anx", the third cell Q4, a page field besides the date, its links in another folder and
    ''' the second to y.htm, Information(4) 5; it has a password.
    ''' </summary>
    Private Shared ReadOnly Candidate As String = Answer.Replace("Annual report", "Annual Report").Replace("Size=""16""", "Size=""16.4""").
        Replace("<Character Text=""n""/></Characters>", "<Character Text=""x""/></Characters>").Replace("Q3", "Q4").
        Replace("<Field><Code Text=""DATE""/></Field>", "<Field><Code Text=""DATE""/></Field><Field><Code Text=""PAGE""/></Field>").
        Replace("C:\docs\a.htm", "D:\work\a.htm").Replace("x.htm", "y.htm").Replace("Index=""4"" Value=""2""", "Index=""4"" Value=""5""").
        Replace("<Document>", "<Document Password=""pw"">")

    ''' <summary>
    ''' Every test runs from the test output folder under a fixed zh-TW culture, so relative paths
    ''' and number formatting do not depend on the machine running the tests.
    ''' </summary>
    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
    End Sub

    ''' <summary>
    ''' Wires one grader to an exam's folders and rule key, then runs execScore so callers can read
    ''' Score, eScore and outputStr. The answer file name is taken from the candidate's name:
    ''' "wpa01.docx" becomes "wpa01.doc_". AnsPath gets a trailing backslash while aDocxPath does
    ''' not.
    ''' </summary>
    Private Shared Function Grade(ByVal exam As Exam, ByVal candidateName As String) As CSFWORD2013
        Dim grader As New CSFWORD2013 With {.AppPath = exam.Folder, .AnsPath = exam.AnswerFolder & "\", .msg_dt = TestFiles.MessageTable(), .examin_number = "1"}
        grader.aDocxPath = exam.AnswerFolder
        grader.aDocxFile = Path.GetFileNameWithoutExtension(candidateName) & ".doc_"
        grader.sDocxPath = exam.CandidateFolder
        grader.sDocxFile = candidateName
        grader.ansFile = exam.Key
        grader.execScore()
        Return grader
    End Function

    ''' <summary>
    ''' Shorthand for the common case: Answer against Candidate under the names report.doc_ and
    ''' report.docx, with only the rules varying.
    ''' </summary>
    Private Shared Function Grade(ByVal ParamArray rules() As String) As CSFWORD2013
        Return Grade(New Exam("report.doc_", Answer, "report.docx", Candidate, rules), "report.docx")
    End Function

    <Fact>
    Public Sub An_exam_grades_to_its_score_and_feedback_and_Close_removes_its_copies()
        ' Rule 1 (0 points) and rule 2 (5) compare unchanged parts and pass. Rule 3 (5) hits the
        ' title, which differs in case only, so 5 of 10 points are earned. The passed zero-point
        ' rule adds no feedback line.
        Dim exam As New Exam("report.doc_", Answer, "report.docx", Candidate,
            "1|1|0|1|x|paragraph,Range|2|Text",
            "1|2|5|1|x|paragraph,Range,Font|1|Bold",
            "1|3|5|1|x|paragraph,Range|1|Text")
        Dim grader = Grade(exam, "report.docx")
        grader.Close()
        Assert.Equal(5, grader.Score)
        Assert.Equal(10, grader.eScore)
        Assert.Equal("第2題:設定正確，得5分" & vbCrLf & "第3題:paragraph,Range的Text設定錯誤" & vbCrLf, grader.outputStr)
        Assert.False(File.Exists(Path.Combine(exam.AnswerFolder, "report.xxxx")))
        Assert.False(File.Exists(Path.Combine(exam.CandidateFolder, "report.abcd")))
    End Sub

    <Fact>
    Public Sub A_second_candidate_on_the_same_grader_is_graded_afresh()
        Dim exam As New Exam("report.doc_", Answer, "report.docx", Candidate,
            "1|1|5|1|x|paragraph,Range,Font|1|Bold",
            "1|2|0|1|x|paragraph,Range|1|Text")
        Dim grader = Grade(exam, "report.docx")
        grader.Close()
        ' Grades the same file again on the same object; the asserts expect 5 points and one
        ' feedback line, not a sum or a doubled log.
        grader.sDocxFile = "report.docx"
        grader.execScore()
        grader.Close()
        Assert.Equal(5, grader.Score)
        Assert.Equal("第1題:設定正確，得5分" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_failed_zero_point_item_withholds_the_next_points_and_apostrophe_items_are_skipped()
        ' Rule 1 is worth 0 and fails on the title, and rule 2 then earns nothing even though
        ' paragraph 2 matches. The third rule, whose first field is 9, gives no feedback and adds
        ' nothing to eScore, so eScore is rule 2's 5 alone.
        Dim grader = Grade("1|1|0|1|x|paragraph,Range|1|Text",
                           "1|2|5|1|x|paragraph,Range|2|Text",
                           "9|3|5|1|x|paragraph,Range|2|Text")
        Assert.Equal(0, grader.Score)
        Assert.Equal(5, grader.eScore)
        Assert.Equal("第2題:paragraph,Range的Text設定錯誤" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_missing_candidate_file_ends_grading_with_its_message()
        ' Passes Nothing as the candidate content; grading must stop with only the not-found
        ' message and no expected points counted.
        Dim grader = Grade(New Exam("report.doc_", Answer, "report.docx", Nothing, "1|1|5|1|x|document|1|Name"), "report.docx")
        Assert.Equal(0, grader.eScore)
        Assert.Equal("找不到report.docx檔案，無法評分", grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_rule_on_a_table_the_candidate_lacks_fails_and_grading_goes_on()
        ' Strips the whole table element; the text has no line breaks, so the default regex
        ' options match across it.
        Dim withoutTable = Text.RegularExpressions.Regex.Replace(Answer, "<Tables>.*</Tables>", "")
        ' The cell rule fails on the missing table, yet the Bold rule after it still earns its 5
        ' points.
        Dim grader = Grade(New Exam("report.doc_", Answer, "report.docx", withoutTable,
            "1|1|5|1|x|cell,Range|1|Text|1",
            "1|2|5|1|x|paragraph,Range,Font|1|Bold"), "report.docx")
        grader.Close()
        Assert.Equal(5, grader.Score)
        Assert.Equal("1", TestFiles.Failed(grader.outputStr))
    End Sub

    <Theory>
    <InlineData("report.docx")>
    <InlineData("wpa01.docx")>
    <InlineData("wpa02.docx")>
    Public Sub Character_and_cell_ranges_are_walked_to_their_end(ByVal candidateName As String)
        ' Characters are "Ann" against "Anx", so range 1-2 ("An") matches and 2-3 ("nn" against
        ' "nx") fails. Cells are Q1,Q2,Q3 against Q1,Q2,Q4, which gives the same split. The three
        ' names check that the answer file follows the candidate's name.
        Dim exam As New Exam(Path.GetFileNameWithoutExtension(candidateName) & ".doc_", Answer, candidateName, Candidate,
            "1|1|5|1|x|character|1|Text|1-2",
            "1|2|5|1|x|character|1|Text|2-3",
            "1|3|5|1|x|cell,Range|1|Text|1-2",
            "1|4|5|1|x|cell,Range|1|Text|2-3")
        Assert.Equal("2,4", TestFiles.Failed(Grade(exam, candidateName).outputStr))
    End Sub

    <Fact>
    Public Sub Address_tolerance_search_style_and_password_rules()
        ' Link 1 differs only in folder and passes; link 2 differs in file name and fails. Size 16
        ' against 16.4 is off by 0.4, inside a 0.5 tolerance but outside 0.2. A search for
        ' D:\work\a.htm finds the candidate's link, and one for C:\docs\a.htm does not. "Annual"
        ' sits in a Heading 1 paragraph, "Sales" in Normal, and neither is in Title. Password "pw"
        ' matches and "no" does not.
        Dim grader = Grade("1|1|5|1|x|Hyperlinks,1|x|Address",
                           "1|2|5|1|x|Hyperlinks,2|x|Address",
                           "1|3|5|2|x|paragraph,Range,Font|1|Size|x|0.5",
                           "1|4|5|2|x|paragraph,Range,Font|1|Size|x|0.2",
                           "1|5|5|3|x|Paragraphs|x|Style|x|",
                           "1|6|5|3|x|Fields|x|Text|x|var",
                           "1|8|5|3|x|Hyperlinks|x|Address|D:\work\a.htm|x",
                           "1|9|5|3|x|Hyperlinks|x|Address|C:\docs\a.htm|x",
                           "1|10|5|15|x|document|x|x|x|Annual|Heading 1",
                           "1|11|5|15|x|document|x|x|x|Sales|Heading 1",
                           "1|12|5|15|x|document|x|x|x|Annual|Title",
                           "1|13|5|13|x|document|x|x|x|pw",
                           "1|14|5|13|x|document|x|x|x|no")
        Assert.Equal("2,4,9,11,12,14", TestFiles.Failed(grader.outputStr))
        ' The answer document carries no password, so a password rule against it fails.
        Dim unprotected As New Exam("report.doc_", Answer, "report.docx", Answer, "1|1|5|13|x|document|x|x|x|pw")
        Assert.Equal("1", TestFiles.Failed(Grade(unprotected, "report.docx").outputStr))
    End Sub

    <Fact>
    Public Sub The_other_compare_kinds_pass_and_fail()
        ' Information index 3 holds 1 in both documents and index 4 holds 2 against 5, so rule 3
        ' passes and rule 4 fails. "annual" is found in "Annual Report" and "budget" is not. Kind
        ' 12 fails paragraph 1, which differs in one letter's case, while kind 14 passes it.
        ' Character 3 is "n" against "x" and fails.
        Dim exam As New Exam("report.doc_", Answer, "report.docx", Candidate,
            "1|1|5|4|x|x|x|x|x|logo.jpg",
            "1|2|5|4|x|x|x|x|x|chart.jpg",
            "1|3|5|7|x|paragraph,Range|1|x|3",
            "1|4|5|7|x|paragraph,Range|1|x|4",
            "1|5|5|9|x|document|x|x",
            "1|6|5|10|x|paragraph,Range,Text|1|annual",
            "1|7|5|10|x|paragraph,Range,Text|1|budget",
            "1|8|5|12|x|paragraph,Range|2|Text",
            "1|9|5|12|x|paragraph,Range|1|Text",
            "1|10|5|14|x|paragraph,Range|1|Text",
            "1|11|5|14|x|character|1|Text|3")
        ' The image rules read these files from the answer folder, so they must exist before
        ' grading: the logo file matches the candidate's shape, and the chart file does not.
        File.WriteAllText(Path.Combine(exam.AnswerFolder, "logo.jpg"), "<Shape AlternativeText=""logo"" Width=""100""/>")
        File.WriteAllText(Path.Combine(exam.AnswerFolder, "chart.jpg"), "<Chart/>")
        Assert.Equal("2,4,7,9,11", TestFiles.Failed(Grade(exam, "report.docx").outputStr))
    End Sub
End Class
