' Checks a collection of objects against an expected string from _StrScore(10), reading the
' property named by propertyName from each item through late-bound CallByName. With check_exist
' set, a value containing "^" requires every item to contain each later segment; otherwise some
' item must equal it exactly. With check_exist cleared, no item may equal it. Each outcome writes
' one _Log line; any exception is logged and yields False.
Option Strict Off
Partial Public Class CSFEXCEL2013

    Public Function Compare6(o1 As Object, check_exist As Boolean) As Boolean

        Dim ret As Boolean = False
        Try

            Dim V2 As String
            Dim s As Object
            Dim oo As String = _StrScore(10)

            Dim arr_v1 As String()
            If check_exist = True Then
                    ' For oo = "x^a^b", "a" and "b" must each occur in every item's value; segment
                    ' "x" at index 0 is never checked.
                    If oo.IndexOf("^") > -1 Then
                        arr_v1 = oo.Split("^")
                        For Each s In o1
                            V2 = CallByName(s, propertyName, CallType.Get).ToString
                            Dim j As Integer = 0
                            For j = 1 To arr_v1.Length - 1
                                If V2.IndexOf(arr_v1(j)) = -1 Then
                                    ret = False
                                    _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & V2 & " 找不到; " & arr_v1(j))
                                    Return ret
                                End If
                            Next
                        Next
                        ' Also reached when o1 is empty, so V2 is still Nothing in the log line.
                        ret = True
                        _Log.WriteLine(num & objectStr & "." & propertyName & "=" & V2)
                        Return ret
                    Else
                        ret = False
                        ' Waits 600 ms before scanning; the first exact match returns True.
                        Threading.Thread.Sleep(600)
                        For Each s In o1
                            V2 = CallByName(s, propertyName, CallType.Get).ToString
                            If V2 = oo Then
                                ret = True
                                _Log.WriteLine(num & objectStr & "." & propertyName & "=" & V2)
                                Return ret
                            End If
                        Next
                    End If

                Else
                    ' Any exact match fails at once; an empty o1 passes.
                    For Each s In o1
                        V2 = CallByName(s, propertyName, CallType.Get).ToString
                        If V2 = oo Then
                            ret = False
                            _Log.WriteLine("error" & num & objectStr & "." & V2 & " 不可存在 ")
                            Return ret
                        End If
                    Next
                    ret = True
                    _Log.WriteLine(num & objectStr & "." & propertyName & "=" & V2)
                    Return ret
                End If

                ' Reached only when no item matched exactly; V2 holds the last item's value.
                _Log.WriteLine("error" & num & objectStr & "." & propertyName & "=" & V2 & " " & get_txt(7, "") & "; " & oo)
            Return ret
        Catch ex As Exception
            ' Covers a missing property, a non-enumerable o1 or a property value of Nothing, whose
            ' ToString throws.
            _Log.WriteLine(num & " error =>" & ex.Message)
            ret = False
        End Try
        Return ret
    End Function
End Class
