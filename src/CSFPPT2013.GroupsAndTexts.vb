' Finds shapes in the presentations held by _pt by matching a caller's string against either a
' shape's AlternativeText or the text in its text frame. Every function picks a presentation by
' converting fileIndex to an integer, walks a shape collection from index 1 in order, and returns
' the first match as a late-bound Object. The searched places are the title master, the slide
' master, custom layouts, group items on a slide, a slide's notes page and the top-level shapes on
' a slide. For a slide index of zero or below, getTextObj and getTextObj1 hand the search to
' getMasterTextObj. Both sides are lowercased before comparing; getShape_from_group and
' getTextObj1 test equality, and the rest test for a substring. Each body runs inside Try, so a
' failure reaches the caller as Nothing or as whatever was found before it.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Text.RegularExpressions
Imports PptApp = Microsoft.Office.Interop.PowerPoint.Application
Imports System.Data.SqlClient
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop.PowerPoint

Partial Public Class CSFPPT2013
    ''' <summary>
    ''' The only sType codes are 0, -1 and -2, and any other value skips every branch and returns
    ''' Nothing. Matching is a case-insensitive substring test on AlternativeText, so an empty txt
    ''' matches the first shape searched, since IndexOf of an empty string gives 0.
    ''' </summary>
    Public Function getMasterShapeObj(fileIndex As String, txt As String, sType As Integer) As Object ' sType: 0 = title, -1 = master , -2 = Layouts
        Dim shTmp As Object = Nothing
        Dim k, i As Integer
        Dim pres As Object
        Dim nLayouts As Object
        Try
            If sType = 0 Then
                ' fileIndex must hold a whole number, used as the index into Presentations. Text
                ' that is not a number throws, and the function returns Nothing.
                pres = _pt.Presentations(Convert.ToInt32(fileIndex))
                For i = 1 To pres.TitleMaster.Shapes.Count
                    ' Exit For stops at the first hit, so the order of TitleMaster.Shapes decides
                    ' which of several matching shapes is returned.
                    If pres.TitleMaster.Shapes(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                        shTmp = pres.TitleMaster.Shapes(i)
                        Exit For
                    End If
                Next
            ElseIf sType = -1 Then
                With _pt.Presentations(Convert.ToInt32(fileIndex))
                    For i = 1 To .SlideMaster.Shapes.Count
                        If .SlideMaster.Shapes(i).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                            shTmp = .SlideMaster.Shapes(i)
                            Exit For
                        End If
                    Next
                End With
            ElseIf sType = -2 Then
                With _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster
                    nLayouts = .CustomLayouts
                    For i = 1 To nLayouts.Count
                        ' Only layouts whose Name equals the last element of _StrScore are
                        ' searched, and an empty _StrScore gives index -1, which throws and
                        ' returns Nothing. The Exit For below leaves only the shape loop, so the
                        ' layout loop goes on, and a later layout with the same name and a
                        ' matching shape replaces the earlier result.
                        If nLayouts(i).Name = _StrScore(_StrScore.Length - 1) Then
                            For k = 1 To nLayouts(i).Shapes.Count
                                If nLayouts(i).shapes(k).AlternativeText.ToLower.IndexOf(txt.ToLower) > -1 Then
                                    shTmp = nLayouts(i).Shapes(k)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End With
            End If
            Return shTmp
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Needs an exact, case-insensitive AlternativeText match, with no trimming. Only groups are
    ''' searched. Any exception stops the whole search and returns Nothing, so a failure cannot be
    ''' told apart from no match.
    ''' </summary>
    Public Function getShape_from_group(fileIndex As String, sIndex As Integer, sText As String) As Object
        Dim shTmp As Object = Nothing
        Dim i, k As Integer
        Try
            i = 0
            ' A slide index of zero or below skips the search and returns Nothing, with no
            ' fallback to the masters as in getTextObj.
            If sIndex > 0 Then
                For i = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes.Count
                    ' Only top-level shapes of group type are opened, and ungrouped shapes on the
                    ' slide are never compared.
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).Type = MsoShapeType.msoGroup Then
                        For k = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems.Count
                            If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k).AlternativeText.ToLower() = sText.ToLower() Then
                                shTmp = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k)
                                Return shTmp
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return shTmp
    End Function
    ''' <summary>
    ''' Returns the first group item whose trimmed, lowercased text contains the lowercased sText,
    ''' and sText itself is not trimmed. Example: item text "  Total Score " becomes "total score",
    ''' which matches "Score" and " score" but not "score ", because trimming removed the trailing
    ''' space.
    ''' </summary>
    Public Function getTextObj_from_group(fileIndex As String, sIndex As Integer, sText As String) As Object
        Dim shTmp As Object = Nothing
        Dim i, k As Integer
        Try
            i = 0
            If sIndex > 0 Then
                For i = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).Type = MsoShapeType.msoGroup Then
                        For k = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems.Count
                            ' Items without a text frame are skipped before TextFrame is read.
                            If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k).HasTextFrame Then
                                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k).TextFrame.TextRange.Text.Trim().ToLower().IndexOf(sText.ToLower()) > -1 Then
                                    shTmp = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k)
                                    Return shTmp
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            ' The caller gets Nothing, the same as for no match.
        End Try
        Return shTmp
    End Function

    '*************************shape trong group***************************
    Public Function getTextObj_from_group(fileIndex As String, sIndex As Integer, sText As String, shape_name As String) As Object
        Dim shTmp As Object = Nothing
        Dim i, k As Integer
        Dim g_count As Integer
        Try
            i = 0
            If sIndex > 0 Then
                For i = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes.Count
                    ' If several shapes share the name, they are searched in collection order
                    ' until one of them yields a match.
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).Name = shape_name Then
                        g_count = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems.Count
                        For k = 1 To g_count
                            If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k).HasTextFrame Then
                                If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k).TextFrame.TextRange.Text.Trim().ToLower().IndexOf(sText.ToLower()) > -1 Then
                                    shTmp = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).GroupItems(k)
                                    Return shTmp
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return shTmp
    End Function
    '***************************************
    Public Function getNoteTextObj(fileIndex As String, sIndex As Integer, sText As String) As Object
        Dim shTmp As Object = Nothing
        Dim i As Integer
        Try
            i = 0
            If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).HasNotesPage Then
                For i = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).NotesPage.Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).NotesPage.Shapes(i).HasTextFrame Then
                        If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).NotesPage.Shapes(i).TextFrame.TextRange.Text.Trim().ToLower().IndexOf(sText.ToLower()) > -1 Then
                            shTmp = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).NotesPage.Shapes(i)
                            Return shTmp
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return shTmp
    End Function

    ''' <summary>
    ''' Whole-text match: both sides are trimmed and lowercased and then compared for equality. So
    ''' "Score" finds a shape reading "  score " but not one reading "Total Score", which getTextObj
    ''' would find.
    ''' </summary>
    Public Function getTextObj1(fileIndex As String, sIndex As Integer, sText As String) As Object
        Dim shTmp As Object = Nothing
        Dim i As Integer
        Try
            i = 0
            If sIndex > 0 Then
                For i = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).HasTextFrame Then
                        If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).TextFrame.TextRange.Text.Trim().ToLower() = sText.Trim().ToLower() Then
                            shTmp = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i)
                            Return shTmp
                        End If
                    End If
                Next
            Else
                ' A slide index of zero or below is passed unchanged, together with fileIndex and
                ' sText, to the master search.
                shTmp = getMasterTextObj(fileIndex, sIndex, sText)
            End If
        Catch ex As Exception
        End Try
        Return shTmp
    End Function
    ''' <summary>
    ''' Substring variant of getTextObj1: only the shape's text is trimmed, and the first shape that
    ''' contains sText wins. So an empty sText returns the first shape on the slide that has a text
    ''' frame.
    ''' </summary>
    Public Function getTextObj(fileIndex As String, sIndex As Integer, sText As String) As Object
        Dim shTmp As Object = Nothing
        Dim i As Integer
        Try
            i = 0
            If sIndex > 0 Then
                For i = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).HasTextFrame Then
                        If _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i).TextFrame.TextRange.Text.Trim().ToLower().IndexOf(sText.ToLower()) > -1 Then
                            shTmp = _pt.Presentations(Convert.ToInt32(fileIndex)).Slides(sIndex).Shapes(i)
                            Return shTmp
                        End If
                    End If
                Next
            Else
                ' Any exception raised here is swallowed by the Catch below, and shTmp then stays
                ' Nothing.
                shTmp = getMasterTextObj(fileIndex, sIndex, sText)
            End If
        Catch ex As Exception
        End Try
        Return shTmp
    End Function

End Class
