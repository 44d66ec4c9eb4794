' Checks the layout and property settings of an Access report or form against expected values held
' in _StrScore, using shared fields such as objName, objType, objSub, objSubName, propertyName and
' num, which must be set before a Compare method is called. Compare14, Compare15 and Compare16
' open the named object themselves through _ac2.DoCmd, find controls with helper lookups and close
' the object again. Compare13 and Compare24 work on an object they are given instead. Every method
' writes a pass or error line to _Log and returns the result as a Boolean.
Partial Public Class CSFACCESS2013

    ''' <summary>
    ''' Checks that the report controls named in _StrScore from index 9 onward, in that order, do
    ''' not overlap along the axis picked by propertyName. Each control must start no earlier than
    ''' the previous control's start plus its size. Only reports (objType "5") are examined; any
    ''' other type goes straight to the pass log.
    ''' </summary>
    Function Compare14() As Boolean 'not equal sizetotable
        Dim returnB As Boolean = False
        Try
            If objType = "5" Then
                Dim tmpProperty(), tmpobjHeight() As Integer
                Dim i As Integer
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)
                Dim objTemp = _ac2.Reports(objName)
                ' objSub holds the control count as text, and the upper bound is that count minus
                ' one. For example, "3" gives indexes 0 to 2, which read _StrScore(9) to
                ' _StrScore(11).
                ReDim tmpProperty(Convert.ToInt32(CDbl(objSub) - 1))
                ReDim tmpobjHeight(Convert.ToInt32(CDbl(objSub) - 1))
                For i = 0 To tmpProperty.Length - 1
                    Dim objA = getRptControl(objTemp, _StrScore(i + 9))
                    ' A missing control closes the report and fails at once, naming the control
                    ' that was not found.
                    If objA Is Nothing Then
                        _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        returnB = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "報表找不到" & _StrScore(i + 9))
                        Return False
                    End If
                    ' Only "Top" and "Left" fill the arrays. Any other propertyName leaves them
                    ' zero and neither loop below runs, so the method passes.
                    If propertyName = "Top" Then
                        tmpProperty(i) = objA.top
                        tmpobjHeight(i) = objA.height
                    End If
                    If propertyName = "Left" Then
                        tmpProperty(i) = objA.Left
                        tmpobjHeight(i) = objA.Width
                    End If
                Next
                If propertyName = "Top" Then
                    For i = 1 To tmpobjHeight.Length - 1
                        ' Worked case: the first control has Top 0 and Height 300, and the second
                        ' has Top 250. Because 250 < 0 + 300, the second control is reported as
                        ' misplaced. Touching edges, such as a second Top of 300, pass.
                        If tmpProperty(i) < tmpProperty(i - 1) + tmpobjHeight(i - 1) Then
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            returnB = False
                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(i + 9) & "的位置不對")
                            Return False
                        End If
                    Next
                ElseIf propertyName = "Left" Then
                    ' Same rule horizontally, with Width stored in the height array.
                    For i = 1 To tmpobjHeight.Length - 1
                        If tmpProperty(i) < tmpProperty(i - 1) + tmpobjHeight(i - 1) Then
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            returnB = False
                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(i + 9) & "的位置不對")
                            Return False
                        End If
                    Next
                End If
            End If
            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            returnB = True
            _Log.WriteLine(num & objName & "設定正確")
        Catch ex As Exception
            returnB = False
            _Log.WriteLine("error" & ex.Message)
        End Try
        Return returnB
    End Function
    ''' <summary>
    ''' Reads one property of a single control by name at run time and compares its text, ignoring
    ''' case, with _StrScore(9). The object is a report when objType is "5" and a form otherwise.
    ''' </summary>
    Function Compare16() As Boolean 'Equal_课程
        Dim returnB As Boolean = False
        Try
            Dim tmp, tmp1 As Object
            Dim key, o As String

            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)
                tmp = _ac2.Reports(objName)
            Else
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acNormal)
                tmp = _ac2.Forms(objName)
            End If
            ' The lookup key is "0," followed by objSubName, which is the form of key getControl
            ' takes here.
            key = "0" & "," & objSubName
            tmp1 = getControl(tmp, key)
            If tmp1 Is Nothing Then
                If objType = "5" Then
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
                returnB = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & objName & "報表找不到" & objSubName)
                Return False
            End If
            ' CallByName resolves propertyName late, so any property the control exposes can be
            ' checked. A Nothing value makes ToString raise an exception, which lands in the
            ' Catch.
            o = CallByName(tmp1, propertyName, CallType.Get).ToString.ToLower

            If o.ToLower = _StrScore(9).ToLower Then
                returnB = True
                _Log.WriteLine(num & objName & "設定正確")
                ' On both outcomes, the object is closed as the same object type it was opened as.
                If objType = "5" Then
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
                Return True
            Else
                returnB = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & objSubName & "的" & propertyName & "屬性應是" & _StrScore(9) & "目前是" & o)
                If objType = "5" Then
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                Else
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
                Return False
            End If

        Catch ex As Exception
            returnB = False
            _Log.WriteLine("error" & ex.Message)
        End Try
        Return returnB
    End Function
    ''' <summary>
    ''' Checks that the control named by _StrScore(10) lies beyond the one named by _StrScore(9). On
    ''' reports the test is horizontal and uses a scale factor; on forms it is vertical.
    ''' </summary>
    Function Compare15() As Boolean 'Reltive_課程與cancel
        Dim returnB As Boolean = False
        Try
            If objType = "5" Then
                Dim obj1, obj2, tmp As Object
                Dim Lbs2, tmp2 As Double

                _ac2.DoCmd.OpenReport(objName, Microsoft.Office.Interop.Access.AcView.acViewPreview)
                tmp = _ac2.Reports(objName)
                obj1 = getRptControl(tmp, _StrScore(9))
                obj2 = getRptControl(tmp, _StrScore(10))
                ' The bound is obj1.Left plus obj1.Width scaled by _StrScore(7). For example, Left
                ' 1000, Width 2000 and factor 0.5 give 2000, so obj2.Left must be at least 2000. A
                ' factor of 1 requires no overlap at all.
                If propertyName = "Left" Then
                    Lbs2 = obj1.Left + obj1.Width * Convert.ToDouble(_StrScore(7))
                    tmp2 = obj2.left
                    ' On success, the report branch does not return here. It falls through to the
                    ' pass log below.
                    If tmp2 >= Lbs2 Then
                        returnB = True
                        _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                    Else
                        _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acReport, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        returnB = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(10) & "的位置應大於等於" & Lbs2 & ",現在是" & tmp2)
                        Return False
                    End If
                End If
            End If

            If objType = "4" Then
                Dim obj1, obj2 As Object
                Dim tmp As Object

                ' The form is opened in design view, and the test requires obj2.Top to reach at
                ' least the bottom edge of obj1.
                _ac2.DoCmd.OpenForm(objName, Microsoft.Office.Interop.Access.AcFormView.acDesign)
                tmp = _ac2.Forms(objName)
                obj1 = getFrmControl(tmp, _StrScore(9))
                obj2 = getFrmControl(tmp, _StrScore(10))

                ' Both controls are tested before any of their members are read, and a missing one
                ' fails.
                If Not (obj1 Is Nothing) And Not (obj2 Is Nothing) Then
                    If propertyName = "Top" Then
                        If obj2.Top >= obj1.top + obj1.height Then
                            returnB = True
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                        Else
                            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                            returnB = False
                            _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & _StrScore(10) & "的位置應大於等於" & obj1.top + obj1.height & ",現在是" & obj2.Top)
                            Return False
                        End If
                    End If
                Else
                    ' When both controls are missing, only _StrScore(9) is named.
                    _Log.WriteLine("error" & num & objName & "，因為找不到" & If(obj1 Is Nothing, _StrScore(9), _StrScore(10)))
                    Return False
                End If

            End If


            returnB = True
            _Log.WriteLine(num & objName & "設定正確")
        Catch ex As Exception
            returnB = False
            _Log.WriteLine("error" & ex.Message)
        End Try
        Return returnB
    End Function

    ''' <summary>
    ''' Checks that a property's text on the given object contains every comma-separated piece of
    ''' _StrScore(9), ignoring case. A propertyName of "x" (in any case) checks the object's own
    ''' ToString instead.
    ''' </summary>
    Function Compare13(ByVal o2 As Object) As Boolean
        Dim returnB As Boolean = False
        If o2 Is Nothing Then
            returnB = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        Else
            Try
                Dim tmp, tmp1() As String
                Dim t2 As String
                If propertyName.ToLower <> "x" Then
                    tmp = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
                Else
                    tmp = o2.ToString
                End If

                t2 = _StrScore(9)
                '當rs.strscore不含逗號時，必須增加逗號，才能確保tmp1不會有問題
                If t2.IndexOf(",") = -1 Then
                    t2 = t2 & ","
                End If

                ' After the split, a trailing comma yields an empty last piece. IndexOf with an
                ' empty string returns 0, so that piece always matches. For example, "Bold"
                ' becomes {"bold", ""}.
                tmp1 = t2.ToLower.Split(",")
                Dim j As Integer = 0
                For j = 0 To tmp1.Length - 1
                    ' The order of the pieces does not matter, and each piece is matched as a
                    ' substring anywhere, so "arial" also matches "arial black".
                    If tmp.ToLower.IndexOf(tmp1(j)) = -1 Then
                        returnB = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & tmp1(j))
                        Return False
                    End If
                Next
                ' objType is text compared with the number 9, so the comparison converts it to a
                ' number. Only in that case is a form closed here.
                If objType = 9 Then
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                End If
                returnB = True
                _Log.WriteLine(num & objName & "設定正確")
            Catch ex As Exception
                returnB = False
                _Log.WriteLine("error" & ex.Message)
            End Try
        End If
        Return returnB
    End Function

    ''' <summary>
    ''' Checks that the controls listed in _StrScore(9), found within o2, follow one another without
    ''' overlap. A _StrScore(10) of 1 compares each top against the previous bottom, and 2 compares
    ''' each left against the previous right. Any other value returns False with nothing logged.
    ''' There is no Try here, so lookup or conversion errors reach the caller.
    ''' </summary>
    Function Compare24(ByVal o2 As Object) As Boolean ' objForm將要比較的物件視為一容器，在其上/下方是否有其他物件存在
        Dim returnB As Boolean = False
        If _StrScore(10) = 1 Then '1.上方
            Dim objtype_ As String
            ' objSubName carries two comma-separated parts. The first is turned into a control
            ' type, and the second is passed to getControl_part with each name.
            objtype_ = getControlType(objSubName.Split(",")(0))
            Dim objName_() As String
            objName_ = _StrScore(9).Split(",")
            Dim intValueLine As Integer = -1
            For j As Integer = 0 To objName_.Length - 1
                Dim objCom = getControl_part(o2, objtype_, objSubName.Split(",")(1), propertyName, objName_(j))
                If objCom Is Nothing Then
                    returnB = False
                    _Log.WriteLine("error" & num & "設定錯誤，因為找不到物件" & objName_(j))
                    Return False
                End If
                ' -1 marks that no control has been read yet, so the first control only sets the
                ' line.
                If intValueLine = -1 Then
                    intValueLine = objCom.top + objCom.height
                Else
                    Dim obj2value As Integer
                    obj2value = objCom.top + objCom.height
                    ' Worked case: a first control with Top 100 and Height 200 sets the line to
                    ' 300. A second control at Top 250 fails, while one at Top 300 passes and
                    ' moves the line to its own bottom.
                    If objCom.top < intValueLine Then
                        returnB = False
                        _Log.WriteLine("error" & num & "設定錯誤，因為在" & objCom.name & "旳上方位置:" & objCom.top & "不可小於" & intValueLine)
                        Return False
                    Else
                        intValueLine = obj2value
                        returnB = True
                    End If
                End If
            Next
            returnB = True
            _Log.WriteLine(num & "設定正確")
        ElseIf _StrScore(10) = 2 Then
            Dim objtype_ As String
            objtype_ = getControlType(objSubName.Split(",")(0))
            Dim objName_() As String
            objName_ = _StrScore(9).Split(",")
            Dim intValueLine As Integer = -1
            For j As Integer = 0 To objName_.Length - 1
                Dim objCom = getControl_part(o2, objtype_, objSubName.Split(",")(1), propertyName, objName_(j))
                If objCom Is Nothing Then
                    returnB = False
                    _Log.WriteLine("error" & num & "設定錯誤，因為找不到物件" & objName_(j))
                    Return False
                End If
                If intValueLine = -1 Then
                    ' Horizontal version: the line is the previous control's Left plus Width.
                    intValueLine = objCom.left + objCom.width
                Else
                    Dim obj2value As Integer
                    obj2value = objCom.left + objCom.width
                    ' A control that starts exactly at the previous right edge passes.
                    If objCom.left < intValueLine Then
                        returnB = False
                        _Log.WriteLine("error" & num & "設定錯誤，因為在" & objCom.name & "旳左方位置:" & objCom.left & "不可小於" & intValueLine)
                        Return False
                    Else
                        intValueLine = obj2value
                        returnB = True
                    End If
                End If
            Next
            returnB = True
            _Log.WriteLine(num & "設定正確")
        Else

        End If
        Return returnB
    End Function
End Class
