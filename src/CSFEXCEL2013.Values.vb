' Compares objects from Excel workbooks through late-bound property reads and writes each outcome
' to _Log. The compare methods read the property named by the propertyName field and return True
' or False, so callers must set propertyName, num, objectStr, sheetName and cellAddress before
' each call. _StrScore supplies extra inputs: index 9 holds the category count for Compare13, and
' getStart finds the "^"-separated search list used by Compare2. getCells counts the cells in an
' A1-style range, and closeWorkbook closes every workbook open in _ex.
Imports Microsoft.Office.Interop

Partial Public Class CSFEXCEL2013

    ''' <summary>
    ''' Returns the number of cells in a range such as "B2:C5", where each address has one or two
    ''' column letters followed by row digits. When the column parts match, only rows are counted;
    ''' otherwise columns and rows are multiplied.
    ''' </summary>
    Public Function getCells(ByVal src As String) As Integer
        Dim vSrc() As String = src.Split(":")
        Dim s1 As String
        Dim s2 As String
        Dim res As Integer = 0

        ' The second character of each address decides whether its column has one letter or
        ' two. The range must contain ":", or vSrc(1) is out of bounds.
        If IsNumeric(vSrc(0).Substring(1, 1).ToLower) And IsNumeric(vSrc(1).Substring(1, 1).ToLower) Then
            s1 = vSrc(0).Substring(0, 1)
            s2 = vSrc(1).Substring(0, 1)
        ElseIf IsNumeric(vSrc(0).Substring(1, 1).ToLower) And Not IsNumeric(vSrc(1).Substring(1, 1).ToLower) Then
            s1 = vSrc(0).Substring(0, 1)
            s2 = vSrc(1).Substring(0, 2)
        ElseIf Not IsNumeric(vSrc(0).Substring(1, 1).ToLower) And Not IsNumeric(vSrc(1).Substring(1, 1).ToLower) Then
            s1 = vSrc(0).Substring(0, 2)
            s2 = vSrc(1).Substring(0, 2)
        End If

        ' For the same column, the count is the last row minus the first plus one. For example,
        ' "B2:B5" gives 5 - 2 + 1 = 4. The branch is chosen from the first address only, so both
        ' addresses are cut after the same number of letters.
        If s1 = s2 Then
            If IsNumeric(vSrc(0).Substring(1, 1).ToLower) And IsNumeric(vSrc(0).Substring(1, 1).ToLower) Then
                res = (Convert.ToInt32(vSrc(1).Substring(1)) - Convert.ToInt32(vSrc(0).Substring(1))) + 1
            ElseIf IsNumeric(vSrc(0).Substring(1, 1).ToLower) And Not IsNumeric(vSrc(0).Substring(1, 1).ToLower) Then
                res = (Convert.ToInt32(vSrc(1).Substring(1)) - Convert.ToInt32(vSrc(0).Substring(2))) + 1
            ElseIf Not IsNumeric(vSrc(0).Substring(1, 1).ToLower) And Not IsNumeric(vSrc(0).Substring(1, 1).ToLower) Then
                res = (Convert.ToInt32(vSrc(1).Substring(2)) - Convert.ToInt32(vSrc(0).Substring(2))) + 1
            End If
        Else

            ' When the columns differ, the count is columns times rows. For example, "A1:C4" gives
            ' 3 × 4 = 12, and "Z1:AB2" gives 3 × 2 = 6.
            Dim column = Function(letters As String) letters.ToLower.Aggregate(0, Function(n, c) n * 26 + Asc(c) - Asc("a") + 1)
            ' The lambda reads letters as base 26 with a = 1. For example, "AB" gives 1 × 26 + 2 =
            ' 28, so "Z" to "AB" spans 28 - 26 + 1 = 3 columns.
            Dim res1 As Integer = column(s2) - column(s1) + 1
            If res1 < 0 Then
                res1 = -res1
            End If

            ' The row number is whatever follows the column letters, found by skipping s1.Length
            ' or s2.Length characters. Non-digit text there makes Convert.ToInt32 throw.
            Dim res2 As Integer = Convert.ToInt32(vSrc(1).Substring(s2.Length)) - Convert.ToInt32(vSrc(0).Substring(s1.Length)) + 1
            If res2 < 0 Then
                res2 = -res2
            End If

            res = res1 * res2
        End If

        ' Both branches can produce a negative count when an address is given in reverse order, so
        ' the result is made non-negative before returning.
        If res < 0 Then
            res = -res
        End If
        Return res

    End Function
    ''' <summary>
    ''' Closes from the highest index down, because closing a workbook shifts the indexes of those
    ''' after it. Close(False) discards unsaved changes, so nothing is written back to disk.
    ''' </summary>
    Public Sub closeWorkbook()
        Dim i As Integer = 0
        i = _ex.Workbooks.Count
        Do While i > 0
            _ex.Workbooks(i).Close(False)
            i = i - 1
        Loop

    End Sub
    ''' <summary>
    ''' Joins the CategoryNames entries of each object into one string and compares the two strings
    ''' without regard to case. Any exception is logged with the sheet and cell and gives False.
    ''' </summary>
    Public Function Compare13(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim res As Boolean = False
        Dim c1 As String = ""
        Dim c2 As String = ""
        Try
            ' The loop reads entries 1 to the number in _StrScore(9). A non-numeric value there,
            ' or fewer entries than that number, throws and ends in the catch, which returns
            ' False.
            For i As Integer = 1 To Convert.ToInt32(_StrScore(9))
                c1 = c1 & CallByName(o1, "CategoryNames", CallType.Get)(i).ToString()
                c2 = c2 & CallByName(o2, "CategoryNames", CallType.Get)(i).ToString()
            Next
            If c1.ToLower = c2.ToLower Then
                res = True
                _Log.WriteLine(num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
            Else
                _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
            End If
            Return res
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message & sheetName & ":" & cellAddress)
            res = False
            Return res
        End Try
    End Function
    ''' <summary>
    ''' Walks every point of every series and checks that both objects agree on whether a data label
    ''' is shown. Where both show one, their label texts must match without regard to case. The
    ''' first mismatch returns False, and True is logged only after all points pass.
    ''' </summary>
    Public Function Compare14(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim res As Boolean = True
        Try
            ' Series and point counts come from o2 alone. If o1 has fewer series or points,
            ' indexing it throws, and the catch returns False.
            For i As Integer = 1 To o2.SeriesCollection.Count
                For j As Integer = 1 To o2.SeriesCollection(i).points.Count
                    Dim d1 = o2.SeriesCollection(i).points(j)
                    Dim d2 = o1.SeriesCollection(i).points(j)
                    ' HasDataLabel is compared through its lower-cased string form, so only the
                    ' text "true" or "false" is recognised. Equal states fall through to the text
                    ' check only when both are "true".
                    If d1.HasDataLabel.ToString.ToLower = "false" And d2.HasDataLabel.ToString.ToLower = "true" Then
                        _Log.WriteLine(num & " error =>" & "HasDataLabel not correct.")
                        res = False
                        Return res
                    ElseIf d1.HasDataLabel.ToString.ToLower = "true" And d2.HasDataLabel.ToString.ToLower = "false" Then
                        _Log.WriteLine(num & " error =>" & "HasDataLabel not correct.")
                        res = False
                        Return res
                    ElseIf d1.HasDataLabel.ToString.ToLower = "true" Then
                        Dim c1 As String = d1.DataLabel.Text.ToString.ToLower
                        Dim c2 As String = d2.DataLabel.Text.ToString.ToLower

                        If c2 <> c1 Then
                            _Log.WriteLine(num & " error =>" & "DataLabel.Text not correct.")
                            res = False
                            Return res
                        End If
                    End If
                Next
            Next
            _Log.WriteLine(num & " is correct.")
            res = True

            Return res
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
            Return res
        End Try
    End Function
    ''' <summary>
    ''' Compares the propertyName property of the two objects. By default, values are trimmed and
    ''' compared without regard to case. When SCase is True, the untrimmed strings must match
    ''' exactly by ordinal comparison.
    ''' </summary>
    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object, ByVal SCase As Boolean) As Boolean
        Dim res As Boolean = False
        Dim c1 As String = ""
        Dim c2 As String = ""
        Try
            ' For FilterMode, cell A1 is activated on the named sheet in workbook 2 and then in
            ' workbook 1, so workbook 1's sheet is left active before either value is read.
            If propertyName = "FilterMode" Then
                _ex.Workbooks(2).Sheets(sheetName).Activate()
                Dim r2 As Excel.Range = _ex.Workbooks(2).Sheets(sheetName).Range("A1")
                r2.Activate()
                _ex.Workbooks(1).Sheets(sheetName).Activate()
                Dim r As Excel.Range = _ex.Workbooks(1).Sheets(sheetName).Range("A1")
                r.Activate()
            End If

            ' A Nothing property value stays "", so missing values compare as empty strings in the
            ' case-insensitive path.
            If CallByName(o1, propertyName, CallType.Get) IsNot Nothing Then
                c1 = CallByName(o1, propertyName, CallType.Get).ToString().Trim().ToLower()
            End If
            If CallByName(o2, propertyName, CallType.Get) IsNot Nothing Then
                c2 = CallByName(o2, propertyName, CallType.Get).ToString().Trim().ToLower()
            End If


            ' Except for Text, an empty value on o2 returns True at once, with nothing logged. An
            ' empty Text must still match o1.
            If propertyName <> "Text" Then
                If c2 Is Nothing Or c2 = "" Then
                    Return True
                End If
            End If

            If Not SCase Then
                If c1.ToLower = c2.ToLower Then
                    res = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
                Else
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
                End If
            Else
                ' The values are read again without Trim. A Nothing value here makes ToString
                ' throw, and the catch returns False.
                c1 = CallByName(o1, propertyName, CallType.Get).ToString()
                c2 = CallByName(o2, propertyName, CallType.Get).ToString()


                If String.CompareOrdinal(c1, c2) <> 0 Then
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
                Else
                    res = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
                End If
            End If

            Return res
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message & sheetName & ":" & cellAddress)
            res = False
            Return res
        End Try

    End Function
    ''' <summary>
    ''' Requires the two property values to have the same runtime type name before their strings are
    ''' compared. For example, a Double 1 and a String "1" return False even though their text
    ''' matches.
    ''' </summary>
    Public Function Compare12(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim res As Boolean = False
        Dim c1 As String = ""
        Dim c1_type As String = ""
        Dim c2 As String = ""
        Dim c2_type As String = ""
        Try

            If CallByName(o1, propertyName, CallType.Get) IsNot Nothing Then
                c1_type = TypeName(CallByName(o1, propertyName, CallType.Get))
            End If
            If CallByName(o2, propertyName, CallType.Get) IsNot Nothing Then
                c2_type = TypeName(CallByName(o2, propertyName, CallType.Get))
            End If
            ' A type mismatch returns False without writing to the log. If both values are
            ' Nothing, both type names are "", and the ToString call that follows throws into the
            ' catch.
            If c1_type = c2_type Then
                c1 = CallByName(o1, propertyName, CallType.Get).ToString().ToLower()
                c2 = CallByName(o2, propertyName, CallType.Get).ToString().ToLower()
                If c1 = c2 Then
                    res = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
                Else
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
                End If
            End If
            Return res
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message & sheetName & ":" & cellAddress)
            res = False
            Return res
        End Try
    End Function
    ''' <summary>
    ''' Returns the index of the first _StrScore entry from index 9 onward that contains "^". If
    ''' none does, res keeps its default of 0.
    ''' </summary>
    Public Function getStart() As Integer
        Dim res As Integer
        Dim start As Integer = 9
        Dim vend As Integer = _StrScore.Length - 1
        For i As Integer = start To vend
            If _StrScore(i).IndexOf("^") > -1 Then
                res = i
                Exit For
            End If
        Next
        Return res
    End Function
    ''' <summary>
    ''' Checks substrings in o1's property value and, when compareSrc is set, also requires both
    ''' objects' Value properties to be equal as case-sensitive strings.
    ''' </summary>
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal compareSrc As Boolean, ByVal check_exist As Boolean) As Boolean
        Dim res As Boolean = False
        Try
            Dim c1 As String = CallByName(o1, propertyName, CallType.Get).ToString().ToLower()
            Dim c2 As String = CallByName(o2, propertyName, CallType.Get).ToString().ToLower()

            ' A result of 0 from getStart means no "^" entry was found, so the last _StrScore
            ' entry is used as the piece list instead.
            Dim start As Integer = getStart()
            If start = 0 Then
                start = _StrScore.Length - 1
            End If
            ' Each "^"-separated piece is a case-insensitive substring searched for in c1 only. c2
            ' appears only in the log. With check_exist every piece must occur; otherwise every
            ' piece must be absent. The first failing piece returns False. Empty pieces, such as
            ' one left by a trailing "^", are dropped.
            Dim vStr() As String = _StrScore(start).Split({"^"c}, StringSplitOptions.RemoveEmptyEntries)

            For i As Integer = 0 To vStr.Length - 1
                If check_exist Then
                    If c1.IndexOf(vStr(i).ToLower) = -1 Then
                        res = False
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & c1 & " ; " & vStr(i) & " not found.")
                        Return res
                    End If
                Else
                    If c1.IndexOf(vStr(i).ToLower) > -1 Then
                        res = False
                        _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & c1 & " ; " & vStr(i) & " is found.")
                        Return res
                    End If
                End If

            Next
            ' Value is compared with <> on the raw strings, so case and whitespace differences
            ' fail. A Nothing Value throws into the catch, which returns False.
            If compareSrc Then
                Dim sc1 As String = CallByName(o1, "Value", CallType.Get).ToString()
                Dim sc2 As String = CallByName(o2, "Value", CallType.Get).ToString()
                If sc1 <> sc2 Then
                    res = False
                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & sc1 & " ; " & objectStr & "." & propertyName & "=" & sc2)
                    Return res
                End If
            End If

            res = True
            _Log.WriteLine(num & objectStr & "." & propertyName & "=" & c1 & " ; " & objectStr & "." & propertyName & "=" & c2)
            Return res
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            res = False
            Return res
        End Try

    End Function
End Class
