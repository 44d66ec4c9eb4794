' Grades the design of an Access form or report by checking controls against expected values held
' in _StrScore and in shared fields (objName, objType, objSubName, propertyName, num), which must
' be set before any Compare method runs. Each Compare method writes one success or "error" line to
' _Log and returns True or False. Exceptions are caught and logged rather than raised. Compare7
' uses getControl to find a reference control. getFrmControl and getRptControl scan a container's
' controls by type and a property value, returning the first match.
Imports Microsoft.Office.Interop

Partial Public Class CSFACCESS2013

    ''' <summary>
    ''' Checks that control o2 sits at the same Left, Top or right edge as the reference control o.
    ''' The reference control is found in the object named objName, after that object has been
    ''' opened in Design view.
    ''' </summary>
    Public Function Compare7(o2 As Object) As Boolean
        Dim bl As Boolean = False

        If o2 Is Nothing Then
            bl = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If

        Try
            Dim objItem As Object = Nothing
            ' objType "5" opens a report and "4" opens a form, and either way objItem refers to
            ' the opened object.
            If objType = "5" Then
                _ac2.DoCmd.OpenReport(objName, Access.AcView.acViewDesign, , , Access.AcWindowMode.acWindowNormal)
                objItem = _ac2.Reports(objName)

            ElseIf objType = "4" Then
                _ac2.DoCmd.OpenForm(objName, Access.AcFormView.acDesign, , , Access.AcFormOpenDataMode.acFormPropertySettings, Access.AcWindowMode.acWindowNormal)
                objItem = _ac2.Forms(objName)
            End If

            ' getControl receives "0," followed by the trimmed _StrScore(9) as its lookup key.
            Dim valD As String = "0," & _StrScore(9).Trim
            Dim o As Object = getControl(objItem, valD)

            If o Is Nothing Then
                bl = False
                _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
                Return False
            End If

            If propertyName = "Left" Or propertyName = "Top" Then
                Dim v1 As String = CallByName(o, propertyName, CallType.Get).ToString.ToLower
                Dim v2 As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
                Dim diff As Double = Convert.ToDouble(_StrScore(10).Trim)
                Dim n1 As Double = Convert.ToDouble(v1)
                Dim n2 As Double = Convert.ToDouble(v2)
                ' The tolerance band is open at both ends. For example, with a reference Left of
                ' 1000 and _StrScore(10) of 50, nb is 950 and na is 1050. An n2 of 1049 passes,
                ' while 1050 fails.
                Dim nb As Double = n1 - diff
                Dim na As Double = n1 + diff

                If n2 > nb And n2 < na Then
                    bl = True
                    _Log.WriteLine(num & objName & "設定正確")
                    Return bl
                Else
                    bl = False
                    _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的位置必須大於" & nb & "及小於" & na & ",目前是" & n2)
                    Return bl
                End If
            ElseIf propertyName = "右方位置" Then
                Dim v1 As String = CallByName(o, "left", CallType.Get).ToString.ToLower
                Dim v2 As String = CallByName(o2, "left", CallType.Get).ToString.ToLower
                ' Right edge is Left plus Width. For example, a Left of 500 and a Width of 2000
                ' give 2500, which is then compared within the same tolerance band as Left and
                ' Top.
                Dim n1 As Double = Convert.ToDouble(v1) + o.Width
                Dim n2 As Double = Convert.ToDouble(v2) + o2.Width
                Dim diff As Double = Convert.ToDouble(_StrScore(10).Trim)
                Dim nb As Double = n1 - diff
                Dim na As Double = n1 + diff

                If n2 > nb And n2 < na Then
                    bl = True
                    _Log.WriteLine(num & objName & "設定正確")
                    Return bl
                Else
                    bl = False
                    _Log.WriteLine("error" & num & objName & "，因為" & o2.name & "的右方位置必須大於" & nb & "及小於" & na & ",目前是" & n2)
                    Return bl
                End If
            End If

        Catch ex As Exception
            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl
        End Try
    End Function

    ''' <summary>
    ''' Opens report objName in Print Preview, so computed control values are available. It then
    ''' looks for a control in a given section whose displayed text contains either today's date or
    ''' the page-count text.
    ''' </summary>
    Public Function Compare8() As Boolean
        Dim bl As Boolean = False
        Try
            _ac2.DoCmd.OpenReport(objName, Access.AcView.acViewPreview, , , Access.AcWindowMode.acWindowNormal)
            Dim obj As Object = _ac2.Reports(objName)
            ' objSub has the form "controlType,sectionNumber", and src(1) is compared against each
            ' control's Section.
            Dim src() As String = objSub.Split(",")
            Dim t As Integer = getControlType(src(0))
            Dim i As Integer = 0
            For i = 0 To obj.controls.count - 1
                If obj.controls(i).Section = Convert.ToInt32(src(1)) Then
                    If obj.controls(i).controltype = t Then
                        ' Appending "" turns a Null value into an empty string, so the IndexOf
                        ' checks below do not throw.
                        Dim v As String = obj.controls(i).value & ""
                        If objSubName = "年月日" Then
                            ' Three patterns cover a padded month and day, an unpadded month, and
                            ' both unpadded. The "/" in these formats is replaced by the current
                            ' culture's date separator.
                            Dim n1 As String = Date.Today().ToString("yyyy/MM/dd")
                            Dim n2 As String = Date.Today().ToString("yyyy/M/dd")
                            Dim n3 As String = Date.Today().ToString("yyyy/M/d")
                            If v.IndexOf(n1) > -1 Or v.IndexOf(n2) > -1 Or v.IndexOf(n3) > -1 Then
                                bl = True
                                _Log.WriteLine(num & objName & "設定正確")
                                Return bl
                            End If
                        ElseIf objSubName = "第1頁，共1頁" Then
                            ' Spaces are removed from the value before searching, so text with
                            ' spaces around the numbers still matches objSubName.
                            If v.Replace(" ", "").IndexOf(objSubName) > -1 Then
                                bl = True
                                _Log.WriteLine(num & objName & "設定正確")
                                Return bl
                            End If
                        End If
                    End If
                End If
            Next
            ' This line is reached when no control of the right type and section matched. The
            ' result stays False.
            _Log.WriteLine(num & objName & "設定錯誤")
            Return bl
        Catch ex As Exception
            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl
        End Try
    End Function

    Public Function Compare9(o2 As Object) As Boolean
        Dim bl As Boolean = False

        If o2 Is Nothing Then
            bl = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            Dim v1 As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Dim n1 As Int64 = Convert.ToInt32(v1)
            ' _StrScore(9) holds "mask,expected". Convert.ToInt32 throws for values outside Int32
            ' range, and that exception lands in the Catch.
            Dim d() As String = _StrScore(9).Trim.Split(",")
            Dim n2 As Int64 = Convert.ToInt32(d(0))
            Dim n3 As Int64 = Convert.ToInt32(d(1))

            ' This is a bitmask test. For example, a property value of 7 with mask 4 gives 7 And 4
            ' = 4, which passes when the expected value is 4.
            If Convert.ToString(n1 And n2) = Convert.ToString(n3) Then
                bl = True
                _Log.WriteLine(num & objName & "設定正確")
                Return bl
            Else
                bl = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & propertyName & "與" & CStr(n2) & "的比對結果不等於" & CStr(n3))
                Return bl
            End If

        Catch ex As Exception
            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl
        End Try
    End Function

    ''' <summary>
    ''' Checks that the comma-separated terms in objSubName appear in the given order inside
    ''' property propertyName of o2. The match ignores case and square brackets.
    ''' </summary>
    Public Function Compare10(o2 As Object) As Boolean
        Dim bl As Boolean = False

        If o2 Is Nothing Then
            bl = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            Dim v1 As String = CallByName(o2, propertyName, CallType.Get).ToString.ToLower

            ' Removing brackets lets "[a] + [b]" be matched with the terms "a,b", giving indices 0
            ' and 4.
            v1 = v1.Replace("[", "")
            v1 = v1.Replace("]", "")
            Dim s() As String = objSubName.ToLower.Split(",")
            Dim ix(0 To s.Length - 1) As Integer
            Dim i As Integer = 0
            For i = 0 To s.Length - 1
                If i > 0 Then
                    ' Each search starts at the previous term's index, not after it, so a repeated
                    ' term finds the same position. A search start of -1 left by a missing earlier
                    ' term throws and ends in the Catch.
                    ix(i) = v1.IndexOf(s(i).ToString.ToLower, ix(i - 1))
                Else
                    ix(i) = v1.IndexOf(s(i).ToString.ToLower)
                End If
            Next

            ' With a single term there is no pair to compare, so it passes only if the term was
            ' found.
            If ix.Length >= 2 Then
                For i = 0 To ix.Length - 2
                    ' A missing later term yields -1, which is smaller than the previous index, so
                    ' the order check fails. Equal indices pass because the comparison is strict.
                    If ix(i) > ix(i + 1) Then
                        bl = False
                        _Log.WriteLine("error" & num & objName & "設定錯誤，因為" & propertyName & "與" & s(i) & "的位置不對")
                        Return bl
                    End If
                Next
            ElseIf ix(0) = -1 Then
                bl = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & s(0))
                Return bl
            End If
            bl = True
            _Log.WriteLine(num & objName & "設定正確")
            Return bl

        Catch ex As Exception
            bl = False
            _Log.WriteLine("error" & ex.Message)
            Return bl
        End Try
    End Function

    ''' <summary>
    ''' src has the form "controlType,property,value". The property name is mapped through
    ''' getPropertyName before the call.
    ''' </summary>
    Public Function getFrmControl(frm As Object, src As String) As Object
        Dim obj As Object = Nothing
        Dim i As Integer = 0
        Dim d() As String = src.Split(",")
        For i = 0 To frm.controls.count - 1
            Dim tp As Integer = getControlType(d(0))
            If frm.controls(i).controltype = tp Then
                Dim pty As String = getPropertyName(d(1).ToString.Trim())
                Dim val As String = CallByName(frm.controls(i), pty, CallType.Get).ToString.ToLower
                ' Only the control's value is lowercased, while d(2) is only trimmed. The expected
                ' value must therefore be given in lowercase to match.
                If val = d(2).ToString.Trim() Then
                    obj = frm.controls(i)
                    Return obj
                End If
            End If
        Next
        Return obj
    End Function

    Public Function getRptControl(rpt As Object, src As String) As Object
        Dim obj As Object = Nothing
        Dim i As Integer = 0
        ' src has the form "controlType,text", where d(1) is the expected text-box value or label
        ' caption.
        Dim d() As String = src.Split(",")
        For i = 0 To rpt.controls.count - 1
            Dim t As Integer = getControlType(d(0))
            If rpt.controls(i).controltype = t Then
                ' Text boxes are matched by value, ignoring spaces and case. Labels are matched
                ' by caption, which may also carry a trailing colon. With no match, the function
                ' returns Nothing.
                If t = Access.AcControlType.acTextBox Then
                    If Replace(rpt.controls(i).value.tolower, " ", "") = Replace(d(1).ToLower, " ", "") Then
                        obj = rpt.controls(i)
                        Return obj
                    End If
                ElseIf t = Access.AcControlType.acLabel Then
                    ' The colon is appended only to the expected text. So a caption of "Name:"
                    ' matches an expected "name", but an expected "name:" does not match a caption
                    ' of "Name".
                    If (rpt.controls(i).caption.tolower = d(1).ToLower) Or (rpt.controls(i).caption.tolower = d(1).ToLower + ":") Then
                        obj = rpt.controls(i)
                        Return obj
                    End If
                End If
            End If
        Next
    End Function

End Class
