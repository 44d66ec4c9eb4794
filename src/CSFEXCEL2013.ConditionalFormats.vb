' Verifies that one worksheet cell carries a conditional-format rule matching the expected object
' o2. The comma-separated descriptor objectStr is split into fields, and the second field picks
' the kind of rule to inspect: expression, cell value, data bar, icon set, colour scale or top-10.
' Each candidate rule, or a sub-object of it, is handed to Compare71 together with o2 until one
' call returns True. The outcome is written to _Log, prefixed with num and objectStr, and then
' returned. No match, an unknown selector and an exception all end in the same error line.
Imports Microsoft.Office.Interop.Excel

Partial Public Class CSFEXCEL2013

    ''' <summary>
    ''' Checks the conditional formatting of one cell against o2 and returns True at the first rule
    ''' that matches. A pass logs utility.get_txt(8, ""). No match, an unknown selector or any error logs
    ''' utility.get_txt(7, "") and returns False.
    ''' </summary>
    Public Function Compare7(ByVal o2 As Object, ByVal o2Range As Object) As Boolean

        ' pass stays False unless a Compare71 call returns True. Every branch resets it and
        ' returns at the first match, so later rules on the same cell are never examined.
        Dim pass = False
        'operator
        'propertyname
        'propertyValue
        'propertyValue2
        Dim sproArray() As String = objectStr.Split(New Char() {","c})

        Try

            ' Only a first field of "cell" is handled. Any other value skips every branch and
            ' falls through to the no-match log below, and fields after the second are not read
            ' here.
            Select Case sproArray(0)

                Case "cell"
                    ' A descriptor with a single field, such as "cell", makes sproArray(1) throw.
                    ' The Catch below turns that into the error line and a False result.
                    Select Case sproArray(1)

                        Case "format_cal_condition"
                            Dim oFormatConditions As FormatConditions
                            ' The cell is fetched again by o2Range's row and column from sheet
                            ' sheetName of workbook _currentFile. o2Range therefore only supplies
                            ' coordinates and must expose row and column through late binding.
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            pass = False
                            ' FormatConditions holds every rule that applies to this cell, visited
                            ' in collection order. Rules of any other type are skipped by the type
                            ' test.
                            For Each oFormatCon As Object In oFormatConditions
                                If oFormatCon.type = XlFormatConditionType.xlExpression Then
                                    pass = Compare71(oFormatCon, o2)
                                    If pass Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                        Return pass
                                    End If
                                End If

                            Next

                        ' Same pattern as the expression branch, but only cell-value rules
                        ' (xlCellValue) are compared.
                        Case "format_condition"

                            Dim oFormatConditions As FormatConditions
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            pass = False

                            For Each oFormatCon As Object In oFormatConditions
                                If oFormatCon.type = XlFormatConditionType.xlCellValue Then
                                    pass = Compare71(oFormatCon, o2)
                                    If pass Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                        Return pass
                                    End If
                                End If

                            Next

                        Case "format_databar"
                            Dim oFormatConditions As FormatConditions
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            pass = False

                            ' COM collections are 1-based, hence 1 To Count. With no rules, Count
                            ' is 0, the body never runs and pass stays False.
                            For j As Integer = 1 To oFormatConditions.Count
                                If oFormatConditions(j).type = XlFormatConditionType.xlDatabar Then
                                    pass = Compare71(oFormatConditions(j), o2)
                                    If pass Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                        Return pass
                                    End If
                                End If
                            Next
                        Case "format_icon_condition1"
                            Dim oFormatConditions As FormatConditions
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            pass = False

                            Dim iconProName As String = getPropertyName(propertyName)
                            For j As Integer = 1 To oFormatConditions.Count
                                If oFormatConditions(j).Type = XlFormatConditionType.xlIconSets Then
                                    ' Icon-set rules are tried at two levels: first the rule's
                                    ' whole IconSet object, then each icon in that set by index k.
                                    ' o2 may therefore match either the set or a single icon.
                                    pass = Compare71(oFormatConditions(j).IconSet, o2)
                                    If pass Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                        Return pass
                                    End If
                                    For k As Integer = 1 To oFormatConditions(j).IconSet.Count
                                        pass = Compare71(oFormatConditions(j).IconSet(k), o2)
                                        If pass Then
                                            _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                            Return pass
                                        End If
                                    Next

                                End If

                            Next

                        ' Unlike the variant above, this branch compares only the rule's
                        ' IconCriteria entries, one per icon threshold, and never the IconSet
                        ' object itself.
                        Case "format_icon_condition"

                            Dim oFormatConditions As FormatConditions
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            pass = False
                            Dim iconProName As String = getPropertyName(propertyName)
                            For j As Integer = 1 To oFormatConditions.Count
                                If oFormatConditions(j).Type = XlFormatConditionType.xlIconSets Then
                                    For k As Integer = 1 To oFormatConditions(j).IconCriteria.Count
                                        pass = Compare71(oFormatConditions(j).IconCriteria(k), o2)
                                        If pass Then
                                            _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                            Return pass
                                        End If
                                    Next

                                End If

                            Next
                            '因为当显示的数据大于3时采用3GreyArrows,这种情况下还有一个Values属性需要测试
                        Case "format_icon_condition2"
                            Dim oFormatConditions As FormatConditions
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).FormatConditions
                            pass = False
                            For j As Integer = 1 To oFormatConditions.Count
                                If oFormatConditions(j).Type = XlFormatConditionType.xlIconSets Then
                                    ' The whole icon-set FormatCondition is passed, so o2 is
                                    ' compared against the rule object itself rather than its
                                    ' IconCriteria or individual icons.
                                    pass = Compare71(oFormatConditions(j), o2)
                                    If pass Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                        Return pass
                                    End If
                                End If

                            Next
                        Case "format_color_condition"
                            '仅用于colorScale ready
                            Dim oFormatConditions As FormatConditions
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).formatconditions
                            pass = False
                            For Each oFormatCon As Object In oFormatConditions
                                If oFormatCon.type = XlFormatConditionType.xlColorScale Then
                                    ' Each ColorScaleCriteria entry, one per colour stop of the
                                    ' scale, is compared in turn. The colour-scale rule object
                                    ' itself is never passed to Compare71.
                                    For Each o3 As Object In oFormatCon.ColorScaleCriteria
                                        pass = Compare71(o3, o2)
                                        If pass Then
                                            _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                            Return pass
                                        End If
                                    Next


                                End If

                            Next

                        Case "format_top10"
                            Dim oFormatConditions As FormatConditions
                            oFormatConditions = _ex.Workbooks(_currentFile).Sheets(sheetName).cells(o2Range.row, o2Range.column).formatconditions
                            pass = False
                            For Each oFormatCon As Object In oFormatConditions
                                ' Top/bottom rank rules are compared as whole rule objects, like
                                ' the expression and cell-value branches.
                                If oFormatCon.type = XlFormatConditionType.xlTop10 Then
                                    pass = Compare71(oFormatCon, o2)
                                    If pass Then
                                        _Log.WriteLine(num & objectStr & ":=" & utility.get_txt(8, ""))
                                        Return pass
                                    End If
                                End If

                            Next

                    End Select


            End Select

            ' Reached when the selector is unknown or no rule matched, so pass is always False
            ' here because every match has already returned. This line carries an "error" prefix
            ' that the success lines lack.
            _Log.WriteLine("error" & num & objectStr & ":=" & utility.get_txt(7, ""))
            Return pass
        Catch ex As Exception
            ' Any COM or late-binding failure is logged exactly like a non-match and yields False.
            ' Examples are a missing workbook or sheet, or a member that a rule object lacks, and
            ' the log cannot tell these apart from a genuine mismatch.
            _Log.WriteLine("error" & num & objectStr & ":=" & utility.get_txt(7, ""))
            pass = False
            Return pass
        End Try

    End Function
End Class
