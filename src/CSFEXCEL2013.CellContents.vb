' Runs checks on the cells and shapes of an Excel workbook through Excel interop. Each check
' returns True on a pass and False on a failure or on any exception it catches. Property values
' are read late-bound with CallByName, using the instance's propertyName, and the expected
' fragments, tolerance or mode come from entries of _StrScore. The workbook is found in the shared
' _ex application by the file-name part of _sXlsxFile, and the sheet by sheetName. Most outcomes
' write one line to _Log, prefixed with "error" on a failure, so the log records each comparison.
Imports BELVIFEN_rsa
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.IO


Partial Public Class CSFEXCEL2013


    ''' <summary>
    ''' Check for corresponding characters in property values
    ''' </summary>
    ''' <param name="o1">xls object</param>
    ''' <param name="o2">xlsx object</param>
    ''' <param name="compareSrc">Whether to compare the Value of the drop-down list box</param>
    Public Function Compare15(ByVal o1 As Object, ByVal o2 As Object, ByVal compareSrc As Boolean, ByVal check_exist As Boolean) As Boolean
        Compare15 = False
        Dim flag As Boolean = False
        Try
            ' Only item_name1 is tested against the fragments; item_name2 is read just for the
            ' success log. A Nothing property value makes ToString throw, which the Catch turns
            ' into False.
            Dim item_name1 As String = CallByName(o1, Me.propertyName, CallType.Get).ToString.ToLower
            Dim item_name2 As String = CallByName(o2, Me.propertyName, CallType.Get).ToString.ToLower

            ' getStart picks the _StrScore entry that holds the fragment list. A result of 0 falls
            ' back to the last entry, so entry 0 is used only when _StrScore has a single entry.
            Dim c As Integer = Me.getStart()
            If c = 0 Then
                c = Me._StrScore.Length - 1
            End If

            ' Fragments are separated by "^" and empty ones are dropped. Both sides are
            ' lower-cased, so matching ignores case.
            Dim sName() As String = Me._StrScore(c).Split({"^"c}, StringSplitOptions.RemoveEmptyEntries)
            For s As Integer = 0 To sName.Length - 1
                ' Each fragment must be present, and then every occurrence of it is stripped from
                ' item_name1, so later fragments are matched against what remains. For "redapple"
                ' with "apple^red", "apple" leaves "red", which then matches; with "apple^app",
                ' "app" is already gone and the check fails.
                If check_exist Then
                    If item_name1.IndexOf(sName(s).ToLower) = -1 Then
                        flag = False
                        Me._Log.WriteLine("error" & Me.num & objectStr & "." & Me.propertyName & "=" & item_name1 & " ; " & sName(s) & " not found.")
                        Return flag
                    Else
                        item_name1 = item_name1.Replace(sName(s).ToLower, "")
                    End If
                Else
                    ' In this mode every fragment must be absent, and the first one found fails
                    ' the check.
                    If item_name1.IndexOf(sName(s).ToLower) > -1 Then
                        flag = False
                        Me._Log.WriteLine("error" & Me.num & objectStr & "." & Me.propertyName & "=" & item_name1 & " ; " & sName(s) & " is found.")
                        Return flag
                    End If
                End If
            Next

            ' The Value comparison is an exact, case-sensitive string match, unlike the fragment
            ' test above.
            If compareSrc Then
                Dim srcName1 As String = CallByName(o1, "Value", CallType.Get).ToString()
                Dim srcName2 As String = CallByName(o2, "Value", CallType.Get).ToString()
                If srcName1 <> srcName2 Then
                    flag = False
                    Me._Log.WriteLine("error" & Me.num & objectStr & "." & Me.propertyName & "=" & srcName1 & " ; " & objectStr & "." & Me.propertyName & "=" & srcName2)
                    Return flag
                End If
            End If

            flag = True
            ' The left-hand value logged on success is item_name1 after the matched fragments were
            ' stripped, not the original property text.
            Me._Log.WriteLine(Me.num & objectStr & "." & Me.propertyName & "=" & item_name1 & " ; " & objectStr & "." & Me.propertyName & "=" & item_name2)
            Return flag

        Catch ex As Exception
            _Log.WriteLine(Me.num & " error =>" & ex.Message)
            flag = False
            Return flag
        End Try
    End Function
    ''' <summary>
    ''' Check 'has_data' exist or not
    ''' </summary>
    Public Function Compare3() As Boolean
        Compare3 = False
        Dim flag As Boolean = False
        Try
            Dim sString As String
            ' Only the file name after the last backslash is used, so the workbook must already be
            ' open in _ex under that name.
            Dim sTemp As String = _sXlsxFile.Substring(_sXlsxFile.LastIndexOf("\") + 1)
            Dim obj, topLeft, bottomRight As Object
            Dim i As Integer, j As Integer

            If propertyName = "has_data" Then
                ' A colon marks a multi-cell range, which is checked cell by cell; the first empty
                ' cell fails the check.
                If cellAddress.IndexOf(":") > -1 Then

                    obj = _ex.Workbooks(sTemp).Sheets(Me.sheetName).Range(cellAddress)
                    For i = 1 To obj.count
                        ' CStr of a blank cell's value gives an empty string, so blank cells fail
                        ' here.
                        If CStr(obj.cells(i).value) = "" Then
                            flag = False
                            _Log.WriteLine("error" & Me.num & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0) & " ; " & objectStr & "." & propertyName & "=" & obj.cells(i).value)
                            Return flag
                        End If
                    Next
                Else
                    obj = _ex.Workbooks(sTemp).Sheets(Me.sheetName).Range(cellAddress)
                    ' Assigning a blank cell's Value to a String gives Nothing, and Nothing equals
                    ' "" in Visual Basic, so a blank cell still fails below.
                    sString = CallByName(obj, "Value", CallType.Get)
                    If sString = "" Then
                        flag = False
                        _Log.WriteLine("error" & Me.num & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0) & " ; " & objectStr & "." & propertyName & "=" & sString)
                        Return flag
                    End If
                End If
                _Log.WriteLine(Me.num & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0) & " ; " & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_data", 0))
                ' has_data does not return here. It falls through the has_image test, which cannot
                ' match, and returns True at the end.
                flag = True
            End If

            ' A cell counts as having an image only when some shape both starts and ends in that
            ' same cell, so a shape that spans two cells matches neither of them.
            If propertyName = "has_image" Then
                Dim _Range As Object = _ex.Workbooks(sTemp).Sheets(Me.sheetName).Range(cellAddress)

                If cellAddress.IndexOf(":") > -1 Then
                    For i = 1 To _Range.count
                        Dim isExitImage As Boolean = False
                        Dim obj_cell As Object = _Range.cells(i)

                        For j = 1 To _ex.Workbooks(sTemp).Sheets(Me.sheetName).shapes.count
                            ' This runs once for each shape tried for each cell, so a 3-cell range
                            ' on a sheet with 4 shapes calls it up to 12 times.
                            Call chgProgressText()
                            topLeft = _ex.Workbooks(sTemp).Sheets(Me.sheetName).shapes(j).TopLeftCell
                            bottomRight = _ex.Workbooks(sTemp).Sheets(Me.sheetName).shapes(j).BottomRightCell
                            If (topLeft.column = obj_cell.column _
                                And topLeft.row = obj_cell.row) _
                                And (bottomRight.row = obj_cell.row _
                                And bottomRight.column = obj_cell.column) Then
                                isExitImage = True
                                Exit For
                            End If
                        Next

                        If isExitImage = False Then
                            flag = False
                            _Log.WriteLine("error" & Me.num & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0) & " ; " & objectStr & "." & obj_cell.Row & ":" & obj_cell.Column & "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0))
                            Return flag
                        End If
                    Next
                    _Log.WriteLine(Me.num & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0) & " ; " & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0))
                    flag = True
                    Return flag
                Else
                    ' The single-cell path compares Address strings rather than row and column. If
                    ' no shape matches, flag stays False and nothing is logged.
                    For j = 1 To _ex.Workbooks(sTemp).Sheets(Me.sheetName).shapes.count
                        If _ex.Workbooks(sTemp).Sheets(Me.sheetName).shapes(j).TopLeftCell.Address = _Range.Address And _
                            _ex.Workbooks(sTemp).Sheets(Me.sheetName).shapes(j).BottomRightCell.Address = _Range.Address Then
                            flag = True
                            _Log.WriteLine(Me.num & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0) & " ; " & objectStr & "." & propertyName & "=" & utility.get_obj_attribute_txt("item_exel", "has_image", 0))
                            Return flag
                        End If
                    Next
                End If

            End If
            ' Any propertyName other than has_data or has_image reaches here as False with no log
            ' line.
            Return flag

        Catch ex As Exception
            _Log.WriteLine(Me.num & " error =>" & ex.Message)
            flag = False
            Return flag
        End Try
    End Function
    ''' <summary>
    ''' Check if the value is within the given tolerance
    ''' </summary>
    Public Function Compare4(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        ' The tolerance is the last _StrScore entry, parsed outside the Try, so a non-numeric
        ' entry throws to the caller instead of returning False. This local num hides the num
        ' field, which the log lines reach through Me.num.
        Dim num As Double = Convert.ToDouble(Me._StrScore(Me._StrScore.Length - 1).Trim)
        Compare4 = False
        Dim flag As Boolean = False
        Try
            Dim d1 As String = CallByName(o1, Me.propertyName, CallType.Get).ToString()
            Dim d2 As String = CallByName(o2, Me.propertyName, CallType.Get).ToString()
            ' The check passes when d1 lies within num of d2 on either side, bounds included. With
            ' d2 = 10 and num = 0.5, d1 = 10.5 passes and d1 = 10.6 fails.
            If Convert.ToDouble(d2) + num >= CType(d1, Double) And Convert.ToDouble(d2) - num <= CType(d1, Double) Then
                Me._Log.WriteLine(Me.num & objectStr & "." & Me.propertyName & "=" & d1 & " ; " & objectStr & "." & Me.propertyName & "=" & d2)
                flag = True
                Return flag
            End If
            Me._Log.WriteLine("error" & Me.num & objectStr & "." & Me.propertyName & "=" & d1 & " ; " & objectStr & "." & Me.propertyName & "=" & d2)
            flag = False
            Return flag
        Catch ex As Exception
            Me._Log.WriteLine(Me.num & " error =>" & ex.Message)
            flag = False
            Return flag
        End Try
    End Function

    ''' <summary>
    ''' 比对xls中的x, y对应的xlsx中的值
    ''' </summary>
    Public Function Compare5(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim flag As Boolean = False
        ' The mode comes from _StrScore(9), read outside the Try, so an array with fewer than ten
        ' entries throws to the caller. Any mode other than "cell" returns False.
        Dim alias1 As String = Me._StrScore(9).Trim()
        Try
            If alias1 = "cell" Then
                ' The top-left cell of o2 and its propertyName text form the target that the loop
                ' looks for.
                Dim y As Integer = CInt(o2.topleftcell.row)
                Dim x As Integer = CInt(o2.topleftcell.column)
                Dim itemType As String = CallByName(o2, Me.propertyName, CallType.Get).ToString
                Dim y1 As Integer
                Dim x1 As Integer

                ' The o1 argument is replaced by each shape on the sheet in turn, so the caller's
                ' o1 is not used. The first shape with the same property text (exact,
                ' case-sensitive) and the same top-left cell passes. If no shape matches, the loop
                ' ends and the function returns its default False without logging.
                For i As Integer = 1 To _ex.Workbooks(Me._sXlsxFile.Substring(Me._sXlsxFile.LastIndexOf("\") + 1)).Sheets(Me.sheetName).shapes.count
                    o1 = _ex.Workbooks(Me._sXlsxFile.Substring(Me._sXlsxFile.LastIndexOf("\") + 1)).Sheets(Me.sheetName).shapes(i)
                    Dim objStr As String = CallByName(o1, Me.propertyName, CallType.Get).ToString

                    If objStr = itemType Then
                        y1 = CInt(o1.topleftcell.row)
                        x1 = CInt(o1.topleftcell.column)

                        If y1 = y And x1 = x Then
                            _Log.WriteLine(Me.num & objectStr & "." & Me.propertyName & "=" & objStr & " ; " & objectStr & "." & Me.propertyName & "=" & itemType)
                            flag = True
                            Return flag
                        End If
                    End If
                Next

            End If

        Catch ex As Exception
            _Log.WriteLine(Me.num & " error =>" & ex.Message)
            flag = False
            Return flag
        End Try
    End Function

End Class
