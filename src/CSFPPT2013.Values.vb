' Compares one named property read from two objects and logs the outcome to _Log, with a leading
' "error" when they differ. Compare2 matches numeric values within a tolerance. Compare1 matches
' text, and for SourceFullName it matches only the file-name tail. Both read the class state
' propertyName, num and objType, which must be set before the call. Both return False and log the
' exception message instead of throwing.
Imports Microsoft.Office.Interop.PowerPoint
Partial Public Class CSFPPT2013
    ''' <summary>
    ''' Returns src unchanged; no mapping is applied.
    ''' </summary>
    Public Function getPropertyName(ByVal src As String) As String
        Return src
    End Function
    Public Function Compare2(ByVal o1 As Object, ByVal o2 As Object, ByVal diss As Double) As Boolean
        Dim re As Boolean

        re = False
        Try
            ' Every call blocks the current thread for 1.5 seconds before either value is read.
            System.Threading.Thread.Sleep(1500)
            Dim ss1, ss2 As String
            ss1 = CallByName(o1, propertyName, CallType.Get).ToString
            ss2 = CallByName(o2, propertyName, CallType.Get).ToString


            ' Inclusive band around ss2, e.g. ss1 "10.2", ss2 "10", diss 0.5 gives 10.5 >= 10.2
            ' and 9.5 <= 10.2, so True; a non-numeric string throws and falls into Catch.
            If (Convert.ToDouble(ss2) + diss >= CDbl(ss1)) And (Convert.ToDouble(ss2) - diss <= CDbl(ss1)) Then
                re = True
                _Log.WriteLine(num + objType + "." + propertyName + "=" + ss1 + " ; " + objType + "." + propertyName + "=" + ss2)
            Else
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + ss1 + " ; " + objType + "." + propertyName + "=" + ss2)
            End If

            Compare2 = re
        Catch ex As Exception
            _Log.WriteLine(num + " error =>" + ex.Message)
            re = False
            Compare2 = re
        End Try

    End Function


    Public Function Compare1(ByVal o1 As Object, ByVal o2 As Object) As Boolean
        Dim re As Boolean = False
        Try
            Dim ss1, ss2 As String
            ss1 = ""
            ss2 = ""
            ' CallByName takes a bare member name, so each supported indexed form such as
            ' "Name(2)" is called late-bound here with its argument; an index not listed falls
            ' through to CallByName and fails there.
            If propertyName = "Name(2)" Then
                ss1 = o1.Name(2)
                ss2 = o2.Name(2)
            ElseIf propertyName = "Name(3)" Then
                ss1 = o1.Name(3)
                ss2 = o2.Name(3)
            ElseIf propertyName = "FirstSlide(2)" Then
                ss1 = o1.FirstSlide(2)
                ss2 = o2.FirstSlide(2)
            ElseIf propertyName = "FirstSlide(3)" Then
                ss1 = o1.FirstSlide(3)
                ss2 = o2.FirstSlide(3)
            ElseIf propertyName = "SlidesCount(2)" Then
                ss1 = o1.SlidesCount(2)
                ss2 = o2.SlidesCount(2)
            ElseIf propertyName = "SlidesCount(3)" Then
                ss1 = o1.SlidesCount(3)
                ss2 = o2.SlidesCount(3)
            ElseIf propertyName = "SlideIDs(1)" Then
                ss1 = o1.SlideIDs(1)
                ss2 = o2.SlideIDs(1)
            ElseIf propertyName = "SlideIDs(2)" Then
                ss1 = o1.SlideIDs(2)
                ss2 = o2.SlideIDs(2)
            ElseIf propertyName = "SlideIDs(3)" Then
                ss1 = o1.SlideIDs(3)
                ss2 = o2.SlideIDs(3)
            ElseIf propertyName = "SlideIDs(4)" Then
                ss1 = o1.SlideIDs(4)
                ss2 = o2.SlideIDs(4)
            ElseIf propertyName = "SlideIDs(5)" Then
                ss1 = o1.SlideIDs(5)
                ss2 = o2.SlideIDs(5)
            ElseIf propertyName = "SlideIDs(6)" Then
                ss1 = o1.SlideIDs(6)
                ss2 = o2.SlideIDs(6)
            ElseIf propertyName = "SlideIDs(7)" Then
                ss1 = o1.SlideIDs(7)
                ss2 = o2.SlideIDs(7)
            ElseIf propertyName = "SlideIDs(8)" Then
                ss1 = o1.SlideIDs(8)
                ss2 = o2.SlideIDs(8)
            ElseIf propertyName = "SlideIDs(9)" Then
                ss1 = o1.SlideIDs(9)
                ss2 = o2.SlideIDs(9)
            ElseIf propertyName = "SlideIDs(10)" Then
                ss1 = o1.SlideIDs(10)
                ss2 = o2.SlideIDs(10)
            Else
                ' Any other name is read as a parameterless property; a Nothing result throws on
                ' ToString and ends in Catch.
                ss1 = CallByName(o1, propertyName, CallType.Get).ToString
                ss2 = CallByName(o2, propertyName, CallType.Get).ToString
            End If

            If propertyName = "SourceFullName" Then


                ' Keeps ss1 from its last backslash on, e.g. "C:\a\b.pptx" becomes "\b.pptx", and
                ' passes if ss2 contains it; with no backslash LastIndexOf gives -1, Substring
                ' throws, and the result is False.
                ss1 = ss1.Substring(ss1.LastIndexOf("\"))
                If ss2.IndexOf(ss1) > -1 Then
                    re = True
                    _Log.WriteLine(num + objType + "." + propertyName + "=" + ss1 + " ; " + objType + "." + propertyName + "=" + ss2)
                Else
                    _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + ss1 + " ; " + objType + "." + propertyName + "=" + ss2)
                End If
            ElseIf ss1.Trim = ss2.Trim Then
                ' Equal after trimming outer whitespace only; the comparison stays case-sensitive.
                re = True
                _Log.WriteLine(num + objType + "." + propertyName + "=" + ss1 + " ; " + objType + "." + propertyName + "=" + ss2)
            Else
                _Log.WriteLine("error" + num + objType + "." + propertyName + "=" + ss1 + " ; " + objType + "." + propertyName + "=" + ss2)
            End If

            Compare1 = re
        Catch ex As Exception
            ' Any failure in reading or comparing ends here, logged with num, and the function
            ' returns False.
            _Log.WriteLine(num + " error =>" + ex.Message)
            re = False

        End Try
        Compare1 = re
    End Function
End Class
