' Stand-in for Microsoft Access, which can't run here: it opens databases described in XML and
' hands their SQL to SQLite.
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports Microsoft.Data.Sqlite
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Access

    ''' <summary>
    ''' An Access application with one database open. Forms and Reports hold what DoCmd has
    ''' opened; what is set on them stays while the application runs.
    ''' </summary>
    Public Class Application
        Friend Shared ReadOnly Owners As New ConditionalWeakTable(Of XElement, Application)
        Public Visible As Boolean
        Public ReadOnly DoCmd As DoCmd
        Public ReadOnly Forms As New AccessObjects()
        Public ReadOnly Reports As New AccessObjects()
        Private database As Dao.Database

        Public Sub New()
            DoCmd = New DoCmd(Me)
        End Sub

        Public Sub OpenCurrentDatabase(ByVal filepath As String)
            Dim root As XElement = XDocument.Load(filepath).Root
            Owners.Add(root, Me)
            database = New Dao.Database(root)
        End Sub

        Public Function CurrentDb() As Dao.Database
            Return database
        End Function

        Public Sub CloseCurrentDatabase()
            Forms.Clear()
            Reports.Clear()
            If database IsNot Nothing Then database.Close()
            database = Nothing
        End Sub

        ''' <summary>
        ''' Option is ignored here and only the database is closed, while Access itself quits the
        ''' whole application and saves or discards changes as the option says.
        ''' </summary>
        Public Sub Quit(Optional ByVal [Option] As AcQuitOption = AcQuitOption.acQuitSaveAll)
            CloseCurrentDatabase()
        End Sub

        ''' <summary>A module by name; its (line, count) gives those lines of the text its element holds.</summary>
        Public ReadOnly Property Modules(ByVal index As Object) As [Module]
            Get
                Return New [Module](database.Described("Modules", index).Value)
            End Get
        End Property

        Public ReadOnly Property CurrentProject As Object
            Get
                Return database.Stored("CurrentProject")
            End Get
        End Property

        Friend Function Stored(ByVal kind As String, ByVal name As Object) As Object
            Return OfficeObject.Wrap(database.Described(kind, name))
        End Function
    End Class

    ''' <summary>The forms or reports that are open, by name or from 0.</summary>
    Public Class AccessObjects
        Private ReadOnly items As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                If TypeOf index Is String Then
                    Dim found = items.FirstOrDefault(Function(o) String.Equals(CStr(o.Name), CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("The form or report '" & CStr(index) & "' isn't open.")
                    Return found
                End If
                Return items(CInt(index))
            End Get
        End Property

        Friend Sub Open(ByVal o As Object)
            If Not items.Any(Function(x) String.Equals(CStr(x.Name), CStr(o.Name), StringComparison.OrdinalIgnoreCase)) Then items.Add(o)
        End Sub

        Friend Sub Close(ByVal name As Object)
            items.RemoveAll(Function(o) String.Equals(CStr(o.Name), CStr(name), StringComparison.OrdinalIgnoreCase))
        End Sub

        Friend Sub Clear()
            items.Clear()
        End Sub
    End Class

    ''' <summary>Opens and closes the database's objects. Views, windows and the clipboard are not kept.</summary>
    Public Class DoCmd
        Private ReadOnly app As Application

        Friend Sub New(ByVal application As Application)
            app = application
        End Sub

        ''' <summary>
        ''' Only the form's name is used: the view, filter, where condition, data mode, window mode
        ''' and OpenArgs are ignored, while Access applies them when it opens the form.
        ''' </summary>
        Public Sub OpenForm(ByVal FormName As Object, Optional ByVal View As Object = Nothing, Optional ByVal FilterName As Object = Nothing, Optional ByVal WhereCondition As Object = Nothing, Optional ByVal DataMode As Object = Nothing, Optional ByVal WindowMode As Object = Nothing, Optional ByVal OpenArgs As Object = Nothing)
            app.Forms.Open(app.Stored("Forms", FormName))
        End Sub

        Public Sub OpenReport(ByVal ReportName As Object, Optional ByVal View As Object = Nothing, Optional ByVal FilterName As Object = Nothing, Optional ByVal WhereCondition As Object = Nothing, Optional ByVal WindowMode As Object = Nothing, Optional ByVal OpenArgs As Object = Nothing)
            app.Reports.Open(app.Stored("Reports", ReportName))
        End Sub

        ''' <summary>
        ''' The table is only looked up, which throws when it doesn't exist; nothing is opened or
        ''' kept, while Access opens the table in a datasheet or the view asked for.
        ''' </summary>
        Public Sub OpenTable(ByVal TableName As Object, Optional ByVal View As Object = Nothing, Optional ByVal DataMode As Object = Nothing)
            app.Stored("TableDefs", TableName)
        End Sub

        ''' <summary>
        ''' The module is only looked up, and no editor window opens as it does in Access.
        ''' </summary>
        Public Sub OpenModule(Optional ByVal ModuleName As Object = Nothing, Optional ByVal ProcedureName As Object = Nothing)
            app.Stored("Modules", ModuleName)
        End Sub

        ''' <summary>
        ''' Only forms and reports are closed and Save is ignored; called with no arguments it
        ''' closes nothing, while Access then closes the active window.
        ''' </summary>
        Public Sub Close(Optional ByVal ObjectType As Object = Nothing, Optional ByVal ObjectName As Object = Nothing, Optional ByVal Save As Object = Nothing)
            If CInt(ObjectType) = AcObjectType.acForm Then app.Forms.Close(ObjectName)
            If CInt(ObjectType) = AcObjectType.acReport Then app.Reports.Close(ObjectName)
        End Sub

        ''' <summary>
        ''' The body is empty, so no command is carried out, while Access runs the given command
        ''' (acCmdCopy copies the selection).
        ''' </summary>
        Public Sub RunCommand(ByVal Command As Object)
        End Sub
    End Class

    ''' <summary>An object of an Access database: its collections count from 0.</summary>
    Public Class AccessObject
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Protected Overrides ReadOnly Property FirstIndex As Integer
            Get
                Return 0
            End Get
        End Property

        Private Shared ReadOnly FormRecordsets As New ConditionalWeakTable(Of XElement, Dao.Recordset)

        ''' <summary>
        ''' A control's Parent is its form or report; a form's Recordset holds the rows of its
        ''' RecordSource, one recordset a form.
        ''' </summary>
        Public Overrides Function TryMember(ByVal name As String, ByVal args() As Object, ByRef result As Object) As Boolean
            If String.Equals(name, "Parent", StringComparison.OrdinalIgnoreCase) Then
                result = Wrap(Xml.Ancestors().First(Function(e) e.Name.LocalName = "Form" Or e.Name.LocalName = "Report"))
                Return True
            End If
            If String.Equals(name, "Recordset", StringComparison.OrdinalIgnoreCase) And Xml.Name.LocalName = "Form" Then
                Dim app As Application = Nothing
                Application.Owners.TryGetValue(Xml.AncestorsAndSelf().Last(), app)
                result = FormRecordsets.GetValue(Xml, Function(form) app.CurrentDb().OpenRecordset(CStr(Member("RecordSource"))))
                Return True
            End If
            Return MyBase.TryMember(name, args, result)
        End Function
    End Class

    ''' <summary>
    ''' A command button. SetFocus carries out the button's OnGotFocus action, as the database
    ''' describes it: "OpenForm name" or "Close name".
    ''' </summary>
    Public Class CommandButton
        Inherits AccessObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public Sub SetFocus()
            Dim action = Attr("OnGotFocus")
            If action Is Nothing Then Return
            Dim app As Application = Nothing
            Application.Owners.TryGetValue(Xml.AncestorsAndSelf().Last(), app)
            Dim words() As String = action.Value.Split(New Char() {" "c}, 2)
            If words(0) = "OpenForm" Then app.DoCmd.OpenForm(words(1))
            If words(0) = "Close" Then app.DoCmd.Close(AcObjectType.acForm, words(1))
        End Sub
    End Class

    ''' <summary>A module's text.</summary>
    Public Class [Module]
        Private ReadOnly text As String

        Public Sub New(ByVal moduleText As String)
            text = moduleText
        End Sub

        ''' <summary>numLines lines from startLine (1-based), as far as the text goes.</summary>
        Default Public ReadOnly Property Lines(ByVal startLine As Integer, ByVal numLines As Integer) As String
            Get
                Dim all() As String = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
                Return String.Join(vbCrLf, all.Skip(startLine - 1).Take(numLines))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return text
        End Function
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

    ''' <summary>
    ''' A DAO database: the tables, queries and relations its file describes. Its SQL runs on
    ''' SQLite, loaded with the tables' fields and rows and the saved queries without parameters
    ''' as views.
    ''' </summary>
    Public Class Database
        Inherits AccessObject

        Friend Shared ReadOnly Connections As New ConditionalWeakTable(Of XElement, SqliteConnection)
        ''' <summary>
        ''' All SQL here runs on SQLite, so syntax that only Access's own SQL accepts fails here
        ''' where Access would run it.
        ''' </summary>
        Private ReadOnly connection As New SqliteConnection("Data Source=:memory:")

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
            SQLitePCL.Batteries_V2.Init()
            connection.Open()
            Connections.Add(element, connection)
            For Each table In element.Elements("TableDefs").Elements()
                Dim fields = table.Elements("Fields").Elements().Select(Function(f) CStr(f.Attribute("Name"))).ToList()
                Execute("create table [" & CStr(table.Attribute("Name")) & "] (" & String.Join(", ", fields.Select(Function(f) "[" & f & "]")) & ")", Nothing)
                For Each row In table.Elements("Rows").Elements()
                    Execute("insert into [" & CStr(table.Attribute("Name")) & "] values (" & String.Join(", ", fields.Select(Function(f, i) "@p" & i)) & ")",
                            fields.Select(Function(f) If(row.Attribute(f) Is Nothing, Nothing, Typed(row.Attribute(f).Value))).ToArray())
                Next
            Next
            For Each query In element.Elements("QueryDefs").Elements().Where(Function(q) Not q.Elements("Parameters").Elements().Any())
                Execute("create view [" & CStr(query.Attribute("Name")) & "] as " & CStr(query.Attribute("SQL")), Nothing)
            Next
        End Sub

        Private Sub Execute(ByVal sql As String, ByVal values() As Object)
            Using command = connection.CreateCommand()
                command.CommandText = sql
                If values IsNot Nothing Then
                    For i As Integer = 0 To values.Length - 1
                        command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                    Next
                End If
                command.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function Stored(ByVal name As String) As Object
            Return Member(name)
        End Function

        ''' <summary>The table, form, report or module of that name the file describes; throws when there is none.</summary>
        Friend Function Described(ByVal kind As String, ByVal name As Object) As XElement
            Dim found = Xml.Elements(kind).Elements().FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("Name")), CStr(name), StringComparison.OrdinalIgnoreCase))
            If found Is Nothing Then Throw New ArgumentException("The object '" & CStr(name) & "' doesn't exist in " & kind & ".")
            Return found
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

        ''' <summary>A table's or query's name, or SQL.</summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing) As Recordset
            Dim sql As String = Name
            If Not Name.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then sql = "select * from [" & Name & "]"
            Return Recordset.Query(connection, sql, Nothing)
        End Function

        Public Sub Close()
            connection.Close()
        End Sub
    End Class

    ''' <summary>A saved query; OpenRecordset runs its SQL with its parameters' values bound.</summary>
    Public Class QueryDef
        Inherits AccessObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing) As Recordset
            Dim connection As SqliteConnection = Nothing
            Database.Connections.TryGetValue(Xml.AncestorsAndSelf().Last(), connection)
            Return Recordset.Query(connection, CStr(Xml.Attribute("SQL")), Xml.Elements("Parameters").Elements())
        End Function
    End Class

    ''' <summary>The rows a query gave, read from a current record.</summary>
    Public Class Recordset
        Private ReadOnly names As New List(Of String)
        Private ReadOnly rows As New List(Of Object())
        Private position As Integer
        ''' <summary>The furthest row reached, as DAO's RecordCount counts them.</summary>
        Private reached As Integer

        Friend Shared Function Query(ByVal connection As SqliteConnection, ByVal sql As String, ByVal parameters As IEnumerable(Of XElement)) As Recordset
            Dim rs As New Recordset()
            Using command = connection.CreateCommand()
                command.CommandText = sql
                If parameters IsNot Nothing Then
                    For Each p In parameters
                        command.Parameters.AddWithValue("@" & CStr(p.Attribute("Name")), If(p.Attribute("Value") Is Nothing, DBNull.Value, CObj(p.Attribute("Value").Value)))
                    Next
                End If
                Using reader = command.ExecuteReader()
                    For i As Integer = 0 To reader.FieldCount - 1
                        rs.names.Add(reader.GetName(i))
                    Next
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rs.rows.Add(values)
                    End While
                End Using
            End Using
            Return rs
        End Function

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Math.Min(rows.Count, reached + 1)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                Return Fields(index)
            End Get
        End Property

        Friend ReadOnly Property FieldNames As List(Of String)
            Get
                Return names
            End Get
        End Property

        Friend Function Value(ByVal column As Integer) As Object
            If EOF Then Throw New InvalidOperationException("No current record.")
            Return rows(position)(column)
        End Function

        Public Sub Move(ByVal Rows As Integer)
            position = Math.Min(position + Rows, Me.rows.Count)
            reached = Math.Max(reached, position)
        End Sub

        ''' <summary>
        ''' On an empty recordset this sets the position without raising an error, while DAO raises
        ''' "No current record".
        ''' </summary>
        Public Sub MoveFirst()
            position = 0
        End Sub

        ''' <summary>
        ''' At the end this stays at EOF without raising an error, while DAO raises "No current
        ''' record" for MoveNext past the end.
        ''' </summary>
        Public Sub MoveNext()
            Move(1)
        End Sub

        Public Sub MoveLast()
            If rows.Count = 0 Then Throw New InvalidOperationException("No current record.")
            position = rows.Count - 1
            reached = position
        End Sub

        Public Function OpenRecordset(Optional ByVal Type As Object = Nothing) As Recordset
            Dim copy As New Recordset()
            copy.names.AddRange(names)
            copy.rows.AddRange(rows)
            Return copy
        End Function

        ''' <summary>
        ''' The body is empty, so the recordset stays usable after Close, while in DAO a closed
        ''' recordset can no longer be read.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    ''' <summary>A recordset's fields, by name or from 0.</summary>
    Public Class Fields
        Private ReadOnly rs As Recordset

        Friend Sub New(ByVal recordset As Recordset)
            rs = recordset
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return rs.FieldNames.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                Dim column As Integer
                If TypeOf index Is String Then
                    column = rs.FieldNames.FindIndex(Function(n) String.Equals(n, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If column < 0 Then Throw New ArgumentException("Item not found in this collection.")
                Else
                    column = CInt(index)
                End If
                Return New Field(rs, column)
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset
        Private ReadOnly column As Integer

        Friend Sub New(ByVal recordset As Recordset, ByVal index As Integer)
            rs = recordset
            column = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return rs.FieldNames(column)
            End Get
        End Property

        ''' <summary>
        ''' Value can only be read here, while a DAO field's Value can also be set between Edit and
        ''' Update.
        ''' </summary>
        Public ReadOnly Property Value As Object
            Get
                Return rs.Value(column)
            End Get
        End Property
    End Class
End Namespace
