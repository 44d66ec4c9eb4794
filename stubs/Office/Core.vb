' Stand-in for Microsoft Office, which can't run here: it opens documents described in XML.
' Every element is an object, its attributes are its properties, and its child elements are both
' properties under their names and the items of its collection.
Imports System.Dynamic
Imports System.Globalization
Imports System.Xml.Linq
Imports Microsoft.VisualBasic.CompilerServices

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public Enum MsoShapeType
        msoGroup = 6
    End Enum

    ''' <summary>An element of an opened file, read and written through VB's late binding.</summary>
    Public Class OfficeObject
        Inherits DynamicObject
        Implements IEnumerable, IConvertible

        Protected Friend ReadOnly Xml As XElement

        Public Sub New(ByVal element As XElement)
            Xml = element
        End Sub

        ''' <summary>The object for an element: the class its element name stands for, if any.</summary>
        Public Shared Function Wrap(ByVal element As XElement) As OfficeObject
            If element.AncestorsAndSelf("Workbook").Any() Then
                Select Case element.Name.LocalName
                    Case "Sheet"
                        Return New Interop.Excel.Worksheet(element)
                    Case "Cell"
                        Return New Interop.Excel.Range(New List(Of XElement) From {element})
                    Case "Shape"
                        Return New Interop.Excel.Shape(element)
                    Case "FormatConditions"
                        Return New Interop.Excel.FormatConditions(element)
                End Select
            End If
            If element.AncestorsAndSelf("Document").Any() Then
                Select Case element.Name.LocalName
                    Case "Document"
                        Return New Interop.Word.DocumentClass(element)
                    Case "Range"
                        Return New Interop.Word.Range(element)
                End Select
            End If
            If element.AncestorsAndSelf("Database").Any() Then
                If element.Name.LocalName = "QueryDef" Then Return New Interop.Access.Dao.QueryDef(element)
                If CStr(element.Attribute("ControlType")) = CStr(Interop.Access.AcControlType.acCommandButton) Then Return New Interop.Access.CommandButton(element)
                Return New Interop.Access.AccessObject(element)
            End If
            If element.AncestorsAndSelf("Presentation").Any() Then
                Select Case element.Name.LocalName
                    Case "Presentation"
                        Return New Interop.PowerPoint.Presentation(element)
                    Case "Slide"
                        Return New Interop.PowerPoint.Slide(element)
                    Case "Table"
                        Return New Interop.PowerPoint.Table(element)
                End Select
            End If
            Select Case element.Name.LocalName
                Case "Workbook"
                    Return New OfficeDocument(element)
                Case Else
                    Return New OfficeObject(element)
            End Select
        End Function

        ''' <summary>
        ''' A number written in its own invariant form ("98", "-3", "120.5") as Integer or Double, True
        ''' and False as Boolean; other text, such as "0.00" or "007", stays a String.
        ''' </summary>
        Public Shared Function Typed(ByVal text As String) As Object
            Dim i As Integer, d As Double
            If Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, i) AndAlso i.ToString(CultureInfo.InvariantCulture) = text Then Return i
            If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d) AndAlso d.ToString(CultureInfo.InvariantCulture) = text Then Return d
            If String.Equals(text, "True", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(text, "False", StringComparison.OrdinalIgnoreCase) Then Return False
            Return text
        End Function

        Protected Function Attr(ByVal name As String) As XAttribute
            Return Xml.Attributes().FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Protected Function Child(ByVal name As String) As XElement
            Return Xml.Elements().FirstOrDefault(Function(e) String.Equals(e.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Throws unless the element has no Password or the password is it.</summary>
        Protected Sub CheckPassword(ByVal password As Object)
            Dim a = Attr("Password")
            If a IsNot Nothing AndAlso a.Value <> CStr(password) Then
                Throw New UnauthorizedAccessException("The password is incorrect.")
            End If
        End Sub

        ''' <summary>The default member: the Value attribute, or Nothing.</summary>
        Protected Function DefaultValue() As Object
            Dim a = Attr("Value")
            Return If(a Is Nothing, Nothing, Typed(a.Value))
        End Function

        ''' <summary>The place of the first item: 1, as in Office's collections.</summary>
        Protected Overridable ReadOnly Property FirstIndex As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' An item by its Index attribute, its place from FirstIndex or its Name attribute; throws
        ''' when there is none.
        ''' </summary>
        Public Function GetItem(ByVal index As Object) As Object
            Dim items = Xml.Elements().ToList()
            If TypeOf index Is String Then
                Dim found = items.FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("Name")), CStr(index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ArgumentException("The item " & CStr(index) & " was not found in " & Xml.Name.LocalName & ".")
                Return Wrap(found)
            End If
            Dim byIndex = items.FirstOrDefault(Function(e) CStr(e.Attribute("Index")) = CStr(index))
            If byIndex IsNot Nothing Then Return Wrap(byIndex)
            Dim n As Integer = Conversions.ToInteger(index) - FirstIndex
            If n < 0 Or n >= items.Count Then Throw New IndexOutOfRangeException("The index " & CStr(index) & " is out of " & Xml.Name.LocalName & ".")
            Return Wrap(items(n))
        End Function

        ''' <summary>
        ''' A member by name: an attribute, a child element, Count or Item. Arguments index into
        ''' what the member gives. Returns False when the element has no such member.
        ''' </summary>
        Public Overridable Function TryMember(ByVal name As String, ByVal args() As Object, ByRef result As Object) As Boolean
            Dim a = Attr(name)
            Dim c = Child(name)
            If a IsNot Nothing Then
                result = Typed(a.Value)
            ElseIf c IsNot Nothing AndAlso CStr(c.Attribute("Array")) = "True" Then
                ' An array as Office hands it over: indexed from 1.
                Dim values = Array.CreateInstance(GetType(Object), New Integer() {c.Elements().Count()}, New Integer() {1})
                For i As Integer = 1 To values.Length
                    values.SetValue(Unwrap(Wrap(c.Elements()(i - 1))), i)
                Next
                result = values
            ElseIf c IsNot Nothing Then
                result = Wrap(c)
            ElseIf String.Equals(name, "Count", StringComparison.OrdinalIgnoreCase) Then
                result = Xml.Elements().Count()
            ElseIf String.Equals(name, "Item", StringComparison.OrdinalIgnoreCase) And args.Length > 0 Then
                result = GetItem(args(0))
                Return True
            Else
                Return False
            End If
            If args.Length > 0 Then result = NewLateBinding.LateIndexGet(result, args, Nothing)
            Return True
        End Function

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            result = Member(binder.Name)
            Return True
        End Function

        Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
            result = Member(binder.Name, args)
            Return True
        End Function

        ''' <summary>A member by name, as TryMember finds it; throws when the element has none.</summary>
        Protected Function Member(ByVal name As String, ByVal ParamArray args() As Object) As Object
            Dim result As Object = Nothing
            If TryMember(name, args, result) Then Return result
            Throw New MissingMemberException(Xml.Name.LocalName, name)
        End Function

        ''' <summary>
        ''' Setting any name writes an attribute of that name, even one the element never had, while
        ''' Office raises an error for a property the object doesn't have.
        ''' </summary>
        Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
            Dim a = Attr(binder.Name)
            Dim name As String = If(a Is Nothing, binder.Name, a.Name.LocalName)
            Xml.SetAttributeValue(name, Convert.ToString(Unwrap(value), CultureInfo.InvariantCulture))
            Return True
        End Function

        Public Overrides Function TryGetIndex(ByVal binder As GetIndexBinder, ByVal indexes() As Object, ByRef result As Object) As Boolean
            result = GetItem(indexes(0))
            Return True
        End Function

        ''' <summary>obj.Member(i) = value sets the Value of item i.</summary>
        Public Overrides Function TrySetIndex(ByVal binder As SetIndexBinder, ByVal indexes() As Object, ByVal value As Object) As Boolean
            Dim item As OfficeObject = CType(GetItem(indexes(0)), OfficeObject)
            item.Xml.SetAttributeValue("Value", Convert.ToString(Unwrap(value), CultureInfo.InvariantCulture))
            Return True
        End Function

        Public Overrides Function TryInvoke(ByVal binder As InvokeBinder, ByVal args() As Object, ByRef result As Object) As Boolean
            result = GetItem(args(0))
            Return True
        End Function

        ''' <summary>= and &lt;&gt; compare the default value, as with COM's default member.</summary>
        Public Overrides Function TryBinaryOperation(ByVal binder As BinaryOperationBinder, ByVal arg As Object, ByRef result As Object) As Boolean
            Dim l As Object = DefaultValue(), r As Object = Unwrap(arg)
            Select Case binder.Operation
                Case Linq.Expressions.ExpressionType.Equal : result = Operators.CompareObjectEqual(l, r, False)
                Case Linq.Expressions.ExpressionType.NotEqual : result = Operators.CompareObjectNotEqual(l, r, False)
                Case Else : Return False
            End Select
            Return True
        End Function

        Public Shared Function Unwrap(ByVal value As Object) As Object
            Dim o = TryCast(value, OfficeObject)
            Return If(o Is Nothing, value, o.DefaultValue())
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Xml.Elements().Select(Function(e) Wrap(e)).ToList().GetEnumerator()
        End Function

        Public Overrides Function ToString() As String
            Return Convert.ToString(DefaultValue(), CultureInfo.InvariantCulture)
        End Function

        Private Function Convertible() As IConvertible
            Return If(TryCast(DefaultValue(), IConvertible), "")
        End Function

        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Convertible().GetTypeCode()
        End Function
        Public Function ToBoolean(ByVal provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Conversions.ToBoolean(DefaultValue())
        End Function
        Public Function ToChar(ByVal provider As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Conversions.ToChar(DefaultValue())
        End Function
        Public Function ToSByte(ByVal provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Conversions.ToSByte(DefaultValue())
        End Function
        Public Function ToByte(ByVal provider As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Conversions.ToByte(DefaultValue())
        End Function
        Public Function ToInt16(ByVal provider As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Conversions.ToShort(DefaultValue())
        End Function
        Public Function ToUInt16(ByVal provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Conversions.ToUShort(DefaultValue())
        End Function
        Public Function ToInt32(ByVal provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Conversions.ToInteger(DefaultValue())
        End Function
        Public Function ToUInt32(ByVal provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Conversions.ToUInteger(DefaultValue())
        End Function
        Public Function ToInt64(ByVal provider As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Conversions.ToLong(DefaultValue())
        End Function
        Public Function ToUInt64(ByVal provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Conversions.ToULong(DefaultValue())
        End Function
        Public Function ToSingle(ByVal provider As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Conversions.ToSingle(DefaultValue())
        End Function
        Public Function ToDouble(ByVal provider As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Conversions.ToDouble(DefaultValue())
        End Function
        Public Function ToDecimal(ByVal provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Conversions.ToDecimal(DefaultValue())
        End Function
        Public Function ToDateTime(ByVal provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Conversions.ToDate(DefaultValue())
        End Function
        Public Overloads Function ToString(ByVal provider As IFormatProvider) As String Implements IConvertible.ToString
            Return ToString()
        End Function
        Public Function ToType(ByVal conversionType As Type, ByVal provider As IFormatProvider) As Object Implements IConvertible.ToType
            Return Convert.ChangeType(DefaultValue(), conversionType, provider)
        End Function
    End Class

    ''' <summary>A collection whose Count and items are read early-bound.</summary>
    Public Class OfficeCollection
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Xml.Elements().Count()
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                Return GetItem(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The documents an application has open. Open reads the XML file that describes a document
    ''' and adds it, named after the file; Close on a document removes it.
    ''' </summary>
    Public Class OfficeDocuments
        Inherits OfficeCollection

        Public Sub New(ByVal name As String)
            MyBase.New(New XElement(name))
        End Sub

        ''' <summary>
        ''' Only XML files are read here, and each call adds a new element, so opening the same file
        ''' twice gives two documents.
        ''' </summary>
        Public Function Open(ByVal FileName As String) As Object
            Dim root = XDocument.Load(FileName).Root
            root.SetAttributeValue("Name", IO.Path.GetFileName(FileName))
            root.SetAttributeValue("FullName", FileName)
            root.SetAttributeValue("Path", IO.Path.GetDirectoryName(FileName))
            Xml.Add(root)
            Return Wrap(Xml.Elements().Last())
        End Function

        ''' <summary>Closes every open document.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            Xml.RemoveNodes()
        End Sub
    End Class

    ''' <summary>An open document: the root element of its file.</summary>
    Public Class OfficeDocument
        Inherits OfficeObject

        Public Sub New(ByVal element As XElement)
            MyBase.New(element)
        End Sub

        ''' <summary>
        ''' SaveChanges is ignored and the changes made through late binding never reach the file,
        ''' while Office can save them on close.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            Xml.Remove()
        End Sub
    End Class
End Namespace
