' Stand-in for Microsoft PowerPoint, which can't run here: it opens presentations described in XML.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Application
        Public Visible As MsoTriState
        Public WindowState As PpWindowState
        Public ReadOnly Presentations As New Presentations()

        ''' <summary>The presentation opened last.</summary>
        Public ReadOnly Property ActivePresentation As Object
            Get
                Return Presentations(Presentations.Count)
            End Get
        End Property

        Public Sub Quit()
            Presentations.Close()
        End Sub
    End Class

    Public Class Presentations
        Inherits OfficeDocuments

        Public Sub New()
            MyBase.New("Presentations")
        End Sub

        Public Overloads Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional ByVal Untitled As MsoTriState = MsoTriState.msoFalse, Optional ByVal WithWindow As MsoTriState = MsoTriState.msoTrue) As Object
            Return Open(FileName)
        End Function
    End Class

    Public Enum PpWindowState
        ppWindowNormal = 1
        ppWindowMinimized = 2
        ppWindowMaximized = 3
    End Enum
End Namespace
