' Grades a student's Access database against decoded answer databases by driving two Access
' automation instances side by side. execScore runs the whole job: it starts the instances, has
' DecodeOpenFile decode the answer files and open them in the first instance, backs up and opens
' each student file in the second, and then walks the answer key record by record. Each record
' selects a comparison routine by its compare code, then the open form or report is closed in both
' instances through closeObject, and the result goes into a score history. That history decides
' whether a question's points are awarded and what feedback text is added. The per-record fields
' are shared state between execScore and closeObject, and the file and path properties must be set
' before execScore is called.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices.Marshal

Partial Public Class CSFACCESS2013

    ''' <summary>
    ''' The two instances stay separate: this one holds the decoded answer databases and the next
    ''' holds the student files, and closeObject picks one by the number 1 or 2.
    ''' </summary>
    Private _ac1 As Microsoft.Office.Interop.Access.Application
    Private _ac2 As Microsoft.Office.Interop.Access.Application
    Private _sAcdbFile As String
    Private _sAcdbPath As String
    ''' <summary>
    ''' Comma-separated list of answer file names; _dAcdbFile holds the same list with ".accd_"
    ''' replaced by ".xxxx", so the two split arrays match by index.
    ''' </summary>
    Private _aAcdbFile As String
    Private _aAcdbPath As String
    Private _dAcdbFile As String
    Private _dAcdbPath As String
    Private _ansFile As String
    ''' <summary>
    ''' One entry per scored record in the form "label,result,points,message", cleared whenever
    ''' sAcdbFile is assigned.
    ''' </summary>
    Private _ScoreHistory() As String
    ''' <summary>
    ''' Fields of the current answer-key record after splitting on "|".
    ''' </summary>
    Private _StrScore As String()
    Private _currentFile As String
    ''' <summary>
    ''' Per-record working values filled in execScore from the answer-key fields; closeObject reads
    ''' objType and objName, so these must still describe the current record when it is called.
    ''' </summary>
    Private num, errMsg, thisScore, compare, objType, objName, propertyName, objSub, objSubName As String
    Private _outputStr As String
    Private _Log As StreamWriter
    ''' <summary>
    ''' Index-matched with sFilecopy: the student file names as given, and the backup names with the
    ''' extension replaced by ".abcd".
    ''' </summary>
    Private sFile() As String
    Private sFilecopy() As String
    Private _db1 As Microsoft.Office.Interop.Access.Dao.Database
    Private _db2 As Microsoft.Office.Interop.Access.Dao.Database

#Region "Utility"
    Public msg_dt As DataTable
    Public progress As System.Windows.Forms.ProgressBar

    Public ReadOnly Property err_msg() As String
        Get
            Return _err_msg
        End Get
    End Property

    Public Property aAcdbPath() As String
        Get
            Return _aAcdbPath
        End Get
        Set(ByVal value As String)
            _aAcdbPath = value
        End Set
    End Property

    Public Property sAcdbPath() As String
        Get
            Return _sAcdbPath
        End Get
        Set(value As String)
            _sAcdbPath = value
        End Set
    End Property

    ''' <summary>
    ''' Sum of points for questions whose positive-score record passed with no failed record of the
    ''' same label in the history.
    ''' </summary>
    Public ReadOnly Property [Score]() As Integer
        Get
            Return Me._Score
        End Get

    End Property

    ''' <summary>
    ''' Total of the points of every scored record, passed or failed, so it acts as the maximum
    ''' reachable score.
    ''' </summary>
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

    Public Property sAcdbFile() As String
        Get
            Return Me._sAcdbFile
        End Get
        Set(ByVal value As String)
            ' Giving a new student file resets both scores, the history and the feedback before
            ' the next execScore.
            Me._Score = 0
            Me._eScore = 0
            Me._outputStr = ""
            If _ScoreHistory IsNot Nothing Then
                _ScoreHistory = Nothing
            End If
            Me._sAcdbFile = value
        End Set
    End Property

    Public Property aAcdbFile() As String
        Get
            Return Me._aAcdbFile
        End Get
        Set(ByVal value As String)
            Me._aAcdbFile = value
        End Set
    End Property

    Public Property ansFile() As String
        Get
            Return Me._ansFile
        End Get
        Set(ByVal value As String)
            Me._ansFile = value
        End Set
    End Property

    Public Property eType() As String
        Get
            Return Me._eType
        End Get
        Set(ByVal value As String)
            Me._eType = value
        End Set
    End Property

    ''' <summary>
    ''' 啟動office access 應用程式
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartAccess12()
        ' Both instances are created only when _ac1 is Nothing; the paths in execScore that quit
        ' set both to Nothing, so the next run creates fresh instances.
        If (_ac1 Is Nothing) Then
            _ac1 = New Microsoft.Office.Interop.Access.Application
            _ac2 = New Microsoft.Office.Interop.Access.Application
        End If

    End Sub

    ''' <summary>
    ''' The num parameter hides the field of the same name, while thisScore and errMsg are read from
    ''' the fields, so those must already hold the current record's values.
    ''' </summary>
    Public Sub addScoreHistory(ByVal num As String, ByVal res As String)
        If _ScoreHistory Is Nothing Then
            ReDim _ScoreHistory(0)
        Else
            ' The array grows only when its last slot is filled, so an empty last slot is reused
            ' rather than left behind.
            If Me._ScoreHistory(UBound(Me._ScoreHistory)) <> "" Then
                ReDim Preserve Me._ScoreHistory(UBound(Me._ScoreHistory) + 1)
            End If
        End If
        Me._ScoreHistory(UBound(Me._ScoreHistory)) = num & "," & res & "," & Me.thisScore & "," & Me.errMsg
    End Sub

    ''' <summary>
    ''' 解密作答檔案開啟資料庫
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DecodeOpenFile()
        Dim aFile() As String
        Dim dFile() As String
        Dim fCopy() As String
        ' For example "ans.accd_" becomes "ans.xxxx", the name the decoded copy is written under.
        Me._dAcdbFile = Me._aAcdbFile.Replace(".accd_", ".xxxx")
        Me._dAcdbPath = Me._aAcdbPath

        Me.AnsFilePath = Me._aAcdbPath
        If Strings.Right(Me._dAcdbPath, 1) <> "\" Then
            Me._dAcdbPath = Me._dAcdbPath & "\"
        End If
        aFile = Me._aAcdbFile.Split(",")
        dFile = Me._dAcdbFile.Split(",")
        fCopy = Me._sAcdbFile.Split(",")
        Me._fileCount = aFile.Length
        ' With a single answer file, the first student file name is taken as the current file.
        If Me._fileCount = 1 Then
            Me._currentFile = fCopy(0)
        End If
        Dim i As Integer
        For i = 0 To aFile.Length - 1
            ' Each answer file is decoded to its matching decoded name and opened in _ac1, so _db1
            ' ends up referring to the last file opened.
            DecodeAnswer(Me._aAcdbPath & "\" & aFile(i), AnsFilePath & "\" & dFile(i))
            _ac1.OpenCurrentDatabase(AnsFilePath & "\" & dFile(i))
            _db1 = _ac1.CurrentDb()
        Next


    End Sub

    Private Sub check()

    End Sub

    ''' <summary>
    ''' 評分主程式
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub execScore()
        ' An error message already present stops grading before any Access instance is started.
        check()
        If Me._err_msg <> "" Then
            Exit Sub
        End If
        StartAccess12()
        DecodeOpenFile()

        Dim sid As Integer = -1
        Dim j As Integer = 0

        ' The log is opened in append mode, so earlier runs stay in the file.
        _Log = New StreamWriter(AppPath & "\" & log_DebugLog, True)
        _Log.WriteLine("本次評分題號：ACCESS 2013 第 " & examin_number & "  題")
        _Log.WriteLine("評分日期:" & DateTime.Today.ToString("yyyy/MM/dd"))

        Me.sFile = Me._sAcdbFile.Split(",")
        Me.sFilecopy = Me._sAcdbFile.Split(",")
        Try
            For j = 0 To sFile.Length - 1
                If IO.File.Exists(Me._sAcdbPath & "\" & sFile(j)) Then
                    ' For example "stu.accdb" gives ext ".accdb" and a backup "stu.abcd" in the
                    ' same folder, overwriting any earlier backup.
                    Dim ext As String = sFilecopy(j).Substring(sFilecopy(j).LastIndexOf("."))
                    sFilecopy(j) = sFilecopy(j).Replace(ext, ".abcd")
                    System.IO.File.Copy(Me._sAcdbPath & "\" & sFile(j), Me._sAcdbPath & "\" & sFilecopy(j), True)
                    sid = set_data("開啟學生做答檔", "開啟中", 0, True, msg_dt)
                    ' The original student file is opened for grading, not the backup.
                    _ac2.OpenCurrentDatabase(Me._sAcdbPath & "\" & sFile(j))
                    _db2 = _ac2.CurrentDb()
                    set_data("開啟學生做答檔", "開啟成功", sid, False, msg_dt)
                Else
                    set_data("開啟學生做答檔", "開啟失敗", sid, False, msg_dt)
                    Me._outputStr = "找不到" & sFile(j) & "檔案，無法評分"
                    ' A missing student file ends grading with a message in outputStr, quits both
                    ' instances and clears them so StartAccess12 starts new ones next time.
                    _ac1.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveAll)
                    _ac2.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveAll)

                    _ac1 = Nothing
                    _ac2 = Nothing
                    _Log.Close()
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            ' A copy or an open that fails closes the log and both applications before the error
            ' goes on to the caller.
            _Log.Close()
            _ac1.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
            _ac2.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
            _ac1 = Nothing
            _ac2 = Nothing
            Throw
        End Try

        Dim sr As New StreamReader(Me._ansFile)
        ' This first line is read only once and is never read again inside the loop, so the loop
        ' condition does not change; the loop really ends when get_ans_data returns Nothing.
        Dim line As String = sr.ReadLine
        Dim items As String
        Dim i As Integer = 0
        Dim acc_ans As New BELVIFEN_rsa.anw
        acc_ans.SrcFile = Me._ansFile
        If progress IsNot Nothing Then
            progress.Maximum = GetTotalLines(Me._ansFile)
            progress.Value = 0
        End If
        Do
            Try
                i = i + 1
                If progress IsNot Nothing Then
                    progress.Value = i
                End If
                ' Records are fetched by index from acc_ans, which is given the answer file path
                ' as its source.
                items = acc_ans.get_ans_data(i)
                If items Is Nothing Then
                    Exit Do
                End If
                ' The index skips ahead by acc_ans.lines: with i at 1 and lines at 2, i becomes 3
                ' and the next pass asks for record 4.
                i = i + acc_ans.lines
                ' Records without a "|" separator are not answer-key entries and are skipped
                ' unscored.
                If (items.IndexOf("|") = -1) Then
                    Continue Do
                End If
                Debug.Print(items)
                ' A record with fewer than nine fields makes the indexing below throw. The catch
                ' then logs the error, closes both objects and moves on to the next record.
                Me._StrScore = items.Split("|")
                Me.errMsg = get_err_txt(Me._StrScore(0))
                ' The message template gets the object name for "<1>"; for "<2>", a sub-name such
                ' as "Table1,Field2" contributes only "Field2".
                Me.errMsg = Me.errMsg.Replace("<1>", Me._StrScore(5))
                If Me._StrScore(7).IndexOf(",") > -1 Then
                    Me.errMsg = Me.errMsg.Replace("<2>", Me._StrScore(7).Split(",")(1))
                Else
                    Me.errMsg = Me.errMsg.Replace("<2>", Me._StrScore(7))
                End If
                Me.num = "第" & Me._StrScore(1).Trim & "題:"
                Me.thisScore = Me._StrScore(2).Trim
                Me.compare = Me._StrScore(3).Trim
                Me.objType = Me._StrScore(4).Trim
                Me.objName = Me._StrScore(5).Trim
                Me.objSub = Me._StrScore(6).Trim
                Me.objSubName = Me._StrScore(7).Trim
                Me.propertyName = getPropertyName(Me._StrScore(8).Trim)
                ' A message that starts with an apostrophe marks a disabled record, which is
                ' skipped after its fields are read, without scoring or history. An empty message
                ' makes Substring throw, and the record's catch handles it.
                If Me.errMsg.Substring(0, 1) = "'" Then
                    Continue Do
                End If
                '0              1     2          3            4             5            6               7                   8
                'sErrCode & "|" & sNum & "|" & sScore & "|" & sCompare & "|" & sObjectType & "|" & sObjectName & "|" & sObjSource & "|" & sObjSubName & "|" & sPropertyName            
                sid = set_data("評分" & Me.num, "評分中", 0, True, msg_dt)

                Dim fRes As Boolean
                ' The compare code picks the comparison routine; the numbers 1 and 2 passed to
                ' getObject are the same ones closeObject maps to _ac1 and _ac2.
                Select Case Me.compare
                    Case "1"
                        Dim w2 As Object = Me.getObject(2, 0)
                        Dim w1 As Object = Me.getObject(1, 0)
                        fRes = Me.Compare1(w1, w2)
                    Case "2"
                        fRes = Me.Compare2()
                    Case "3"
                        fRes = Me.Compare3()
                    Case "4"
                        fRes = Me.Compare4()
                    Case "5"
                        fRes = Me.Compare5
                    Case "6"
                        fRes = Me.Compare6
                    Case "7"
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare7(w2)
                    Case "8"
                        fRes = Me.Compare8
                    Case "9"
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare9(w2)
                    Case "10"
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare10(w2)
                    Case "11"
                        Dim w1 As Object = Me.getObject(1, 0)
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare11(w1, w2)
                    Case "12"
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare12(w2)
                    Case "13"
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare13(w2)
                    Case "14"
                        fRes = Me.Compare14()
                    Case "15"
                        fRes = Me.Compare15()
                    Case "16"
                        fRes = Me.Compare16()
                    Case "17"
                        Dim w1 As Object = Me.getObject(1, 0)
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare17(w1, w2)
                    Case "18"
                        Dim w1 As Object = Me.getObject(1, 0)
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare18(w1, w2)
                    Case "19"
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare19(w2)
                    Case "20"
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare20(w2)
                    Case "22"
                        Dim w1 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare22(w1)
                    Case "23"
                        Dim w1 As Object = Me.getObject(1, 0)
                        Dim w2 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare23(w1, w2)
                    Case "24"
                        Dim w1 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare24(w1)
                    Case "25"

                        Dim w1 As Object = Me.getObject(2, 0)
                        Dim w2 As Object = Me.getObject(1, 0)
                        ' Code 25 ends up calling Compare1 with the same argument order as code 1;
                        ' only the order of the two getObject calls differs.
                        fRes = Me.Compare1(w2, w1)
                    Case "26"
                        Dim w1 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare26(w1)
                    Case "27"
                        Dim w1 As Object = Me.getObject(2, 0)
                        fRes = Me.Compare27(w1)

                End Select
                set_data("評分第" & Me.num & "題", "評分完成", sid, False, msg_dt)

                ' Closing in both instances comes before the history update, so a failing Compare
                ' still leaves the forms or reports closed.
                Me.closeObject(1)
                Me.closeObject(2)

                Me.addScoreHistory(Me.num, fRes.ToString)
                ' eScore grows by the record's points even when the check failed.
                Me._eScore = Me._eScore + Convert.ToInt32(Me.thisScore)
                Dim iTmp As Boolean = True ''預設設定正確
                Dim errTmp As String = ""
                ' Zero-point records only add checks to the history; a record with points looks
                ' back over the whole history for failed entries of the same label.
                If Convert.ToInt32(Me.thisScore) > 0 Then
                    iTmp = True
                    If Me._ScoreHistory.Length > 0 Then
                        Dim k As Integer = Me._ScoreHistory.Length - 1
                        Dim a() As String
                        Dim tmpBl As Boolean
                        ' The scan runs backwards and prepends each message, so errTmp lists
                        ' failures in their original order. For example, history
                        ' "第3題:,False,0,msgA" followed by a passing 5-point "第3題:" record gives no
                        ' points and feedback "msgA". A message holding a comma is cut at that
                        ' comma by this split.
                        For k = k To 0 Step -1
                            a = Me._ScoreHistory(k).Split(",")
                            If a(1).ToLower = "false" Then
                                tmpBl = a(0).IndexOf(Me.num) > -1

                                If tmpBl = True Then
                                    iTmp = False
                                    errTmp = a(3) & ControlChars.NewLine & errTmp
                                End If
                            End If
                        Next
                    End If
                End If

                ' Points are awarded only when no failure of the same label is in the history; the
                ' feedback line is built in the same step.
                If iTmp = True And Convert.ToInt32(Me.thisScore) > 0 Then
                    Me._Score = Me._Score + Convert.ToInt32(Me.thisScore)

                    Me._outputStr = Me.outputStr & Me.num & "設定正確，得" & Me.thisScore & "分" & ControlChars.NewLine
                ElseIf iTmp = False And Convert.ToInt32(Me.thisScore) > 0 Then
                    Me._outputStr = Me.outputStr & Me.num & errTmp & ControlChars.NewLine
                End If

            Catch ex As Exception
                ' If the failure came before num was assigned, the log line carries the previous
                ' record's label; both instances are still closed and the loop moves on to the
                ' next record.
                _Log.WriteLine(Me.num & " error =>" & ex.Message)
                Me.closeObject(1)
                Me.closeObject(2)
            End Try
        Loop While Not line Is Nothing
        sr.Close()
        _Log.Close()
    End Sub

#End Region

    ''' <summary>
    ''' 關閉指定的應用程式中的物件
    ''' </summary>
    ''' <param name="sType"></param>
    ''' <remarks></remarks>
    Public Sub closeObject(ByVal sType As Integer)
        Dim w1 As Microsoft.Office.Interop.Access.Application
        ' Any sType other than 1 or 2 leaves w1 as Nothing.
        If sType = 1 Then
            w1 = Me._ac1
        ElseIf sType = 2 Then
            w1 = Me._ac2
        End If
        ' objType is a string, so it is converted for comparison with the numbers; types 4 and 12
        ' are closed as forms, type 5 as a report, and any other type is left open.
        If Me.objType = 4 Or Me.objType = 12 Then
            ' For a modal form, the form is closed, reopened in design view, its Modal property is
            ' set from is_modal, and it is closed with saving, so the setting is stored in the
            ' file.
            If Me.is_modal Then
                w1.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                w1.DoCmd.OpenForm(Me.objName, Microsoft.Office.Interop.Access.AcFormView.acDesign, , , Microsoft.Office.Interop.Access.AcFormOpenDataMode.acFormPropertySettings, Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)
                w1.Forms(Me.objName).Modal = Me.is_modal
                w1.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.objName, Microsoft.Office.Interop.Access.AcCloseSave.acSaveYes)
            Else
                w1.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, Me.objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            End If
        ElseIf Me.objType = 5 Then
            w1.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, Me.objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
        End If

    End Sub

End Class
