Imports System.Globalization
Imports System.Threading

Public Class AccessTests
    ''' <summary>
    ''' The answer database as XML. Candidate is derived from it by literal Replace calls, so each
    ''' searched text must occur here exactly as written, or that difference silently vanishes and
    ''' the candidate matches the answer there.
    ''' </summary>
    Private Const Answer As String =
        "<Database><TableDefs><TableDef Name=""Customers""><Fields><Field Name=""ID"" Size=""4""/><Field Name=""Name"" Size=""50""/><Field Name=""City"" Size=""30""/></Fields>" &
        "<Indexes><Index Name=""PrimaryKey"" Primary=""True""/></Indexes>" &
        "<Properties><Property Name=""Description"" Value=""Customers in Taipei""/></Properties>" &
        "<Rows><Row ID=""1"" Name=""Ann Lee"" City=""Taipei""/><Row ID=""2"" Name=""Bob"" City=""Tainan""/><Row ID=""3"" Name=""Cy"" City=""Taipei""/></Rows></TableDef></TableDefs>" &
        "<QueryDefs><QueryDef Name=""TaipeiCustomers"" SQL=""select * from Customers where City = 'Taipei'""/>" &
        "<QueryDef Name=""ByCity"" SQL=""select * from Customers where City = @city""><Parameters><Parameter Name=""city""/></Parameters></QueryDef></QueryDefs>" &
        "<Relations><Relation Name=""CustOrders"" Table=""Customers"" ForeignTable=""Orders""/></Relations>" &
        "<Forms><Form Name=""OrderForm""/><Form Name=""CustForm"" RecordSource=""Customers""><Controls>" &
        "<Control Name=""cboCity"" ControlType=""111"" Section=""0""><ItemData><i Value=""Taipei""/></ItemData><Selected><i Value=""False""/></Selected></Control>" &
        "<Control Name=""txtCity"" ControlType=""109"" Section=""0"" ControlSource="""" Value=""North""/><Control Name=""txtZone"" ControlType=""109"" Section=""0"" ControlSource="""" Value=""A""/>" &
        "<Control Name=""cmdOpen"" ControlType=""104"" Section=""0"" OnGotFocus=""OpenForm OrderForm""/>" &
        "<Control Name=""Label0"" ControlType=""100"" Section=""0"" Caption=""Name:"" Left=""100"" Top=""100""/>" &
        "<Control Name=""Text1"" ControlType=""109"" Section=""0"" ControlSource=""Name"" FontWeight=""700"" Left=""1200"" Top=""100""/></Controls></Form></Forms>" &
        "<Reports><Report Name=""CustReport"" Caption=""Customer list""/></Reports></Database>"

    ''' <summary>
    ''' The candidate's database: City is 20 long, Bob lives in Kaohsiung, the text box is not
    ''' bold, the report's caption reads "Customer table", the zone is B and the button opens
    ''' nothing.
    ''' </summary>
    Private Shared ReadOnly Candidate As String = Answer.Replace("Size=""30""", "Size=""20""").Replace("Tainan", "Kaohsiung").
        Replace("FontWeight=""700""", "FontWeight=""400""").Replace("Customer list", "Customer table").
        Replace("Value=""A""", "Value=""B""").Replace(" OnGotFocus=""OpenForm OrderForm""", "")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with the working directory
    ''' at the test output folder and the thread culture set to zh-TW before any grading runs.
    ''' </summary>
    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Thread.CurrentThread.CurrentCulture = New CultureInfo("zh-TW")
    End Sub

    ''' <summary>
    ''' Points the grader at the exam's answer copy (shop.accd_) and the candidate's shop.accdb,
    ''' then scores. It does not call Close, so a caller can still re-run the grader before cleaning
    ''' up.
    ''' </summary>
    Private Shared Function Grade(ByVal exam As Exam) As CSFACCESS2013
        Dim grader As New CSFACCESS2013 With {.AppPath = exam.Folder, .AnsPath = exam.AnswerFolder, .msg_dt = TestFiles.MessageTable(), .examin_number = "1"}
        grader.aAcdbPath = exam.AnswerFolder
        grader.aAcdbFile = "shop.accd_"
        grader.sAcdbPath = exam.CandidateFolder
        grader.sAcdbFile = "shop.accdb"
        grader.ansFile = exam.Key
        grader.execScore()
        Return grader
    End Function

    ''' <summary>
    ''' Builds an exam from the shared Answer and Candidate databases plus the given rule rows,
    ''' grades it and closes the grader at once, leaving only its results to assert on.
    ''' </summary>
    Private Shared Function Grade(ByVal ParamArray rules() As String) As CSFACCESS2013
        Dim grader = Grade(New Exam("shop.accd_", Answer, "shop.accdb", Candidate, rules))
        grader.Close()
        Return grader
    End Function

    <Fact>
    Public Sub An_exam_grades_to_its_score_and_feedback_and_Close_removes_its_copies()
        Dim exam As New Exam("shop.accd_", Answer, "shop.accdb", Candidate,
            "1|1|5|1|1|Customers|X|x|Name",
            "1|2|5|1|1|Customers|field|City|Size")
        Dim grader = Grade(exam)
        grader.Close()
        ' Score is the 5 points of item 1 alone, while eScore of 10 is the 5 of each of the two
        ' items, whether passed or not.
        Assert.Equal(5, grader.Score)
        Assert.Equal(10, grader.eScore)
        ' Item 2 fails because City's Size is 30 in the answer and 20 in the candidate. The output
        ' ends with an extra blank line.
        Assert.Equal("第1題:設定正確，得5分" & vbCrLf & "第2題:Customers的City設定錯誤" & vbCrLf & vbCrLf, grader.outputStr)
        ' After Close, these two files must be absent from the answer and candidate folders.
        Assert.False(File.Exists(Path.Combine(exam.AnswerFolder, "shop.xxxx")))
        Assert.False(File.Exists(Path.Combine(exam.CandidateFolder, "shop.abcd")))

        ' The same grader, handed the candidate's file again, grades it afresh.
        grader.sAcdbFile = "shop.accdb"
        ' The same object is graded again after Close. Identical Score, eScore and output show
        ' that nothing from the first run carries over.
        grader.execScore()
        grader.Close()
        Assert.Equal(5, grader.Score)
        Assert.Equal(10, grader.eScore)
        Assert.Equal("第1題:設定正確，得5分" & vbCrLf & "第2題:Customers的City設定錯誤" & vbCrLf & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub An_item_earns_nothing_once_a_row_of_it_failed_and_apostrophe_items_are_skipped()
        Dim grader = Grade("3|1|0|1|1|Customers|field|City|Size",
                           "1|1|5|1|1|Customers|X|x|Name",
                           "9|2|5|1|1|Customers|field|City|Size",
                           "1|3|5|1|1|Customers|X|x|Name")
        ' Only item 3 scores. Item 1 fails on its City row, so its passing Name row earns nothing,
        ' and item 2's row adds no line to the output.
        Assert.Equal(5, grader.Score)
        Assert.Equal(10, grader.eScore)
        Assert.Equal("第1題:找不到City" & vbCrLf & vbCrLf & "第3題:設定正確，得5分" & vbCrLf, grader.outputStr)
    End Sub

    <Fact>
    Public Sub A_missing_candidate_file_ends_grading_with_its_message()
        ' With no candidate XML there is no candidate file, so grading stops with that one message
        ' and totals no points.
        Dim grader = Grade(New Exam("shop.accd_", Answer, "shop.accdb", Nothing, "1|1|5|1|1|Customers|X|x|Name"))
        Assert.Equal(0, grader.eScore)
        Assert.Equal("找不到shop.accdb檔案，無法評分", grader.outputStr)
    End Sub

    <Fact>
    Public Sub Each_object_type_is_found_and_compared()
        Dim grader = Grade("1|1|5|1|1|Customers|X|x|Name",
                           "1|2|5|1|1|Customers|field|City|Size",
                           "1|3|5|1|1|Customers|index|PrimaryKey|Primary",
                           "1|4|5|1|2|TaipeiCustomers|recordset|x|RecordCount",
                           "1|5|5|1|2|select * from Customers where City like 'T%'|recordset|x|RecordCount",
                           "1|6|5|1|3|TaipeiCustomers|X|x|SQL",
                           "1|7|5|1|4|CustForm|textbox,0|controlsource,name|FontWeight",
                           "1|8|5|1|4|CustForm|label,0|caption,name|Left",
                           "1|9|5|1|5|CustReport|X|x|Caption",
                           "1|10|5|1|7|CustOrders|X|x|ForeignTable",
                           "1|11|5|1|7|0|X|x|Table",
                           "1|12|5|1|1|Customers|field|Phone|Size|No",
                           "1|13|5|1|1|Customers|field|City|Size|No")
        ' Items 4 and 5 show the recordset rule counting rows. The named query finds two Taipei
        ' rows in both databases, while City like 'T%' matches three answer rows but only two
        ' candidate rows, since Kaohsiung does not start with T. Item 12 passes with No for Phone,
        ' a field neither database has, while item 13 fails for City.
        Assert.Equal("2,5,7,9,13", TestFiles.Failed(grader.outputStr))
    End Sub

    <Fact>
    Public Sub Data_position_and_text_rules_pass_and_fail()
        ' Item 1 passes for the unchanged row, item 2 fails on the changed city, and item 3 fails
        ' for a name no row has. Items 4 and 5 compare whole rows 1 and 2 the same way.
        Dim grader = Grade("1|1|5|3|1|Customers|Name|Ann Lee|City",
                           "1|2|5|3|1|Customers|Name|Bob|City",
                           "1|3|5|3|1|Customers|Name|Carol|City",
                           "1|4|5|4|1|Customers|1|x|Name,City",
                           "1|5|5|4|1|Customers|2|x|Name,City",
                           "1|6|5|7|4|CustForm|textbox,0|controlsource,name|Left|label,0,caption,name|1500",
                           "1|7|5|7|4|CustForm|textbox,0|controlsource,name|Left|label,0,caption,name|500",
                           "1|8|5|13|5|CustReport|X|x|Caption|customer,table",
                           "1|9|5|13|5|CustReport|X|x|Caption|customer,list",
                           "1|10|5|23|3|ByCity|X|Taipei|RecordCount",
                           "1|11|5|23|3|ByCity|X|null|RecordCount",
                           "1|12|5|3|1|Customers|City|Taipei|Name",
                           "1|13|5|4|1|Orders|1|x|Name",
                           "1|14|5|10|5|CustReport|X|invoice|Caption",
                           "1|15|5|15|4|CustForm|X|x|Top|label,name,label0|textbox,name,txtnone",
                           "1|16|5|26|1|Customers|X|x|Description|taipei",
                           "1|17|5|26|1|Customers|X|x|Description|tainan",
                           "1|18|5|22|5|CustReport|X|x|Caption|customer",
                           "1|19|5|22|5|CustReport|X|x|Caption|list")
        ' Text checks ignore case. The lowercase customer and table of items 8 and 18 pass against
        ' the caption Customer table, and taipei in item 16 passes against Customers in Taipei,
        ' while list and tainan fail.
        Assert.Equal("2,3,5,7,9,12,13,14,15,17,19", TestFiles.Failed(grader.outputStr))
    End Sub

    <Fact>
    Public Sub The_combo_box_and_button_rules_read_what_the_database_describes()
        ' Item 1 passes with txtCity, which is North in both databases. Item 2 fails because
        ' txtZone is B instead of A. Item 3 fails because the candidate's button has no OnGotFocus
        ' that opens OrderForm.
        Dim grader = Grade("1|1|5|5|4|CustForm|combobox,0|name,cbocity|0,textbox,0,name,txtcity",
                           "1|2|5|5|4|CustForm|combobox,0|name,cbocity|0,textbox,0,name,txtzone",
                           "1|3|5|19|4|CustForm|btn,0|name,cmdopen|OrderForm|1")
        Assert.Equal("2,3", TestFiles.Failed(grader.outputStr))
    End Sub
End Class
