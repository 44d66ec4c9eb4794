' Grades a candidate's Word documents against an answer key by driving Word through COM
' automation. execScore starts Word and lets DecodeOpenFile decode and open the key documents. It
' then copies and opens each candidate document after them, and getObject counts on that order
' when it picks documents by index. Each rule read through BELVIFEN_rsa.anw is split into shared
' fields (_StrScore, num, objType, propertyName and others), which getObject, getCharacter,
' getCell and every Compare method read instead of taking them as arguments, so a rule's fields
' must be set before any of them runs. Results build up in Score, eScore, outputStr and the score
' history, and every step writes to the log that execScore opens and closes. Close shuts the
' documents and Word and deletes the decoded key files and the candidate copies.
Imports MSWord = Microsoft.Office.Interop.Word

Partial Public Class CSFWORD2013
    ''' <summary>
    ''' The single Word instance that every document is opened in; StartWord12 creates it only when
    ''' it is Nothing, and Close quits and releases it.
    ''' </summary>
    Private _wd As MSWord.Application
    Private _sDocxPath As String
    Private _sDocxFile As String
    ''' <summary>
    ''' Comma-separated key file names; the i-th name pairs with the i-th name in sDocxFile and with
    ''' the i-th decoded name in _dDocxFile.
    ''' </summary>
    Private _aDocxFile As String
    Private _aDocxPath As String
    ''' <summary>
    ''' Decoded key file names, made in DecodeOpenFile by turning each ".doc_" in _aDocxFile into
    ''' ".xxxx", so this list keeps the same order and count as the key list.
    ''' </summary>
    Private _dDocxFile As String
    Private _dDocxPath As String
    ''' <summary>
    ''' Answer file that execScore reads line by line and hands to BELVIFEN_rsa.anw; its line count
    ''' also sets the progress bar's maximum.
    ''' </summary>
    Private _ansFile As String
    ''' <summary>
    ''' Number of key files. getObject adds it to a document index to step from a key document to
    ''' its candidate document, and a value above 1 makes execScore take the current file from each
    ''' rule's last field.
    ''' </summary>
    Private _fileCount As Integer = 0
    ''' <summary>
    ''' Candidate file name that the current rule grades; it picks the document pair in getObject,
    ''' decides selfStep and names the copy that Compare4 reads.
    ''' </summary>
    Private _currentFile As String
    ''' <summary>
    ''' One entry per graded item, "num,result,points,errMsg", built by addScoreHistory; execScore
    ''' reads it backwards to apply the zero-point rule, and it is cleared when a new sDocxFile is
    ''' set.
    ''' </summary>
    Private _ScoreHistory() As String
    ''' <summary>
    ''' Fields of the rule being graded, split on "|"; the field layout is described in execScore.
    ''' </summary>
    Private _StrScore() As String
    '比對欄位,當有errMsg產生,會維行記錄
    Dim num As String
    Dim errMsg As String
    ''' <summary>
    ''' Points of the current item as text from field 2; addScoreHistory stores it as the third part
    ''' of an entry, which execScore later compares with "0".
    ''' </summary>
    Dim thisScore As String
    Dim compare As String
    Dim objGet As String
    Dim objType As String
    Dim objData As String
    Dim propertyName As String
    Private _outputStr As String
    ''' <summary>
    ''' Points earned in the last run; it is reset together with eScore and outputStr when sDocxFile
    ''' is set.
    ''' </summary>
    Private _Score As Integer = 0
    ''' <summary>
    ''' Sum of the points of every graded item, passed or failed; Score holds the part actually
    ''' earned.
    ''' </summary>
    Private _eScore As Integer = 0
    ''' <summary>
    ''' Debug log, opened in append mode by execScore and closed when it returns; getObject and
    ''' every Compare method write to it, so they expect to run inside execScore.
    ''' </summary>
    Private _Log As System.IO.StreamWriter

    ''' <summary>
    ''' sFile holds the candidate file names; sFilecopy holds the names of their ".abcd" copies,
    ''' which Compare4 reads and Close deletes.
    ''' </summary>
    Private sFile(), sFilecopy() As String
    Private _tag_file As String = ""
    Public AnsPath As String = ""
    ''' <summary>
    ''' Key folder with a trailing backslash, set by DecodeOpenFile to the same value as aDocxPath.
    ''' </summary>
    Public AnsFilePath As String = ""
    Public AppPath As String = ""
    ''' <summary>
    ''' Message table that utility.set_data adds progress rows to and later updates through the row
    ''' index it returns.
    ''' </summary>
    Public msg_dt As DataTable = Nothing
    ''' <summary>
    ''' Position in an "m-n" character or cell range that getCharacter and getCell walk; -1 means no
    ''' walk is under way, which is also how a finished walk is marked.
    ''' </summary>
    Private _tmp_index As Integer = -1
    ''' <summary>
    ''' True when the last compare passed and a walk still has indexes left, which makes execScore
    ''' repeat the rule.
    ''' </summary>
    Private _go_next As Boolean = True
    Private _is_end As Boolean = False
    ''' <summary>
    ''' Optional; when it is set, its maximum is the answer file's line count and its value follows
    ''' the line counter.
    ''' </summary>
    Public progress As System.Windows.Forms.ProgressBar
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

    ''' <summary>
    ''' The candidate file names, comma-separated, in the same order as aDocxFile; getObject uses a
    ''' name's position here to find both its key document and its candidate document.
    ''' </summary>
    Public Property sDocxFile() As String
        Get
            Return _sDocxFile
        End Get
        Set(ByVal Value As String)
            ' Setting a new candidate file resets both scores, the score history and the feedback.
            _Score = 0
            _eScore = 0
            _outputStr = ""
            If Not _ScoreHistory Is Nothing Then
                _ScoreHistory = Nothing
            End If

            _sDocxFile = Value
        End Set

    End Property
    Public Property aDocxFile() As String
        Get
            Return _aDocxFile
        End Get
        Set(ByVal Value As String)
            _aDocxFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Candidate folder; execScore adds a trailing backslash to it after the files are opened.
    ''' </summary>
    Public Property sDocxPath() As String
        Get
            Return _sDocxPath
        End Get
        Set(ByVal Value As String)
            _sDocxPath = Value
        End Set
    End Property
    ''' <summary>
    ''' Key folder; DecodeOpenFile adds a trailing backslash to it, which Compare4 relies on when it
    ''' appends the image file name.
    ''' </summary>
    Public Property aDocxPath() As String
        Get
            Return _aDocxPath
        End Get
        Set(ByVal Value As String)
            _aDocxPath = Value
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
    ''' Because Word is created only when none exists, repeated runs reuse the same instance until
    ''' Close releases it.
    ''' </summary>
    Public Sub StartWord12()
        If _wd Is Nothing Then
            _wd = New MSWord.Application()
        End If
    End Sub

    ''' <summary>
    ''' The first entry allocates one slot. Later entries grow the array by one while the last slot
    ''' is filled, or reuse the last slot when it is empty. An entry joins the num argument with the
    ''' current thisScore and errMsg fields, so it must be added before the next rule overwrites
    ''' them. Example: res "True" and thisScore "5" give num followed by ",True,5," and errMsg.
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        ElseIf _ScoreHistory(UBound(_ScoreHistory)) <> "" Then
            ReDim Preserve _ScoreHistory(UBound(_ScoreHistory) + 1)
        End If
        _ScoreHistory(UBound(_ScoreHistory)) = num + "," + res + "," + thisScore + "," + errMsg
    End Sub

    ''' <summary>
    ''' Decodes each key file into its ".xxxx" name in the key folder and opens it in Word, so every
    ''' key document is opened before any candidate document; getObject reads key document i at
    ''' index i. The decoded list is derived from the key list, so both split to the same count.
    ''' Example: "a.doc_,b.doc_" decodes to "a.xxxx" and "b.xxxx" and sets _fileCount to 2.
    ''' </summary>
    Public Sub DecodeOpenFile()

        '現在只考慮單檔,所以先直接將ans解譯到的ans檔改成解譯後檔名,即
        '.doc_ 改 .xxxx
        _dDocxFile = _aDocxFile.Replace(".doc_", ".xxxx")

        ' Compare4 appends the image file name straight onto this folder, so it needs the trailing
        ' backslash.
        If Not _aDocxPath.EndsWith("\") Then
            _aDocxPath += "\"
        End If
        AnsFilePath = _aDocxPath

        '多檔時採用以下程式
        Dim sAns_file() As String = _aDocxFile.Split(",")
        Dim sDecode_file() As String = _dDocxFile.Split(",")
        Dim sStd_file() As String = _sDocxFile.Split(",")

        _fileCount = sAns_file.Length
        ' With one key file, every rule grades the first candidate file; with more, each rule
        ' names its own file and execScore sets _currentFile from it.
        If _fileCount = 1 Then
            _currentFile = sStd_file(0)
        End If

        For i As Integer = 0 To sAns_file.Length - 1

            ' DecodeAnswer writes the decoded file that the next line opens; its return value is
            ' kept in _tag_file.
            _tag_file = utility.DecodeAnswer(_aDocxPath & "\" & sAns_file(i), AnsFilePath & "\" & sDecode_file(i))
            _wd.Documents.Open(FileName:=AnsFilePath & "\" & sDecode_file(i))

        Next
    End Sub

    ''' <summary>
    ''' Opens the decoded key documents and the candidate's documents, then grades each rule of the
    ''' answer key in file order.
    ''' </summary>
    Public Sub execScore()
        ' The key documents are opened here, before the candidate documents below, which is the
        ' order that getObject's indexes assume.
        StartWord12()
        DecodeOpenFile()
        Dim s As String
        ' The reader only detects the end of the answer file; the rule itself comes from anw1 by
        ' line number.
        Dim sr As New System.IO.StreamReader(_ansFile)
        Dim anw1 As BELVIFEN_rsa.anw
        Dim counter As Integer = 0

        ' The log is appended to, so each run adds its header with the item number and today's
        ' date after the entries of earlier runs.
        _Log = New System.IO.StreamWriter(AppPath & "\" & utility.log_DebugLog, True)
        _Log.WriteLine("本次評分題號：WORD 2013 第 " & examin_number & "  題")
        _Log.WriteLine("評分日期:" & Date.Today.ToString("yyyy/MM/dd"))
        sFile = _sDocxFile.Split(",")
        sFilecopy = _sDocxFile.Split(",")

        Dim icurrent As Integer = -1
        For i As Integer = 0 To sFile.Length - 1
            ' The first missing candidate file stops the run: its message goes to outputStr, the
            ' reader and the log are closed, and no rule is graded, so Score and eScore keep the
            ' values the sDocxFile setter left. Files opened before it stay open until Close.
            If System.IO.File.Exists(_sDocxPath & "\" & sFile(i)) Then
                ' Compare4 reads the ".abcd" copy, and Close deletes it.
                sFilecopy(i) = sFilecopy(i).Substring(0, sFilecopy(i).LastIndexOf(".")) & ".abcd"
                icurrent = utility.set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                System.IO.File.Copy(_sDocxPath & "\" & sFile(i), _sDocxPath & "\" & sFilecopy(i), True)
                _wd.Documents.Open(FileName:=_sDocxPath & "\" & sFile(i))
                utility.set_data("開啟學生做答檔", "開啟成功", icurrent, False, msg_dt)
            Else
                utility.set_data("開啟學生做答檔", "開啟失敗", icurrent, False, msg_dt)
                _outputStr = utility.get_txt(2, sFile(i))
                sr.Close()
                _Log.Close()
                Exit Sub
            End If
        Next
        ' Compare4 joins file names to the candidate's folder with no separator.
        If Not _sDocxPath.EndsWith("\") Then
            _sDocxPath += "\"
        End If

        anw1 = New BELVIFEN_rsa.anw
        anw1.SrcFile = _ansFile
        If Not progress Is Nothing Then
            progress.Maximum = utility.GetTotalLines(_ansFile)
            progress.Value = 0
        End If
        ' counter is a 1-based line number that picks the rule anw1 returns. It rises by one each
        ' round, plus anw1.lines after each rule, while sr advances only one line per round. So sr
        ' ends the loop only at an empty or missing line, and anw1 ends it with an empty result.
        Do
            s = sr.ReadLine()
            counter += 1
            If Not progress Is Nothing Then
                progress.Value = counter
            End If
            If s Is Nothing Or s = "" Then
                Exit Do
            End If
            Dim result As String = anw1.get_ans_data(counter)
            If result Is Nothing OrElse result = "" Then
                Exit Do
            End If
            counter = counter + anw1.lines

            ' Results without "|" are skipped, and the loop goes on to the next line.
            If result.IndexOf("|") > -1 Then
                ' Field layout: 0 error code, 1 item number, 2 points, 3 compare kind, 4 objGet,
                ' 5 objType, 6 objData, 7 propertyName, 8 the index that getCharacter and getCell
                ' read ("3" or a range "3-5") or the value Compare3 expects with "x", or
                ' Information's type for kind 7. From 9 on: kind 2's tolerance, kind 3's mode ("",
                ' "var" or "x"), kind 4's image file, kind 13's password, kind 15's text with its
                ' style in 10; a cell rule's nested table index in 10. When several files are
                ' graded, the last field names the candidate's file.
                _StrScore = result.Split("|")
                ' The error text takes its placeholders from the rule: <1> becomes field 5 and <2>
                ' becomes field 7. Example: "<1> has wrong <2>" with fields "paragraph" and "Bold"
                ' becomes "paragraph has wrong Bold".
                errMsg = utility.get_err_txt(_StrScore(0))
                errMsg = errMsg.Replace("<1>", _StrScore(5))
                errMsg = errMsg.Replace("<2>", _StrScore(7))

                icurrent = utility.set_data("評分" & num, "評分中", 0, True, msg_dt)
                ' num wraps the trimmed item number, and the fields below are trimmed copies that
                ' the compare methods read; getPropertyName returns field 7 unchanged.
                num = "第" & _StrScore(1).Trim & "題:"
                thisScore = _StrScore(2).Trim
                compare = _StrScore(3).Trim
                objGet = _StrScore(4).Trim
                objType = _StrScore(5).Trim
                objData = _StrScore(6).Trim
                propertyName = getPropertyName(_StrScore(7).Trim)
                If _fileCount > 1 Then
                    _currentFile = _StrScore(_StrScore.Length - 1).Trim
                End If

                ' An error text that starts with an apostrophe marks an item that is not graded.
                If errMsg.Substring(0, 1) <> "'" Then
                    Dim result2 As Boolean
                    ' getCharacter and getCell walk an "m-n" index range one index per round;
                    ' the rule is repeated until the walk ends or a compare fails. They step
                    ' the walk themselves on the candidate's call for wpa01.docx, getCell also
                    ' for wpa02.docx; for any other file it is stepped here.
                    Dim selfStep As Boolean = _currentFile.ToLower = "wpa01.docx" Or (_currentFile.ToLower = "wpa02.docx" And objType.StartsWith("cell"))
                    ' Each rule starts with no walk under way, so getCharacter and getCell begin a
                    ' range at its first index.
                    _tmp_index = -1
                    ' Example for a file that is not self-stepping, with index "3-5": round one
                    ' starts the walk at 3, and both objects read index 3. On a pass, the loop
                    ' sets 4, then 5. At 5 the candidate's call reaches the range end and resets
                    ' the index to -1, the key's call reads 5 again, and _go_next turns False. A
                    ' single index such as "3" never leaves -1, so the rule runs once.
                    Do
                        Dim o1 As Object = Nothing
                        Dim o2 As Object = Nothing
                        ' Kind 4 compares files, every other kind objects.
                        If compare <> "4" Then
                            Dim walked As Integer = _tmp_index
                            o2 = getObject(2)
                            ' Where the candidate's call ends the walk, the key's call reads the
                            ' same index and ends it again.
                            If _tmp_index = -1 And walked <> -1 Then
                                _tmp_index = walked
                            End If
                            o1 = getObject(1)
                        End If
                        ' o1 is the key's object and o2 the candidate's; Compare3 takes them
                        ' swapped, and Compare10, 13 and 15 look only at the candidate's object.
                        Select Case compare
                            Case "1"
                                result2 = Compare1(o1, o2)
                            Case "2"
                                result2 = Compare2(o1, o2, Convert.ToDouble(_StrScore(9)))
                            Case "3"
                                result2 = Compare3(o2, o1, If(_StrScore.Length > 9, _StrScore(9).Trim, ""))
                            Case "4"
                                result2 = Compare4(_currentFile, _StrScore(9).Trim)
                            Case "7"
                                result2 = Compare7(o1, o2, Convert.ToInt32(_StrScore(8)))
                            Case "9"
                                result2 = Compare9(o1, o2)
                            Case "10"
                                result2 = Compare10(o2)
                            Case "12"
                                result2 = Compare12(o1, o2)
                            Case "13"
                                result2 = Compare13(o2, _StrScore(9).Trim)
                            Case "14"
                                result2 = Compare14(o1, o2)
                            Case "15"
                                result2 = Compare15(o2, _StrScore(9).Trim, _StrScore(10).Trim)
                        End Select
                        ' A failed compare ends the walk at once, so the item's result is the
                        ' first failure or the pass at the last index.
                        _go_next = result2 And _tmp_index <> -1
                        If _go_next And Not selfStep Then
                            _tmp_index += 1
                        End If
                    Loop While _go_next

                    utility.set_data("評分第" & num & "題", "評分完成", icurrent, False, msg_dt)
                    ' The history entry is added before the points are settled, which is why the
                    ' backward scan below starts at the entry before the last.
                    addScoreHistory(num, result2.ToString)
                    ' Every graded item adds its points to eScore whether it passed or not; items
                    ' marked with an apostrophe add nothing.
                    _eScore += Convert.ToInt32(thisScore)
                    Dim boolFlag As Boolean = False
                    ' A positive-point item earns its points only if every zero-point item
                    ' directly before it passed.
                    If result2 And Convert.ToInt32(thisScore) > 0 Then
                        boolFlag = True
                        ' Example: a history ending "...,False,0,...", "...,True,0,...",
                        ' "...,True,5,...". The scan sees the passed zero-point item, then the
                        ' failed one, and withholds the 5 points. A non-zero entry ends the scan,
                        ' so only the unbroken run of zero-point items right before the current
                        ' one counts.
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
                    ' A failed or withheld positive-point item reports its error text; zero-point
                    ' items add no feedback either way.
                    If boolFlag Then
                        _Score += Convert.ToInt32(thisScore)
                        _outputStr = _outputStr & num & utility.get_txt(6, thisScore) & vbCrLf
                    ElseIf Convert.ToInt32(thisScore) > 0 Then
                        _outputStr = _outputStr & num & errMsg & vbCrLf
                    End If
                End If
            End If
        Loop Until s Is Nothing

        sr.Close()
        _Log.Close()
    End Sub

    ''' <summary>
    ''' The object a rule compares: sType 1 from the key's document (opened by DecodeOpenFile),
    ''' 2 from the candidate's (opened after it). objType's first part is the kind:
    ''' "document"      the document
    ''' "paragraph"     Paragraphs(objData)
    ''' "character"     a character of Paragraphs(objData), through getCharacter (field 8)
    ''' "table"         Tables(objData)
    ''' "cell"          a cell of Tables(objData), through getCell (field 8; a nested table in 10)
    ''' "shape"         the shape whose alternative text is objData, through getHShape
    ''' any other kind  the document's member of that name, such as "Styles" or "Fields"
    ''' Later parts name the part a rule compares and are read step by step, a name as a member
    ''' and a number as an item, as in "paragraph,Range,Font" or "table,Rows,1".
    ''' </summary>
    Public Function getObject(ByVal sType As Integer) As Object
        Try
            ' The current file's position in the candidate list plus one is its key document's
            ' index, and the candidate's document sits _fileCount further on. Example: with
            ' candidates "a.docx,b.docx", current file "b.docx" and two key files, the key index
            ' is 2 and the candidate index is 4.
            Dim fileIndex As Integer = Array.IndexOf(_sDocxFile.Split(","), _currentFile) + 1
            If sType = 2 Then
                fileIndex += _fileCount
            End If
            Dim doc As Object = _wd.Documents(fileIndex)
            Dim fileName As String = doc.Name
            Dim parts() As String = objType.Split(",")
            Dim obj As Object
            Select Case parts(0)
                Case "document"
                    obj = doc
                Case "paragraph"
                    obj = doc.Paragraphs(Convert.ToInt32(objData))
                Case "character"
                    obj = getCharacter(fileName, doc.Paragraphs(Convert.ToInt32(objData)))
                Case "table"
                    obj = doc.Tables(Convert.ToInt32(objData))
                Case "cell"
                    Dim inTable As Integer = -1
                    ' Field 10 names a table nested in the chosen table only when it is numeric;
                    ' otherwise the cells of the chosen table itself are used.
                    If _StrScore.Length > 10 AndAlso IsNumeric(_StrScore(10)) Then
                        inTable = Convert.ToInt32(_StrScore(10))
                    End If
                    obj = getCell(fileName, doc.Tables(Convert.ToInt32(objData)), 0, inTable, _StrScore(8).Trim)
                Case "shape"
                    obj = getHShape(doc, objData)
                Case Else
                    obj = CallByName(doc, parts(0), CallType.Get)
            End Select
            Return utility.get_path_obj(obj, parts, 1)
        Catch ex As Exception
            ' What the candidate's document lacks, such as a table, is logged and read as Nothing,
            ' so the Compare method fails the item.
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads propertyName from both objects, converts the text to numbers and passes when the
    ''' candidate's value lies within diss of the key's, both ends included. Example: with key 12
    ''' and diss 0.5, 12.5 passes and 12.6 fails. Text that is not a number throws, and the item
    ''' fails.
    ''' </summary>
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal diss As Double) As Boolean
        Dim dValue1, dValue2 As String
        Compare2 = False

        Try
            dValue1 = CallByName(o1, propertyName, CallType.Get).ToString
            dValue2 = CallByName(o2, propertyName, CallType.Get).ToString

            If Convert.ToDouble(dValue2) + diss >= CDbl(dValue1) And Convert.ToDouble(dValue2) - diss <= CDbl(dValue1) Then
                Compare2 = True
                'Log Print
                _Log.WriteLine(num + objType + "." + propertyName + "=" + dValue1 + " ; " + objType + "." + propertyName + "=" + dValue2)

            Else
                'Log Print
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + dValue1 + " ; " + objType + "." + propertyName + "=" + dValue2)

            End If
            Return Compare2
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare2 = False
            Return Compare2
        End Try

    End Function

    ''' <summary>
    ''' Looks only at the candidate's object: its text, with double quotes removed, must contain
    ''' field 7, ignoring case. Example: field 7 "w:b" matches text holding "&lt;W:B/&gt;".
    ''' </summary>
    Public Function Compare10(ByVal o1 As Object) As Boolean
        Dim b As Boolean = False

        Try
            Dim str_tmp As String = o1.ToString.Replace("""", "")
            If str_tmp.ToLower.IndexOf(_StrScore(7).Trim.ToLower) > -1 Then
                b = True
                _Log.WriteLine(num + objType + "." + propertyName + " is in xml")
            Else
                b = False
                _Log.WriteLine("error" + num + objType + "." + propertyName + " is not in xml")
            End If
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            b = False
        End Try

        Return b

    End Function

    ''' <summary>
    ''' Reads propertyName from the key's object (o1) and the candidate's (o2) and compares the
    ''' text. Address values get the looser path match below; every other value must match after
    ''' trimming, with case counted.
    ''' </summary>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim pass As Boolean = False

        Try
            Dim val1 As String = ""
            Dim val2 As String = ""
            ' These two names carry an argument, so Information is called with it directly rather
            ' than through CallByName.
            If propertyName = "Information(1)" Then
                val1 = CStr(o1.Information(1))
                val2 = CStr(o2.Information(1))
            ElseIf propertyName = "Information(2)" Then
                val1 = CStr(o1.Information(2))
                val2 = CStr(o2.Information(2))
            Else
                val1 = CallByName(o1, propertyName, CallType.Get).ToString
                val2 = CallByName(o2, propertyName, CallType.Get).ToString
            End If
            If propertyName = "Address" Then
                val1 = val1.Replace("/", "\")
                val2 = val2.Replace("/", "\")
                ' Each address keeps only its part from the last backslash on, such as "\a.htm"
                ' from "C:/x/a.htm". An address with no slash or backslash makes Substring throw,
                ' and the catch fails the item.
                Dim val1_tmp As String = val1.Substring(val1.LastIndexOf("\"))
                Dim val2_tmp As String = val2.Substring(val2.LastIndexOf("\"))
                ' A key address ending in a backslash passes when the candidate's whole address
                ' appears in it. Otherwise the key's last part must contain the candidate's, so
                ' "C:\x\a.htm" and "D:/y/a.htm" match.
                If val1_tmp = "\" Then
                    If val1.IndexOf(val2) > -1 Then
                        pass = True
                        _Log.WriteLine(num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)
                    Else
                        _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)

                    End If
                Else
                    If val1_tmp.IndexOf(val2_tmp) > -1 Then
                        pass = True
                        _Log.WriteLine(num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)
                    Else
                        _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)

                    End If
                End If
                Return pass
            Else

                ' Check Text
                'Log Print

                If val2.Trim = val1.Trim Then
                    pass = True
                    _Log.WriteLine(num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)
                Else
                    pass = False
                    _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + val1.Trim + " ; " + objType + "." + propertyName + "=" + val2.Trim)
                End If
            End If

            Return pass

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            pass = False
        End Try

        Return pass

    End Function

    'for match cell text
    Public Function Compare12(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim pass As Boolean = False

        Try

            'Get Text
            Dim val1 As String = ""
            Dim val2 As String = ""

            ' Unlike Compare1, the values are compared exactly, with case counted and no trimming,
            ' so leading or trailing white space makes the item fail.
            val1 = CallByName(o1, propertyName, CallType.Get).ToString
            val2 = CallByName(o2, propertyName, CallType.Get).ToString

            ' Check Text
            'Log Print

            If String.Compare(val2, val1, False) = 0 Then
                pass = True
                _Log.WriteLine(num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)
            Else
                pass = False
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + val1.Trim + " ; " + objType + "." + propertyName + "=" + val2.Trim)
            End If

            Return pass

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            pass = False
        End Try

        Return pass

    End Function

    ''' <summary>
    ''' Passes when the candidate's object accepts Unprotect with the rule's password; any error,
    ''' such as a wrong password, fails the item. The change stays in the open document only, since
    ''' closeDocuments closes without saving.
    ''' </summary>
    Public Function Compare13(ByVal o1 As Object, ByVal pwd As String) As Boolean
        Compare13 = False
        Try
            o1.Unprotect(pwd)
            Compare13 = True
            _Log.WriteLine("保護設定正確")
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            Compare13 = False
        End Try
    End Function

    Public Function Compare15(ByVal o1 As Object, ByVal txt As String, ByVal style_name As String) As Boolean
        Dim b As Boolean = False
        Try

            ' A document is searched through its Content range; other objects are searched
            ' directly.
            If TypeName(o1).ToString() = "DocumentClass" Then
                o1 = o1.Content
            End If
            ' The style limits the search, so the text must appear with that style; any error
            ' falls through to the failing result below.
            o1.find.Style = style_name
            o1.Find.Execute(txt)
            If o1.Find.Found Then
                b = True
                _Log.WriteLine(num + objType + " is correct:txt=" + txt + ",style=" + style_name)
                Return b

            End If
        Catch
        End Try
        b = False
        _Log.WriteLine(num + objType + " is incorrect:txt=" + txt + ",style=" + style_name)
        Return b
    End Function

    Public Function Compare14(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim pass As Boolean = False

        Try

            'Get Text
            Dim val1 As String = ""
            Dim val2 As String = ""

            ' Only the code of the first character of each trimmed value is compared, so "Apple"
            ' and "Avocado" pass. An empty value makes Asc throw, and the item fails.
            val1 = CallByName(o1, propertyName, CallType.Get).ToString
            val2 = CallByName(o2, propertyName, CallType.Get).ToString

            'Log Print

            If Asc(val2.Trim) = Asc(val1.Trim) Then
                pass = True
                _Log.WriteLine(num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)
            Else
                pass = False
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + val1.Trim + " ; " + objType + "." + propertyName + "=" + val2.Trim)
            End If

            Return pass

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            pass = False
            Return pass
        End Try

    End Function

    ''' <summary>
    ''' execScore passes the candidate's object as o1 and the key's as o2. o1 must be a collection,
    ''' and the item passes when any member's propertyName text equals the expected value. With str
    ''' "x" the expected value is field 8 of the rule; otherwise it is o2's propertyName. With
    ''' "var", each member's Code is read instead of the member itself.
    ''' </summary>
    Public Function Compare3(ByVal o1 As Object, ByVal o2 As Object, ByVal str As String) As Boolean

        Dim pass As Boolean = False

        Try

            'Get Text
            Dim val1 As String
            Dim val2 As Object
            Dim val5 As String

            Try
                If str <> "x" Then
                    val1 = CallByName(o2, propertyName, CallType.Get).ToString
                Else
                    val1 = _StrScore(8).Trim
                End If

                For Each val2 In o1
                    If str = "var" Then
                        val5 = CallByName(val2.Code, propertyName, CallType.Get).ToString
                    ElseIf str = "" Or str = "x" Then
                        val5 = CallByName(val2, propertyName, CallType.Get).ToString
                    End If

                    If val5 = val1 Then
                        pass = True
                        Exit For
                    End If

                Next
            Catch
                pass = False
            End Try
            ' The log shows the last member that was read, whether or not it matched.
            If pass Then
                _Log.WriteLine(num + objType + "." + propertyName + "=" + val5 + " ; " + objType + "." + propertyName + "=" + val1)
            Else
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + val5 + " ; " + objType + "." + propertyName + "=" + val1)
            End If

        Catch ex As Exception ' error produced
            _Log.WriteLine(num + " error =>" + ex.Message)
            pass = False
        End Try

        Return pass

    End Function

    ''' <summary>
    ''' Reads the candidate's ".abcd" copy and the key's image file as text and passes when the copy
    ''' contains the image's whole text. If either file is missing, File.Open throws and the item
    ''' fails.
    ''' </summary>
    Public Function Compare4(ByVal sFile As String, ByVal jpg As String) As Boolean
        Dim srAll1, srAll2 As System.IO.StreamReader
        Dim str, str2 As String
        Dim b As Boolean = False
        Try
            ' Only ".docx" names map to the copy name; the sFile parameter hides the field of the
            ' same name.
            sFile = sFile.Replace(".docx", ".abcd")
            srAll1 = New System.IO.StreamReader(System.IO.File.Open(_sDocxPath + sFile, System.IO.FileMode.Open))
            srAll2 = New System.IO.StreamReader(System.IO.File.Open(_aDocxPath + jpg, System.IO.FileMode.Open))
            str = srAll1.ReadToEnd
            str2 = srAll2.ReadToEnd
            If str.IndexOf(str2) > -1 Then
                b = True
            End If
            srAll2.Close()
            srAll1.Close()

            _Log.WriteLine(num + objType + "." + propertyName + " ; " + objType + "." + propertyName)
        Catch ex As Exception ' error produced
            _Log.WriteLine(num + " error =>" + ex.Message)
            b = False
            If srAll2 IsNot Nothing Then srAll2.Close()
            If srAll1 IsNot Nothing Then srAll1.Close()
        End Try

        Return b
    End Function

    Public Function getStart() As Integer

        ' Entries from index 10 on are read until one is not an integer, and that index is
        ' returned. For example, integers at 10 to 12 and text at 13 return 13. With 10 or fewer
        ' entries, 10 is returned, and when every entry is an integer, the index past the last.
        Dim tmp_end As Integer = 10
        Dim tmp_start As Integer = 10
        For i = tmp_start To _StrScore.Length - 1
            Try
                Convert.ToInt32(_StrScore(i))
                tmp_end = i + 1
            Catch ex As Exception
                tmp_end = i
                Exit For
            End Try
        Next
        Return tmp_end
    End Function

    ''' <summary>
    ''' iType comes from field 8; the values of Information(iType) on the key's and the candidate's
    ''' objects must match as text.
    ''' </summary>
    Public Function Compare7(ByVal o1 As Object, ByVal o2 As Object, ByVal iType As Integer) As Boolean

        Dim pass As Boolean = False

        Try

            'Get Text
            Dim val1 As String
            Dim val2 As String

            'Get Text
            val1 = CStr(o1.information(iType))
            val2 = CStr(o2.information(iType))

            'Log Print

            If val1 = val2 Then
                pass = True
                _Log.WriteLine(num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)
            Else
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + val1 + " ; " + objType + "." + propertyName + "=" + val2)
            End If
            Return pass

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            pass = False
        End Try

        Return pass

    End Function

    ''' <summary>
    ''' Compares the value of built-in document property 14 of both documents as text; unlike the
    ''' other compares, it logs nothing unless an error is thrown.
    ''' </summary>
    Public Function Compare9(ByVal o1 As Object, ByVal o2 As Object) As Boolean

        Dim pass As Boolean = False

        Try

            'Get Text
            Dim val1 As String
            Dim val2 As String

            'Get Text
            val1 = o1.BuiltInDocumentProperties(14).Value.ToString
            val2 = o2.BuiltInDocumentProperties(14).Value.ToString

            If val1 = val2 Then
                pass = True
            Else
            End If
            Return pass

        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            pass = False
        End Try

        Return pass

    End Function

    ''' <summary>
    ''' With a plain number in field 8, returns that character of the paragraph's range. With a
    ''' range "m-n", returns the character at _tmp_index: the first call starts at m, a later call
    ''' advances by one only for wpa01.docx, and the index is capped at n. For any other file,
    ''' reaching n resets the walk to -1. A range without "-n" makes indexes(1) throw, which
    ''' getObject catches.
    ''' </summary>
    Public Function getCharacter(ByVal fileName As String, ByVal paragraph As Object) As Object
        Dim index As Integer
        Dim obj As Object = Nothing
        If Integer.TryParse(_StrScore(8), index) Then
            obj = paragraph.Range.Characters(Convert.ToInt32(_StrScore(8)))
        Else
            Dim indexes() As String = _StrScore(8).Split("-")

            If _tmp_index = -1 Then
                _tmp_index = Convert.ToInt32(indexes(0))

                _is_end = False
            Else
                _is_end = False
                If fileName.ToLower = "wpa01.docx" Then
                    _tmp_index = _tmp_index + 1
                End If
            End If
            If _tmp_index > Convert.ToInt32(indexes(1)) Then
                _tmp_index = Convert.ToInt32(indexes(1))
            End If
            obj = paragraph.Range.Characters(_tmp_index)

            If _tmp_index = Convert.ToInt32(indexes(1)) And fileName.ToLower <> "wpa01.docx" Then
                _tmp_index = -1
                _is_end = True
            End If

        End If

        Return obj
    End Function

    ''' <summary>
    ''' Works like getCharacter, but for the cells of the table's range, and both wpa01.docx and
    ''' wpa02.docx step the walk themselves. A nested table index above -1 reads the cells of that
    ''' nested table instead.
    ''' </summary>
    Public Function getCell(ByVal fileName As String, ByVal tb As Object, ByVal cell_index As Integer, ByVal in_table_index As Integer, ByVal cells As String) As Object
        Dim index As Integer
        Dim obj As Object = Nothing
        If Integer.TryParse(cells, index) Then
            If in_table_index > -1 Then
                obj = tb.tables(in_table_index).Range.cells(Convert.ToInt32(cells))
            Else
                obj = tb.Range.cells(Convert.ToInt32(cells))
            End If

        Else
            Dim indexes() As String = cells.Split("-")

            If _tmp_index = -1 Then
                _tmp_index = Convert.ToInt32(indexes(0))

                _is_end = False
            Else
                _is_end = False
                If fileName.ToLower = "wpa01.docx" Or fileName.ToLower = "wpa02.docx" Then
                    _tmp_index = _tmp_index + 1
                End If
            End If
            If _tmp_index > Convert.ToInt32(indexes(1)) Then
                _tmp_index = Convert.ToInt32(indexes(1))
            End If
            If in_table_index > -1 Then
                obj = tb.tables(in_table_index).Range.cells(_tmp_index)
            Else
                obj = tb.Range.cells(_tmp_index)
            End If


            If _tmp_index = Convert.ToInt32(indexes(1)) And (fileName.ToLower <> "wpa01.docx" And fileName.ToLower <> "wpa02.docx") Then
                _tmp_index = -1
                _is_end = True
            End If
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Returns the first shape whose alternative text equals txt, ignoring case, or Nothing when
    ''' none does.
    ''' </summary>
    Public Function getHShape(ByVal o As Object, ByVal txt As String) As Object
        Dim i As Integer
        Dim obj As Object = Nothing
        For i = 1 To o.Shapes.Count
            If o.Shapes(i).AlternativeText.ToLower = txt.ToLower Then
                obj = o.Shapes(i)
                Exit For
            End If
        Next
        Return obj
    End Function
    Public Function getPropertyName(ByVal src As String) As String
        Return src
    End Function
    Public Sub closeDocuments()
        ' Closing from the highest index down keeps the remaining indexes valid, and nothing is
        ' saved.
        For i As Integer = _wd.Documents.Count To 1 Step -1
            _wd.Documents(i).Close(SaveChanges:=False)
        Next
    End Sub
    ''' <summary>
    ''' Closes every document without saving, quits Word, releases its COM object and forces a
    ''' garbage collection before deleting files; errors during the deletions are swallowed.
    ''' </summary>
    Public Sub Close()
        Dim i As Integer
        closeDocuments()
        _wd.Quit()
        If System.Runtime.InteropServices.Marshal.IsComObject(_wd) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(_wd)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        i = 0
        Do Until i = 100000
            i = i + 1
        Loop
        Try
            ' Dir returns the file name while the file exists, so the file is deleted until Dir no
            ' longer finds it.
            Do While Dir(AnsPath + _dDocxFile, FileAttribute.Normal) <> ""
                IO.File.Delete(AnsPath + _dDocxFile)
            Loop

            ' Removes the candidate copies made by execScore; when execScore has not run,
            ' sFilecopy is Nothing, and the resulting error is swallowed by the catch.
            For i = 0 To sFilecopy.Length - 1
                Do While Dir(sDocxPath + "\" + sFilecopy(i), FileAttribute.Normal) <> ""
                    If sFilecopy(i).Substring(InStrRev(sFilecopy(i), ".")) = "docx" Then
                        sFilecopy(i) = Replace(sFilecopy(i), "docx", "accd")
                    Else
                        IO.File.Delete(sDocxPath + "\" + sFilecopy(i))
                    End If
                Loop

            Next
        Catch
        End Try

    End Sub
End Class
