' Locates objects in PowerPoint presentations held by _pt and compares Word and Excel files
' against expected values, for a checker driven by shared fields such as objIndex, objType,
' _StrScore, propertyName, num and _Log. The getters search one slide, master or layout picked by
' objIndex and return the first match or Nothing, and callers then read properties from it by name
' through CallByName. Compare13 and Compare14 open a Word or Excel file under _sPptxPath instead,
' walk to a part chosen by objType and _StrScore(6), and compare one property with _StrScore(8).
' Each comparison logs its outcome with the num prefix and returns False on any exception.
Option Strict Off
Imports System
Imports System.IO
Imports System.Windows.Forms

Imports Microsoft.Office.Interop
Imports System.Drawing.Printing
Imports Microsoft.Office.Core

Partial Public Class CSFPPT2013

    ''' <summary>
    ''' Checks the stacking order of the shapes named in txt, read through the property named by
    ''' propertyName. Each name is looked up with getShapeObjbyName on slide objIndex. The first
    ''' shape's value becomes zpos, and every later shape must be strictly greater than that same
    ''' first value, because zpos is not updated afterwards. For example, values 3,5,4 pass, while
    ''' 3,3 fails. If a name is not found, tempObj is Nothing, CallByName throws, and the Catch logs
    ''' the error and returns False.
    ''' </summary>
    Public Function Compare11(ByVal fileIndex As String, ByVal txt As String) As Boolean
        Dim b As Boolean = True
        Try
            ' Names are not trimmed, so "a, b" searches for " b" including the space.
            Dim shape_name() As String = txt.Split(",")
            Dim zpos As Integer = -1
            Dim tempObj As Object

            For i As Integer = 0 To shape_name.Length - 1
                tempObj = getShapeObjbyName(fileIndex, shape_name(i).ToString)
                If zpos = -1 Then
                    ' -1 doubles as the "not yet set" marker, so a first value of -1 lets the
                    ' second shape set zpos instead.
                    zpos = Convert.ToInt32(CallByName(tempObj, propertyName, CallType.Get).ToString)
                Else
                    ' Equal values count as wrong order, and the first failure ends the check at
                    ' once.
                    If (Convert.ToInt32(CallByName(tempObj, propertyName, CallType.Get).ToString) <= zpos) Then
                        _Log.WriteLine(num & " error =>zposition is not correct")
                        b = False
                        Return b
                    End If
                End If
            Next

            _Log.WriteLine(num & objType & " zposition is correct")
            Return b
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the Excel workbook objIndex under _sPptxPath, walks to the part named by objType
    ''' ("kind,part") on its first sheet or workbook, and compares the property named in
    ''' _StrScore(7) with _StrScore(8).
    ''' </summary>
    Public Function Compare14() As Boolean
        Dim objApp_Excel As New Excel.Application
        Try
            Dim t As String
            objApp_Excel.Workbooks.Open(_sPptxPath & "\" & objIndex)
            Dim o As Object = Nothing
            ' With no comma in objType, o stays Nothing and the "not found" branch is taken.
            If objType.IndexOf(",") > -1 Then
                Dim dsd() As String = objType.Split(",")
                o = objApp_Excel.Workbooks(1)
                Select Case dsd(0)
                    Case "cell"
                        ' _StrScore(6) is used as a range address on the first sheet; only the
                        ' part "font" goes one level deeper, and any other part keeps the range
                        ' itself.
                        o = o.sheets(1).range(_StrScore(6).Trim)
                        If dsd(1) = "font" Then
                            o = o.font
                        End If

                    Case "table"
                        ' _StrScore(6) is a 1-based list-object index on the first sheet; any part
                        ' other than "style" keeps the table object.
                        o = o.sheets(1).ListObjects(Convert.ToInt32(_StrScore(6).Trim))
                        If dsd(1) = "style" Then
                            o = o.TableStyle
                        End If
                    Case "themecolor"
                        ' The part after the comma is ignored here; _StrScore(6) picks the theme
                        ' color slot by number.
                        o = o.Theme.ThemeColorScheme(Convert.ToInt32(_StrScore(6).Trim))
                End Select
            End If
            If Not (o Is Nothing) Then
                ' The property name is lowercased before the late-bound read, and both sides are
                ' trimmed before the exact string comparison.
                t = CallByName(o, _StrScore(7).Trim.ToLower, CallType.Get).ToString
                If t.Trim = _StrScore(8).Trim Then
                    Return True
                Else
                    _Log.WriteLine(num & "error" & t.Trim & " not equal " & _StrScore(8).Trim)
                    Return False
                End If
            Else
                _Log.WriteLine(num & "error:not found " & objType)
                Return False
            End If
        Catch ex As Exception
            ' An exception is logged, and the function returns False by default.
            _Log.WriteLine(num & " error =>" & ex.Message)
        Finally
            ' Closes every open workbook without saving before quitting. Index 1 is reused because
            ' the collection shrinks after each Close. This runs after the Returns above as well.
            Do While objApp_Excel.Workbooks.Count <> 0
                objApp_Excel.Workbooks(1).Close(0)
            Loop
            objApp_Excel.Quit()
        End Try
    End Function
    ''' <summary>
    ''' Opens the Word document named by objIndex under _sPptxPath, such as handouts the candidate
    ''' sent to Word. objType is "kind,part", for example "table,range" or "paragraph,font":
    ''' _StrScore(6) holds the index of the paragraph, table or shape, and the part is read from it
    ''' by name. _StrScore(7) holds the property name and _StrScore(8) the expected text.
    ''' </summary>
    Public Function Compare13() As Boolean
        Dim objApp_Word As New Word.Application
        Try
            Dim t As String
            ' o starts as the Document, so an unmatched kind leaves it there and the part is then
            ' read from the document itself.
            Dim o As Object = objApp_Word.Documents.Open(FileName:=_sPptxPath & "\" & objIndex)
            If objType.IndexOf(",") > -1 Then
                Dim dsd() As String = objType.Split(",")
                Select Case dsd(0)
                    Case "paragraph"
                        o = o.Paragraphs(Convert.ToInt32(_StrScore(6).Trim))
                    Case "table"
                        o = o.Tables(Convert.ToInt32(_StrScore(6).Trim))
                    Case "shape"
                        o = o.Shapes(Convert.ToInt32(_StrScore(6).Trim))
                End Select
                ' With an empty part, such as "paragraph,", the property in _StrScore(7) is read
                ' from the paragraph, table or shape directly.
                If dsd(1) <> "" Then
                    o = CallByName(o, dsd(1), CallType.Get)
                End If
            Else
                ' Without a comma nothing is searched, and the result is the "not found" log and
                ' False.
                o = Nothing
            End If
            If Not (o Is Nothing) Then
                t = CallByName(o, _StrScore(7).Trim, CallType.Get).ToString
                If t.Trim = _StrScore(8).Trim Then
                    Return True
                Else
                    _Log.WriteLine(num & "error" & t.Trim & " not equal " & _StrScore(8).Trim)
                    Return False
                End If
            Else
                _Log.WriteLine(num & "error:not found " & objType)
                Return False
            End If
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Return False
        Finally
            ' The Finally block runs even after the Returns, closing all open documents without
            ' saving and ending Word.
            objApp_Word.Documents.Close(SaveChanges:=False)
            objApp_Word.Quit()
        End Try
    End Function
    ''' <summary>
    ''' fileIndex is a presentation index given as a number string. This returns the
    ''' first hyperlink on slide objIndex whose display text contains txt, matched case-sensitively.
    ''' A slide index of zero or less gives Nothing.
    ''' </summary>
    Public Function getHyperlinkObj(ByVal fileIndex As String, ByVal txt As String) As Object
        Dim obj As Object = Nothing
        ' The slide comes from the objIndex field, not from a parameter; only fileIndex and txt
        ' are passed in.
        If Convert.ToInt32(objIndex) > 0 Then
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Hyperlinks.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Hyperlinks(i).TextToDisplay.IndexOf(txt) > -1 Then
                    obj = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Hyperlinks(i)
                    Exit For
                End If
            Next
        End If
        Return obj
    End Function
    ''' <summary>
    ''' Finds the first shape whose name contains txt, ignoring case. objIndex selects where to
    ''' search: above 0 is that slide, -1 the slide master, -2 a custom layout, -3 the handout
    ''' master and -4 the notes master. Zero and values below -4 return Nothing.
    ''' </summary>
    Public Function getShapeObjbyName(ByVal fileIndex As String, ByVal txt As String) As Object
        Dim obj As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    obj = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -2 Then
            Dim slideMaster As Object = _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.CustomLayouts
            For j As Integer = 1 To slideMaster.Count
                ' The layout is chosen by exact name, taken from the last element of _StrScore.
                If slideMaster(j).Name = _StrScore(_StrScore.Length - 1) Then
                    Dim shapeCount As Integer = slideMaster(j).Shapes.Count
                    For k As Integer = 1 To shapeCount
                        If slideMaster(j).shapes(k).name.ToLower.IndexOf(txt.ToLower) > -1 Then
                            obj = slideMaster(j).Shapes(k)
                            ' Exit For leaves only the shape loop, so the layout loop continues;
                            ' if several layouts share the name, the match from the last of them
                            ' is kept.
                            Exit For
                        End If
                    Next
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -3 Then
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    obj = _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -4 Then
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).NotesMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).NotesMaster.Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    obj = _pt.Presentations(Convert.ToInt32(fileIndex)).NotesMaster.Shapes(i)
                    Exit For
                End If
            Next
        ElseIf Convert.ToInt32(objIndex) = -1 Then
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.Shapes(i).Name.ToLower.IndexOf(txt.ToLower) > -1 Then
                    obj = _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.Shapes(i)
                    Exit For
                End If
            Next
        End If

        Return obj
    End Function
    ''' <summary>
    ''' Returns the Chart of a shape on slide objIndex. txt "1" takes the first chart shape, and any
    ''' other txt must equal the shape name exactly. A bad presentation or slide index is caught and
    ''' gives Nothing.
    ''' </summary>
    Public Function getChart(ByVal fileIndex As String, ByVal txt As String) As Object
        Dim obj As Object = Nothing
        Try
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).HasChart Then
                    If txt = "1" Then
                        obj = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Chart
                        Exit For
                    ElseIf _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Name = txt Then
                        obj = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Chart
                        Exit For
                    End If
                End If
            Next
            Return obj
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' txt is "columns,rows,text", for example "3,2,Name", which matches the first table with 2
    ''' rows and 3 columns whose trimmed cell (1,1) text is "Name". para(2) itself is not trimmed.
    ''' Fewer than three parts raise an error that is caught and gives Nothing.
    ''' </summary>
    Public Function getTable(ByVal fileIndex As String, ByVal txt As String) As Object
        Dim obj As Object = Nothing
        Dim obj_tb As Object = Nothing
        Dim para() As String = txt.Split(",")
        Try

            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).HasTable Then
                    obj_tb = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).Table
                    If obj_tb.Rows.Count = Convert.ToInt32(para(1)) And obj_tb.Columns.Count = Convert.ToInt32(para(0)) Then
                        If obj_tb.Cell(1, 1).Shape.TextFrame.TextRange.Text.ToString.Trim = para(2) Then
                            obj = obj_tb
                            Exit For
                        End If
                    End If
                End If
            Next
            Return obj
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Here objIndex is a parameter and shadows the field. The method returns the get_seq-th
    ''' main-sequence effect (1-based) whose shape has the same name as o, or that effect's Timing
    ''' when get_type is not 0. For example, if shape A owns items 1, 3 and 4 and get_seq is 2, the
    ''' result comes from item 3. Errors are swallowed and the result is Nothing.
    ''' </summary>
    Public Function getMainSequence(ByVal fileIndex As String, ByVal objIndex As Integer, ByVal o As Object, ByVal get_type As Integer, ByVal get_seq As Integer) As Object
        Dim ob As Object = Nothing
        Try
            Dim oName As String = o.name
            Dim mainCount As Integer = 1
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Item(i).Shape.Name = oName Then
                    ' mainCount counts only effects of this shape, so effects on other shapes do
                    ' not move the position.
                    If mainCount = get_seq Then
                        If get_type = 0 Then
                            ob = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Item(i)
                        Else
                            ob = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).TimeLine.MainSequence.Item(i).Timing
                        End If
                        Exit For
                    Else
                        mainCount += 1
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return ob
    End Function
    ''' <summary>
    ''' On a slide, matching is by AlternativeText containing txt with case ignored, rather than by
    ''' the shape name used in getShapeObjbyName.
    ''' </summary>
    Public Function getShapeObj(ByVal fileIndex As String, ByVal txt As String) As Object '获取slide上shape 中的Object
        Dim obj As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                    obj = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i)
                    Exit For
                End If
            Next
        Else
            ' Zero and negative objIndex values are passed on to getMasterShapeObj with the index
            ' as an integer.
            obj = getMasterShapeObj(fileIndex, txt, Convert.ToInt32(objIndex))
        End If
        Return obj
    End Function
    Public Sub select_object(ByVal fileIndex As String, ByVal o As Object)
        ' The presentation's first window is activated first so that the slide selection happens
        ' in that presentation's window; the o argument is not read.
        _pt.Presentations(Convert.ToInt32(fileIndex)).Windows(1).Activate()
        _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Select() ' Select Slide 
    End Sub
    ''' <summary>
    ''' Searches slide shapes only; any objIndex of 0 or less returns Nothing.
    ''' </summary>
    Public Function getAShapeObj(ByVal fileIndex As String, ByVal txt As String) As Object '通过类型寻找shape 
        Dim obj As Object = Nothing
        If Convert.ToInt32(objIndex) > 0 Then
            For i As Integer = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes.Count
                ' AutoShapeType is a number while txt is a string. Under Option Strict Off, txt is
                ' converted for the comparison, so it must hold the numeric type value as text,
                ' such as "1".
                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i).AutoShapeType = txt Then
                    obj = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(Convert.ToInt32(objIndex)).Shapes(i)
                    Exit For
                End If
            Next
        End If
        Return obj
    End Function

End Class
