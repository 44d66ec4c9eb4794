' Grades a student's Excel 2013 workbooks against answer workbooks by reading a scoring script one
' record at a time. A caller sets the paths and comma-separated file lists, then calls execScore.
' Setting sXlsxFile resets the totals and closes open workbooks, so it must come before each run.
' execScore starts one shared Excel instance and decodes and opens the answer workbooks through
' DecodeOpenFile. It then backs up and opens each student workbook and hands each pipe-separated
' record to a comparison routine chosen by its method code. Each result goes into _ScoreHistory
' through addScoreHistory, and Score, eScore and outputStr expose the totals and feedback
' afterwards.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class CSFEXCEL2013
    ''' <summary>
    ''' One Excel instance holds every opened workbook. StartExcel12 creates it lazily, and the
    ''' sXlsxFile setter closes workbooks only when it exists.
    ''' </summary>
    Public _ex As Excel.Application
    ''' <summary>
    ''' Comma-separated student workbook names relative to _sXlsxPath; DecodeOpenFile and execScore
    ''' each split it again.
    ''' </summary>
    Dim _sXlsxFile As String
    Dim _sXlsxPath As String
    ''' <summary>
    ''' Comma-separated answer workbook names under _aXlsxPath; the number of entries becomes
    ''' _fileCount.
    ''' </summary>
    Dim _aXlsxFile As String
    Dim _aXlsxPath As String
    ''' <summary>
    ''' Built in DecodeOpenFile from _aXlsxFile by Replace, which adds no commas, so it splits into
    ''' as many entries as the answer list and dFile(i) pairs with aFile(i).
    ''' </summary>
    Dim _dXlsxFile As String
    Dim _dXlsxPath As String
    Dim _ansFile As String
    ''' <summary>
    ''' One entry per graded record in the form "number,True/False,points". addScoreHistory grows
    ''' it, and execScore reads earlier entries back to check zero-point prerequisites.
    ''' </summary>
    Dim _ScoreHistory() As String
    ''' <summary>
    ''' The current scoring record split on "|"; the field positions are listed where execScore
    ''' splits it.
    ''' </summary>
    Dim _StrScore() As String
    ''' <summary>
    ''' Number of answer workbooks. Above 1, each record names its own target file in field 9.
    ''' </summary>
    Dim _fileCount As Integer = 0
    Dim _currentFile As String

    ''' <summary>
    ''' These hold the current record's parsed fields between steps of execScore; addScoreHistory
    ''' reads thisScore, so thisScore must be set before that call.
    ''' </summary>
    Dim num, errMsg, thisScore, compare, sheetType, sheetName, propertyName, objectStr, cellAddress As String
    Dim _outputStr As String
    Dim _Score As Double = 0
    ''' <summary>
    ''' Sum of the points of every graded record, passed or not, while _Score counts only passed
    ''' ones.
    ''' </summary>
    Dim _eScore As Double = 0
    Dim _eType As Integer = 0
    Dim _Log As IO.StreamWriter
    ''' <summary>
    ''' sFile keeps the student file names; sFilecopy holds the backup names with their extension
    ''' swapped.
    ''' </summary>
    Dim sFile() As String
    Dim sFilecopy() As String
    ''' <summary>
    ''' Passed to Compare7 as its second argument; execScore itself does not assign it.
    ''' </summary>
    Dim oRange As Object
    ''' <summary>
    ''' Path returned by utility.DecodeAnswer for the answer workbook opened last.
    ''' </summary>
    Private _tag_file As String = ""

    Public AnsPath As String = ""
    Public AnsFilePath As String = ""
    Public AppPath As String = ""
    Public msg_dt As Data.DataTable = Nothing
    Public progress As System.Windows.Forms.ProgressBar
    Public examin_number As String = ""

    ''' <summary>
    ''' Needs StartExcel12 to have run and the file lists set. AnsFilePath takes _aXlsxPath before
    ''' the trailing backslash is added, so each decoded file is written into that same folder.
    ''' </summary>
    Sub DecodeOpenFile()
        ' For example, an answer list "q1.xls_" gives the decoded name "q1.xxxx".
        _dXlsxFile = _aXlsxFile.Replace(".xls_", ".xxxx")
        _dXlsxPath = AnsPath
        AnsFilePath = _aXlsxPath
        If Not _aXlsxPath.EndsWith("\") Then
            _aXlsxPath = _aXlsxPath + "\"
        End If
        Dim aFile() As String = _aXlsxFile.Split(",")
        Dim dFile() As String = _dXlsxFile.Split(",")
        Dim ssFile() As String = _sXlsxFile.Split(",")
        _fileCount = aFile.Length
        ' With a single answer file the records carry no file field, so the target is fixed here
        ' to the first student file.
        If _fileCount = 1 Then
            _currentFile = ssFile(0)
        End If
        For i As Integer = 0 To aFile.Length - 1
            ' Each answer file is decoded to its paired name, and the path DecodeAnswer returns is
            ' what Excel opens.
            _tag_file = utility.DecodeAnswer(_aXlsxPath & "\" & aFile(i), AnsFilePath & "\" & dFile(i))
            _ex.Workbooks.Open(_tag_file)
        Next
    End Sub
    Public Property aXlsxPath() As String
        Get
            Return _aXlsxPath
        End Get
        Set(ByVal Value As String)
            _aXlsxPath = Value
        End Set
    End Property
    Public Property sXlsxPath() As String
        Get
            Return _sXlsxPath
        End Get
        Set(ByVal Value As String)
            _sXlsxPath = Value
        End Set
    End Property


    Public ReadOnly Property Score As Double
        Get
            Return _Score
        End Get
    End Property

    ''' <summary>
    ''' The Double total is converted to Integer on return, so a fractional total is rounded to a
    ''' whole number.
    ''' </summary>
    Public ReadOnly Property eScore As Integer
        Get
            Return _eScore
        End Get

    End Property

    Public ReadOnly Property outputStr As String
        Get
            Return _outputStr
        End Get
    End Property

    Public Property sXlsxFile() As String
        Get
            Return _sXlsxFile
        End Get
        Set(ByVal Value As String)
            ' Assigning a new student file list resets both totals, the history and the feedback
            ' and closes open workbooks, so set it before each execScore.
            _Score = 0
            _eScore = 0
            _outputStr = ""
            If Not _ex Is Nothing Then
                closeWorkbook()
            End If
            If Not _ScoreHistory Is Nothing Then
                _ScoreHistory = Nothing
            End If
            _sXlsxFile = Value
        End Set
    End Property

    Public Property aXlsxFile() As String
        Get
            Return _aXlsxFile
        End Get
        Set(ByVal Value As String)
            _aXlsxFile = Value
        End Set
    End Property

    Public Property ansFile() As String
        Get
            Return _ansFile
        End Get
        Set(ByVal Value As String)
            _ansFile = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as an Integer, so a non-numeric string fails on assignment.
    ''' </summary>
    Public Property eType() As String
        Get
            Return _eType
        End Get
        Set(ByVal Value As String)
            _eType = Value
        End Set
    End Property

    ''' <summary>
    ''' Later calls reuse the existing instance. DisplayAlerts is turned off so that opening and
    ''' closing workbooks do not wait on dialog prompts.
    ''' </summary>
    Public Sub StartExcel12()
        If _ex Is Nothing Then
            _ex = New Excel.Application
            _ex.DisplayAlerts = False
        End If
    End Sub

    ''' <summary>
    ''' The first call creates a single empty slot and fills it. Later calls grow the array only
    ''' when the last slot is filled, so after three calls it holds three entries. Each entry takes
    ''' thisScore from the field, not from a parameter.
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        Else
            If Not _ScoreHistory(UBound(_ScoreHistory)) = "" Then
                ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
            End If
        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num & "," & res & "," & thisScore
    End Sub

    ''' <summary>
    ''' Results accumulate in _Score, _eScore, _outputStr and _ScoreHistory without being reset
    ''' here; the sXlsxFile setter does the reset.
    ''' </summary>
    Public Sub execScore()
        StartExcel12()
        DecodeOpenFile()
        Dim s As String
        Dim sr As New IO.StreamReader(_ansFile)
        Dim anw1 As BELVIFEN_rsa.anw
        Dim counter As Integer = 0

        ' Opened in append mode, so each run adds its header to the same debug log.
        _Log = New IO.StreamWriter(AppPath & "\" & utility.log_DebugLog, True)
        _Log.WriteLine("本次評分題號：EXCEL 2013 第 " & examin_number & "  題")
        _Log.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))
        sFile = _sXlsxFile.Split(",")
        sFilecopy = _sXlsxFile.Split(",")

        Dim icurrent As Integer = -1
        Dim ext As String
        ' Every student file must exist. The first missing one aborts grading, so no record is
        ' scored.
        For i = 0 To sFile.Length - 1
            If IO.File.Exists(_sXlsxPath & "\" & sFile(i)) Then

                ' ext is the text from the last dot, so "ans.xlsx" gives ".xlsx" and the backup
                ' name becomes "ans.abcd".
                ext = sFilecopy(i).Substring(sFilecopy(i).LastIndexOf("."))
                sFilecopy(i) = sFilecopy(i).Replace(ext, ".abcd")
                icurrent = utility.set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                ' The backup is written, overwriting any earlier one, before the original workbook
                ' is opened in Excel.
                IO.File.Copy(_sXlsxPath & "\" & sFile(i), _sXlsxPath & "\" & sFilecopy(i), True)
                _ex.Workbooks.Open(_sXlsxPath & "\" & sFile(i))
                utility.set_data("開啟學生做答檔", "開啟成功", icurrent, False, msg_dt)
            Else
                utility.set_data("開啟學生做答檔", "開啟失敗", icurrent, False, msg_dt)
                ' The feedback is replaced by the missing-file message, and the scores stay as the
                ' setter left them.
                _outputStr = utility.get_txt(2, sFile(i))
                ' Close deletes sFilecopy, so it keeps only the copies made before this file.
                ReDim Preserve sFilecopy(i - 1)
                ' These are closed here because Exit Sub skips the closes after the loop. If the
                ' very first file is missing, i - 1 is -1 and the ReDim leaves sFilecopy empty.
                sr.Close()
                _Log.Close()
                Exit Sub
            End If
        Next

        counter = 0
        anw1 = New BELVIFEN_rsa.anw
        anw1.SrcFile = _ansFile
        If Not progress Is Nothing Then
            ' The bar runs over the script's total line count, with counter as its position.
            progress.Maximum = utility.GetTotalLines(_ansFile)
            progress.Value = 0
        End If
        Do

            ' s only decides when to stop: an empty or missing line ends grading. The record
            ' itself comes from anw1.get_ans_data at index counter.
            s = sr.ReadLine()
            counter += 1
            If Not progress Is Nothing Then
                progress.Value = counter
            End If

            If s Is Nothing Or s = "" Then
                Exit Do
            End If

            Dim result As String
            result = anw1.get_ans_data(counter)


            If result Is Nothing Then
                Exit Do
            ElseIf result = "" Then
                Exit Do
            End If

            ' Moves counter past the extra lines the record occupied, so the next index points at
            ' the following record, while sr still reads one line per pass.
            counter = counter + anw1.lines

            ' Records without "|" are passed over without scoring.
            If result.IndexOf("|") = -1 Then

            Else
                ' Fields are: 0 error-message code, 1 question number, 2 points, 3 method code, 4
                ' sheet kind, 5 sheet name, 6 cell address or index range, 7 object or sheet
                ' number, 8 property, 9 file name when several files are open. The last field may
                ' be a modifier such as "All", "compare_origion" or "Not".
                _StrScore = result.Split("|")

                errMsg = utility.get_err_txt(_StrScore(0))

                ' StrScore(5)是表單名稱
                ' StrScore(7)是物件名稱或工作表名稱
                errMsg = errMsg.Replace("<1>", _StrScore(5))
                errMsg = errMsg.Replace("<2>", _StrScore(7))

                num = "第" & _StrScore(1).Trim & "題:"
                icurrent = utility.set_data("評分" & num, "評分中", 0, True, msg_dt)
                thisScore = _StrScore(2).Trim
                compare = _StrScore(3).Trim  '評分方式
                sheetType = _StrScore(4).Trim ' 表單種類
                sheetName = _StrScore(5).Trim ' 表單名
                objectStr = _StrScore(7).Trim ' 物件名稱或工作表題號

                cellAddress = _StrScore(6).Trim
                propertyName = getPropertyName(_StrScore(8).Trim)
                If _fileCount > 1 Then
                    _currentFile = _StrScore(9).Trim
                End If

                Dim er_out As String
                ' Error text starting with an apostrophe marks a record that is not graded: it
                ' gets no history entry, no points and no feedback.
                er_out = errMsg.Substring(0, 1)
                Dim result2 As Boolean
                If er_out = "'" Then

                Else
                    ' Methods 1 and 8 share the same traversal and differ only in the third
                    ' argument given to Compare1.
                    If compare = "1" Or compare = "8" Then

                        If objectStr.StartsWith("cell") Then
                            ' A single cell, or a last field of "All", is compared as one object
                            ' at index 0. A colon range is counted by getCells, each index 1 to
                            ' that count is compared, and the first mismatch ends the check.
                            If cellAddress.IndexOf(":") = -1 Or _StrScore(_StrScore.Length - 1) = "All" Then

                                Dim al As Object = getObject(1, 0)
                                Dim ar As Object = getObject(2, 0)

                                If compare = "1" Then
                                    result2 = Compare1(al, ar, False)
                                End If
                                If compare = "8" Then
                                    result2 = Compare1(al, ar, True)
                                End If
                            Else
                                Dim i As Integer = getCells(cellAddress)
                                For j As Integer = 1 To i
                                    Dim al As Object = getObject(1, j)
                                    Dim ar As Object = getObject(2, j)

                                    Dim res As Boolean
                                    If compare = "1" Then
                                        res = Compare1(al, ar, False)
                                    End If
                                    If compare = "8" Then
                                        res = Compare1(al, ar, True)
                                    End If
                                    result2 = res
                                    If Not res Then
                                        result2 = False
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ' For non-cell objects, cellAddress may be an index range "m-n"; for
                            ' example, "2-4" compares indices 2, 3 and 4 and stops at the first
                            ' false.
                            If cellAddress.IndexOf("-") = -1 Then

                                Dim al As Object = getObject(1, 0)
                                Dim ar As Object = getObject(2, 0)

                                result2 = Compare1(al, ar, False)
                            Else

                                Dim m As Integer = Convert.ToInt32(cellAddress.Substring(0, cellAddress.IndexOf("-")))
                                Dim n As Integer = Convert.ToInt32(cellAddress.Substring(cellAddress.IndexOf("-") + 1))
                                For i As Integer = m To n
                                    Dim al As Object = getObject(1, i)
                                    Dim ar As Object = getObject(2, i)
                                    Dim res As Boolean = Compare1(al, ar, False)
                                    result2 = res
                                    If res = False Then
                                        result2 = False
                                        Exit For

                                    End If

                                Next
                            End If
                        End If


                    ElseIf compare = "2" Then

                        Dim origin As Boolean = False '是否比對原始值
                        Dim booleanFlag As Boolean = True  '設定判定True或False
                        ' Only one last field exists, so "compare_origion" and "Not" cannot both
                        ' apply to the same record.
                        If _StrScore(_StrScore.Length - 1) = "compare_origion" Then
                            origin = True
                        End If
                        If _StrScore(_StrScore.Length - 1) = "Not" Then
                            booleanFlag = False
                        End If

                        If cellAddress.IndexOf(":") = -1 Then

                            Dim al As Object = getObject(1, 0)
                            Dim ar As Object = getObject(2, 0)

                            result2 = Compare2(al, ar, origin, booleanFlag)
                        Else
                            Dim i As Integer = getCells(cellAddress)
                            For j As Integer = 1 To i
                                Dim al As Object = getObject(1, j)
                                Dim ar As Object = getObject(2, j)
                                Dim res As Boolean = Compare2(al, ar, origin, booleanFlag)
                                result2 = res
                                If res = False Then
                                    result2 = False
                                    Exit For

                                End If

                            Next
                        End If
                    ElseIf compare = "15" Then
                        Dim origin As Boolean = False '是否比對原始值
                        Dim booleanFlag As Boolean = True  '設定判定True或False
                        If _StrScore(_StrScore.Length - 1) = "compare_origion" Then
                            origin = True
                        End If
                        If _StrScore(_StrScore.Length - 1) = "Not" Then
                            booleanFlag = False
                        End If
                        If cellAddress.IndexOf(":") = -1 Then

                            Dim al As Object = getObject(1, 0)
                            Dim ar As Object = getObject(2, 0)

                            result2 = Compare15(al, ar, origin, booleanFlag)
                        Else
                            Dim i As Integer = getCells(cellAddress)
                            For j As Integer = 1 To i
                                Dim al As Object = getObject(1, j)
                                Dim ar As Object = getObject(2, j)

                                Dim res As Boolean = Compare15(al, ar, origin, booleanFlag)

                                result2 = res
                                If res = False Then
                                    result2 = False
                                    Exit For

                                End If

                            Next
                        End If

                    ElseIf compare = "3" Then
                        result2 = Compare3()
                    ElseIf compare = "4" Then
                        ' Method 4 uses the same "m-n" index range form as non-cell objects under
                        ' methods 1 and 8.
                        If cellAddress.IndexOf("-") = -1 Then

                            Dim al As Object = getObject(1, 0)
                            Dim ar As Object = getObject(2, 0)

                            result2 = Compare4(al, ar)

                        Else

                            Dim m As Integer = Convert.ToInt32(cellAddress.Substring(0, cellAddress.IndexOf("-")))
                            Dim n As Integer = Convert.ToInt32(cellAddress.Substring(cellAddress.IndexOf("-") + 1))
                            For i As Integer = m To n
                                Dim al As Object = getObject(1, i)
                                Dim ar As Object = getObject(2, i)

                                Dim res As Boolean = Compare4(al, ar)
                                result2 = res
                                If res = False Then
                                    result2 = False
                                    Exit For

                                End If

                            Next
                        End If
                    ElseIf compare = "5" Then

                        Dim al As Object = getObject(1, 0)
                        Dim ar As Object = getObject(2, 0)

                        result2 = Compare5(al, ar)
                    ElseIf compare = "6" Then
                        Dim al As Object = getObject(1, 0)
                        ' Method 6 reads its "Not" modifier from field 9 rather than from the last
                        ' field.
                        If _StrScore(9) = "Not" Then
                            result2 = Compare6(al, False)
                        Else
                            result2 = Compare6(al, True)
                        End If
                    ElseIf compare = "7" Then
                        If cellAddress.IndexOf(":") = -1 Then

                            Dim ar As Object = getObject(2, 0)

                            ' Only the second object is fetched here, and it is compared with
                            ' oRange.
                            result2 = Compare7(ar, oRange)
                        Else
                            Dim i As Integer = getCells(cellAddress)
                            For j As Integer = 1 To i
                                Dim ar As Object = getObject(2, j)

                                result2 = Compare7(ar, oRange)
                                If result2 = False Then
                                    Exit For
                                End If

                            Next
                        End If


                    ElseIf compare = "9" Then

                        Dim ar As Object = getObject(1, 0)
                        result2 = Compare9(ar)

                    ElseIf compare = "10" Then
                        result2 = Compare10()

                    ElseIf compare = "11" Then

                        Dim al As Object = getObject(1, 0)
                        Dim ar As Object = getObject(2, 0)

                        result2 = Compare11(al, ar)

                    ElseIf compare = "12" Then

                        Dim al As Object = getObject(1, 0)
                        Dim ar As Object = getObject(2, 0)

                        result2 = Compare12(al, ar)
                    ElseIf compare = "13" Then

                        Dim al As Object = getObject(1, 0)
                        Dim ar As Object = getObject(2, 0)

                        result2 = Compare13(al, ar)

                    ElseIf compare = "14" Then
                        Dim al As Object = getObject(1, 0)
                        Dim ar As Object = getObject(2, 0)

                        result2 = Compare14(al, ar)

                    End If

                    utility.set_data("評分第" & num & "題", "評分完成", icurrent, False, msg_dt)
                    ' The result is recorded before the pass check, so zero-point items also enter
                    ' the history that later items consult.
                    addScoreHistory(num, result2.ToString)

                    Dim boolFlag As Boolean = False
                    ' Every graded record adds its points here, whether it passes or not.
                    _eScore += Convert.ToDouble(thisScore)
                    If result2 And Convert.ToDouble(thisScore) > 0 Then
                        boolFlag = True
                        ' Earlier zero-point entries act as prerequisites. The walk goes back
                        ' through entries whose points text is exactly "0" and stops at the first
                        ' entry with other points; any false among those zero-point entries fails
                        ' the current item. Example: with history "3,True,2", "4,False,0",
                        ' "5,True,0" and the current item worth 3, entry 5 passes, entry 4 is
                        ' false, and the 3 points are lost.
                        If _ScoreHistory.Length > 1 Then
                            For i As Integer = _ScoreHistory.Length - 2 To 0 Step -1
                                Dim historyEntry() As String = _ScoreHistory(i).Split(",")
                                If historyEntry(2) = "0" Then
                                    If historyEntry(1).ToLower() = "false" Then
                                        boolFlag = False
                                        Exit For
                                    End If
                                Else
                                    Exit For
                                End If

                            Next
                        End If
                    End If
                    ' Zero-point items never add points or a feedback line; a scored item adds
                    ' either the points message or its error text.
                    If boolFlag And Convert.ToDouble(thisScore) > 0 Then
                        _Score += Convert.ToDouble(thisScore)
                        _outputStr = _outputStr & num & utility.get_txt(6, thisScore) & vbCrLf
                    ElseIf boolFlag = False And Convert.ToDouble(thisScore) > 0 Then
                        _outputStr = _outputStr & num & errMsg & vbCrLf
                    End If
                End If
            End If

        Loop Until s Is Nothing

        sr.Close()
        _Log.Close()
    End Sub


End Class
