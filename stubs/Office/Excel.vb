' Stand-in for Microsoft Excel, which can't run here: it opens workbooks described in XML.
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public DisplayAlerts As Boolean = True
        Public ReadOnly Workbooks As New Workbooks()

        Public Sub Quit()
            Workbooks.Close()
        End Sub
    End Class

    Public Class Workbooks
        Inherits OfficeDocuments

        Public Sub New()
            MyBase.New("Workbooks")
        End Sub
    End Class

    ''' <summary>A worksheet: its cells by address, its shapes and its protection.</summary>
    Public Class Worksheet
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        ''' <summary>One cell such as "B2" or a block such as "A1:C3", its cells in row order.</summary>
        Public Function Range(ByVal Cell1 As String) As Range
            Dim ends() As String = Cell1.Split(":"c)
            Dim first() As Integer = Excel.Range.RowColumn(ends(0))
            Dim last() As Integer = Excel.Range.RowColumn(ends(ends.Length - 1))
            Dim found As New List(Of XElement)
            For row As Integer = first(0) To last(0)
                For column As Integer = first(1) To last(1)
                    found.Add(CellAt(row, column))
                Next
            Next
            Return New Range(found)
        End Function

        Public Function Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Return New Range(New List(Of XElement) From {CellAt(RowIndex, ColumnIndex)})
        End Function

        ''' <summary>The cell the file describes at that place, or an empty one.</summary>
        Private Function CellAt(ByVal row As Integer, ByVal column As Integer) As XElement
            Dim name As String = ""
            Dim n As Integer = column
            Do While n > 0
                name = Chr(Asc("A") + (n - 1) Mod 26) & name
                n = (n - 1) \ 26
            Loop
            name &= row
            Dim cell = Xml.Elements("Cell").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("Address")), name, StringComparison.OrdinalIgnoreCase))
            If cell Is Nothing Then
                cell = New XElement("Cell", New XAttribute("Address", name), New XAttribute("Value", ""), New XAttribute("Text", ""))
                Xml.Add(cell)
            End If
            Return cell
        End Function

        Public Sub Activate()
        End Sub

        ''' <summary>Throws when the password is not the sheet's Password.</summary>
        Public Sub Unprotect(Optional ByVal Password As Object = Nothing)
            CheckPassword(Password)
        End Sub
    End Class

    ''' <summary>
    ''' Cells of a sheet. One cell reads its own attributes; a block gives a value only where all
    ''' its cells share it, and Nothing otherwise.
    ''' </summary>
    Public Class Range
        Inherits OfficeObject

        Private ReadOnly cellList As List(Of XElement)

        Public Sub New(ByVal cells As List(Of XElement))
            MyBase.New(cells(0))
            cellList = cells
        End Sub

        ''' <summary>Row and column of an address such as "AB12".</summary>
        Public Shared Function RowColumn(ByVal address As String) As Integer()
            Dim column As Integer = 0, i As Integer = 0
            address = address.Replace("$", "").ToUpperInvariant()
            Do While Char.IsLetter(address(i))
                column = column * 26 + Asc(address(i)) - Asc("A") + 1
                i += 1
            Loop
            Return New Integer() {Integer.Parse(address.Substring(i)), column}
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return cellList.Count
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return RowColumn(CStr(Xml.Attribute("Address")))(0)
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return RowColumn(CStr(Xml.Attribute("Address")))(1)
            End Get
        End Property

        Public ReadOnly Property Cells(ByVal index As Integer) As Range
            Get
                Return New Range(New List(Of XElement) From {cellList(index - 1)})
            End Get
        End Property

        Public Sub Activate()
        End Sub

        Public Overrides Function TryMember(ByVal name As String, ByVal args() As Object, ByRef result As Object) As Boolean
            If cellList.Count = 1 Then Return MyBase.TryMember(name, args, result)
            Dim values As New List(Of Object)
            For i As Integer = 1 To cellList.Count
                Dim value As Object = Nothing
                If Not Cells(i).TryMember(name, args, value) Then Return False
                values.Add(value)
            Next
            ' A member that is an object in each cell, such as Font, is the block of those objects.
            If values.All(Function(v) TypeOf v Is OfficeObject) Then
                result = New Range(values.Select(Function(v) CType(v, OfficeObject).Xml).ToList())
                Return True
            End If
            values = values.Select(AddressOf Unwrap).ToList()
            result = If(values.All(Function(v) Object.Equals(v, values(0))), values(0), Nothing)
            Return True
        End Function
    End Class

    ''' <summary>A shape; its TopLeftCell and BottomRightCell are cells of its sheet.</summary>
    Public Class Shape
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property TopLeftCell As Range
            Get
                Return New Worksheet(Xml.Ancestors("Sheet").First()).Range(CStr(Member("TopLeftCell")))
            End Get
        End Property

        Public ReadOnly Property BottomRightCell As Range
            Get
                Return New Worksheet(Xml.Ancestors("Sheet").First()).Range(CStr(Member("BottomRightCell")))
            End Get
        End Property
    End Class

    Public Class FormatConditions
        Inherits OfficeCollection

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub
    End Class

    Public Enum XlFormatConditionType
        xlCellValue = 1
        xlExpression = 2
        xlColorScale = 3
        xlDatabar = 4
        xlTop10 = 5
        xlIconSets = 6
    End Enum
End Namespace
