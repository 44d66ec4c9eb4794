' Finds a text-bearing shape on one of a presentation's masters, and shuts down the PowerPoint
' application held in _pt. getMasterTextObj converts fileIndex to an integer on each access to
' _pt.Presentations, walks the chosen master's shapes in order, and returns the first whose
' trimmed text contains the search string. Close first calls closePresentations, then quits _pt
' and releases it, so any lookups must happen before Close.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop


Partial Public Class CSFPPT2013


    ''' <summary>
    ''' fileIndex holds the 1-based index of an open presentation. sType picks the
    ''' master: 0 title, -1 slide, -2 layouts, -3 handout. Returns the first shape whose text
    ''' contains sText, or Nothing when none matches or any call throws.
    ''' </summary>
    Public Function getMasterTextObj(ByVal fileIndex As String, ByVal sType As Integer, ByVal sText As String) As Object
        ' obj stays Nothing unless a shape matches, so an unknown sType such as 1 also yields
        ' Nothing.
        Dim obj As Object = Nothing
        Dim shtCou, shCou As Integer
        Dim masterObj, shes, shap As Object
        Try


            shCou = 0
            shtCou = 0
            If sType = 0 Then 'TitleMaster shapes
                If _pt.Presentations(Convert.ToInt32(fileIndex)).HasTitleMaster Then
                    shes = _pt.Presentations(Convert.ToInt32(fileIndex))
                    masterObj = shes.TitleMaster
                    For shCou = 1 To masterObj.Shapes.Count
                        If masterObj.Shapes(shCou).HasTextFrame Then
                            ' The shape text is lowercased but sText is only trimmed, so sText
                            ' must already be lowercase; "Click" never matches "click to edit".
                            If masterObj.Shapes(shCou).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.Trim) > -1 Then
                                obj = masterObj.Shapes(shCou)
                                Return obj
                            End If
                        End If
                    Next
                End If
            ElseIf sType = -1 Then 'slide master shapes
                For shCou = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.Shapes(shCou).HasTextFrame Then
                        ' Unlike the title master branch, sText is not trimmed here, so leading or
                        ' trailing spaces in sText must appear in the shape text too.
                        If _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.Shapes(shCou).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText) > -1 Then
                            obj = _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.Shapes(shCou)
                            Return obj
                        End If
                    End If
                Next
            ElseIf sType = -2 Then 'layout slides shapes
                shap = _pt.Presentations(Convert.ToInt32(fileIndex)).SlideMaster.CustomLayouts
                For shCou = 1 To shap.count
                    ' Only layouts whose Name equals the last element of _StrScore are searched;
                    ' the loop moves on to any later layout with that name only if none of this
                    ' one's shapes matched.
                    If shap(shCou).Name = _StrScore(_StrScore.Length - 1) Then
                        For shtCou = 1 To shap(shCou).shapes.count
                            If shap(shCou).Shapes(shtCou).HasTextFrame Then
                                ' A search string starting with "master" is compared against
                                ' lowercased shape text; any other string needs a case-sensitive
                                ' substring match.
                                If sText.Trim.StartsWith("master") Then
                                    If shap(shCou).shapes(shtCou).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText.Trim) > -1 Then
                                        obj = shap(shCou).Shapes(shtCou)
                                        Return obj
                                    End If
                                Else
                                    If shap(shCou).shapes(shtCou).TextFrame.TextRange.Text.Trim.IndexOf(sText.Trim) > -1 Then
                                        obj = shap(shCou).Shapes(shtCou)
                                        Return obj
                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            ElseIf sType = -3 Then 'HandoutMaster shapes
                For shCou = 1 To _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes.Count
                    If _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes(shCou).HasTextFrame Then
                        ' The prefix test uses the trimmed sText, but both comparisons below
                        ' search for sText untrimmed.
                        If sText.Trim.StartsWith("master title") Then
                            If _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes(shCou).TextFrame.TextRange.Text.Trim.ToLower.IndexOf(sText) > -1 Then
                                obj = _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes(shCou)
                                Return obj
                            End If
                        Else
                            If _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes(shCou).TextFrame.TextRange.Text.Trim.IndexOf(sText) > -1 Then
                                obj = _pt.Presentations(Convert.ToInt32(fileIndex)).HandoutMaster.Shapes(shCou)
                                Return obj
                            End If
                        End If

                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        ' Any exception, such as a non-numeric fileIndex or an out-of-range presentation index, is
        ' swallowed and Nothing is returned.
        Return obj
    End Function


    Public Sub Close()


        ' Presentations are closed before Quit, while _pt is still usable to reach them.
        Me.closePresentations()

        _pt.Quit()

        ' FinalReleaseComObject drops every runtime reference to _pt at once, so _pt must not be
        ' used after Close.
        If System.Runtime.InteropServices.Marshal.IsComObject(_pt) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(_pt)
        ' Collecting and then waiting for finalizers lets any other released COM wrappers be
        ' cleaned up before the method returns.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' The empty loop runs 10,000,000 iterations and only spends time before returning.
        For i As Integer = 0 To 9999999
        Next

    End Sub


End Class
