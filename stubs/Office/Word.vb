' Stand-in for Microsoft Word, which can't run here: it opens documents described in XML.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Public Class Application
        Public ReadOnly Documents As New OfficeDocuments("Documents")

        Public Sub Quit()
            Documents.Close()
        End Sub
    End Class
End Namespace
