' Compares PowerPoint objects and files on disk against expected values and returns each verdict
' as a Boolean. The methods share state held elsewhere in the class: _pt supplies the open
' presentations, _StrScore holds the expected-setting lines, objType and objIndex select the
' target, and most outcomes are written to _Log prefixed with num. Compare3 searches a slide's or
' layout's shapes for one that matches a reference object on every listed property. The other
' methods check file content, file size, array bounds, directory listings or file existence.
Imports System.IO
Imports Microsoft.Office.Interop

Partial Public Class CSFPPT2013
    ''' <summary>
    ''' Returns True as soon as one shape matches o2 on every _StrScore line from index 7 to
    ''' TotalRow; any exception, including an unresolved shape collection, ends in the Catch with
    ''' False.
    ''' </summary>
    Public Function Compare3(ByVal o2 As Object) As Boolean
        Dim p2 As Object
        Compare3 = False
        Dim iCol As Integer
        Dim TotalRow, row As Integer
        row = 7
        Dim a1 As Object
        Dim equal As Boolean
        Dim ColsName4, oValue2, aValue1 As String
        Try
            ' Any other objType skips the whole block, so the function returns False without
            ' logging.
            If objType = "alternative_shape" Then
                ' A positive objIndex is a slide number in the first presentation, and every line
                ' from 7 to the end is a property check.
                If objIndex > 0 Then
                    p2 = _pt.Presentations(1).Slides(System.Convert.ToInt32(objIndex)).Shapes
                    TotalRow = _StrScore.Length - 1
                ElseIf objIndex = -2 Then
                    Dim objLayout As Object
                    objLayout = _pt.Presentations(1).SlideMaster.CustomLayouts
                    For i As Integer = 1 To objLayout.Count
                        If objLayout(i).Name = _StrScore(_StrScore.Length - 1) Then
                            p2 = objLayout(i).Shapes
                        End If
                    Next
                    TotalRow = _StrScore.Length - 2
                End If
                ' Each shape is tested on its own; equal is reset per shape so a previous shape's
                ' result cannot carry over.
                For iCol = 1 To p2.Count
                    a1 = p2(iCol)
                    equal = False
                    ' If TotalRow is below 7 this loop never runs, equal stays False, and no shape
                    ' can match.
                    For row = 7 To TotalRow
                        ' A line containing a comma names a sub-object, its indices and the
                        ' property, for example "cell_shape_textframe_textrange_font,2,3,Bold"
                        ' reads row 2, cell 3 and the property in s(3).
                        If Not _StrScore(row).IndexOf(",") = -1 Then
                            Dim s() As String
                            Dim sobject As String
                            Dim sProperty As String
                            Dim o3, o4 As Object
                            s = _StrScore(row).Trim().Split(",")
                            sobject = s(0)
                            If sobject = "actionSettings_soundeffect" Then
                                sProperty = s(2)
                                o4 = a1.ActionSettings(System.Convert.ToInt32(s(1))).SoundEffect
                                o3 = o2.ActionSettings(System.Convert.ToInt32(s(1))).SoundEffect
                            End If
                            If sobject = "actionsettings" Then
                                sProperty = s(2)
                                o4 = a1.ActionSettings(System.Convert.ToInt32(s(1)))
                                o3 = o2.ActionSettings(System.Convert.ToInt32(s(1)))
                            End If
                            If sobject = "table_rows" Then
                                sProperty = s(1)
                                o4 = a1.Table.Rows
                                o3 = o2.Table.Rows
                            End If
                            If sobject = "table_columns" Then
                                sProperty = s(1)
                                o4 = a1.Table.columns
                                o3 = o2.Table.columns
                            End If
                            If sobject = "table_style" Then
                                sProperty = s(1)
                                o4 = a1.Table.Style
                                o3 = o2.Table.Style
                            End If
                            If sobject = "cell_shape_textframe_textrange" Then
                                sProperty = s(3)
                                o4 = a1.Table.rows(System.Convert.ToInt32(s(1))).cells(System.Convert.ToInt32(s(2))).Shape.TextFrame.TextRange
                                o3 = o2.Table.rows(System.Convert.ToInt32(s(1))).cells(System.Convert.ToInt32(s(2))).Shape.TextFrame.TextRange
                            End If
                            If sobject = "cell_shape_textframe_textrange_font" Then
                                sProperty = s(3)
                                o4 = a1.Table.rows(System.Convert.ToInt32(s(1))).cells(System.Convert.ToInt32(s(2))).Shape.TextFrame.TextRange.Font
                                o3 = o2.Table.rows(System.Convert.ToInt32(s(1))).cells(System.Convert.ToInt32(s(2))).Shape.TextFrame.TextRange.Font
                            End If
                            If sobject = "cell_shape_textframe_textrange_paragraphformat" Then
                                sProperty = s(3)
                                o4 = a1.Table.rows(System.Convert.ToInt32(s(1))).cells(System.Convert.ToInt32(s(2))).Shape.TextFrame.TextRange.ParagraphFormat
                                o3 = o2.Table.rows(System.Convert.ToInt32(s(1))).cells(System.Convert.ToInt32(s(2))).Shape.TextFrame.TextRange.ParagraphFormat
                            End If

                            ' Only the form whose second field is "Object" is handled, with the
                            ' property name taken from the fourth field.
                            If sobject = "ole_object" Then
                                If s(1) = "Object" Then
                                    sProperty = s(3)
                                    o3 = o2.OLEFormat.Object
                                    o4 = a1.OLEFormat.Object
                                End If
                            End If
                            Dim aa, bb As String
                            ' Both sides are read by name through late binding and compared as
                            ' strings, so 1 and 1.0 would not be equal.
                            aa = CallByName(o3, getPropertyName(sProperty), CallType.Get).ToString()
                            bb = CallByName(o4, getPropertyName(sProperty), CallType.Get).ToString()
                            If aa = bb Then
                                equal = True
                            Else
                                equal = False
                                Exit For
                            End If
                        Else
                            ' A line without a comma is a property read directly from the shape
                            ' and from o2.
                            ColsName4 = _StrScore(row)
                            oValue2 = ""
                            aValue1 = ""
                            ' This line cannot be passed to CallByName as one name, so the Action
                            ' property is read from the first ActionSettings entry instead.
                            If ColsName4 <> "ActionSettings(1).Action" Then
                                oValue2 = CallByName(o2, getPropertyName(ColsName4), CallType.Get).ToString()
                                aValue1 = CallByName(a1, getPropertyName(ColsName4), CallType.Get).ToString()
                            Else
                                ColsName4 = "Action"
                                oValue2 = CallByName(o2.ActionSettings(1), getPropertyName(ColsName4), CallType.Get).ToString()
                                aValue1 = CallByName(a1.ActionSettings(1), getPropertyName(ColsName4), CallType.Get).ToString()
                            End If

                            ' Position and size allow a tolerance of 2 points: with 100 expected,
                            ' 101.5 passes and 103 fails.
                            If ColsName4 = "Top" Or ColsName4 = "Left" Or ColsName4 = "Height" Or ColsName4 = "Width" Then
                                If (System.Convert.ToDouble(oValue2) + 2 >= System.Convert.ToDouble(aValue1) And System.Convert.ToDouble(oValue2) - 2 <= System.Convert.ToDouble(aValue1)) Then
                                    equal = True
                                Else
                                    equal = False
                                    Exit For
                                End If
                            Else
                                ' Any other property must match exactly as a string, and the first
                                ' mismatch abandons this shape.
                                If oValue2 <> aValue1 Then
                                    equal = False
                                    Exit For
                                End If
                                equal = True
                            End If
                        End If

                    Next row

                    ' equal holds the result of the last line checked, which is True only if no
                    ' line triggered Exit For.
                    If equal = True Then
                        _Log.WriteLine(num & objType & ".=correcy")
                        Compare3 = True
                        Exit Function
                    End If
                Next iCol
                ' Reached when every shape failed; the return value is still the initial False.
                _Log.WriteLine(num & objType & ".=not correct")
                Exit Function
            End If

        Catch ex As Exception
            _Log.WriteLine(num & objType & ".=not correct")
            Compare3 = False
        End Try
    End Function
    ''' <summary>
    ''' Looks for the text of an image file inside the text of a companion file of the presentation
    ''' and returns True if it appears.
    ''' </summary>
    Public Function Compare4(ByVal sFile As String, ByVal jpg As String) As Boolean
        Compare4 = False
        Dim srFile, srImage As StreamReader
        Dim srFile2, srImage2 As String
        Try
            ' Whichever branch runs, the check below resets sFile to _sPptxFile, so the file
            ' opened is always derived from it.
            If _pt.Presentations.Count = 2 Then
                sFile = _sPptxFile
            Else
                sFile = _pt.Presentations(3).Name
            End If

            If sFile <> _sPptxFile Then
                sFile = _sPptxFile
            End If
            ' The companion file has the presentation's name with ".abcd" in place of ".pptx", in
            ' the _sPptxPath folder, while the image comes from _aPptxPath.
            sFile = sFile.Replace(".pptx", ".abcd")
            srFile = New StreamReader(File.Open(_sPptxPath & "\" & sFile, FileMode.Open))
            srImage = New StreamReader(File.Open(_aPptxPath & "\" & jpg, FileMode.Open))
            srFile2 = srFile.ReadToEnd()
            srImage2 = srImage.ReadToEnd()

            ' The first four characters of the image text are dropped before the search, so only
            ' the rest must occur in the companion file.
            If jpg.EndsWith("gif") Then
                srImage2 = srImage2.Substring(4, srImage2.Length - 4)
            Else
                srImage2 = srImage2.Substring(4, srImage2.Length - 4)
            End If
            If srFile2.IndexOf(srImage2) > -1 Then
                Compare4 = True
            Else
                Compare4 = False
            End If
            srImage.Close()
            srFile.Close()
            If Compare4 = True Then
                _Log.WriteLine(num & objType & "." & propertyName & " ; " & objType & "." & propertyName)
            Else
                _Log.WriteLine(num & " error => not found" & jpg)
            End If
        Catch ex As Exception
            _Log.WriteLine(num & " error =>" & ex.Message)
            Compare4 = False
            ' Readers are closed here as well because an exception skips the Close calls above.
            If srImage IsNot Nothing Then srImage.Close()
            If srFile IsNot Nothing Then srFile.Close()
        End Try

    End Function

    ''' <summary>
    ''' Passes when the two arrays have the same upper bound, for example two three-element arrays
    ''' both give 2; contents are not compared.
    ''' </summary>
    Public Function Compare6(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Compare6 = False
        If UBound(o1) = UBound(o2) Then
            _Log.WriteLine(num & objType & "." & propertyName & " ; " & objType & "." & propertyName)
            Compare6 = True
        Else
            _Log.WriteLine(num & objType & "error." & propertyName & " ; " & objType & "." & propertyName)
            Compare6 = False
        End If
    End Function

    ''' <summary>
    ''' Passes when the named file exists in _sPptxPath and is strictly larger in bytes than the
    ''' integer in the last _StrScore entry.
    ''' </summary>
    Public Function Compare5(ByVal sFile As String) As Boolean
        Dim fso As String
        ' Dir returns an empty string when no file matches, which is taken as not found.
        fso = Dir(_sPptxPath & "\" & sFile, FileAttribute.Normal)

        If fso = "" Then
            _Log.WriteLine(num & "error.not found" & _sPptxPath & "\" & sFile)
            Compare5 = False
        Else
            '再利用fileInfo,getFileSize,取檔案大小
            Dim myFileInfo As New System.IO.FileInfo(_sPptxPath & "\" & sFile)
            Try
                ' With a threshold of 1000, a 1000-byte file fails and a 1001-byte file passes; a
                ' non-numeric threshold lands in the Catch.
                If myFileInfo.Length > System.Convert.ToInt32(_StrScore(_StrScore.Length - 1)) Then
                    _Log.WriteLine(num & objType & "正確")
                    Compare5 = True
                Else
                    _Log.WriteLine(num & "error，file size is not correct")
                    Compare5 = False
                End If
            Catch ex As Exception
                _Log.WriteLine(num & "error")
                Compare5 = False
            End Try
        End If
    End Function
    ''' <summary>
    ''' Passes when every file name in the source folder also appears in the target folder; extra
    ''' target files are ignored.
    ''' </summary>
    Public Function Compare7(ByVal pathSrc As String, ByVal pathTag As Object) As Boolean
        Dim dirSrc As DirectoryInfo
        Dim dirTag As DirectoryInfo
        Compare7 = False

        dirSrc = New DirectoryInfo(pathSrc)

        ' A missing source folder returns False without writing to the log.
        If Not dirSrc.Exists Then
            Compare7 = False
            Return Compare7
        End If
        dirTag = New DirectoryInfo(CType(pathTag, String))
        If Not dirTag.Exists Then
            Compare7 = False
            _Log.WriteLine(num & objType & "error.not found" & pathTag)
            Return Compare7
        End If
        Dim FS As FileInfo()
        Dim FT As FileInfo()
        FS = dirSrc.GetFiles()
        FT = dirTag.GetFiles()
        Dim fst As Boolean
        Dim fname As String
        Dim fname2 As String
        ' For each source file the target list is scanned in full, so the cost is the product of
        ' both counts.
        For i As Integer = 0 To FS.Length - 1
            fname = FS(i).Name
            fst = False
            For j As Integer = 0 To FT.Length - 1
                fname2 = FT(j).Name
                ' The third argument makes the name comparison ignore case, so "A.PNG" matches
                ' "a.png".
                If String.Compare(fname, fname2, True) = 0 Then
                    fst = True
                    Exit For
                End If
            Next
            If fst = False Then
                _Log.WriteLine(num & objType & "error.not found" & fname)
                Compare7 = False
                Return False
            End If
        Next
        ' An empty source folder reaches this line directly and passes.
        _Log.WriteLine(num & objType & "is correct")
        Compare7 = True
    End Function

    ''' <summary>
    ''' Passes only when a file exists at pathTag.
    ''' </summary>
    Public Function Compare9(ByVal pathSrc As String, ByVal pathTag As Object) As Boolean
        Dim fil As FileInfo
        Compare9 = False

        fil = New FileInfo(CType(pathTag, String))
        If Not fil.Exists Then
            Compare9 = False
            _Log.WriteLine(num & objType & "error.not found" & pathTag)
            Return Compare9
        End If
        _Log.WriteLine(num & objType & "is correct")
        Compare9 = True
    End Function
End Class
