' Shared helpers for the grading code. They decode an answer file with a one-byte XOR key, look up
' localized message and item text in XML tables picked by the current culture's LCID, and add or
' update rows of a result DataTable. They also walk a comma-separated member path over COM objects
' for CSFEXCEL2013.getObject and append exception details to a log file. Every text lookup goes
' through get_xml_datatable. The instance fields hold per-user and path settings that none of
' these shared methods read.
Imports System.IO
Imports System.Text
Class utility
    ''' <summary>
    ''' The log file name that WriteErrorLog appends to, relative to the application's startup
    ''' folder.
    ''' </summary>
    Public Shared log_DebugLog As String = "wolog.log"
    Public CurrentUserID As String
    Public CurrentUserName As String
    Public AppPath As String = ""
    Public AnsFilePath As String = ""
    Public AnsPath As String
    Public Shared IsSingleScore As String
    Public saveMode As String

    Public Shared Function GetTotalLines(ByVal tmpAns As String) As Integer
        Dim sr As New StreamReader(tmpAns)
        Dim s As String
        Dim totalLines As Integer
        ' Every ReadLine call is counted, including the last one that returns Nothing, so a file
        ' of two lines gives 3.
        Do
            s = sr.ReadLine
            totalLines += 1
        Loop Until s Is Nothing
        sr.Close()
        Return totalLines
    End Function

    Public Shared Function DecodeAnswer(ByVal src As String, ByVal tag As String) As String
        Dim fiSrc As New FileInfo(src)
        Dim fiPath = fiSrc.DirectoryName

        Dim btRead As Byte
        Dim btWrite As Byte
        Dim btRndKey As Byte

        ' If an older target file cannot be deleted, the last four characters of tag are replaced
        ' with a random number from 0001 to 0999. For example, "ans.tmp" becomes "ans0042".
        ' String.Replace swaps every occurrence of those four characters, not only the trailing
        ' one.
        Try
            If File.Exists(tag) Then
                File.Delete(tag)
            End If
        Catch ex As Exception
            Dim r As New Random
            tag = tag.Replace(tag.Substring(tag.Length - 4), r.Next(1, 1000).ToString("0000"))
        End Try


        Dim filectl As New FileStream(src, FileMode.Open, FileAccess.Read)
        Dim brRead As New BinaryReader(filectl)
        Dim brWrite As BinaryWriter = Nothing
        Try
            ' CreateNew throws if the target still exists, so the delete or rename above must come
            ' first.
            Dim filech As New FileStream(tag, FileMode.CreateNew)
            brWrite = New BinaryWriter(filech)

            brRead.BaseStream.Position = 0
            ' src must hold at least two bytes, or ReadByte throws here to the caller.
            btRead = brRead.ReadByte()
            ' The second byte is the key and is not written out, so the decoded file is one byte
            ' shorter than src. The first byte is XORed with it like every later byte.
            btRndKey = brRead.ReadByte()

            brWrite.Write(btRead Xor btRndKey)

            ' Only EndOfStreamException ends this loop. Finally closes both reader and writer, and
            ' with them the streams, also when the target cannot be created or src is too short.
            Try
                Do While True
                    btWrite = brRead.ReadByte()
                    btRead = btWrite Xor btRndKey
                    brWrite.Write(btRead)
                Loop
            Catch ex As EndOfStreamException
            End Try
        Finally
            brRead.Close()
            If brWrite IsNot Nothing Then brWrite.Close()
        End Try
        Return tag

    End Function

    Public Shared Function get_files(ByVal ans As String) As String
        Dim a As New BELVIFEN_rsa.anw
        a.SrcFile = ans
        Return a.files
    End Function

    Public Shared Function get_ans(ByVal ans As String) As String
        Dim a As New BELVIFEN_rsa.anw
        a.SrcFile = ans
        Return a.files
    End Function

    Public Shared Function get_err_txt(ByVal id As Integer, ByVal replace_str As String) As String
        Dim str As String = ""
        Dim lang As String = System.Globalization.CultureInfo.CurrentCulture.LCID.ToString

        Dim dt As DataTable
        ' The LCID picks the column: 1028 reads txt_tw, 1033 reads txt_eng, and any other culture
        ' reads txt_cn. An unknown id or a missing table gives an empty string.
        dt = get_xml_datatable("txt_err")
        If dt IsNot Nothing Then
            Dim dr As DataRow() = dt.Select("id='" & id & "'")
            If dr.Length > 0 Then
                If lang = "1028" Then
                    str = dr(0).Item("txt_tw").ToString
                ElseIf lang = "1033" Then
                    str = dr(0).Item("txt_eng").ToString
                Else
                    str = dr(0).Item("txt_cn").ToString
                End If

                str = str.Replace("<1>", replace_str)

            End If

        End If

        Return str
    End Function

    Public Shared Function get_err_txt(ByVal id As Integer, ByVal replace_str As List(Of String)) As String
        Dim str As String = ""
        Dim lang As String = System.Globalization.CultureInfo.CurrentCulture.LCID.ToString

        Dim dt As DataTable
        dt = get_xml_datatable("txt_err")
        If dt IsNot Nothing Then
            Dim dr As DataRow() = dt.Select("id='" & id & "'")
            If dr.Length > 0 Then
                If lang = "1028" Then
                    str = dr(0).Item("txt_tw").ToString
                ElseIf lang = "1033" Then
                    str = dr(0).Item("txt_eng").ToString
                Else
                    str = dr(0).Item("txt_cn").ToString
                End If

                ' Placeholders here count from zero, so replace_str(0) fills "<0>" and
                ' replace_str(1) fills "<1>". The single-string overload fills only "<1>".
                For i As Integer = 0 To replace_str.Count - 1
                    str = str.Replace("<" & i & ">", replace_str(i))
                Next

            End If

        End If

        Return str
    End Function
    Public Shared Function get_err_txt(ByVal id As Integer) As String
        Dim str As String = ""
        Dim lang As String = System.Globalization.CultureInfo.CurrentCulture.LCID.ToString

        Dim dt As DataTable
        dt = get_xml_datatable("txt_err")
        If dt IsNot Nothing Then
            Dim dr As DataRow() = dt.Select("id='" & id & "'")
            If dr.Length > 0 Then
                If lang = "1028" Then
                    str = dr(0).Item("txt_tw").ToString
                ElseIf lang = "1033" Then
                    str = dr(0).Item("txt_eng").ToString
                Else
                    str = dr(0).Item("txt_cn").ToString
                End If

            End If

        End If

        Return str
    End Function
    Public Shared Function get_xml_datatable(ByVal xml_file_name As String) As DataTable

        Dim ds As DataSet
        Dim dt0 As DataTable
        dt0 = Nothing
        ds = New DataSet
        ' The file is read relative to the current directory, and ReadXml throws to the caller if
        ' it is missing. If no table in the file has the same name as the file, Nothing is
        ' returned and the callers fall back to an empty string.
        ds.ReadXml(xml_file_name & ".xml", XmlReadMode.Auto)
        For Each tmpDT0 As DataTable In ds.Tables
            If tmpDT0.TableName = xml_file_name Then
                dt0 = tmpDT0
                Exit For
            End If
        Next
        Return dt0
    End Function

    Public Shared Function set_data(ByVal body As String, ByVal result As String, ByVal id As Integer, ByVal append As Boolean, ByVal dt As DataTable) As Integer
        If dt IsNot Nothing Then
            If append = True Then
                ' The new id is one above the largest id. For an empty table Compute gives DBNull,
                ' the conversion throws, and the first row gets id 1. With ids 1, 2 and 5 the new
                ' row gets 6.
                Dim maxid As Integer = 0
                Try
                    maxid = Convert.ToInt32(dt.Compute("max(id)", "")) + 1
                Catch ex As Exception
                    maxid = 1
                End Try

                Dim dr As DataRow = dt.NewRow
                dr("id") = maxid
                dr("項目") = body
                dr("結果") = result
                dt.Rows.Add(dr)
                '將data放回datagridview  End
                Return maxid

            Else

                ' Update mode changes only the 結果 column of the first row with this id and always
                ' returns -1. An id that is not found changes nothing. When dt is Nothing, the
                ' function returns the Integer default 0.
                Dim dr As DataRow() = dt.Select("id=" & id)
                If dr.Length > 0 Then
                    dr(0).Item("結果") = result '更新已存在的data
                End If
                Return -1
            End If
        Else

        End If
    End Function


    Public Shared Function get_txt(ByVal id As Integer, ByVal replace_str As String) As String
        Dim str As String = ""
        Dim lang As String = System.Globalization.CultureInfo.CurrentCulture.LCID.ToString

        Dim dt As DataTable
        dt = get_xml_datatable("txt_data")
        If dt IsNot Nothing Then
            Dim dr As DataRow() = dt.Select("id='" & id & "'")
            If dr.Length > 0 Then
                If lang = "1028" Then
                    str = dr(0).Item("txt_tw").ToString
                ElseIf lang = "1033" Then
                    str = dr(0).Item("txt_eng").ToString
                Else
                    str = dr(0).Item("txt_cn").ToString
                End If
                str = str.Replace("<1>", replace_str)
            End If

        End If

        Return str
    End Function

    Public Shared Function get_obj_attribute_txt(ByVal xml_file_name As String, ByVal str As String, ByVal e_type As Integer) As String
        Dim oStr As String = ""
        Dim lang As String = System.Globalization.CultureInfo.CurrentCulture.LCID.ToString

        Dim dt As DataTable
        dt = get_xml_datatable(xml_file_name)
        If dt IsNot Nothing Then
            ' Single quotes in str are doubled so the value stays one literal in the Select
            ' filter.
            Dim dr As DataRow() = dt.Select("item_eng='" & Replace(str, "'", "''") & "'")
            If dr.Length > 0 Then
                ' Unlike the error text lookups, 2052 is matched explicitly here. 1033 returns str
                ' itself, and any other LCID returns an empty string.
                If lang = "1028" Then
                    oStr = dr(0).Item("item_tw").ToString
                ElseIf lang = "2052" Then
                    oStr = dr(0).Item("item_cn").ToString
                ElseIf lang = "1033" Then
                    oStr = str
                End If
            End If
        End If
        Return oStr
    End Function
    ''' <summary>
    ''' Reads parts(start) onward from obj step by step, a number as an item and a name as a
    ''' member, and stops at Nothing. For example, "shape,TextFrame,TextRange" from 1 reads
    ''' obj.TextFrame.TextRange.
    ''' </summary>
    Public Shared Function get_path_obj(ByVal obj As Object, ByVal parts() As String, ByVal start As Integer) As Object
        ' start is the count of leading parts the caller has already used, such as the kind and
        ' alternative text of "shape,alt". If start is not below parts.Length, obj comes back
        ' unchanged.
        For i As Integer = start To parts.Length - 1
            If obj Is Nothing Then
                Exit For
            ElseIf IsNumeric(parts(i)) Then
                ' A numeric part goes through the object's default member, so "SeriesCollection,1"
                ' reads SeriesCollection(1).
                obj = obj(Convert.ToInt32(parts(i)))
            Else
                obj = CallByName(obj, parts(i), CallType.Get)
            End If
        Next
        Return obj
    End Function

    Public Shared Sub WriteErrorLog(ByVal tmpEX As Exception)
        Dim strPath As String = log_DebugLog
        Dim objWrite As StreamWriter = Nothing
        ' The writer appends, so entries from earlier runs are kept. It uses the system's default
        ' ANSI encoding. Only the date is written, not the time.
        objWrite = New StreamWriter(System.Windows.Forms.Application.StartupPath & "\" & strPath, True, System.Text.Encoding.Default)
        objWrite.WriteLine("訊息日期:" & DateTime.Today.ToString("yyyy/MM/dd"))
        objWrite.WriteLine("錯誤訊息:" & tmpEX.Message.ToString())
        objWrite.WriteLine("錯誤物件:" & tmpEX.Source.ToString())
        objWrite.WriteLine("錯誤類型:" & tmpEX.GetType().ToString())
        objWrite.WriteLine("進階錯誤訊息:")
        objWrite.WriteLine(tmpEX.StackTrace.ToString())
        objWrite.WriteLine("")
        objWrite.Close()
    End Sub
End Class
