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

    Public Class Range
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public Sub Activate()
        End Sub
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
