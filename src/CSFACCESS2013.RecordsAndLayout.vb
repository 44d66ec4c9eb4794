' Each method checks one item of a student's Access work against a reference copy: `_ac1`/`_db1`
' is one side and `_ac2`/`_db2` the other. Each writes a pass or "error" line to `_Log` and
' returns True only when the check passes. `Compare4` compares field values of one record, and
' `Compare5` picks a list row on both forms and compares a dependent control. `Compare6` and
' `Compare12` open only the second side's report or form in design view and test control
' placement. All four read shared fields (`objName`, `objSub`, `objSubName`, `propertyName`,
' `objType`, `num`, `_StrScore`) that must be set before each call, and they find controls through
' `getControl`.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Partial Public Class CSFACCESS2013

    ''' <summary>
    ''' Runs the same `select *` on both databases, positions both recordsets on record number
    ''' `objSub`, and compares each comma-separated field listed in `propertyName`.
    ''' </summary>
    Public Function Compare4() As Boolean
        Dim flag As Boolean = False
        Dim _rs1 As Object = Nothing
        Dim _rs2 As Object = Nothing

        Try
            Dim _Property() As String = propertyName.Split(","c)
            Dim _Sql As String = "select * from " + objName
            _rs1 = _db1.OpenRecordset(_Sql)
            _rs2 = _db2.OpenRecordset(_Sql)

            Dim _iSub As Integer = Convert.ToInt32(objSub)
            ' `Move` is relative to the first record, so `objSub` "1" stays on the first record
            ' and "3" moves two records past it. The EOF test below looks at the second recordset.
            _rs1.Move(_iSub - 1)
            _rs2.Move(_iSub - 1)
            If (_rs2.EOF = True) Then
                flag = False
                _Log.WriteLine("error" + num + objName + "，因為移動記錄時錯誤")
                Return flag
            End If
            Dim i As Integer = 0
            For i = 0 To _Property.Length - 1
                ' Both values are compared as lowercase strings, so "ABC" and "abc" match. The
                ' first differing field ends the check and is named in the log.
                If (_rs1(_Property(i)).Value.ToString.ToLower <> _rs2(_Property(i)).Value.ToString.ToLower) Then
                    flag = False
                    _Log.WriteLine("error" + num + objName + "，因為" + _Property(i) + "欄位資料錯誤")
                    Return flag
                End If
            Next
            flag = True
            _Log.WriteLine(num + objName + "第" & _iSub & "筆資料正確")
        Catch ex As Exception
            flag = False
            _Log.WriteLine(ex.ToString)
        Finally
            ' `Finally` also runs after the early `Return`s, so both recordsets are closed and
            ' their COM references released on every path.
            If _rs1 IsNot Nothing Then
                _rs1.Close()
                If Marshal.IsComObject(_rs1) Then Marshal.ReleaseComObject(_rs1)
                _rs1 = Nothing
            End If
            If _rs2 IsNot Nothing Then
                _rs2.Close()
                If Marshal.IsComObject(_rs2) Then Marshal.ReleaseComObject(_rs2)
                _rs2 = Nothing
            End If
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' The second application's form is opened and searched first. If its control is missing, the
    ''' method returns False before the first application's form is opened.
    ''' </summary>
    Public Function Compare5() As Boolean
        Dim flag As Boolean = False
        Try
            _ac2.DoCmd.OpenForm(objName)
            Dim AF2 As Object = _ac2.Forms(objName)
            Dim AC2 As Object = getControl(AF2)
            If (AC2 Is Nothing) Then
                flag = False
                _Log.WriteLine("error" + num + objName + "，因為找不到" + objSub)
                Return flag
            End If
            _ac1.DoCmd.OpenForm(objName)
            Dim AF1 As Object = _ac1.Forms(objName)
            Dim AC1 As Object = getControl(AF1)
            Dim _Property() As String = propertyName.Split(","c)

            AF1.Recordset.Movefirst()
            AF2.Recordset.Movefirst()

            ' Only the first character of `propertyName` is read as the number of `MoveNext` calls
            ' after `MoveFirst`. For example, "2,..." lands on the third record, while "12,..."
            ' reads only "1".
            Dim _iNum As Integer = Convert.ToInt32(propertyName.Substring(0, 1))
            For i As Integer = 1 To _iNum
                AF1.Recordset.MoveNext()
                AF2.Recordset.MoveNext()
            Next

            Dim L1 As Object = getControl(AF1, propertyName)
            Dim L2 As Object = getControl(AF2, propertyName)
            If (L2 Is Nothing) Then
                flag = False
                _Log.WriteLine("error" + num + objName + "，因為找不到" + _Property(4) + _Property(1))
                Return flag
            End If
            ' Selects the list row whose index is the first `propertyName` entry on both controls,
            ' by setting `value` to that row's `ItemData` and marking it selected. The dependent
            ' controls `L1` and `L2` are then compared case-insensitively.
            AC1.value = AC1.itemdata(Convert.ToInt32(_Property(0)))
            AC1.selected(Convert.ToInt32(_Property(0))) = True

            AC2.value = AC2.itemdata(Convert.ToInt32(_Property(0)))
            AC2.selected(Convert.ToInt32(_Property(0))) = True

            If (L1.value.ToString.ToLower = L2.value.ToString.ToLower) Then
                flag = True
                _Log.WriteLine(num + objName + "設定正確")
                Return flag
            Else
                flag = False
                _Log.WriteLine(num + objName + "設定錯誤")
            End If
        Catch ex As Exception
            ' An exception leaves `flag` at False, so the method returns False after logging.
            _Log.WriteLine(ex.ToString)
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Checks that the controls named in `objSubName` do not overlap, in the listed order, on the
    ''' second application's report (`objType` "5") or form ("4").
    ''' </summary>
    Public Function Compare6() As Boolean
        Dim flag As Boolean = False
        Try
            Dim T2 As Object = Nothing

            If (objType = "5") Then
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewDesign)
                T2 = _ac2.Reports.Item(objName)
            ElseIf (objType = "4") Then
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign)
                T2 = _ac2.Forms.Item(objName)
            End If
            ' Any other `objType` leaves `T2` as Nothing, so the check fails here.
            If (T2 Is Nothing) Then
                _Log.WriteLine("error:找不到報表或表單")
                Return False
            End If
            Dim C1() As String = objSubName.Split(","c)

            ' A `_StrScore` of nine entries selects the horizontal test on `left`/`width`. Any
            ' other length selects the vertical test on `top`/`height`.
            If (_StrScore.Length = 9) Then
                Dim _1Left(C1.Length - 1), _1Width(C1.Length - 1) As Integer
                Dim i As Integer = 0
                Dim camp As String
                For i = 0 To C1.Length - 1
                    ' The lookup key passed to `getControl` is the position, `objSub`,
                    ' `propertyName` and the control name, joined by commas.
                    camp = i & "," & objSub & "," & propertyName & "," & C1(i)
                    Dim T3 As Object = getControl(T2, camp)
                    If (T3 Is Nothing) Then
                        flag = False
                        _Log.WriteLine("error" + num + objName + "，因為找不到" + C1(i))
                        Return False
                    End If
                    _1Left(i) = T3.left
                    _1Width(i) = T3.width
                Next
                For i = 0 To _1Left.Length - 2
                    ' Each control must end at or before the next one starts. With left 100 and
                    ' width 200, a next left of 300 passes and 299 fails. With a single name the
                    ' loop does not run and the check passes.
                    If (_1Left(i) + _1Width(i) > _1Left(i + 1)) Then
                        flag = False
                        _Log.WriteLine("error" + num + objName + "，因為" + C1(i + 1) + "的位置不對")
                        Return False
                    End If
                Next
            Else
                Dim _1Top(C1.Length - 1), _1Height(C1.Length - 1) As Integer
                Dim i As Integer = 0
                Dim camp As String
                For i = 0 To C1.Length - 1
                    camp = i & "," & objSub & "," & propertyName & "," & C1(i)
                    Dim T3 As Object = getControl(T2, camp)
                    If (T3 Is Nothing) Then
                        flag = False
                        _Log.WriteLine("error" + num + objName + "，因為找不到" + C1(i))
                        Return False
                    End If
                    _1Top(i) = T3.top
                    _1Height(i) = T3.height
                Next
                For i = 0 To _1Top.Length - 2
                    ' The same end-before-start rule as the horizontal branch, applied downward.
                    If (_1Top(i) + _1Height(i) > _1Top(i + 1)) Then
                        flag = False
                        _Log.WriteLine("error" + num + objName + "，因為" + C1(i + 1) + "的位置不對")
                        Return False
                    End If
                Next
            End If
            flag = True
            _Log.WriteLine(num + objName + "設定正確")
        Catch ex As Exception
            flag = False
            _Log.WriteLine("error" + ex.Message)
        End Try
        Return flag
    End Function
    ''' <summary>
    ''' Tests that `o2` sits at or beyond a threshold measured from a reference control on the
    ''' second application's report or form. That reference is looked up with key "0," plus
    ''' `_StrScore(9)`, so `_StrScore` needs at least twelve entries.
    ''' </summary>
    Public Function Compare12(ByVal o2 As Object) As Boolean
        Dim flag As Boolean = False

        If (o2 Is Nothing) Then
            flag = False
            _Log.WriteLine("error" + num + objName + "，因為找不到" + objSubName)
            Return False
        End If
        Try
            Dim T2 As Object = Nothing

            If (objType = "5") Then
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewDesign)
                T2 = _ac2.Reports.Item(objName)
            ElseIf (objType = "4") Then
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign)
                T2 = _ac2.Forms.Item(objName)
            End If
            If (T2 Is Nothing) Then
                _Log.WriteLine("error:找不到報表或表單")
                Return False
            End If
            Dim camp As String = "0," + _StrScore(9).Trim
            Dim T3 As Object = getControl(T2, camp)
            If (T3 Is Nothing) Then
                flag = False
                _Log.WriteLine("error" + num + objName + "，因為找不到" + objSubName)
                Return False
            End If

            ' `CallByName` reads the property named by `propertyName` (such as `Left` or `Top`)
            ' from both controls by name at run time.
            Dim _baseValue As String = CallByName(T3, propertyName, CallType.Get).ToString.ToLower
            Dim _value As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Dim _gap As Double

            ' When `_StrScore(10)` is "x", the gap is the reference's width (for `_StrScore(11)`
            ' "4") or height ("2") minus 80. Otherwise `_StrScore(10)` itself is the gap.
            If (_StrScore(10).ToLower = "x") Then
                If (_StrScore(11) = "4") Then
                    _gap = Convert.ToDouble(T3.width) - 80
                ElseIf (_StrScore(11) = "2") Then
                    _gap = Convert.ToDouble(T3.height) - 80
                End If
            Else
                _gap = Convert.ToDouble(_StrScore(10).ToLower)
            End If
            Dim _threshold As Double
            ' If `_StrScore(11)` is neither "4" nor "2", `_threshold` keeps its default 0.
            If (_StrScore(11) = "4") Then
                _threshold = _gap + Convert.ToDouble(_baseValue)
            ElseIf (_StrScore(11) = "2") Then
                _threshold = _gap + Convert.ToDouble(_baseValue)
            End If
            ' For example, a reference left of 1000 and width of 500 give a gap of 420 and a
            ' threshold of 1420. An `o2` left of 1420 passes and 1419 fails.
            If (Convert.ToDouble(_value) >= _threshold) Then
                flag = True
                _Log.WriteLine(num + objName + "設定正確")
                Return flag
            Else
                flag = False
                _Log.WriteLine("error" + num + objName + "，因為" & o2.name & "的位置必須大於" & _threshold & ",目前是" & _value)
            End If
        Catch ex As Exception
            flag = False
            _Log.WriteLine("error" + ex.Message)
        End Try
        Return flag
    End Function
End Class
