Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Fetches the current list of new entries from the _action endpoint, logs the raw reply, inserts
''' one FTVAN_DSTBao row per entry and then fills that row's detail columns according to its
''' loaiTBao value. _restClient must already point at the service before GetTBaoMoi is called.
''' </summary>
Public Class FTVAN_TBaoMoi
    Inherits FTVAN

    Sub New()
        ' Resource path that every GetTBaoMoi call on this instance requests.
        _action = "/tbao/tcuu/tcuutbaomoi"
    End Sub

    Public Function GetTBaoMoi() As FTVAN_Result
        Dim _request As New RestSharp.RestRequest With {
            .Method = RestSharp.Method.GET,
            .Resource = _action,
            .RequestFormat = RestSharp.DataFormat.Json
        }

        Dim _response As RestSharp.RestResponse = _restClient.Execute(_request)

        ' The raw body is logged through FTVAN_DSTBao_LogGet before any parsing, so malformed or
        ' error replies are recorded too. Single quotes are doubled to keep the N'...' literal
        ' intact.
        Dim rs = Funtion.retString(_response.Content)
        Dim sql = "exec FTVAN_DSTBao_LogGet N'" & rs.Replace("'", "''") & "'"
        ConnectSQL_SR.setData(sql, strCn_NORVARIA, True, 0)
        ' TryCast gives Nothing when the body parses to something other than a JSON object, such
        ' as an array. That case is reported as an invalid format, with the raw text attached.
        Dim jsonObj = TryCast(JsonConvert.DeserializeObject(rs), JObject)
        If jsonObj Is Nothing Then Return New FTVAN_Result(False, "Return invalid format", rs)
        ' A top-level "message" key is treated as a service error, and its text becomes the
        ' failure message.
        If (jsonObj.GetValue("message") IsNot Nothing) = True Then
            Return New FTVAN_Result(False, jsonObj.GetValue("message").ToString, "")
        End If


        If (jsonObj.GetValue("dsachTBaoMoi") Is Nothing) Then
            Return New FTVAN_Result(False, "Return invalid format", "")
        End If

        'Loop 'dsachTBaoMoi' and store to db
        Dim arrData As JArray = jsonObj.GetValue("dsachTBaoMoi").Value(Of JArray)()
        Dim mst As String = ""
        Dim TpTBao As String = ""
        Dim tenTbao As String = ""
        Dim ngayTtaoTbao As String = ""

        ' Each entry is handled in its own Try, so a bad entry is logged and skipped while the
        ' others are still stored. The function still returns OK afterwards.
        For Idx As Short = 0 To arrData.Count - 1
            Try
                Dim item As JToken = arrData(Idx)
                mst = item("mst").ToString
                TpTBao = item("loaiTBao").ToString
                tenTbao = item("tenTBao").ToString
                ngayTtaoTbao = Format(item("ngayTaoTBao"), "yyyy-MM-dd HH:mm:ss")

                Dim sql_Insert As String = "exec FTVAN_DSTBao_Ins '" & SafeSqlStr(mst, True) & "', '" & SafeSqlStr(TpTBao, True) & "','" & SafeSqlStr(ngayTtaoTbao, True) & "'"
                ' The procedure must return a first row with an ID column. That ID keys the later
                ' UPDATE in Save_TB_1 or Save_TB_4. The table name "tbao" & Idx only labels the
                ' per-entry result set.
                Dim dt_Insert As DataTable = ConnectSQL_SR.getDataDs(sql_Insert, "tbao" & Idx, strCn_NORVARIA).Tables(0)
                Dim id As Integer = dt_Insert.Rows(0).Item("ID")

                Dim ndungTBao As JToken = item("ndungTBao")

                ' Only types "1" and "4" get detail columns. Any other type keeps just the values
                ' written by FTVAN_DSTBao_Ins.
                If TpTBao = "1" Then
                    '1.Van ban
                    Save_TB_1(id, ndungTBao)
                ElseIf TpTBao = "4" Then
                    '4.TBao tu choi
                    Save_TB_4(id, ndungTBao)

                End If

            Catch ex As Exception
                Util.WriteLogs(False, "GetTBaoMoi/Store Item", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            End Try

        Next

        Return New FTVAN_Result(True, "OK", "")
    End Function
    ''' <summary>
    ''' Reads every field straight from ndungTBao. A missing key makes the Json.NET indexer return
    ''' Nothing, and ToString then throws. GetTBaoMoi's per-entry Catch logs that, and the row keeps
    ''' only its inserted values.
    ''' </summary>
    Private Sub Save_TB_1(id As Integer, ndungTBao As JToken)
        Dim sql As String = ""
        sql = "update FTVAN_DSTBao Set "
        sql = sql & "     maGDichTNDLieu ='" & SafeSqlStr(ndungTBao("maGDichTNDLieu").ToString, True) & "' "
        sql = sql & "     ,mauTBao=N'" & SafeSqlStr(ndungTBao("mauTBao").ToString, True) & "' "
        sql = sql & "     ,ngayTBao ='" & SafeSqlStr(Format(ndungTBao("ngayTBao"), "yyyy-MM-dd HH:mm:ss"), True) & "' "
        sql = sql & "     ,soTBao='" & SafeSqlStr(ndungTBao("soTBao").ToString, True) & "' "
        sql = sql & "     ,maGDichDTu ='" & SafeSqlStr(ndungTBao("maGDichDTu").ToString, True) & "' "
        sql = sql & "     ,maGDichTChieu ='" & SafeSqlStr(ndungTBao("maGDichTChieu").ToString, True) & "' "
        sql = sql & " where id=" & id

        ConnectSQL_SR.setData(sql, strCn_NORVARIA, True, 0)

        ' The base64XML payload goes through a separate procedure keyed by the same row id, after
        ' the column update.
        Dim sql_Insert As String = "exec FTVAN_TBao_Base64_Ins '" & id & "', '" & SafeSqlStr(ndungTBao("base64XML").ToString, True) & "'"
        ConnectSQL_SR.setData(sql_Insert, strCn_NORVARIA, True, 0)
    End Sub

    ''' <summary>
    ''' For type 4 the fields sit under the nested tbaoTNhanDTu object. The exception is
    ''' maGDichTNDLieu, which is read from ndungTBao itself.
    ''' </summary>
    Private Sub Save_TB_4(id As Integer, ndungTBao As JToken)
        Dim tbaoTNhanDTu As JToken = ndungTBao("tbaoTNhanDTu")
        Dim arrData As JArray = tbaoTNhanDTu("dsachLoiTNhanDTu").Value(Of JArray)()
        Dim dsLoi As String = ""
        ' Joins the error entries as "maLoi- mtaLoi" with "|-|" between them. For example,
        ' (E1,"a") and (E2,"b") give "E1- a|-|E2- b". An empty array leaves an empty string.
        For i As Short = 0 To arrData.Count - 1
            Dim arrItem As JToken = arrData(i)
            dsLoi = dsLoi & arrItem("maLoi").ToString & "- " & arrItem("mtaLoi").ToString
            If (i < arrData.Count - 1) Then dsLoi = dsLoi & "|-|"
        Next i


        Dim sql As String = ""
        sql = "update FTVAN_DSTBao Set "
        sql = sql & "     maGDichTNDLieu ='" & SafeSqlStr(ndungTBao("maGDichTNDLieu").ToString, True) & "' "
        sql = sql & "     ,mauTBao=N'" & SafeSqlStr(tbaoTNhanDTu("mauTBao").ToString, True) & "' "
        sql = sql & "     ,ngayTBao ='" & SafeSqlStr(Format(tbaoTNhanDTu("ngayTBao"), "yyyy-MM-dd HH:mm:ss"), True) & "' "
        sql = sql & "     ,soTBao='" & SafeSqlStr(tbaoTNhanDTu("soTBao").ToString, True) & "' "
        sql = sql & "     ,thopTNhan ='" & SafeSqlStr(tbaoTNhanDTu("thopTNhan").ToString, True) & "' "
        sql = sql & "     ,ngayNhan ='" & SafeSqlStr(Format(tbaoTNhanDTu("ngayNhan"), "yyyy-MM-dd HH:mm:ss"), True) & "' "

        ' The N prefix keeps the Unicode error descriptions intact in the column.
        sql = sql & "     ,dsachLoiTNhanDTu =N'" & SafeSqlStr(dsLoi, True) & "' "
        sql = sql & " where id=" & id
        ConnectSQL_SR.setData(sql, strCn_NORVARIA, True, 0)
    End Sub

End Class
