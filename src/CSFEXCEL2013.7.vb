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

        ' If one delete fails, the exception is swallowed and the remaining copies are not
        ' deleted.
        Try
            System.IO.File.Delete(_tag_file)
            For i As Integer = 0 To sFilecopy.Length - 1
                System.IO.File.Delete(_sXlsxPath & "\" & sFilecopy(i))
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub chgProgressText()

    End Sub
End Class
