' Stand-in for Microsoft PowerPoint, which can't run here: it opens presentations described in XML.
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Application
        Public Visible As MsoTriState
        Public WindowState As PpWindowState
        Public ReadOnly Presentations As New Presentations()

        Public Sub Quit()
            Presentations.Close()
        End Sub
    End Class

    Public Class Presentations
        Inherits OfficeDocuments

        Public Sub New()
            MyBase.New("Presentations")
        End Sub

        ''' <summary>
        ''' This stub ignores ReadOnly, Untitled and WithWindow and opens the file the same way
        ''' whatever they are, while PowerPoint honours each of them.
        ''' </summary>
        Public Overloads Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse, Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Object
            Return MyBase.Open(FileName)
        End Function
    End Class

    ''' <summary>An open presentation, shown in one window.</summary>
    Public Class Presentation
        Inherits OfficeDocument

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property Windows(ByVal index As Integer) As DocumentWindow
            Get
                If index <> 1 Then Throw New IndexOutOfRangeException("The presentation has one window.")
                Return New DocumentWindow()
            End Get
        End Property
    End Class

    Public Class DocumentWindow
        ''' <summary>
        ''' Empty here, while PowerPoint brings the window to the front.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class

    Public Class Slide
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public Sub [Select]()
        End Sub
    End Class

    Public Class Table
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public Function Cell(ByVal Row As Integer, ByVal Column As Integer) As Object
            Dim rows As Object = Member("Rows")
            Return rows(Row).Cells(Column)
        End Function
    End Class

    Public Enum PpWindowState
        ppWindowNormal = 1
        ppWindowMinimized = 2
        ppWindowMaximized = 3
    End Enum
End Namespace
