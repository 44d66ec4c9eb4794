Partial Public Class CSFACCESS2013

    ''' <summary>
    ''' Compare27 passes only when reading the field named by objSubName from o2 throws, so it
    ''' confirms that the field is absent. A null o2 is logged as not found. If the field is found,
    ''' the inner Try completes without a Return and the function ends with its default False.
    ''' </summary>
    Public Function Compare27(ByVal o2 As Object) As Boolean
        Dim flag As Boolean

        Try
            If o2 Is Nothing Then
                flag = False
                _Log.WriteLine("error" & num & "." & objName & " is not found")
                Return flag
            End If

            ' The inner Catch is what turns a missing field into success. The outer Catch handles
            ' only errors raised outside that lookup.
            Try
                Dim x2 = o2.fields(objSubName)
            Catch ex As Exception
                flag = True
                _Log.WriteLine(num & objName & "設定正確")
                Return flag
            End Try

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Compare18 reads one property from both objects and passes if o2's value contains every
    ''' "^"-separated term from field 9, ignoring case. o1's value appears only in the log line. For
    ''' example, with field 9 set to "a^b", "abc" passes and "acd" fails on "b".
    ''' </summary>
    Public Function Compare18(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim flag As Boolean = False
        Dim PropStr1 As String = ""
        Dim PropStr2 As String = ""
        Dim strTemp() As String
        Try

            strTemp = _StrScore(9).Split("^")
           
            ' When objSub is "N", the property is read through late binding. Any other value reads
            ' it through the object's Properties collection instead.
            If objSub = "N" Then
                PropStr1 = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
                PropStr2 = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Else
                PropStr1 = o1.Properties(propertyName).ToString.ToLower
                PropStr2 = o2.Properties(propertyName).ToString.ToLower

                ' When the Properties item converts to text that names a COM object rather than a
                ' value, both reads are repeated through Value. Only o1's text decides this.
                If PropStr1.IndexOf("comobject") > -1 Then
                    PropStr1 = o1.Properties(propertyName).Value.ToString
                    PropStr2 = o2.Properties(propertyName).Value.ToString
                End If

            End If

            For i As Integer = 0 To strTemp.Length - 1

                If PropStr2.ToLower.IndexOf(strTemp(i).ToLower) = -1 Then
                    flag = False
                    _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & PropStr1 & " ; " & objType & "." & propertyName & "=" & PropStr2)
                    Return flag
                End If
            Next

            flag = True

            Return flag

        Catch ex As Exception
            ' After a logged exception, the function ends without a Return, so it yields its
            ' default False.
            _Log.WriteLine(num & " error =>" & ex.Message)
            flag = False
        End Try
    End Function

    ''' <summary>
    ''' Compare1 compares one property of o1 and o2 as trimmed, lowercased text and logs both values
    ''' either way. Setting field 9 to "No" turns it into a check that o2 does not exist. The Do
    ''' loop only retries after an exception whose message contains a specific text; in that case it
    ''' refetches both objects with getObject(1, 0) and getObject(2, 0). Every other path returns on
    ''' the first pass.
    ''' </summary>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim flag As Boolean
        Dim PropStr1 As String = ""
        Dim PropStr2 As String = ""

        Compare1 = False
        Do
            flag = False

            ' The length check keeps field 9 from being read when the spec row has fewer than ten
            ' fields.
            If _StrScore.Length >= 10 Then
                If _StrScore(9).Trim = "No" Then '若規格中要求物件不存在...
                    If o2 Is Nothing Then
                        flag = True
                        _Log.WriteLine(num & objType & "設定正確")
                        Return flag
                    Else
                        flag = False
                        _Log.WriteLine("error" & num & objType & "錯誤，因為" & o2.Name & "必須不存在")
                        Return flag
                    End If
                End If
            End If


            Try
                PropStr1 = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
                PropStr2 = CallByName(o2, propertyName, CallType.Get).ToString.ToLower

                ' For Caption on any objType other than 4, o1's caption only needs to contain
                ' o2's, so "order form" accepts "form". Other properties must match exactly after
                ' trimming.
                If propertyName = "Caption" And objType <> 4 Then
                    If PropStr1.Trim.IndexOf(PropStr2.Trim) > -1 Then
                        flag = True
                        _Log.WriteLine(num & objType & "." & propertyName & "=" & PropStr1 & " ; " & objType & "." & propertyName & "=" & PropStr2)
                    Else
                        _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & PropStr1 & " ; " & objType & "." & propertyName & "=" & PropStr2)
                    End If

                Else
                    If PropStr1.Trim = PropStr2.Trim Then
                        flag = True

                        _Log.WriteLine(num & objType & "." & propertyName & "=" & PropStr1 & " ; " & objType & "." & propertyName & "=" & PropStr2)
                    Else
                        _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & PropStr1 & " ; " & objType & "." & propertyName & "=" & PropStr2)
                    End If
                End If

                Return flag
            Catch ex As Exception
                ' The retry depends on the wording of the COM error message, so a different
                ' message text goes to the log-and-fail branch.
                If ex.Message.ToString.IndexOf("物件無效或已不再設定") > -1 Then
                    o1 = getObject(1, 0)
                    o2 = getObject(2, 0)
                Else
                    _Log.WriteLine(num & " error =>" & ex.Message)
                    Return False
                End If
            End Try
        Loop

    End Function
    ''' <summary>
    ''' Compare19 tests a command button's effect on the form named by propertyName, while Access is
    ''' shown. Mode "1" closes that form, focuses the button and waits; it passes if the form is
    ''' open again. Mode "2" focuses the button, waits, and passes only when no form at all remains
    ''' open. Any other mode returns False. PropStr1 and PropStr2 stay empty, so the log lines show
    ''' blank values.
    ''' </summary>
    Public Function Compare19(ByVal o2 As Object) As Boolean
        If o2 Is Nothing Then Return False

        Dim flag As Boolean = False
        Dim PropStr1 As String = ""
        Dim PropStr2 As String = ""

        Dim item As String = propertyName
        Dim Cmd As String = _StrScore(9)
        If Cmd = "1" Then
            _ac2.Visible = True
            _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, item, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
            Dim ctl2 = CType(o2, Microsoft.Office.Interop.Access.CommandButton)
            ctl2.SetFocus()
            ' The pause gives Access time to react to the button before Forms is read.
            Threading.Thread.Sleep(2000)

            For j As Integer = 0 To _ac2.Forms.Count - 1

                If _ac2.Forms(j).Name = item Then
                    flag = True
                    _Log.WriteLine(num & objType & "." & propertyName & "=" & PropStr1 & " ; " & objType & "." & propertyName & "=" & PropStr2)
                    ' On success the form is closed again, so later checks don't start with it
                    ' open.
                    _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acForm, item, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                    _ac2.Visible = False
                    Return flag
                End If
            Next

            If flag = False Then
                _Log.WriteLine("error" & num & " 沒有開啟物件 =>" & item)
                _ac2.Visible = False
            End If

        ElseIf Cmd = "2" Then
            _ac2.Visible = True
            Dim ctl2 = CType(o2, Microsoft.Office.Interop.Access.CommandButton)
            ctl2.SetFocus()
            ctl2.SetFocus()
            ctl2.SetFocus()
            Threading.Thread.Sleep(2000)
            Threading.Thread.Sleep(2000)
            If _ac2.Forms.Count = 0 Then
                _Log.WriteLine(num & objType & "." & propertyName & "=" & PropStr1 & " ; " & objType & "." & propertyName & "=" & PropStr2)
                flag = True
            Else


                For j As Integer = 0 To _ac2.Forms.Count - 1

                    If _ac2.Forms(j).Name = item Then
                        flag = False
                        _Log.WriteLine("error" & num & " 沒有關閉物件 =>" & item)
                        _ac2.Visible = False

                        Return False
                    End If
                Next
            End If
        End If

        _ac2.Visible = False
        Return flag
    End Function
    ''' <summary>
    ''' Compare20 picks one of two modes based on field 6. With "cancel_section", it passes when
    ''' reading section number field 7 from o2 throws, meaning the section is absent. Otherwise,
    ''' field 8 holds "property,value", and the check passes only when no control on o2 has that
    ''' property equal to that value, ignoring case. For example, "name,btnOK" fails if any
    ''' control's name is "btnok".
    ''' </summary>
    Public Function Compare20(ByVal o2 As Object) As Boolean
        Dim flag As Boolean

        If o2 Is Nothing Then Return False

        flag = True
        If _StrScore(6).Trim = "cancel_section" Then
            Try
                Dim ctl1 = o2.Section(Convert.ToInt32(_StrScore(7)))
                flag = False
                _Log.WriteLine("error" & num & objType & ".section" & _StrScore(7) & " is exist")
            Catch ex As Exception
                flag = True
                _Log.WriteLine(num & objType & ".section" & _StrScore(7) & "is not exist")
            End Try
            Return flag
        End If

        Dim PropStr As String
        ' Field 8 must contain a comma, or strTemp(1) throws. No Try surrounds this, so the
        ' exception reaches the caller.
        Dim strTemp() As String = _StrScore(8).Split(",")
        Dim item1, item2 As String
        item1 = strTemp(0)
        item2 = strTemp(1)

        PropStr = getPropertyName(item1.Trim)
        Dim item3 As String = ""

        For i As Integer = 0 To o2.Controls.Count - 1
            item3 = ""
            ' A control without the property reads as empty text and is compared as such.
            Try
                item3 = CallByName(o2.Controls(i), PropStr, CallType.Get).ToString.ToLower
            Catch ex As Exception
                item3 = ""
            End Try

            If item3.ToLower = item2.Trim.ToLower Then
                flag = False

                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & item1 & " ; " & objType & "." & propertyName & "=" & item2)
                Return flag
            End If
        Next


        _Log.WriteLine(num & objType & "." & propertyName & "=" & item1 & " ; " & objType & "." & propertyName & "=" & item2)

        Return flag

    End Function
    Public Function Compare21(ByVal o2 As Object) As Boolean
        If o2 Is Nothing Then Return False
    End Function
    ''' <summary>
    ''' Compare2 shows Access and opens table objName in design view. When objSub holds two
    ''' comma-separated numbers, it issues a copy command, closes the table and hides Access again.
    ''' The result is never assigned, so the function returns False.
    ''' </summary>
    Public Function Compare2() As Boolean

        Dim flag As Boolean = False
        Dim Strtemp() As String

        Try
            _ac2.Visible = True
            _ac2.DoCmd.OpenTable(objName, Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            Strtemp = objSub.Split(",")

            Dim i As Integer = 0
            If Strtemp.Length = 2 Then
                For i = 0 To CType(Strtemp(0), Integer) - 1
                Next
                For i = 0 To CType(Strtemp(1), Integer) - 1
                Next
                _ac2.DoCmd.RunCommand(Microsoft.Office.Interop.Access.AcCommand.acCmdCopy)
                _ac2.DoCmd.Close(Microsoft.Office.Interop.Access.AcObjectType.acTable, objName, Microsoft.Office.Interop.Access.AcCloseSave.acSavePrompt)
                _ac2.Visible = False
                If System.Runtime.InteropServices.Marshal.IsComObject(_ac2.DoCmd) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac2.DoCmd)
            ElseIf Strtemp.Length = 3 Then

            End If

        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            flag = False
        End Try

    End Function
    ''' <summary>
    ''' Compare3 builds one WHERE clause from two parallel lists: field names from objSub and values
    ''' from objSubName. It runs that clause on both databases and requires exactly one match in
    ''' _db2. It then compares each field listed in propertyName between the current rows of both
    ''' recordsets as lowercased text. objName is used as-is when it starts with "select"; otherwise
    ''' it is wrapped as "select * from objName".
    ''' </summary>
    Public Function Compare3() As Boolean

        Dim flag As Boolean = False
        Dim rs1 As Object = Nothing
        Dim rs2 As Object = Nothing

        Try

            Dim itemField() As String = objSub.Split(",")
            Dim itemValue() As String = objSubName.Split(",")
            Dim itemFields() As String = propertyName.Split(",")

            Dim strSQL As String = ""
            Dim itemCount As Integer = 0
            Dim itemTable As String = ""

            If objName.IndexOf("select") = 0 Then
                itemTable = objName
            Else
                itemTable = "select * from " & objName
            End If

            '輸入的資料是int or string型態
            '判斷輸入資料型態後組SQL字串

            For i As Integer = 0 To itemField.Length - 1
                ' Values that convert to Int64 are left unquoted. Values starting with a quote
                ' keep their own opening quote and get a closing one. All others are quoted, with
                ' embedded quotes doubled. Spaces are stripped from both sides, so a typed "A B"
                ' matches a stored "AB". For example, fields "id,name" with values "5,Tom" give
                ' "replace([id],' ','')=5 and replace([name],' ','')='Tom'".
                If chkInt(itemValue(i)) = True Then
                    strSQL = strSQL & " and replace([" & itemField(i).ToString & "],' ','')=" & itemValue(i)
                ElseIf itemValue(i).StartsWith("'") Then
                    strSQL = strSQL & " and replace([" & itemField(i).ToString & "],' ','')=" & itemValue(i).Replace(" ", "").Trim & "'"
                Else
                    strSQL = strSQL & " and replace([" & itemField(i).ToString & "],' ','')='" & itemValue(i).Replace(" ", "").Trim.Replace("'", "''") & "'"
                End If
            Next


            ' Substring(5) removes the leading " and " from the first condition.
            strSQL = strSQL.Substring(5)

            rs1 = _db1.OpenRecordset(itemTable & " where " & strSQL, )
            rs2 = _db2.OpenRecordset(itemTable & " where " & strSQL, )

            ' Only _db2's result is counted. rs1 is not checked for a match before its fields are
            ' read.
            If rs2.RecordCount = 0 Then
                flag = False
                _Log.WriteLine("error" & num & objName & "找不到" & strSQL)
                Return flag

            End If

            ' RecordCount counts only the rows reached so far, so the last row is reached first.
            rs2.MoveLast()
            If rs2.RecordCount > 1 Then
                flag = False
                _Log.WriteLine("error" & num & objName & "找到" & strSQL & "，但不止一筆")
                Return flag
            End If


            For j As Integer = 0 To itemFields.Length - 1
                Dim str1 As String
                ' Chr(0) is removed from each field name before the lookup.
                str1 = rs1(rs1.Fields(itemFields(j).Replace(Chr(0), "").Trim).Name).Value.ToString.ToLower
                If str1 <> rs2(rs2.Fields(itemFields(j).Replace(Chr(0), "").Trim).Name).Value.ToString.ToLower Then
                    flag = False
                    _Log.WriteLine("error" & num & objName & "，因為" & rs1.Fields(itemFields(j).Trim).Value & "欄位錯誤")
                    Return flag
                End If
            Next

            flag = True

            _Log.WriteLine(num & objName & "資料正確")

            Return flag
        Catch ex As Exception
            flag = False
            _Log.WriteLine(ex.ToString)
            Return flag
        Finally
            ' Finally closes and releases both recordsets on every exit path, including the early
            ' Returns.
            If rs1 IsNot Nothing Then
                rs1.Close()
            End If
            If rs1 IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(rs1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs1)
                rs1 = Nothing
            End If

            If rs2 IsNot Nothing Then
                rs2.Close()
                If System.Runtime.InteropServices.Marshal.IsComObject(rs2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs2)
                rs2 = Nothing
            End If

        End Try

    End Function
    ''' <summary>
    ''' chkInt returns True when the text converts to Int64. Decimal, non-numeric or out-of-range
    ''' text throws and gives False.
    ''' </summary>
    Public Function chkInt(ByVal data As String) As Boolean
        Try
            Dim tmpInt64 As Int64 = Convert.ToInt64(data)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
