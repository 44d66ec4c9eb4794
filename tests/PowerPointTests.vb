Imports System.Globalization
Imports System.Threading

Public Class PowerPointTests
    ''' <summary>
    ''' Three shapes sit on one slide. The two logos share an alternative text, and only the title
    ''' has a text frame, with bold text.
    ''' </summary>
    Private Const Answer As String =
        "<Presentation><Slides><Slide><Shapes>" &
        "<Shape Name=""Title 1"" AlternativeText=""title"" HasTextFrame=""True"" Top=""100"" Left=""10"" Width=""400"" Height=""80"" ZOrderPosition=""1""><TextFrame><TextRange Text=""Annual report""><Font Bold=""True""/></TextRange></TextFrame></Shape>" &
        "<Shape Name=""Logo"" AlternativeText=""logo"" HasTextFrame=""False"" Top=""10"" Left=""10"" Width=""50"" Height=""50"" ZOrderPosition=""2""/>" &
        "<Shape Name=""Logo 2"" AlternativeText=""logo"" HasTextFrame=""False"" Top=""300"" Left=""10"" Width=""50"" Height=""50"" ZOrderPosition=""3""/>" &
        "</Shapes></Slide></Slides></Presentation>"

    ''' <summary>
    ''' The candidate's presentation: the title reads "Annual Report", the logo lies 2 points
    ''' lower, a badge stands where the key has nothing, and the logo comes before the title.
    ''' </summary>
    Private Shared ReadOnly Candidate As String = Answer.Replace("Annual report", "Annual Report").Replace("Top=""10""", "Top=""12""").
        Replace("ZOrderPosition=""1""", "ZOrderPosition=""5""").
        Replace("Name=""Logo 2"" AlternativeText=""logo""", "Name=""Badge"" AlternativeText=""badge""").Replace("Top=""300""", "Top=""200""")

    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
    End Sub

    ''' <summary>
    ''' When a grader is passed in, it is reused and only its file settings are overwritten. Unlike
    ''' the Excel helper, AnsPath gets a trailing backslash, and Close runs before returning.
    ''' </summary>
    Private Shared Function Grade(ByVal exam As Exam, Optional ByVal candidateFiles As String = "show.pptx", Optional ByVal grader As CSFPPT2013 = Nothing) As CSFPPT2013
        If grader Is Nothing Then grader = New CSFPPT2013 With {.AppPath = exam.Folder, .AnsPath = exam.AnswerFolder & "\", .msg_dt = TestFiles.MessageTable(), .examin_number = "1"}
        grader.aPptxPath = exam.AnswerFolder
        grader.aPptxFile = "show.ppt_"
        grader.sPptxPath = exam.CandidateFolder
        grader.sPptxFile = candidateFiles
        grader.ansFile = exam.Key
        grader.execScore()
        grader.Close()
        Return grader
    End Function

    <Fact>
    Public Sub An_exam_grades_to_its_score_and_feedback()
        ' Item 1 is worth 0 and passes silently. Item 3 fails only on case ("Annual report"
        ' against "Annual Report"), so text comparison is case-sensitive. The result is a score of
        ' 5 out of an eScore of 10.
        Dim grader = Grade(New Exam("show.ppt_", Answer, "show.pptx", Candidate,
            "1|1|0|1|1|shape|logo|Name",
            "1|2|5|1|1|shape,TextFrame,TextRange,Font|title|Bold",
            "1|3|5|1|1|shape,TextFrame,TextRange|title|Text"))
        Assert.Equal(5, grader.Score)
        Assert.Equal(10, grader.eScore)
        Assert.Equal("第2題:設定正確，得5分" & vbCrLf & "第3題:shape,TextFrame,TextRange的Text設定錯誤" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_second_candidate_on_the_same_grader_is_graded_afresh()
        Dim exam As New Exam("show.ppt_", Answer, "show.pptx", Candidate,
            "1|1|5|1|1|shape|logo|Name",
            "1|2|0|1|1|shape,TextFrame,TextRange|title|Text")
        ' The inner Grade runs first, and its closed grader is handed to the outer call to grade
        ' the same exam again.
        Dim grader = Grade(exam, grader:=Grade(exam))
        Assert.Equal(5, grader.Score)
        Assert.Equal("第1題:設定正確，得5分" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_failed_zero_point_item_withholds_the_next_points()
        ' Item 1 is worth 0 and fails on the title's case. Item 2's logo name matches, yet it
        ' still shows as wrong and the score stays 0.
        Dim grader = Grade(New Exam("show.ppt_", Answer, "show.pptx", Candidate,
            "1|1|0|1|1|shape,TextFrame,TextRange|title|Text",
            "1|2|5|1|1|shape|logo|Name"))
        Assert.Equal(0, grader.Score)
        Assert.Equal("第2題:shape的Name設定錯誤" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_missing_candidate_file_ends_grading_and_removes_only_the_decoded_answer()
        ' A Nothing candidate leaves no show.pptx in the candidate folder.
        Dim exam As New Exam("show.ppt_", Answer, "show.pptx", Nothing, "1|1|5|1|1|shape|logo|Name")
        Dim grader = Grade(exam)
        ' The missing-file message is in English even under zh-TW.
        Assert.Equal("show.pptx is not found", grader.outputStr)
        Assert.False(File.Exists(Path.Combine(exam.AnswerFolder, "show.xxxx")))
        ' The log lands in exam.Folder, which is the grader's AppPath.
        Assert.Contains("POWERPOINT 2013", File.ReadAllText(Path.Combine(exam.Folder, "wolog.log")))
        Dim second As New Exam("show.ppt_", Answer, "show.pptx", Candidate, "1|1|5|1|1|shape|logo|Name")
        ' With two files listed, the first one exists and the message names the second. The
        ' decoded answer is removed, and the existing candidate file stays.
        Assert.Equal("b.pptx is not found", Grade(second, "show.pptx,b.pptx").outputStr)
        Assert.False(File.Exists(Path.Combine(second.AnswerFolder, "show.xxxx")))
        Assert.True(File.Exists(Path.Combine(second.CandidateFolder, "show.pptx")))
    End Sub

    <Fact>
    Public Sub With_a_third_presentation_open_a_kind_4_item_fails()
        Dim exam As New Exam("show.ppt_", Answer, "show.pptx", Candidate,
            "1|1|5|1|1|shape|logo|Name",
            "1|2|5|4|1|x|logo.png|x")
        ' The copy gives two candidate presentations next to the answer, so three are open when
        ' the kind 4 item runs.
        File.Copy(Path.Combine(exam.CandidateFolder, "show.pptx"), Path.Combine(exam.CandidateFolder, "b.pptx"))
        Assert.Equal("2", TestFiles.Failed(Grade(exam, "show.pptx,b.pptx").outputStr))
    End Sub

    <Fact>
    Public Sub A_rule_on_a_slide_the_candidate_lacks_fails_and_grading_goes_on()
        ' Only the answer gets a second slide, and the candidate is the plain one-slide answer.
        ' Item 1 fails on slide 2, and item 2 still passes on slide 1.
        Dim twoSlides = Answer.Replace("</Slides>", "<Slide><Shapes><Shape Name=""Chart"" AlternativeText=""chart""/></Shapes></Slide></Slides>")
        Dim grader = Grade(New Exam("show.ppt_", twoSlides, "show.pptx", Answer,
            "1|1|5|1|2|shape|chart|Name",
            "1|2|5|1|1|shape,TextFrame,TextRange|title|Text"))
        Assert.Equal(5, grader.Score)
        Assert.Equal("1", TestFiles.Failed(grader.outputStr))
    End Sub

    <Fact>
    Public Sub Shape_rules_pass_and_fail()
        ' Trace: the logo moved 2 points, so kind 2 with 2 passes and kind 8 with 1 fails. The
        ' alternative-text geometry matches for the logo, but not for badge, which the key lists
        ' as a logo at Top 300. ghost passes kind 10 with or without the fifth field, while badge
        ' fails it. The candidate's z-order is Logo before Title, so that order passes.
        Dim grader = Grade(New Exam("show.ppt_", Answer, "show.pptx", Candidate,
            "1|1|5|2|1|shape|logo|Top|2",
            "1|2|5|8|1|shape|logo|Top|1",
            "1|3|5|3|1|alternative_shape|logo|Top|Left|Width|Height",
            "1|4|5|3|1|alternative_shape|badge|Top|Left|Width|Height",
            "1|5|5|10|1|shape|ghost|x",
            "1|6|5|10|1|shape|badge|x",
            "1|7|5|11|1|x|x|ZOrderPosition|Logo,Title",
            "1|8|5|11|1|x|x|ZOrderPosition|Title,Logo",
            "1|9|5|10|1|shape|ghost"))
        Assert.Equal("2,4,6,8", TestFiles.Failed(grader.outputStr))
    End Sub

    <Fact>
    Public Sub File_rules_pass_and_fail()
        ' Items 7 to 10 put a file name where the slide number usually goes. They read
        ' handout.docx and data.xlsx from the candidate folder.
        Dim exam As New Exam("show.ppt_", Answer, "show.pptx", Candidate,
            "1|1|5|5|1|show.pptx|x|x|10",
            "1|2|5|5|1|show.pptx|x|x|99999",
            "1|3|5|7|1|media|x|x",
            "1|4|5|7|1|media2|x|x",
            "1|5|5|9|1|show.pptx|x|x",
            "1|6|5|9|1|show.pdf|x|x",
            "1|7|5|13|handout.docx|paragraph,Range|1|Text|Slide 1",
            "1|8|5|13|handout.docx|paragraph,Range|1|Text|Slide 2",
            "1|9|5|14|data.xlsx|cell,font|A1|bold|True",
            "1|10|5|14|data.xlsx|cell,x|A1|value|9")
        ' Both answer media folders get a png, but only media gets one on the candidate side. That
        ' makes item 3 pass and item 4 fail.
        For Each folder In {"media", "media2"}
            Directory.CreateDirectory(Path.Combine(exam.AnswerFolder, folder))
            Directory.CreateDirectory(Path.Combine(exam.CandidateFolder, folder))
            File.WriteAllText(Path.Combine(exam.AnswerFolder, folder, folder & ".png"), "")
        Next
        File.WriteAllText(Path.Combine(exam.CandidateFolder, "media", "media.png"), "")
        File.WriteAllText(Path.Combine(exam.CandidateFolder, "handout.docx"), "<Document><Paragraphs><Paragraph><Range Text=""Slide 1""/></Paragraph></Paragraphs></Document>")
        ' A1 is bold but holds 5, so the bold check passes and the value 9 check fails.
        File.WriteAllText(Path.Combine(exam.CandidateFolder, "data.xlsx"), "<Workbook><Sheets><Sheet Name=""S1""><Cell Address=""A1"" Value=""5""><Font Bold=""True""/></Cell></Sheet></Sheets></Workbook>")
        Assert.Equal("2,4,6,8,10", TestFiles.Failed(Grade(exam).outputStr))
    End Sub

    ''' <summary>
    ''' Slide numbers 0, -1, -2, -3 and -4 reach the shapes of TM, SM, the Title Only layout, HM and
    ''' NM respectively, as items 21, 12, 13, 19 and 20 show.
    ''' </summary>
    Private Const Rich As String =
        "<Presentation HasTitleMaster=""True"">" &
        "<TitleMaster><Shapes><Shape Name=""TM"" AlternativeText=""tm"" HasTextFrame=""False""/></Shapes></TitleMaster>" &
        "<SlideMaster><Shapes><Shape Name=""SM"" AlternativeText=""sm"" HasTextFrame=""False""/></Shapes><CustomLayouts><CustomLayout Name=""Title Only""><Shapes>" &
        "<Shape Name=""LT"" AlternativeText=""lt"" HasTextFrame=""True""><TextFrame><TextRange Text=""layout title""/></TextFrame></Shape></Shapes></CustomLayout></CustomLayouts></SlideMaster>" &
        "<HandoutMaster><Shapes><Shape Name=""HM""/></Shapes></HandoutMaster><NotesMaster><Shapes><Shape Name=""NM""/></Shapes></NotesMaster>" &
        "<Slides><Slide SlideIndex=""1"" HasNotesPage=""True""><Shapes>" &
        "<Shape Name=""Title 1"" Type=""14"" AlternativeText=""title"" AutoShapeType=""1"" HasTextFrame=""True"" HasChart=""False"" HasTable=""False""><TextFrame><TextRange Text=""Annual report""/></TextFrame></Shape>" &
        "<Shape Name=""Group 2"" Type=""6"" AlternativeText=""group"" AutoShapeType=""-2"" HasTextFrame=""False"" HasChart=""False"" HasTable=""False""><GroupItems>" &
        "<Shape Name=""Star"" AlternativeText=""star"" HasTextFrame=""True""><TextFrame><TextRange Text=""Go""/></TextFrame></Shape></GroupItems></Shape>" &
        "<Shape Name=""Chart 3"" AlternativeText=""chart"" AutoShapeType=""-2"" HasTextFrame=""False"" HasChart=""True"" HasTable=""False""><Chart ChartType=""51""/></Shape>" &
        "<Shape Name=""Table 4"" AlternativeText=""table"" AutoShapeType=""-2"" HasTextFrame=""False"" HasChart=""False"" HasTable=""True""><Table>" &
        "<Rows><Row><Cells><Cell><Shape><TextFrame><TextRange Text=""Name""/></TextFrame></Shape></Cell></Cells></Row></Rows><Columns><Column/></Columns></Table></Shape>" &
        "</Shapes><NotesPage><Shapes><Shape Name=""Notes"" HasTextFrame=""True""><TextFrame><TextRange Text=""Say hello""/></TextFrame></Shape></Shapes></NotesPage>" &
        "<Hyperlinks><Hyperlink TextToDisplay=""our site"" Address=""http://example.com/""/></Hyperlinks>" &
        "<TimeLine><MainSequence><Effect EffectType=""10""><Shape Name=""Title 1""/><Timing Duration=""0.5""/></Effect></MainSequence></TimeLine>" &
        "</Slide></Slides></Presentation>"

    ''' <summary>The title comes before the group: the group lookups pass over a shape that is no group.</summary>
    <Fact>
    Public Sub Each_lookup_kind_finds_its_object()
        ' Lookups ignore case ("title 1" finds Title 1) and accept partial text ("annual",
        ' "hello"). grouptext takes an optional group name before ^. The candidate differs from
        ' the answer only in the hyperlink's address, so only item 14 fails.
        Dim grader = Grade(New Exam("show.ppt_", Rich, "show.pptx", Rich.Replace("example.com", "example.org"),
            "1|1|5|1|1|presentation,Slides|x|Count",
            "1|2|5|1|1|slide|x|SlideIndex",
            "1|3|5|1|1|shape|title|Name",
            "1|4|5|1|1|shapename|title 1|AlternativeText",
            "1|5|5|1|1|autoshape|1|Name",
            "1|6|5|1|1|text|annual|Name",
            "1|7|5|1|1|text1|annual report|Name",
            "1|8|5|1|1|note|hello|Name",
            "1|9|5|1|1|groupshape|star|Name",
            "1|10|5|1|1|grouptext|go|Name",
            "1|11|5|1|1|grouptext|Group 2^go|Name",
            "1|12|5|1|-1|mastershape|sm|Name",
            "1|13|5|1|-2|mastertext|layout|Name|Title Only",
            "1|14|5|1|1|hyperlink|our|Address",
            "1|15|5|1|1|chart|Chart 3|ChartType",
            "1|16|5|1|1|table,Rows|1,1,Name|Count",
            "1|17|5|1|1|effect|title^1|EffectType",
            "1|18|5|1|1|timing|title^1|Duration",
            "1|19|5|1|-3|shapename|hm|Name",
            "1|20|5|1|-4|shapename|nm|Name",
            "1|21|5|1|0|mastershape|tm|Name"))
        Assert.Equal("14", TestFiles.Failed(grader.outputStr))
    End Sub
End Class
