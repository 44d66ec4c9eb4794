Imports System.Globalization
Imports System.Threading

Public Class UtilityTests
    Public Sub New()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
    End Sub

    ''' <summary>
    ''' The old culture is restored in Finally, so a failing read does not leave later tests in
    ''' another culture.
    ''' </summary>
    Private Shared Function InCulture(ByVal name As String, ByVal read As Func(Of String)) As String
        Dim old = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo(name)
        Try
            Return read()
        Finally
            Thread.CurrentThread.CurrentCulture = old
        End Try
    End Function

    <Fact>
    Public Sub DecodeAnswer_drops_the_key_byte_and_xors_the_rest()
        Dim dir = TestFiles.NewFolder()
        Dim plain = Text.Encoding.UTF8.GetBytes("<Doc a=""1""/>")
        ' Encode puts the key byte second and XORs every other byte with it. The file is therefore
        ' one byte longer than plain.
        File.WriteAllBytes(Path.Combine(dir, "key.xls_"), TestFiles.Encode(plain, &H5A))
        ' DecodeAnswer returns the output path it wrote.
        Dim written = utility.DecodeAnswer(Path.Combine(dir, "key.xls_"), Path.Combine(dir, "key.xxxx"))
        Assert.Equal(Path.Combine(dir, "key.xxxx"), written)
        Assert.Equal(plain, File.ReadAllBytes(written))
        ' The doc comment's case: a 10-byte source gives a 9-byte file.
        File.WriteAllBytes(Path.Combine(dir, "ten.xls_"), TestFiles.Encode(Text.Encoding.ASCII.GetBytes("123456789"), 7))
        ' The nine ASCII digits encode to 10 bytes.
        Assert.Equal(9, File.ReadAllBytes(utility.DecodeAnswer(Path.Combine(dir, "ten.xls_"), Path.Combine(dir, "ten.xxxx"))).Length)
    End Sub

    <Fact>
    Public Sub Error_texts_follow_the_culture_and_fill_their_placeholders()
        ' <1> is filled from the argument and <2> is left as it is.
        Assert.Equal("A1的<2>設定錯誤", InCulture("zh-TW", Function() utility.get_err_txt(1, "A1")))
        Assert.Equal("<2> of A1 is wrong", InCulture("en-US", Function() utility.get_err_txt(1, "A1")))
        Assert.Equal("A1的<2>设置错误", InCulture("zh-CN", Function() utility.get_err_txt(1, "A1")))
        ' A list argument fills <1> with its last element.
        Assert.Equal("Y的<2>設定錯誤", InCulture("zh-TW", Function() utility.get_err_txt(1, New List(Of String) From {"X", "Y"})))
        Assert.Equal("<1>的<2>設定錯誤", InCulture("zh-TW", Function() utility.get_err_txt(1)))
        ' An unknown id gives an empty string, not an error.
        Assert.Equal("", InCulture("zh-TW", Function() utility.get_err_txt(404, "A1")))
    End Sub

    <Fact>
    Public Sub Message_texts_fill_one_placeholder()
        Assert.Equal("Correct, 5 points", InCulture("en-US", Function() utility.get_txt(6, "5")))
        Assert.Equal("找不到s.xlsx檔案，無法評分", InCulture("zh-TW", Function() utility.get_txt(2, "s.xlsx")))
        Assert.Equal("", InCulture("en-US", Function() utility.get_txt(404, "5")))
    End Sub

    <Fact>
    Public Sub Attribute_texts_depend_on_the_culture()
        ' en-US returns the attribute key itself. A culture with no table, such as fr-FR, and an
        ' unknown key both give "".
        Assert.Equal("有資料", InCulture("zh-TW", Function() utility.get_obj_attribute_txt("item_exel", "has_data", 0)))
        Assert.Equal("有图片", InCulture("zh-CN", Function() utility.get_obj_attribute_txt("item_exel", "has_image", 0)))
        Assert.Equal("has_data", InCulture("en-US", Function() utility.get_obj_attribute_txt("item_exel", "has_data", 0)))
        Assert.Equal("", InCulture("fr-FR", Function() utility.get_obj_attribute_txt("item_exel", "has_data", 0)))
        Assert.Equal("", InCulture("zh-TW", Function() utility.get_obj_attribute_txt("item_exel", "it's", 0)))
    End Sub

    <Fact>
    Public Sub Set_data_appends_with_the_next_id_and_updates_by_id()
        Dim dt = TestFiles.MessageTable()
        ' Appending returns the new row's id, here 1 and then 2. Updating by id returns -1 and
        ' changes only that row's result.
        Assert.Equal(1, utility.set_data("開啟學生做答檔", "開啟中", 0, True, dt))
        Assert.Equal(2, utility.set_data("評分", "評分中", 0, True, dt))
        Assert.Equal(-1, utility.set_data("開啟學生做答檔", "開啟成功", 1, False, dt))
        Assert.Equal("開啟成功", dt.Rows(0)("結果"))
        Assert.Equal("評分中", dt.Rows(1)("結果"))
        ' With no table, set_data returns 0.
        Assert.Equal(0, utility.set_data("x", "y", 0, True, Nothing))
    End Sub

    <Fact>
    Public Sub The_answer_key_gives_its_files_and_records()
        ' The first line lists the answer files. The record ending in " _" continues on the next
        ' line.
        Dim key = TestFiles.Write(TestFiles.NewFolder(), "key.txt", "a.xls_,b.xls_", "1|1|5|1", "1|2|5|2| _", "A1|value", "1|3|5|1")
        Assert.Equal("a.xls_,b.xls_", utility.get_files(key))
        Dim a As New BELVIFEN_rsa.anw With {.SrcFile = key}
        Assert.Equal("1|1|5|1", a.get_ans_data(2))
        Assert.Equal(0, a.lines)
        Assert.Equal("1|2|5|2|A1|value", a.get_ans_data(3))
        Assert.Equal(1, a.lines)
        Assert.Equal("1|3|5|1", a.get_ans_data(5))
        Assert.Null(a.get_ans_data(6))
    End Sub

    <Fact>
    Public Sub GetTotalLines_counts_one_past_the_last_line()
        Dim dir = TestFiles.NewFolder()
        ' Three lines count as 4, and an empty file counts as 1.
        Assert.Equal(4, utility.GetTotalLines(TestFiles.Write(dir, "three.txt", "a", "b", "c")))
        File.WriteAllText(Path.Combine(dir, "empty.txt"), "")
        Assert.Equal(1, utility.GetTotalLines(Path.Combine(dir, "empty.txt")))
    End Sub
End Class
