' Resolves one object of an Access database and returns it, or one part of it. The object is
' picked by the shared members objType, objName, objSub and objSubName, and is looked up in one of
' two database/application pairs chosen by sType. objType picks the kind of object: table, query,
' querydef, form, report, relation, recordset, module, macro or import/export specification.
' objSub then picks which part to return, and objSubName gives that part's name or position. Forms
' and reports are opened through the Access application before they are read. Any exception is
' logged with num and makes the result Nothing.
Imports Microsoft.Office.Interop
Imports System.IO

Partial Public Class CSFACCESS2013

    ''' <summary>
    ''' An objType with no branch below, or an objSub with no matching Case, leaves returnV at
    ''' Nothing, so the caller gets Nothing.
    ''' </summary>
    Public Function getObject(ByVal sType As Integer, Optional ByVal cell As Integer = 0) As Object
        Dim db As Access.Dao.Database
        Dim ac As Access.Application
        Dim returnV As Object = Nothing
        ' Any sType other than 1 or 2 leaves db and ac unset, so a branch that uses them throws
        ' into the Catch.
        If sType = 1 Then
            db = _db1
            ac = _ac1
        ElseIf sType = 2 Then
            db = _db2
            ac = _ac2
        End If
        Dim ObjReturn As Object = Nothing

        Try
            If objType = 1 Then '#Table
                ObjReturn = db.TableDefs(objName)
                Select Case objSub
                    Case "X"
                        returnV = ObjReturn
                    Case "field"
                        returnV = ObjReturn.fields(objSubName)
                    Case "fields"
                        returnV = ObjReturn.fields
                    Case "fields_count"
                        ' objSubName is read as a zero-based position, so "0" gives the first
                        ' field. Text that is not numeric makes Convert.ToInt32 throw, and the
                        ' call returns Nothing.
                        returnV = ObjReturn.fields(Convert.ToInt32(objSubName))
                    Case "index"
                        returnV = ObjReturn.indexes(objSubName)
                    Case Else
                        ' Compound keys are paired by position. objSub "index,field" with
                        ' objSubName "PK,ID" returns field ID of index PK. Any other compound pair
                        ' leaves Nothing.
                        If objSub.IndexOf(",") > -1 Then
                            Dim subAr As String() = objSub.Split(",")
                            Dim subArName As String() = objSubName.Split(",")
                            If subAr(0) = "index" Then
                                Dim tempObject As Object = Nothing
                                tempObject = ObjReturn.indexes(subArName(0))
                                If subAr(1) = "field" Then
                                    returnV = tempObject.fields(subArName(1))
                                End If
                            End If
                        End If
                End Select
            ElseIf objType = 2 Then '#Query
                ' This is a substring test on the lowercased name. Any objName containing "select"
                ' is opened unchanged as SQL text, and every other name is wrapped in "select *
                ' from".
                If objName.ToLower.IndexOf("select") > -1 Then
                    ObjReturn = db.OpenRecordset(objName)
                Else
                    ObjReturn = db.OpenRecordset("select * from " & objName)
                End If
                Select Case objSub
                    Case "field"
                        returnV = ObjReturn.fields(objSubName)
                    Case "fields_count"
                        returnV = ObjReturn.fields(Convert.ToInt32(objSubName))
                    Case "fields"
                        returnV = ObjReturn.fields
                    Case "recordset"
                        ' MoveLast then MoveFirst fills the DAO recordset so RecordCount covers
                        ' every row, and leaves the cursor on the first record. On an empty
                        ' recordset MoveLast raises an error, and the call returns Nothing.
                        returnV = ObjReturn.openrecordset
                        returnV.movelast()
                        returnV.movefirst()
                    Case Else
                        returnV = ObjReturn
                End Select
            ElseIf objType = 3 Then '#SQL
                ObjReturn = db.QueryDefs(objName)
                Select Case objSub
                    Case "field"
                        returnV = ObjReturn.fields(objSubName)
                    Case "fields_count"
                        returnV = ObjReturn.fields(Convert.ToInt32(objSubName))
                    Case "fields"
                        returnV = ObjReturn.fields
                    Case "parameter"
                        returnV = ObjReturn.parameters(Convert.ToInt32(objSubName))
                    Case Else
                        returnV = ObjReturn
                End Select

            ElseIf objType = 4 Then '#Form
                ' The Forms collection holds only open forms, so the form must be opened, here in
                ' Design view, before it can be looked up by name.
                ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign)
                ObjReturn = ac.Forms(objName)

                Select Case objSub
                    Case "section"
                        returnV = ObjReturn.Section(Convert.ToInt32(objSubName))
                    Case "cancel_section"
                        returnV = ObjReturn
                    Case "X"
                        returnV = ObjReturn
                    Case Else
                        returnV = Me.getControl(ObjReturn)
                End Select
            ElseIf objType = 5 Then '#Report
                ac.DoCmd.OpenReport(objName, Access.AcView.acViewDesign)
                ObjReturn = ac.Reports(objName)

                Select Case objSub
                    Case "X"
                        returnV = ObjReturn
                    Case "grouplevel"
                        returnV = ObjReturn.GroupLevel(Convert.ToInt32(objSubName))
                    Case "section"
                        returnV = ObjReturn.Section(Convert.ToInt32(objSubName))
                    Case "printer"
                        returnV = ObjReturn.Printer
                    Case Else
                        ' For compare "25", objSub "type,name" is split at its commas. objSubName
                        ' is split only at its first comma, so "a,b,c" passes "a" and "b,c" to
                        ' getControl_part.
                        If compare = "25" Then
                            Dim tmobjType As String = Me.getControlType(objSub.Split(",")(0))
                            returnV = Me.getControl_part(ObjReturn, tmobjType, objSub.Split(",")(1), objSubName.Split(",")(0), objSubName.Substring(objSubName.IndexOf(",") + 1))
                        Else
                            returnV = Me.getControl(ObjReturn)
                        End If
                End Select

            ElseIf objType = 7 Then '#Relation
                ' An objName that parses as an integer indexes Relations by position. Any other
                ' value indexes it by name. The parsed number itself is discarded.
                If Integer.TryParse(objName, New Integer) Then
                    ObjReturn = db.Relations(Convert.ToInt32(objName))
                Else
                    ObjReturn = db.Relations(objName)
                End If

                Select Case objSub
                    Case "X"
                        returnV = ObjReturn
                    Case "fields_count"
                        returnV = ObjReturn.fields(Convert.ToInt32(objSubName))
                End Select
            ElseIf objType = 8 Then '#Recordset
                ObjReturn = db.OpenRecordset(objName)
                Select Case objSub
                    Case "X"
                        returnV = ObjReturn
                End Select
            ElseIf objType = 9 Then '#Modules
                ' The form is opened from objName, but the module is opened and indexed from
                ' objSub.
                ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign)
                ac.DoCmd.OpenModule(objSub)
                returnV = ac.Modules(objSub)(1, 100)
            ElseIf objType = 10 Then '#DAO.Recordset
                ' This branch acts only when objName contains "select". Otherwise returnV stays
                ' Nothing.
                If objName.ToLower.IndexOf("select") > -1 Then
                    Dim rs As Object = db.OpenRecordset(objName)
                    If objSub = "recordset" Then
                        returnV = rs
                    Else
                        If rs.Recordcount > 0 Then
                            ' Reads field objSub of the current first record, treats its Value as
                            ' exposing Fields, and returns the field at position objSubName.
                            ObjReturn = rs(objSub).Value.Fields(Convert.ToInt32(objSubName))
                            returnV = ObjReturn
                        Else
                            returnV = Nothing
                        End If
                    End If

                End If
            ElseIf objType = 11 Then '#ImportExportSpecification
                ' objName is used as a numeric position, not a name.
                returnV = ac.CurrentProject.ImportExportSpecifications(Convert.ToInt32(objName))
            ElseIf objType = 12 Then '#Form
                ' is_modal is reset first so it holds False if a later step throws before Modal is
                ' read.
                is_modal = False
                ac.DoCmd.OpenForm(objName, Access.AcFormView.acDesign)
                ac.Forms(objName).PopUp = True
                is_modal = ac.Forms(objName).Modal
                ac.Forms(objName).Modal = False
                ' The Design-view changes to PopUp and Modal are saved on close, so the reopen in
                ' Form view uses them. The original Modal value stays in is_modal.
                ac.DoCmd.Close(Access.AcObjectType.acForm, objName, Access.AcCloseSave.acSaveYes)
                ac.DoCmd.OpenForm(objName)
                ObjReturn = ac.Forms(objName)

                Select Case objSub
                    Case "區段"
                        returnV = ObjReturn.Section(Convert.ToInt32(objSubName))
                    Case "X"
                        returnV = ObjReturn
                    Case Else
                        returnV = Me.getControl(ObjReturn)
                End Select
            ElseIf objType = 13 Then '#Form
                ' This opens the form in its default view without the Design-view changes of
                ' objType 12. It takes the same keys, plus "取消區段".
                ac.DoCmd.OpenForm(objName)
                ObjReturn = ac.Forms(objName)

                Select Case objSub
                    Case "區段"
                        returnV = ObjReturn.Section(Convert.ToInt32(objSubName))
                    Case "取消區段"
                        returnV = ObjReturn
                    Case "X"
                        returnV = ObjReturn
                    Case Else
                        returnV = Me.getControl(ObjReturn)
                End Select
            ElseIf objType = 14 Then '#Macro
                ' Returns the entry from CurrentProject.AllMacros, not an opened macro.
                returnV = ac.CurrentProject.AllMacros(objName)
            ElseIf objType = 15 Then '#Module
                ' Modules only holds open modules, so OpenModule must run before the lookup. Type
                ' 16 does the same, then indexes the module with (1, 100).
                ac.DoCmd.OpenModule(objName)
                returnV = ac.Modules(objName)
            ElseIf objType = 16 Then '#Module
                ac.DoCmd.OpenModule(objName)
                returnV = ac.Modules(objName)(1, 100)
            End If

            getObject = returnV
        Catch ex As Exception
            ' Only the message is kept. Callers see a failure only as a Nothing result.
            _Log.WriteLine(num & " error =>" & ex.Message)
            getObject = Nothing
        End Try

    End Function

End Class
