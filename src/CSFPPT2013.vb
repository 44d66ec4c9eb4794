' Grades a candidate's PowerPoint work against answer presentations. Both sets are opened in one
' PowerPoint instance, and each item of an answer key is checked by comparing objects taken from
' both. execScore drives the run: it starts PowerPoint, decodes and opens the answer files first,
' then opens the candidate files. It then reads the key entry by entry, storing each entry's
' fields in shared fields that getObject and the Compare methods read. Set the file and path
' properties and ansFile before calling execScore. Setting sPptxFile clears the totals, so set it
' before each grading run.
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports MsoTriState = Microsoft.Office.Core.MsoTriState
Imports System.IO
Imports BELVIFEN_rsa

Partial Public Class CSFPPT2013
    ''' <summary>
    ''' One PowerPoint instance holds every presentation. Answers are opened before candidate files,
    ''' so their indexes come first.
    ''' </summary>
    Private _pt As PPT.Application
    Private _sPptxPath As String
    Private _sPptxFile As String
    ''' <summary>
    ''' A comma-separated list of encoded answer file names. DecodeOpenFile derives _dPptxFile from
    ''' it by renaming extensions.
    ''' </summary>
    Private _aPptxFile As String
    Private _aPptxPath As String
    Private _dPptxFile As String
    Private _dPptxPath As String
    Private _ansFile As String
    ''' <summary>
    ''' The number of answer files. In the not-found branch it is also the index of the last answer
    ''' presentation.
    ''' </summary>
    Private _fileCount As Integer = 0
    ''' <summary>
    ''' The candidate file being graded. It is set once when there is one answer file, and from each
    ''' key entry's last field when there are more.
    ''' </summary>
    Private _currentFile As String
    ''' <summary>
    ''' One "num,result,score,errMsg" string per graded item, in key order. Only the scoring loop
    ''' reads the result and score fields back.
    ''' </summary>
    Private _ScoreHistory() As String
    Private _StrScore() As String
    ''' <summary>
    ''' The fields num through propertyName hold the current key entry. getObject and the Compare
    ''' methods read them, so they are only valid during that entry's evaluation.
    ''' </summary>
    Private num As String
    Private errMsg As String
    Private thisScore As String
    Private compare As String
    Private objIndex As String
    Private objType As String
    Private objData As String
    Private propertyName As String
    Private _outputStr As String
    ''' <summary>
    ''' _Score counts points for items that passed. _eScore counts every evaluated item's points,
    ''' which gives the total available.
    ''' </summary>
    Private _Score As Integer = 0
    Private _eScore As Integer = 0
    Private _Log As StreamWriter
    ''' <summary>
    ''' Candidate file names, with a parallel list of backup copy names that use renamed extensions.
    ''' </summary>
    Private sFile() As String
    Private sFilecopy() As String
    Private _tag_file As String = ""
    Public AnsPath As String = ""
    Public AnsFilePath As String = ""
    Public AppPath As String = ""
    Public msg_dt As DataTable = Nothing
    Public progress As ProgressBar
    Public examin_number As String = ""
    Public ReadOnly Property Score() As Integer
        Get
            Return _Score
        End Get
    End Property
    Public ReadOnly Property eScore() As Integer
        Get
            Return _eScore
        End Get
    End Property
    Public ReadOnly Property outputStr() As String
        Get
            Return _outputStr
        End Get
    End Property
    Public Property ansFile() As String
        Get
            Return _ansFile
        End Get
        Set(ByVal value As String)
            _ansFile = value
        End Set
    End Property
    Public Property sPptxFile() As String
        Get
            Return _sPptxFile
        End Get
        Set(ByVal value As String)
            ' Assigning a new student file resets both totals, the history and the feedback.
            _Score = 0
            _eScore = 0
            _outputStr = ""
            If Not _ScoreHistory Is Nothing Then
                _ScoreHistory = Nothing
            End If
            _sPptxFile = value
        End Set
    End Property
    Public Property aPptxFile() As String
        Get
            Return _aPptxFile
        End Get
        Set(ByVal value As String)
            _aPptxFile = value
        End Set
    End Property
    Public Property sPptxPath() As String
        Get
            Return _sPptxPath
        End Get
        Set(ByVal value As String)
            _sPptxPath = value
        End Set
    End Property
    Public Property aPptxPath() As String
        Get
            Return _aPptxPath
        End Get
        Set(ByVal value As String)
            _aPptxPath = value
        End Set
    End Property
    Public Sub StartPowerPoint12()
        ' An existing instance is reused, so repeated calls open only one application.
        If _pt Is Nothing Then
            _pt = New PPT.Application
            _pt.Visible = MsoTriState.msoTrue
        End If
    End Sub
    ''' <summary>
    ''' A new slot is added only when the last slot is non-empty. An entry left blank is overwritten
    ''' rather than followed.
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        Else
            If _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
                ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
            End If
        End If
        ' thisScore and errMsg are read from the fields at call time, so this must run after they
        ' are set for the current item.
        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore & "," & errMsg
    End Sub
    Public Sub closePresentations()
        Dim i As Integer = 0
        Try
            ' Closing from the highest index down keeps the indexes of presentations not yet
            ' closed unchanged. Any failure ends the loop silently.
            For i = _pt.Presentations.Count To 1 Step -1
                _pt.Presentations.Item(i).Close()
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Sub DecodeOpenFile()
        Dim file() As String
        Dim dfile() As String
        Dim strfile() As String
        ' Each answer's decoded name comes from swapping placeholder extensions. For example,
        ' "a.thm_" gives "a.thmx".
        _dPptxFile = _aPptxFile.Replace(".ppt_", ".xxxx")
        _dPptxFile = _dPptxFile.Replace(".thm_", ".thmx")
        _dPptxFile = _dPptxFile.Replace(".pot_", ".potx")
        ' AnsFilePath is captured before the trailing backslash is added, so decoded files are
        ' written to the folder as given.
        AnsFilePath = _aPptxPath
        If Not _aPptxPath.EndsWith("\") Then
            _aPptxPath &= "\"
        End If
        file = _aPptxFile.Split(",")
        dfile = _dPptxFile.Split(",")
        strfile = _sPptxFile.Split(",")
        _fileCount = file.Length
        If _fileCount = 1 Then
            _currentFile = strfile(0)
        End If
        ' Each answer is decoded into AnsFilePath and the decoded copy is opened with a window.
        ' Answers therefore occupy indexes 1 through _fileCount.
        For i As Integer = 0 To file.Length - 1
            _tag_file = utility.DecodeAnswer(_aPptxPath & "\" & file(i), AnsFilePath & "\" & dfile(i))
            _pt.Presentations.Open(_tag_file, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
        Next
    End Sub
    Public Sub execScore()
        Dim l_ret As String, i As Integer
        Dim retBl As Boolean, retDouble As Double
        Dim ppt1, ppt2, ppt4, ppt5 As Object
        Dim fileID1 As String

        ' Answers must be opened before candidate files, because get_ppt_index and the fixed index
        ' 2 rely on that order.
        StartPowerPoint12()
        DecodeOpenFile()

        Dim rdr As StreamReader = New StreamReader(_ansFile)
        Dim i3 As Integer = 0
        Dim anw1 As anw
        _Log = New StreamWriter(AppPath & "\" & log_DebugLog, True)
        _Log.WriteLine("本次評分題號：POWERPOINT 2013 第 " & examin_number & "  題")
        _Log.WriteLine("評分日期:" & System.DateTime.Today.ToString("yyyy/MM/dd"))
        sFile = _sPptxFile.Split(",")
        sFilecopy = _sPptxFile.Split(",")
        Dim retData As Integer = -1
        ' The log and the key file are closed however grading ends.
        Try
            ' Each candidate file is backed up under a renamed extension, and then the original is
            ' opened.
            For i = 0 To sFile.Length - 1
                If System.IO.File.Exists(_sPptxPath & "\" & sFile(i)) Then
                    sFilecopy(i) = sFilecopy(i).Replace(".pptx", ".abcd")
                    sFilecopy(i) = sFilecopy(i).Replace(".pptm", ".abcd")
                    sFilecopy(i) = sFilecopy(i).Replace(".potx", ".abce")
                    sFilecopy(i) = sFilecopy(i).Replace(".thmx", ".abcf")
                    retData = set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                    System.IO.File.Copy(_sPptxPath & "\" & sFile(i), _sPptxPath & "\" & sFilecopy(i), True)
                    _pt.Presentations.Open(_sPptxPath & "\" & sFile(i), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                    set_data("開啟學生做答檔", "開啟成功", retData, False, msg_dt)
                Else
                    ' A missing student file stops grading. The last decoded answer is closed and its
                    ' file deleted, and outputStr holds the not-found message instead of feedback.
                    fileID1 = _pt.Presentations(_fileCount).FullName
                    set_data("開啟學生做答檔", "開啟失敗", retData, False, msg_dt)
                    ' The not-found branch closes the last opened answer and deletes its decoded
                    ' file. Exit Sub still runs the Finally block below.
                    _pt.Presentations(_fileCount).Close()
                    If System.IO.File.Exists(fileID1) Then
                        System.IO.File.Delete(fileID1)
                    End If
                    _outputStr = sFile(i) & " is not found"
                    Exit Sub
                End If
            Next
            i3 = 0
            Dim aa As String
            anw1 = New anw
            anw1.SrcFile = _ansFile
            If Not progress Is Nothing Then
                ' The progress bar is scaled to the key's line count and advanced with the line
                ' counter.
                progress.Maximum = GetTotalLines(_ansFile)
                progress.Value = 0
            End If
            Do
                aa = rdr.ReadLine
                i3 += 1
                If Not progress Is Nothing Then
                    progress.Value = i3
                End If
                ' A blank line, or the end of the key, ends grading.
                If aa = "" Or aa Is Nothing Then
                    Exit Do
                End If
                ' The entry is fetched from the anw parser by line number rather than from the
                ' line just read.
                l_ret = anw1.get_ans_data(i3)
                If l_ret Is Nothing Then
                    Exit Do
                End If
                If l_ret = "" Then
                    Exit Do
                End If
                _StrScore = l_ret.Split("|")
                ' An entry may span several lines of the key. Skipping anw1.lines keeps the line
                ' counter aligned with get_ans_data.
                i3 = i3 + anw1.lines

                ' Lines without a "|" are not items and are skipped.
                If l_ret.IndexOf("|") <> -1 Then
                    _pt.WindowState = PPT.PpWindowState.ppWindowMinimized
                    errMsg = get_err_txt(_StrScore(0))
                    ' The placeholder "<1>" in the error text is filled from field 5. "<2>" is
                    ' filled from field 7, and if the entry has no field 7, the failure is ignored
                    ' and "<2>" stays.
                    errMsg = errMsg.Replace("<1>", _StrScore(5))
                    Try
                        errMsg = errMsg.Replace("<2>", _StrScore(7))
                    Catch ex As Exception

                    End Try
                    ' Key fields are 0 error text id, 1 item number, 2 points, 3 comparison code,
                    ' 4 index, 5 object path, 6 lookup data, 7 optional property, 8 numeric
                    ' argument for some codes, and the last field a file name.
                    num = "第" & _StrScore(1).Trim & "題:"
                    retData = set_data("評分" & num, "評分中", 0, True, msg_dt)
                    thisScore = _StrScore(2).Trim
                    compare = _StrScore(3).Trim
                    objIndex = _StrScore(4).Trim
                    objType = _StrScore(5).Trim
                    objData = _StrScore(6).Trim
                    propertyName = getPropertyName(If(_StrScore.Length > 7, _StrScore(7), "").Trim())
                    If _fileCount > 1 Then
                        _currentFile = _StrScore(_StrScore.Length - 1)
                    End If
                    ' An error text starting with "'" skips the item entirely. It is not
                    ' evaluated, recorded in history, or counted in _eScore.
                    If errMsg.Substring(0, 1) = "'" Then
                    Else
                        Select Case compare
                            ' Code "1" compares the first answer with the first candidate file.
                            ' Code "12" compares the second pair, through get_ppt_index.
                            Case "1", "12"
                                If compare = "1" Then
                                    ppt1 = getObject(get_ppt_index(1))
                                    ppt2 = getObject(get_ppt_index(2))
                                    retBl = Compare1(ppt1, ppt2)
                                ElseIf compare = "12" Then
                                    ppt1 = getObject(get_ppt_index(3))
                                    ppt2 = getObject(get_ppt_index(4))
                                    retBl = Compare1(ppt1, ppt2)
                                End If
                            Case "3"
                                ' Codes 3, 6, 10 and 11 use fixed indexes. Index 2 is the
                                ' candidate file only when there is one answer file.
                                ppt1 = getObject(2)
                                retBl = Compare3(ppt1)
                            Case "2", "8"
                                ppt4 = getObject(get_ppt_index(1))
                                ppt5 = getObject(get_ppt_index(2))

                                retDouble = Convert.ToDouble(_StrScore(8).Trim)
                                retBl = Compare2(ppt4, ppt5, retDouble)
                            Case "4"
                                ' Compare4 runs only when exactly one answer and one candidate
                                ' presentation are open. Otherwise the item fails.
                                If _pt.Presentations.Count = 2 Then
                                    retBl = Compare4(objIndex, objType)
                                Else
                                    retBl = False
                                End If
                            Case "5"
                                retBl = Compare5(objType)
                            Case "6"
                                ppt1 = getObject(1)
                                ppt2 = getObject(2)
                                retBl = Compare6(ppt1, ppt2)
                            Case "7"
                                ' Codes 7 and 9 compare the same-named file in the answer folder
                                ' and the candidate folder. The name comes from field 5.
                                Dim objFile1 As String = _aPptxPath & "\" & objType
                                Dim objFile2 As String = _sPptxPath & "\" & objType
                                retBl = Compare7(objFile1, objFile2)
                            Case "9"
                                Dim objFile1 As String = _aPptxPath & "\" & objType
                                Dim objFile2 As String = _sPptxPath & "\" & objType
                                retBl = Compare9(objFile1, objFile2)
                            Case "10"
                                ' Code 10 passes when the object is absent from the candidate's
                                ' presentation.
                                Dim obj As Object = getObject(2)
                                If Not obj Is Nothing Then
                                    retBl = False
                                    _Log.WriteLine(num & objType & "error,because " & obj.Name.ToString & " is found.")
                                Else
                                    retBl = True
                                    _Log.WriteLine(num & objType & ".is correct.")
                                End If
                            Case "11"
                                retBl = Compare11(2, _StrScore(8).Trim)
                            Case "13"
                                retBl = Compare13()
                            Case "14"
                                retBl = Compare14()
                        End Select
                        Dim rb As Boolean
                        set_data("評分第" & num & "題", "評分完成", retData, False, msg_dt)
                        addScoreHistory(num, retBl.ToString())
                        ' Every evaluated item adds its points to the expected total, whether it
                        ' passed or not.
                        _eScore += Convert.ToInt32(thisScore)
                        rb = False
                        If retBl = True And Convert.ToInt32(thisScore) > 0 Then
                            rb = True
                            ' A passing item with points still fails if any zero-point item
                            ' recorded just before it failed. The walk back stops at the first
                            ' item that has points. For example, with history "第3題:,False,0" then
                            ' "第4題:,True,5", item 4 earns nothing and its error text is output.
                            If _ScoreHistory.Length > 1 Then
                                For j As Integer = _ScoreHistory.Length - 2 To 0 Step -1
                                    Dim sa() As String = _ScoreHistory(j).Split(",")
                                    If sa(2) = "0" Then
                                        If sa(1).ToLower = "false" Then
                                            rb = False
                                            Exit For
                                        End If
                                    Else
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        ' Zero-point items only act as prerequisites. They add neither score nor
                        ' feedback.
                        If rb = True And Convert.ToInt32(thisScore) > 0 Then
                            _Score += Convert.ToInt32(thisScore)
                            _outputStr += num & get_txt(6, thisScore) & ControlChars.NewLine
                        ElseIf rb = False And Convert.ToInt32(thisScore) > 0 Then
                            _outputStr += num & errMsg & ControlChars.NewLine
                        End If
                    End If
                End If
            Loop While (Not aa Is Nothing)
        Finally
            _Log.Close()
            rdr.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The object a rule compares, from presentation fileIndex (as get_ppt_index gives it).
    ''' objType's first part is the kind, and picks the lookup by objIndex (the slide, or a
    ''' master: 0 title, -1 slide master, -2 the layout named by the last field, -3 handout, -4
    ''' notes) and objData:
    ''' "presentation"  the presentation
    ''' "slide"         slide objIndex, selected in the presentation's window
    ''' "shape", "alternative_shape"  by alternative text (getShapeObj)
    ''' "shapename"     by name (getShapeObjbyName)        "autoshape"  by AutoShapeType (getAShapeObj)
    ''' "text"          by text it holds (getTextObj)       "text1"      by its whole text (getTextObj1)
    ''' "note"          a notes page shape by its text (getNoteTextObj)
    ''' "groupshape"    a group item by alternative text (getShape_from_group)
    ''' "grouptext"     a group item by its text, objData "group name^text" in the named group
    '''                 only (getTextObj_from_group)
    ''' "mastershape"   a master shape by alternative text (getMasterShapeObj)
    ''' "mastertext"    a master shape by its text (getMasterTextObj)
    ''' "hyperlink"     by the text it displays (getHyperlinkObj)
    ''' "chart"         by its shape's name, or "1" for the first (getChart)
    ''' "table"         by "columns,rows,top-left text" (getTable)
    ''' "effect", "timing"  the objData^n-th main-sequence effect, or its Timing, of the shape whose
    '''                 alternative text is objData (getMainSequence)
    ''' Later parts name the part a rule compares and are read step by step, a name as a member
    ''' and a number as an item, as in "shape,TextFrame,TextRange,Font". What is not found is
    ''' Nothing.
    ''' </summary>
    Public Function getObject(ByVal fileIndex As Integer) As Object
        Try
            ' The first part selects the lookup. The remaining parts are resolved afterwards by
            ' get_path_obj, starting at part 1.
            Dim parts() As String = objType.Split(",")
            Dim obj As Object = Nothing
            ' A non-numeric objIndex throws here, and the catch below turns that into Nothing.
            Dim sIndex As Integer = Convert.ToInt32(objIndex)
            Select Case parts(0)
                Case "presentation"
                    obj = _pt.Presentations(fileIndex)
                Case "slide"
                    ' The slide is looked up after the presentation's window has been made active
                    ' by select_object.
                    select_object(fileIndex, Nothing)
                    obj = _pt.Presentations(fileIndex).Slides(sIndex)
                Case "shape", "alternative_shape"
                    obj = getShapeObj(fileIndex, objData)
                Case "shapename"
                    obj = getShapeObjbyName(fileIndex, objData)
                Case "autoshape"
                    obj = getAShapeObj(fileIndex, objData)
                Case "text"
                    obj = getTextObj(fileIndex, sIndex, objData)
                Case "text1"
                    obj = getTextObj1(fileIndex, sIndex, objData)
                Case "note"
                    obj = getNoteTextObj(fileIndex, sIndex, objData)
                Case "groupshape"
                    obj = getShape_from_group(fileIndex, sIndex, objData)
                Case "grouptext"
                    ' With "^", the group name before it restricts the search to that group.
                    ' Without "^", the text is searched without a group name.
                    If objData.IndexOf("^") > -1 Then
                        obj = getTextObj_from_group(fileIndex, sIndex, objData.Split("^")(1), objData.Split("^")(0))
                    Else
                        obj = getTextObj_from_group(fileIndex, sIndex, objData)
                    End If
                Case "mastershape"
                    obj = getMasterShapeObj(fileIndex, objData, sIndex)
                Case "mastertext"
                    obj = getMasterTextObj(fileIndex, sIndex, objData)
                Case "hyperlink"
                    obj = getHyperlinkObj(fileIndex, objData)
                Case "chart"
                    obj = getChart(fileIndex, objData)
                Case "table"
                    obj = getTable(fileIndex, objData)
                Case "effect", "timing"
                    Dim effectOf() As String = objData.Split("^")
                    ' For "effect", the lookup data "alt^n" finds the shape by alternative text
                    ' "alt" and takes its nth main-sequence effect. Mode 0 returns the effect
                    ' itself and mode 1 returns its Timing. For example, "Title^2" asks for the
                    ' second effect of the shape whose alternative text is "Title".
                    obj = getMainSequence(fileIndex, sIndex, getShapeObj(fileIndex, effectOf(0)), If(parts(0) = "effect", 0, 1), Convert.ToInt32(effectOf(1)))
            End Select
            Return get_path_obj(obj, parts, 1)
        Catch ex As Exception
            ' What the candidate's presentation lacks, such as a slide, is logged and read as
            ' Nothing, so the Compare method fails the item.
            _Log.WriteLine(num + " error =>" + ex.Message)
            Return Nothing
        End Try
    End Function
    Public Function get_ppt_index(ByVal ptype As Integer) As Integer
        ' With exactly two presentations (one answer, one candidate), ptype is the index itself.
        ' With four, the answers are at 1 and 2 and the candidates at 3 and 4, so 1→1, 2→3, 3→2,
        ' 4→4 pairs each answer with its candidate. Any other ptype returns 0.
        If _pt.Presentations.Count = 2 Then
            get_ppt_index = ptype
        Else
            If ptype = 1 Then
                get_ppt_index = 1
            ElseIf ptype = 2 Then
                get_ppt_index = 3
            ElseIf ptype = 3 Then
                get_ppt_index = 2
            ElseIf ptype = 4 Then
                get_ppt_index = 4
            Else
            End If
        End If
    End Function
End Class
