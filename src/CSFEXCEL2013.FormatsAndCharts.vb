' These functions compare Excel objects reached late-bound through CallByName. Each returns True
' when a candidate matches an answer, writes results to _Log prefixed with num, and on any
' exception logs the message and returns False. Compare71 checks a list of property specifications
' from _StrScore. Compare10 matches shapes between the current workbook and an answer workbook
' open in _ex. Compare11 checks an indexed property item by item, and Compare9 unprotects an
' object using the last _StrScore entry. They rely on shared fields set elsewhere: _StrScore,
' propertyName, cellAddress, sheetName, num and objectStr.
Partial Public Class CSFEXCEL2013

    Public Function Compare71(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare71 = False
        Try
            Dim objValue1 As Object
            Dim objValue2 As Object
            Dim strValue1 As String
            Dim strValue2 As String
            Dim strSplit() As String
            Dim strObject As String
            Dim propertyName As String
            ' Entries before index 11 are skipped. An entry without a comma names a property
            ' through getPropertyName, and that property's string value must match on o1 and o2.
            ' The first mismatch returns False.
            For intIndex = 11 To _StrScore.Length - 1
                propertyName = ""
                If _StrScore(intIndex).IndexOf(",") = -1 Then
                    propertyName = getPropertyName(_StrScore(intIndex))
                    strValue1 = CallByName(o2, propertyName, CallType.Get).ToString
                    strValue2 = CallByName(o1, propertyName, CallType.Get).ToString
                    If strValue1 <> strValue2 Then
                        Compare71 = False
                        Exit Function
                    End If
                Else
                    ' An entry such as "font,Bold" is split in two: the first part picks a child
                    ' object on both sides (Select Case ignores case), and the second part names
                    ' the property to compare on that child.
                    strSplit = _StrScore(intIndex).Trim.Split(",")
                    strObject = strSplit(0)
                    propertyName = getPropertyName(strSplit(1))
                    Select Case strObject.ToLower
                        Case "font"
                            objValue2 = o2.font
                            objValue1 = o1.font
                        Case "inline"
                            objValue2 = o2.interior
                            objValue1 = o1.interior
                        Case "icon_criteria"
                            objValue2 = o2.IconCriteria
                            objValue1 = o1.IconCriteria
                        Case "color_criteria"
                            objValue2 = o2.ColorScaleCriteria
                            objValue1 = o1.ColorScaleCriteria
                        Case "data_bar"
                            objValue2 = o2.BarColor
                            objValue1 = o1.BarColor
                        Case "format_color"
                            objValue2 = o2.FormatColor
                            objValue1 = o1.FormatColor
                        Case "appliesto"
                            objValue2 = o2.AppliesTo
                            objValue1 = o1.AppliesTo
                        Case "iconset"
                            objValue2 = o2.IconSet
                            objValue1 = o1.IconSet
                        Case "barcolor"
                            objValue2 = o2.barcolor
                            objValue1 = o1.barcolor
                        Case "barborder"
                            objValue2 = o2.barborder
                            objValue1 = o1.barborder
                    End Select

                    ' For "format1" entries, the second part holds '^'-separated fragments, and
                    ' each one must occur as a substring of o2's property. For example,
                    ' "format1,#^0.00" needs both "#" and "0.00" in the value. o1 is not read on
                    ' this path.
                    If strObject = "format1" Then
                        propertyName = getPropertyName(strObject)
                        Dim strTemp() As String = strSplit(1).Split("^")
                        strValue1 = CallByName(o2, propertyName, CallType.Get).ToString
                        For index = 0 To strTemp.Length - 1
                            If strValue1.IndexOf(strTemp(index)) = -1 Then
                                Compare71 = False
                                Exit Function
                            End If
                        Next
                    Else
                        ' Otherwise the named property of the two chosen child objects is compared
                        ' as strings.
                        strValue1 = CallByName(objValue2, propertyName, CallType.Get).ToString
                        strValue2 = CallByName(objValue1, propertyName, CallType.Get).ToString
                        If strValue1 <> strValue2 Then
                            Compare71 = False
                            Exit Function
                        End If
                    End If

                End If
            Next

            ' Reaching here means every entry matched; when _StrScore has no entries past index
            ' 10, the result is True.
            Compare71 = True
            Exit Function
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare71 = False
            Exit Function
        End Try
    End Function
    Public Function Compare9(ByVal o1 As Object) As Boolean
        Compare9 = False
        Try
            ' The result is True only when o1 reports a password. The password passed to unprotect
            ' is the last _StrScore entry, and if unprotect throws, the Catch block returns False.
            If o1.HasPassword = True Then
                o1.unprotect(_StrScore(_StrScore.Length - 1))
                Compare9 = True
                _Log.WriteLine(num & objectStr & ":=" & get_txt(8, ""))
                Exit Function
            End If
            Compare9 = False
            _Log.WriteLine(num & "error:must set password.")
            Exit Function
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare9 = False
            Exit Function
        End Try
    End Function
    Public Function Compare10() As Boolean
        Compare10 = False
        Try

            Dim candidateFileName As String
            Dim answerFileName As String
            Dim score As Boolean = False
            Dim localChartObject As Object
            Dim sourceChartObject As Object
            Dim strSplitPoint() As String
            candidateFileName = _currentFile
            ' The answer workbook name comes from replacing every "xlsx" in the current name with
            ' the last four characters of _tag_file. For example, "task.xlsx" with _tag_file
            ' "key.xlsm" gives "task.xlsm". A _tag_file shorter than four characters throws and
            ' ends in the Catch block.
            answerFileName = _currentFile.Replace("xlsx", _tag_file.Substring(_tag_file.Length - 4))
            localChartObject = _ex.Workbooks.Item(candidateFileName).Sheets.Item(sheetName).Shapes
            sourceChartObject = _ex.Workbooks.Item(answerFileName).Sheets.Item(sheetName).Shapes
            ' Only the text before ':' in the first two comma-separated parts is used. For
            ' example, "3:5,2:4" gives minRow 3 and minColumn 2.
            strSplitPoint = cellAddress.Split(",")

            Dim localp As String() = strSplitPoint(0).Split(":")
            Dim locat As String() = strSplitPoint(1).Split(":")
            Dim minRow As Integer = Convert.ToInt32(localp(0))
            Dim minColumn = Convert.ToInt32(locat(0))

            For Each chartobjcell In sourceChartObject

                ' Only answer shapes whose top-left cell lies at or beyond both minimums are
                ' checked; all other answer shapes are ignored.
                If (Convert.ToInt32(chartobjcell.TopLeftCell.Row) >= minRow) And (Convert.ToInt32(chartobjcell.TopLeftCell.Column) >= minColumn) Then
                    Dim celltext As String = CallByName(chartobjcell, propertyName, CallType.Get).ToString
                    score = False
                    For Each nchartobjectcell In localChartObject
                        Dim msgstr1 As String

                        msgstr1 = CallByName(nchartobjectcell, propertyName, CallType.Get).ToString
                        If celltext = msgstr1 Then
                            ' A candidate shape counts only when its propertyName value matches
                            ' and it covers exactly the same top-left and bottom-right cells as
                            ' the answer shape.
                            If nchartobjectcell.TopLeftCell.Row = chartobjcell.TopLeftCell.Row And nchartobjectcell.TopLeftCell.Column = chartobjcell.TopLeftCell.Column And nchartobjectcell.BottomRightCell.Column = chartobjcell.BottomRightCell.Column And nchartobjectcell.BottomRightCell.row = chartobjcell.BottomRightCell.row Then

                                score = True
                                Exit For
                            End If
                        End If
                    Next

                    ' A single answer shape with no matching candidate fails the whole check.
                    If Not (score) Then
                        Compare10 = False
                        _Log.WriteLine(num & objectStr & ":=" & get_txt(8, ""))
                        Exit Function
                    End If
                End If
            Next

            ' This also returns True when no answer shape falls inside the range.
            Compare10 = True
            Exit Function
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare10 = False
            Exit Function
        End Try
    End Function
    Public Function Compare11(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare11 = False
        Try
            Dim i As Integer = 0
            ' The lengths are compared first, so the indexed loop below cannot run past the end of
            ' o2's items.
            If CallByName(o1, propertyName, CallType.Get).Length <> CallByName(o2, propertyName, CallType.Get).Length Then
                Compare11 = False
                _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & get_txt(9, ""))
                Exit Function
            End If
            ' Indexing runs from 1 to Length, one-based as Excel collections are, and each access
            ' reads the property again through CallByName.
            For i = 1 To CallByName(o1, propertyName, CallType.Get).Length
                If CallByName(o1, propertyName, CallType.Get)(i).ToString <> CallByName(o2, propertyName, CallType.Get)(i).ToString Then
                    Compare11 = False
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & get_txt(7, "") & CallByName(o1, propertyName, CallType.Get)(i))
                    Exit Function
                End If
            Next
            Compare11 = True
            ' Success is logged only after every item has matched.
            _Log.WriteLine(num & objectStr & ":=" & get_txt(8, ""))
            Exit Function
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare11 = False
            Exit Function
        End Try
    End Function
End Class
