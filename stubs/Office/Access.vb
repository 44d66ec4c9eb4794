' Stand-in for Microsoft Access, which can't run here: it opens databases described in XML.
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Access

    ''' <summary>An Access application; its members are those of the database it has open.</summary>
    Public Class Application
        Inherits OfficeObject

        Public Visible As Boolean

        Public Sub New()
            MyBase.New(New XElement("Application"))
        End Sub

        Public Sub OpenCurrentDatabase(ByVal filepath As String)
            Xml.RemoveNodes()
            Xml.Add(XDocument.Load(filepath).Root)
        End Sub

        Public Sub CloseCurrentDatabase()
            Xml.RemoveNodes()
        End Sub

        Public Function CurrentDb() As Dao.Database
            Return New Dao.Database(Xml.Elements().First())
        End Function

        Public ReadOnly Property DoCmd As Object
            Get
                Return CurrentDb().DatabaseMember("DoCmd")
            End Get
        End Property

        Public ReadOnly Property Forms As Object
            Get
                Return CurrentDb().DatabaseMember("Forms")
            End Get
        End Property

        Public ReadOnly Property Reports As Object
            Get
                Return CurrentDb().DatabaseMember("Reports")
            End Get
        End Property

        Public ReadOnly Property Modules As Object
            Get
                Return CurrentDb().DatabaseMember("Modules")
            End Get
        End Property

        Public ReadOnly Property CurrentProject As Object
            Get
                Return CurrentDb().DatabaseMember("CurrentProject")
            End Get
        End Property

        Public Sub Quit(Optional ByVal [Option] As AcQuitOption = AcQuitOption.acQuitSaveAll)
            Xml.RemoveNodes()
        End Sub
    End Class

    Public Class CommandButton
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public Sub SetFocus()
        End Sub
    End Class

    Public Enum AcCloseSave
        acSavePrompt = 0
        acSaveYes = 1
        acSaveNo = 2
    End Enum

    Public Enum AcObjectType
        acTable = 0
        acForm = 2
        acReport = 3
    End Enum

    Public Enum AcFormView
        acNormal = 0
        acDesign = 1
    End Enum

    Public Enum AcView
        acViewDesign = 1
        acViewPreview = 2
    End Enum

    Public Enum AcWindowMode
        acWindowNormal = 0
    End Enum

    Public Enum AcQuitOption
        acQuitSaveAll = 1
        acQuitSaveNone = 2
    End Enum

    Public Enum AcOpenDataMode
        acEdit = 1
    End Enum

    Public Enum AcFormOpenDataMode
        acFormPropertySettings = -1
    End Enum

    Public Enum AcControlType
        acLabel = 100
        acRectangle = 101
        acImage = 103
        acCommandButton = 104
        acCheckBox = 106
        acTextBox = 109
        acComboBox = 111
        acSubform = 112
        acTabCtl = 123
        acNavigationControl = 129
    End Enum

    Public Enum AcCommand
        acCmdCopy = 190
    End Enum
End Namespace

Namespace Microsoft.Office.Interop.Access.Dao

    ''' <summary>A DAO database: the tables, queries and relations its file describes.</summary>
    Public Class Database
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Friend Function DatabaseMember(ByVal name As String) As Object
            Return Member(name)
        End Function

        Public ReadOnly Property TableDefs As Object
            Get
                Return Member("TableDefs")
            End Get
        End Property

        Public ReadOnly Property QueryDefs As Object
            Get
                Return Member("QueryDefs")
            End Get
        End Property

        Public ReadOnly Property Relations As Object
            Get
                Return Member("Relations")
            End Get
        End Property

        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing) As Object
            Return Member("OpenRecordset", Name)
        End Function

        Public Sub Close()
        End Sub
    End Class
End Namespace
