' Checks object properties read through late binding and shuts down two Access application
' instances. Each comparison reads the property named by propertyName with CallByName and judges
' it against either a second object or the expected text in _StrScore(9). It writes one line to
' _Log, prefixed with "error" on failure, and returns the verdict instead of throwing. The caller
' must set propertyName, num and objName, and for some checks objSubName and _StrScore, before
' calling. Close is the last step: it closes and releases the databases and Access instances, then
' deletes the files under _dAcdbPath and _sAcdbPath.
Partial Public Class CSFACCESS2013
    Public AppPath As String = ""
    Public AnsFilePath As String = ""
    Dim _fileCount As Integer = 0
    Dim _Score As Integer = 0, _eScore As Integer = 0, _eType As Integer = 0
    Dim is_modal As Boolean = False
    Public AnsPath As String = ""
    Dim _err_msg As String = ""
    Public examin_number As String = ""
    Public Function Compare22(ByVal o2) As Boolean
        Dim ret As Boolean = False
        ' A missing o2 fails at once and logs objSubName as the item that could not be found.
        If o2 Is Nothing Then
            ret = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Try
            Dim AryStr() As String
            Dim ChkStr As String
            Dim newStr As String
            ' A property name of "x", in any case, compares the object itself through ToString
            ' without lowercasing; the word match below ignores case anyway.
            If propertyName.ToLower <> "x" Then
                newStr = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Else
                newStr = o2.ToString
            End If
            ChkStr = _StrScore(9)

            ' A lone word gets a trailing comma; the empty entry this creates is dropped by the
            ' split below.
            If ChkStr.IndexOf(",") = -1 Then
                ChkStr = ChkStr & ","
            End If
            ' The expected value is a comma-separated list of words; empty entries are dropped.
            ' Each must appear as a space-separated word of the actual value, ignoring case. For
            ' example, "bold,red" passes against "red bold italic".
            AryStr = ChkStr.ToLower.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer = 0
            ' Splitting on single spaces turns runs of spaces into empty words, which never match
            ' because every expected word is non-empty.
            Dim AryNew() As String = newStr.Split(" ")
            For i = 0 To AryStr.Length - 1

                Dim isfind As Boolean = False
                For j As Integer = 0 To AryNew.Length - 1
                    If AryNew(j).ToString.ToLower = AryStr(i).ToString.ToLower Then
                        isfind = True
                        Exit For
                    End If
                Next
                ' The first missing word ends the check with a log line naming it, and later words
                ' are not examined.
                If Not isfind Then
                    ret = False
                    _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & propertyName & "屬性找不到" & AryStr(i))
                    Return ret
                End If
            Next
            ret = True
            _Log.WriteLine(num & objName & "設定正確")
            Return ret
        Catch ex As Exception
            ret = False
            _Log.WriteLine("error" & ex.Message)
            Return ret
        End Try
    End Function

    ''' <summary>
    ''' Runs two parameterized queries with the same arguments and compares one property of their
    ''' result sets. Only o2 is checked for Nothing.
    ''' </summary>
    Public Function Compare23(ByVal o1, ByVal o2) As Boolean
        Dim ret As Boolean = False
        If o2 Is Nothing Then
            ret = False
            _Log.WriteLine("error" & num & objName & "，因為找不到" & objSubName)
            Return False
        End If
        Dim rs1 As Object = Nothing, rs2 As Object = Nothing
        Try
            Dim AryStr() As String
            ' objSubName holds the parameter values in order, separated by commas, and the literal
            ' "null" becomes an empty string; "a,null" sets parameter 0 to "a" and parameter 1 to
            ' "".
            AryStr = objSubName.Split(",")
            For i = 0 To AryStr.Length - 1
                If AryStr(i) = "null" Then
                    o1.parameters(i).Value = ""
                    o2.parameters(i).Value = ""
                Else
                    o1.parameters(i).Value = AryStr(i)
                    o2.parameters(i).Value = AryStr(i)
                End If
            Next
            rs1 = o1.openrecordset
            rs2 = o2.openrecordset
            ' RecordCount counts only the rows reached so far, so the last row is reached first.
            If Not rs1.EOF Then rs1.MoveLast()
            If Not rs2.EOF Then rs2.MoveLast()
            ' Both values are compared as lowercased strings, so "True" and "true" match.
            Dim val1 As String = CallByName(rs1, propertyName, CallType.Get).ToString.ToLower
            Dim val2 As String = CallByName(rs2, propertyName, CallType.Get).ToString.ToLower
            If val1 = val2 Then
                ret = True
                _Log.WriteLine(num & objName & "設定正確")
            Else
                ret = False
                _Log.WriteLine("error" & num & objName & "設定錯誤，因為在" & val1 & "不等於" & val2)
            End If
            Return ret
        Catch ex As Exception
            ret = False
            _Log.WriteLine("error" & ex.Message)
            Return ret
        Finally
            ' Both recordsets are closed whether the comparison passed, failed or threw.
            If rs1 IsNot Nothing Then rs1.Close()
            If rs2 IsNot Nothing Then rs2.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes when the first object's value lies within plus or minus the tolerance of the
    ''' second's, bounds included; with tolerance 0.5 and val2 10, a val1 of 10.5 passes and 10.6
    ''' fails.
    ''' </summary>
    Public Function Compare11(ByVal o1, ByVal o2) As Boolean
        Dim ret As Boolean = False
' Jumping back here resets ret1 and reruns the whole check with freshly fetched objects.
Exitfun:
        Dim ret1 As Boolean = False
        Dim val1 As String = ""
        Dim val2 As String = ""

        Try
            ' A tolerance or property value that is not numeric throws and ends in the Catch
            ' block.
            Dim tolerance As Double = Convert.ToDouble(_StrScore(9))
            val1 = CallByName(o1, propertyName, CallType.Get).ToString.ToLower
            val2 = CallByName(o2, propertyName, CallType.Get).ToString.ToLower
            Dim obj2_minus As Double = Convert.ToDouble(val2) - tolerance
            Dim obj2_sum As Double = Convert.ToDouble(val2) + tolerance
            If Convert.ToDouble(val1.Trim) >= obj2_minus And Convert.ToDouble(val1.Trim) <= obj2_sum Then
                ret1 = True
                _Log.WriteLine(num & objType & "." & propertyName & "=" & val1 & " ; " & objType & "." & propertyName & "=" & val2)
            Else
                _Log.WriteLine("error" & num & objType & "." & propertyName & "=" & val1 & " ; " & "必須在" & obj2_minus & "及" & obj2_sum & "之間")
            End If


            ret = False
        Catch ex As Exception
            ' When the message reports the object as invalid or no longer set, both objects are
            ' fetched again through getObject and the check restarts; any other error is logged
            ' and returns False.
            If ex.Message.ToString.IndexOf("物件無效或已不再設定") > -1 Then
                o1 = getObject(1, 0)
                o2 = getObject(2, 0)
                ret = True
                GoTo Exitfun
            Else
                _Log.WriteLine(num & " error =>" & ex.Message)
            End If
            ret1 = False
        End Try
        Return ret1
    End Function
    Public Sub Close()
        ' Any exception in the shutdown is swallowed, and the steps after the failing one do not
        ' run.
        Try
            ' The database objects are closed and released before their Access instances close the
            ' current database and quit.
            _db1.Close()
            _db2.Close()
            If System.Runtime.InteropServices.Marshal.IsComObject(_db1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(_db1)
            If System.Runtime.InteropServices.Marshal.IsComObject(_db2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(_db2)
            _ac1.CloseCurrentDatabase()
            _ac2.CloseCurrentDatabase()
            ' acQuitSaveNone quits both instances without saving pending changes.
            _ac1.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
            _ac2.Quit(Microsoft.Office.Interop.Access.AcQuitOption.acQuitSaveNone)
            If System.Runtime.InteropServices.Marshal.IsComObject(_ac1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac1)
            _ac1 = Nothing

            If System.Runtime.InteropServices.Marshal.IsComObject(_ac2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(_ac2)
            _ac2 = Nothing

            ' Collecting and waiting for finalizers lets leftover COM references go, so the files
            ' are no longer held open when they are deleted below.
            GC.Collect()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Try
                ' Deletion errors are ignored, but an error on one file skips the files after it
                ' in the list.
                System.IO.File.Delete(_dAcdbPath & _dAcdbFile)
                For i = 0 To sFilecopy.Length - 1
                    System.IO.File.Delete(_sAcdbPath & "\" & sFilecopy(i))
                Next
            Catch ex As Exception

            End Try

        Catch ex As Exception
        End Try

    End Sub
End Class
