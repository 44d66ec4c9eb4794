Imports System.IO
Imports System.Security.Cryptography
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class CSFEXCEL2013

    ''' <summary>
    ''' Returns the first shape on sheetName whose alternative text contains txt, ignoring case, or
    ''' Nothing if none matches. Excel shape indexes start at 1.
    ''' </summary>
    Public Function getShapeObj(ByVal fileName As String, ByVal txt As String) As Object
        Dim idx As Integer
        Dim shp As Object = Nothing
        For idx = 1 To _ex.Workbooks(fileName).Sheets(sheetName).Shapes.Count
            If _ex.Workbooks(fileName).Sheets(sheetName).Shapes(idx).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                shp = _ex.Workbooks(fileName).Sheets(sheetName).Shapes(idx)
                Exit For
            End If
        Next
        Return shp
    End Function

    ''' <summary>
    ''' Searches the same way, but only among the members of the group at Shapes(s_index).
    ''' GroupItems indexes also start at 1.
    ''' </summary>
    Public Function getGroupShapeObj(ByVal fileName As String, ByVal s_index As Integer, ByVal txt As String) As Object
        Dim idx As Integer
        Dim shp As Object = Nothing
        Dim cnt As Integer = _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems.Count
        For idx = 1 To cnt
            If _
                _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems(idx).AlternativeText.ToLower.IndexOf(
                    txt.ToLower) > -1 Then
                shp = _ex.Workbooks(fileName).Sheets(sheetName).Shapes(s_index).GroupItems(idx)
                Exit For
            End If
        Next
        Return shp
    End Function

    ''' <summary>
    ''' The object a rule compares: sType 1 from the candidate's workbook (_currentFile), sType 2
    ''' from the decoded answer workbook, named as Compare10 names it. objectStr kinds:
    ''' "cell..."      index 0 the range at cellAddress, index j its j-th cell. For compare 7,
    '''                sType 2 gives the answer cell's first conditional format and sets oRange
    '''                to that cell.
    ''' "sheet"        the sheet (Compare9's protection).
    ''' "shape,alt"    the shape whose alternative text holds alt (getShapeObj).
    ''' "group,n,alt"  the shape in the group at Shapes(n) whose alternative text holds alt.
    ''' Any other kind is a member of the sheet, such as "Shapes", the collection Compare6 walks.
    ''' Later parts are read step by step, a name as a member and a number as an item, as in
    ''' "shape,Sales,Chart,SeriesCollection,1". An index above 0 then picks that item.
    ''' </summary>
    Public Function getObject(ByVal sType As Integer, ByVal index As Integer) As Object
        Dim fileName As String = _currentFile
        If sType = 2 Then
            fileName = _currentFile.Replace("xlsx", _tag_file.Substring(_tag_file.Length - 4))
        End If
        Try
            Dim parts() As String = objectStr.Split(",")
            Dim sheet As Object = _ex.Workbooks(fileName).Sheets(sheetName)
            Dim obj As Object
            Dim steps As Integer = 1
            If parts(0).StartsWith("cell") Then
                obj = sheet.Range(cellAddress)
                If index > 0 Then
                    obj = obj.Cells(index)
                End If
                If compare = "7" Then
                    If sType = 2 Then
                        oRange = obj
                        obj = obj.FormatConditions(1)
                    End If
                    Return obj
                End If
                index = 0
            ElseIf parts(0) = "sheet" Then
                obj = sheet
            ElseIf parts(0) = "shape" Then
                obj = getShapeObj(fileName, parts(1))
                steps = 2
            ElseIf parts(0) = "group" Then
                obj = getGroupShapeObj(fileName, Convert.ToInt32(parts(1)), parts(2))
                steps = 3
            Else
                obj = CallByName(sheet, parts(0), CallType.Get)
            End If
            obj = utility.get_path_obj(obj, parts, steps)
            If index > 0 Then
                obj = obj(index)
            End If
            Return obj
        Catch ex As Exception
            ' What the candidate's workbook lacks, such as a renamed sheet, is logged and read as
            ' Nothing, so the Compare method fails the item.
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return Nothing
        End Try
    End Function

    Public Sub jn()

    End Sub

    Public Function getPropertyName(ByVal src As String) As String
        Return src
    End Function

    ''' <summary>
    ''' The workbook is closed before Excel quits. The COM reference is then released and finalizers
    ''' are run so the Excel process can exit before the temporary files are deleted.
    ''' </summary>
    Public Sub Close()
        Me.closeWorkbook()
        _ex.Quit()
        If System.Runtime.InteropServices.Marshal.IsComObject(_ex) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(_ex)

        GC.Collect()
        GC.WaitForPendingFinalizers()

        For i As Integer = 0 To 999999
        Next

        ' If one delete fails, the exception is swallowed and the remaining copies are still
        ' deleted.
        Try
            System.IO.File.Delete(_tag_file)
        Catch ex As Exception

        End Try
        For i As Integer = 0 To sFilecopy.Length - 1
            Try
                System.IO.File.Delete(_sXlsxPath & "\" & sFilecopy(i))
            Catch ex As Exception

            End Try
        Next
    End Sub

    Public Sub chgProgressText()

    End Sub
End Class
