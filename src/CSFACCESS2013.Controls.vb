' Finds Access controls on a form or report by section, control type and the text of one property,
' and checks Access object properties against expected answers while logging each result. The
' getControl overloads and getControl_part scan src.controls in index order and return the first
' control that qualifies. The first getControl can instead return a related Pages, parent,
' FormatConditions or Tabs object. getControlType turns lowercase type words into AcControlType
' values, and getPropertyName passes property names through unchanged. Shared fields must be set
' before calling: objSub, objSubName and _StrScore for the first getControl, and propertyName,
' num, objType and objName for the Compare methods, which write to _Log.
Imports Microsoft.Office.Interop.Access


Partial Public Class CSFACCESS2013

    ''' <summary>
    ''' Reads its search spec from shared fields. objSub holds "type,section[,extra]" and objSubName
    ''' holds "property,value[,more]", both lowercased and split on commas. subs needs at least two
    ''' entries and pss at least two, because subs(1) and pss(1) are always read.
    ''' </summary>
    Public Function getControl(ByVal src) As Object
        Dim ctltype As Integer, index As Integer, pname As String
        Dim ctl = Nothing
        Dim subs() As String = objSub.ToLower.Split(",")
        Dim pss() As String = objSubName.ToLower.Split(",")
        Dim i As Integer = 0
        ' An unrecognized type word gives 0, so only controls whose controltype is 0 can match.
        ctltype = getControlType(subs(0))
        pname = getPropertyName(pss(0))
        For i = 0 To src.controls.count - 1
            If src.controls(i).Section = Convert.ToInt32(subs(1)) Then
                If src.controls(i).controltype = ctltype Then
                    Dim vObj = src.controls(i)
                    Dim fv As String = CallByName(vObj, pname, CallType.Get).ToString.ToLower
                    If fv.Length > 0 Then
                        ' Only one trailing colon is dropped, so a caption "name:" compares as
                        ' "name".
                        If fv.Substring(fv.Length - 1) = ":" Then
                            fv = fv.Substring(0, fv.Length - 1)
                        End If
                    End If

                    ' Brackets, commas and spaces are stripped, so "[Unit Price]" becomes
                    ' "unitprice" before comparing.
                    fv = fv.Replace("[", "")
                    fv = fv.Replace("]", "")
                    fv = fv.Replace(",", "")
                    fv = fv.Replace(" ", "")

                    '因爲有些欄位會有單位，所以無需與標準答案相同
                    pss(1) = pss(1).Replace("[", "")
                    ' pss(1) is rewritten in place on every matching control. Stripping twice
                    ' changes nothing, so later iterations see the same value.
                    pss(1) = pss(1).Replace("]", "")
                    pss(1) = pss(1).Replace(" ", "")
                    ' -1 means no match. Any value of 0 or more counts as a match.
                    index = -1
                    If pss.Length = 2 Then
                        If pname.ToLower = "controlsource" Then
                            ' When the last _StrScore entry is "part", a ControlSource only has to
                            ' contain the expected text; otherwise it must equal it. For example,
                            ' "=[qty]*[price]" normalizes to "=qty*price", which matches an
                            ' expected "qty*price" only in part mode.
                            If _StrScore(_StrScore.Length - 1).ToLower = "part" Then  'part只比對部份
                                If fv.IndexOf(pss(1).Trim) > -1 Then
                                    index = 0
                                End If
                            Else
                                If fv = pss(1).Trim Then
                                    index = 0
                                End If
                            End If

                        Else
                            ' Other properties match by containment, so an expected "100" is found
                            ' in a value such as "100cm".
                            index = fv.IndexOf(pss(1))
                        End If
                    ElseIf pss.Length = 3 Then
                        ' With three value entries, containment is used whatever the property is.
                        index = fv.IndexOf(pss(1))
                    End If

                    Dim strTemp As String
                    If index > -1 Then
                        ' A third subs entry selects a related object, and _StrScore(9) gives the
                        ' item index. An unrecognized entry returns nothing here, so the scan
                        ' moves on to the next control.
                        If subs.Length = 2 Then
                            Return src.controls(i)
                        Else
                            strTemp = subs(2)
                            If strTemp = "pages" Then
                                Return src.controls(i).Pages
                            ElseIf strTemp = "page" Then
                                Return src.controls(i).Pages(Convert.ToInt32(_StrScore(9)))
                            ElseIf strTemp = "top_level" Then
                                Return src.controls(i).parent
                            ElseIf strTemp = "format_condition" Then
                                Return src.controls(i).FormatConditions(Convert.ToInt32(_StrScore(9)))
                            ElseIf strTemp = "tab" Then
                                Return src.controls(i).Tabs(Convert.ToInt32(_StrScore(9)))
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Nothing is returned when no control qualifies.
        Return ctl
    End Function

    ''' <summary>
    ''' data is comma-separated: tmp(1) is the type, tmp(2) the section, tmp(3) the property and
    ''' tmp(4) the expected value; tmp(0) is not read. The match is exact after lowercasing, and
    ''' tmp(4) is not trimmed.
    ''' </summary>
    Public Function getControl(ByVal src As Object, ByVal data As String) As Object
        Dim ctltype As Integer, index As Integer, pname As String
        Dim ctl = Nothing
        Dim tmp As String() = data.Split(",")
        Dim fv As String

        ctltype = getControlType(tmp(1))
        pname = getPropertyName(tmp(3))
        index = 0
        For i As Integer = 0 To src.controls.count - 1
            If src.controls(i).Section = Convert.ToInt32(tmp(2)) Then    '分頁名稱
                If src.controls(i).controltype = ctltype Then
                    fv = CallByName(src.controls(i), pname, CallType.Get).ToString.ToLower
                    If fv.Length > 0 Then
                        If fv.Substring(fv.Length - 1) = ":" Then
                            fv = fv.Substring(0, fv.Length - 1)
                        End If
                    End If
                    If fv.Length > 0 Then
                        ' A trailing full-width colon is removed as well, so captions ending in
                        ' either colon style match the bare text.
                        If fv.Substring(fv.Length - 1) = "：" Then
                            fv = fv.Substring(0, fv.Length - 1)
                        End If
                    End If
                    If fv = tmp(4).ToLower Then
                        Return src.controls(i)
                    End If
                End If
            End If
        Next
        Return ctl
    End Function

    ''' <summary>
    ''' data lists '^'-separated fragments. The fragments are not lowercased while fv is, so only
    ''' lowercase fragments can ever match. isFound is reset for each control in the section.
    ''' </summary>
    Public Function getControl_part(ByVal src As Object, ByVal ctltype As String, ByVal section As Integer, ByVal pname As String, ByVal data As String) As Object
        Dim index As Integer
        Dim vtmp As Object = Nothing
        Dim ps() As String = data.Split("^")
        Dim isFound As Boolean
        Dim fv As String
        Dim i As Integer
        Dim j As Integer

        index = 0
        If src Is Nothing Then Return Nothing
        For i = 0 To src.controls.count - 1
            If src.controls(i).Section = section Then
                isFound = False
                If src.controls(i).controltype = ctltype Then
                    fv = CallByName(src.controls(i), pname, CallType.Get).ToString.ToLower
                    For j = 0 To ps.Length - 1
                        ' Once one fragment has matched, a later miss ends the whole search with
                        ' Nothing, and the remaining controls are never checked. With fragments
                        ' {"a","b"}, the value "ax" hits "a" and then misses "b", so the result is
                        ' Nothing.
                        If fv.IndexOf(ps(j).ToString) = -1 And isFound = True Then    '傳入的字串有比對不到的狀況
                            Return Nothing
                        ElseIf fv.IndexOf(ps(j).ToString) > -1 And isFound = False Then   '第一個比對得到的字串
                            isFound = True
                        ElseIf fv.IndexOf(ps(j).ToString) > -1 And isFound = True Then    '第二個比對得到的字串
                            If j = ps.Length - 1 Then
                                Return src.controls(i)
                            End If
                        End If
                    Next
                    ' Fragments that miss before the first hit are ignored. With {"a","b"}, the
                    ' value "xb" misses "a", hits "b" and is returned.
                    If isFound = True Then
                        Return src.controls(i)
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only these exact lowercase words are mapped. Any other word reaches the end without a Return
    ''' and yields 0.
    ''' </summary>
    Public Function getControlType(ByVal data As String) As Integer
        Select Case data
            Case "textbox"
                Return AcControlType.acTextBox
            Case "label"
                Return AcControlType.acLabel
            Case "combobox"
                Return AcControlType.acComboBox
            Case "checkbox"
                Return AcControlType.acCheckBox
            Case "subform"
                Return AcControlType.acSubform
            Case "rectangle"
                Return AcControlType.acRectangle
            Case "tab"
                Return AcControlType.acTabCtl
            Case "image"
                Return AcControlType.acImage
            Case "btn"
                Return AcControlType.acCommandButton
            Case "browse"
                Return AcControlType.acNavigationControl   '129
        End Select
    End Function

    ''' <summary>
    ''' Names are returned unchanged and passed straight to CallByName.
    ''' </summary>
    Public Function getPropertyName(ByVal src As String) As String
        Return src
    End Function

    ''' <summary>
    ''' Compares the same named property on two objects as lowercased strings. If either read
    ''' throws, the message is logged and the function falls through to return False.
    ''' </summary>
    Public Function Compare17(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim pass As Boolean = False
        Dim v1 As String = ""
        Dim v2 As String = ""
        Try
            v1 = o1.Properties(propertyName).Value.ToString.ToLower
            v2 = o2.Properties(propertyName).Value.ToString.ToLower
            ' Returns True when the trimmed, lowercased values are equal. Values are compared
            ' before trimming only in the log.
            If v1.Trim = v2.Trim Then
                pass = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & v1 & " ; " & objType & "." & propertyName & "=" & v2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & v1 & " ; " & objType & "." & propertyName & "=" & v2)
            End If
            Return pass
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            pass = False
        End Try
    End Function

    ''' <summary>
    ''' Every keyword in _StrScore(9) must appear in the lowercased property text. For example,
    ''' "red,bold" passes against "bold red text". Keywords are not trimmed, so "red, bold" needs "
    ''' bold" with its leading space.
    ''' </summary>
    Public Function Compare26(ByVal o2 As Object) As Boolean
        Dim pass As Boolean = False
        Dim v1 As String = ""
        Dim ii As Integer
        Dim value_arr() As String
        Dim line As String
        Try
            line = o2.Properties(propertyName).Value.ToString.ToLower
            v1 = _StrScore(9) '答案關鍵字1 
            ' If the answer field has no comma, one is added, so the list is that keyword plus an
            ' empty entry.
            If v1.IndexOf(",") = -1 Then v1 = v1 & ","
            value_arr = v1.ToLower.Split(",")  '多個關鍵字以逗號隔開，轉小寫比對

            For ii = 0 To value_arr.Length - 1
                ' An empty keyword always passes because IndexOf("") returns 0.
                If line.ToLower.IndexOf(value_arr(ii)) = -1 Then
                    pass = False
                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & value_arr(ii))
                    Return pass
                End If
            Next
            ' The form is closed with a save prompt only after all keywords are found and objType
            ' is 9. A failure returns before this point and leaves the form open.
            If objType = 9 Then _ac2.DoCmd.Close(AcObjectType.acForm, objName, AcCloseSave.acSavePrompt)
            pass = True
            _Log.WriteLine(num & objName & "設定正確")
            Return pass
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            pass = False
            Return pass
        End Try
    End Function
End Class
