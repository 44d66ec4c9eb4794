' Stand-in for Microsoft Word, which can't run here: it opens documents described in XML.
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Public Class Application
        Public ReadOnly Documents As New OfficeDocuments("Documents")

        Public Sub Quit()
            Documents.Close()
        End Sub
    End Class

    ''' <summary>An open document.</summary>
    Public Class DocumentClass
        Inherits OfficeDocument

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        ''' <summary>The whole document as a range.</summary>
        Public ReadOnly Property Content As Range
            Get
                Return New Range(Xml)
            End Get
        End Property

        ''' <summary>Throws when the document has no Password or the password is not it.</summary>
        Public Sub Unprotect(Optional ByVal Password As Object = Nothing)
            If Attr("Password") Is Nothing Then Throw New InvalidOperationException("The document is not protected.")
            CheckPassword(Password)
        End Sub
    End Class

    Public Class Range
        Inherits OfficeObject

        Private ReadOnly rangeFind As Find

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
            rangeFind = New Find(element)
        End Sub

        Public ReadOnly Property Find As Find
            Get
                Return rangeFind
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Finds text in a range: an element of the range whose Text holds it, in Style when one is
    ''' set (the Style of the element or of the nearest element around it that has one).
    ''' </summary>
    Public Class Find
        Private ReadOnly range As XElement
        Private findStyle As String = ""
        Public Found As Boolean

        Public Sub New(ByVal element As XElement)
            range = element
        End Sub

        ''' <summary>Throws for a style the document's Styles lack.</summary>
        Public Property Style As Object
            Get
                Return findStyle
            End Get
            Set(ByVal value As Object)
                Dim name As String = CStr(OfficeObject.Unwrap(value))
                Dim styles = range.AncestorsAndSelf("Document").First().Elements("Styles").Elements()
                If Not styles.Any(Function(e) CStr(e.Attribute("Name")) = name) Then
                    Throw New ArgumentException("The requested member of the collection does not exist.")
                End If
                findStyle = name
            End Set
        End Property

        Public Function Execute(Optional ByVal FindText As Object = Nothing) As Boolean
            Dim text As String = CStr(FindText)
            Found = range.DescendantsAndSelf().Any(Function(e) e.Attribute("Text") IsNot Nothing AndAlso CStr(e.Attribute("Text")).Contains(text) AndAlso (findStyle = "" OrElse StyleOf(e) = findStyle))
            Return Found
        End Function

        Private Shared Function StyleOf(ByVal element As XElement) As String
            Dim owner = element.AncestorsAndSelf().FirstOrDefault(Function(e) e.Attribute("Style") IsNot Nothing)
            Return If(owner Is Nothing, "", CStr(owner.Attribute("Style")))
        End Function
    End Class
End Namespace
