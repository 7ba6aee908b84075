' Builds a tax-authority message around a base64 invoice, signs it when needed, posts it as JSON,
' and stores the authority code that a later lookup returns. PostTCT fills the shared template
' `_frmXmlTDiep` and embeds the decoded invoice under DLieu. For message type 206 it signs the
' message with the supplied token and saves a copy locally. It then checks the per-MST posting
' config before calling the REST endpoint. WSDL_TVANTracuuMTDiep queries by message code and then
' calls UpdateMCQTtoBill when a code is found, or UpdateMCQT_Erlog when none is. The SQL helpers
' build EXEC strings from values whose quotes SqlLiteral doubles.
Imports System.Net
Imports System.Xml
Imports GarlaRen.Util
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

Partial Module norsavanApplicationFunction

#Region "File XML"
    ''' <summary>
    ''' Returns True when the post gets HTTP 200. It also returns True, with errMessage filled, when
    ''' config blocks posting for this MST. So callers must read errMessage to tell those two cases
    ''' apart.
    ''' </summary>
    Public Function PostTCT(ByVal oid As String,
                            ByVal invccode As String,
                            ByVal sampleID As String,
                            ByVal invcSign As String,
                            ByVal merchantID As String,
                            ByVal BaseLink As String,
                            ByVal actTVAN_postHDDT As String,
                            ByVal xmlTDiepBase64 As String,
                            ByVal mTDiepVAN As String,
                            ByVal winSectionID As String,
                            ByVal MST As String,
                            ByVal PBan As String,
                            ByVal SLuong As Integer,
                            ByVal MLTDiep As String,
                            ByVal TNNT As String,
                            ByVal GVAN As String,
                            ByVal TVAN As String,
                            Optional ByRef errMessage As String = "",
                            Optional ByVal _signerToken As SignTokenEx = Nothing) As Boolean
        Dim actTVAN_sendTCT As String = ""
        Dim invoiceXmlNewDOC As String = ""
        ' The "V" prefix is added only if the code has no "V" anywhere. For example "123" becomes
        ' "V123", while "X1V" stays unchanged.
        Dim mTDiep As String = IIf(mTDiepVAN.Contains("V"), mTDiepVAN, "V" & mTDiepVAN)
        Try
            ' In VB a Nothing string compares equal to "", so a Nothing argument also takes the
            ' failure branch below.
            If xmlTDiepBase64 <> "" Then
                Dim xmlTemp As New XmlDocument,
                    InvoiceXmlModel As New XmlDocument With {.PreserveWhitespace = True}
                ' Whitespace is kept exactly as loaded (the invoice too, or its seller signature no
                ' longer verifies), because the 206 signature is computed over this document and the
                ' posted text must match it.
                xmlTemp.PreserveWhitespace = True
                ' The template's header nodes are filled by sysSetInnerTextOfXMLnode, which skips
                ' any node that is missing, so a template without them loads without error.
                xmlTemp.LoadXml(_frmXmlTDiep)

                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/PBan"), PBan)
                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/MLTDiep"), MLTDiep)
                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/MTDTChieu"), "")
                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/MST"), MST)
                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/SLuong"), SLuong.ToString)

                ' A decoded value that is not well-formed XML throws here and is reported by the
                ' outer Catch.
                InvoiceXmlModel.LoadXml(DecodeBase64(xmlTDiepBase64))
                Dim ocontent As System.Xml.XmlElement = xmlTemp.SelectSingleNode("//TDiep/DLieu")
                Dim newid As String = "td-dlhd-mtt"
                ' Without a DLieu element the invoice is never embedded and no element carries the
                ' Id that SignXmlContent is later told to reference.
                If Not ocontent Is Nothing Then
                    ' RemoveAll clears both children and attributes, so the Id has to be set after
                    ' it.
                    ocontent.RemoveAll()
                    ocontent.SetAttribute("Id", newid)
                    ocontent.AppendChild(xmlTemp.ImportNode(InvoiceXmlModel.DocumentElement, True))
                End If
                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/MTDiep"), mTDiep)
                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/MNGui"), TVAN)
                sysSetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/TTChung/MNNhan"), "TCT")
                ' This holds the unsigned text. It is replaced by the signed text only on the 206
                ' path; every other message type posts it unsigned.
                invoiceXmlNewDOC = xmlTemp.InnerXml

                Dim pathfile As String = ""
                If MLTDiep = "206" Then
                    If _signerToken Is Nothing Then
                        errMessage = "_signerToken Nothing"
                        Return False
                    End If
                    ' CKSNNT is the node the signature is written into, so it is appended at the
                    ' end of TDiep when the template lacks it.
                    If xmlTemp.SelectSingleNode("//TDiep/CKSNNT") Is Nothing Then
                        Dim cksnntNode As XmlElement = xmlTemp.CreateElement("CKSNNT") 'e_inv:ChuKySoNNhanThue
                        xmlTemp.SelectSingleNode("//TDiep").AppendChild(cksnntNode)
                    End If
                    ' The last two paths name the target node and the signed DLieu node. newid
                    ' must equal the Id attribute set on DLieu above.
                    Dim oxmlSign As XmlDocument = _signerToken.SignXmlContent(xmlTemp, _signerToken.dateNow, "//TDiep/CKSNNT", "//TDiep/DLieu", newid, False)
                    If oxmlSign Is Nothing Then
                        errMessage = "HĐ M.tính tiền >> Sign TDiep by NNT>>FAIL" & _signerToken.message
                        Return False
                    End If
                    invoiceXmlNewDOC = oxmlSign.InnerXml
                    ' A failure to write the local copy is swallowed, so it never stops the post.
                    ' pathfile stays "" unless the combine and directory steps succeed.
                    Try
                        Dim localPath As String = System.IO.Path.Combine(Application.StartupPath, "temp", merchantID, "test-post-tct")
                        IO.Directory.CreateDirectory(localPath)

                        pathfile = System.IO.Path.Combine(localPath, CreateSlug(MLTDiep & "-" & oid, "-", 32) & "signed.xml")
                        IO.File.WriteAllText(pathfile, invoiceXmlNewDOC)
                    Catch ex As Exception
                    End Try
                End If


                ' Blocked posting counts as success: the method returns True and errMessage
                ' reports the saved file path, which is empty for non-206 messages.
                If Not New TVANTranfer().AllowPostToTCT(MST) Then
                    errMessage = "NO PostToTCT By Config >>" & MST & ">>FileData: " & pathfile
                    Return True
                End If

                ' Invoice label "KHMSHDon/KHHDon - SHĐ:SHDon", read from the embedded invoice; a
                ' missing node contributes "". For example, values 1, C23TAA and 15 give "1/C23TAA
                ' - SHĐ:15".
                Dim invSign As String = sysRetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/KHMSHDon")) & "/" &
                        sysRetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/KHHDon")) & " - SHĐ:" &
                        sysRetInnerTextOfXMLnode(xmlTemp.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/SHDon"))
                ' xmlContent carries the signed text for 206 and the unsigned text otherwise.
                ' MTDiepVAN carries the V-prefixed code.
                Dim objData As New PostDataStruct With {
                    .xmlContent = invoiceXmlNewDOC,
                    .MLTDiep = MLTDiep,
                    .OID = oid,
                    .TNNT = TNNT,
                    .MTDiepVAN = mTDiep,
                    .MTCGPhap = GVAN,
                    .DGiai = "Hóa đơn chờ cấp mã CQT",
                    .MSo = invSign,
                    .SVRSite = winSectionID}
                Dim jsonData As String = JsonConvert.SerializeObject(objData)
                Try
                    Dim client = New RestClient(BaseLink),
                        request = New RestRequest(actTVAN_postHDDT, Method.POST)
                    request.AddJsonBody(jsonData)
                    Dim iResponse = client.Execute(request)
                    ' Only status 200 counts as success; any other code, 2xx included, fails. The
                    ' body becomes errMessage, or the numeric status when the body is blank.
                    If iResponse.StatusCode <> HttpStatusCode.OK Then
                        errMessage = iResponse.Content
                        If String.IsNullOrWhiteSpace(errMessage) Then
                            errMessage = "iResponse.Content>>Empty | iResponse.StatusCode>>" & CInt(iResponse.StatusCode)
                        End If
                        Return False
                    End If
                Catch ex As Exception
                    errMessage = ex.Message
                    If ex.InnerException IsNot Nothing Then errMessage &= "|" & ex.InnerException.Message
                    Return False
                End Try

                Return True
            Else
                errMessage = "Nội dung xmlTDiepBase64 null"
                Return False
            End If
        Catch ex As Exception
            errMessage = ex.Message
            If ex.InnerException IsNot Nothing Then errMessage &= "|" & ex.InnerException.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The parameter is late-bound Object, so any node type with InnerText works; Nothing gives "".
    ''' </summary>
    Public Function sysRetInnerTextOfXMLnode(ByVal _xmlNode As Object) As String
        If _xmlNode IsNot Nothing Then
            Return _xmlNode.InnerText
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Returns whether the text was set; PostTCT ignores this result, so missing template nodes
    ''' pass silently.
    ''' </summary>
    Public Function sysSetInnerTextOfXMLnode(ByVal _xmlNode As Object, ByVal pInnerText As String) As Boolean
        If _xmlNode IsNot Nothing Then
            _xmlNode.InnerText = pInnerText
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The lookup is sent with the V-prefixed code, but the database calls receive pstrMTDiep
    ''' unchanged. It returns True for any HTTP 200, even when no authority code comes back or the
    ''' bill update fails; pMsgExecute tells those cases apart.
    ''' </summary>
    Public Function WSDL_TVANTracuuMTDiep(Optional ByVal pstrOID As String = "", Optional ByVal pstrMTDiep As String = "", Optional ByRef pstrMCCQT As String = "", Optional ByVal _strPath As String = "", Optional ByVal pSampleID As String = "", Optional ByVal pCmpnID As String = "", Optional ByVal pCsEmail As String = "", Optional ByVal IsCustomSendMail As Boolean = False, Optional ByRef pMsgExecute As String = "") As Boolean
        Dim sMTDiep As String = ""
        If Not pstrMTDiep.Contains("V") Then
            sMTDiep = "V" & pstrMTDiep
        Else
            sMTDiep = pstrMTDiep
        End If

        If _strPath.Trim <> "" Then
            Dim isSend As Boolean = True
            Dim requestGet = New RestRequest With {
                .Method = Method.GET,
                .RequestFormat = DataFormat.Json
            }
            ' The code is appended to the query string as-is.
            _strPath = _strPath & "?MTDiep=" & sMTDiep
            Dim clientGet As New RestClient(_strPath)
            ' Wait blocks until the response arrives. This call and Wait sit outside the Try, so
            ' their exceptions reach the caller.
            Dim responseTask As Object = clientGet.ExecuteTaskAsync(requestGet)
            responseTask.Wait()
            Dim httpResponseMessage As Object = responseTask.Result
            Try
                If (httpResponseMessage.StatusCode = HttpStatusCode.OK) Then
                    Dim objRespon As JObject
                    objRespon = JsonConvert.DeserializeObject(httpResponseMessage.Content)

                    ' If "maCQT" is absent, pstrMCCQT keeps the value the caller passed in. A
                    ' non-empty incoming value therefore still enters the update branch.
                    If objRespon.GetValue("maCQT") IsNot Nothing Then pstrMCCQT = objRespon.GetValue("maCQT").ToString
                    If pstrMCCQT <> "" Then
                        ' GetValue returns Nothing for a missing key, so ToString throws; the
                        ' Catch then sets the message and returns False.
                        Dim pinvContentDataBase64 As String = objRespon.GetValue("xmlContentBase64").ToString
                        Dim MST As String = objRespon.GetValue("mst").ToString
                        Dim SHDon As String = objRespon.GetValue("soHDon").ToString
                        Dim KHMSHDon As String = objRespon.GetValue("khieuMauHDon").ToString
                        Dim KHHDon As String = objRespon.GetValue("khieuHDon").ToString
                        ' A failed database update still leads to the Return True below, with
                        ' pMsgExecute holding the response body.
                        If UpdateMCQTtoBill(pstrOID, pstrMTDiep, pinvContentDataBase64, MST, SHDon, KHMSHDon, KHHDon, pstrMCCQT, pSampleID, pCmpnID, pCsEmail, IsCustomSendMail) Then
                            pMsgExecute = ""
                        Else
                            pMsgExecute = "MCCQT NOT OK ! " & httpResponseMessage.Content
                        End If
                    Else
                        pMsgExecute = "MCCQT NOT OK ! " & httpResponseMessage.Content
                        UpdateMCQT_Erlog(pstrOID, pstrMTDiep, httpResponseMessage.Content)
                    End If
                    Return True
                Else
                    pMsgExecute = "MCCQT NOT OK ! " & httpResponseMessage.Content
                    UpdateMCQT_Erlog(pstrOID, pstrMTDiep, httpResponseMessage.Content)
                    Return False
                End If
            Catch ex As Exception
                pMsgExecute = "MCCQT NOT OK ! " & ex.Message
                Return False
            End Try
        Else
            pMsgExecute = "MCCQT NOT OK ! ( - API link is null )"
            Return False
        End If
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value stays inside its quoted SQL literal; for example "a'b"
    ''' becomes "a''b". Nothing becomes "".
    ''' </summary>
    Private Function SqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' mMsgError is never assigned, so the result is False only when building the string or
    ''' ExeQuery throws.
    ''' </summary>
    Function UpdateMCQTtoBill(ByVal pstrOID As String, ByVal pstrMTDiepGP As String, ByVal pinvContentDataBase64 As String, ByVal MST As String, ByVal SHDon As String, ByVal KHMSHDon As String, ByVal KHHDon As String, ByVal MCCQT As String, ByVal pSampleID As String, ByVal pCmpnID As String, ByVal pCsEmail As String, ByVal IsCustomSendMail As Boolean) As Boolean
        Dim strSQL As String = ""
        Dim mMsgError As String = ""
        Try
            ' IsCustomSendMail is passed unquoted as 1 or 0; every other value is passed inside
            ' quotes.
            strSQL = "exec Insert_InvContent_MCCQT_v22 @MTDiep='" & SqlLiteral(pstrMTDiepGP) & "',@NNT='" & SqlLiteral(MST) & "', @SHDon='" & SqlLiteral(SHDon) & "', @KHMSHDon='" & SqlLiteral(KHMSHDon) & "', @KHHDon='" & SqlLiteral(KHHDon) & "', @MCCQT='" & SqlLiteral(MCCQT) & "', @XMLContentBase64='" & SqlLiteral(pinvContentDataBase64) & "',@SampleID = '" & SqlLiteral(pSampleID) & "', @OID ='" & SqlLiteral(pstrOID) & "', @csEmail ='" & SqlLiteral(pCsEmail) & "', @CmpnID ='" & SqlLiteral(pCmpnID) & "',@IsCustomSendMail=" & IIf(IsCustomSendMail, "1", "0")

            Funtion.ConnectSQL_SR.ExeQuery(Funtion.strCn_NORVARIA, strSQL, Nothing, CommandType.Text, "", 0)
            If mMsgError.Trim <> "" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All exceptions are swallowed, so a failed log write never reaches WSDL_TVANTracuuMTDiep.
    ''' </summary>
    Sub UpdateMCQT_Erlog(ByVal pstrOID As String, ByVal pstrMTDiepGP As String, ByVal pMsgError As String)

        Dim strSQL As String = ""
        Dim mMsgError As String = ""
        Try

            ' The N prefix passes the error text as a Unicode literal, which keeps the Vietnamese
            ' text in response bodies.
            strSQL = "exec Insert_InvContent_MCCQT_v22Erlog @OID='" & SqlLiteral(pstrOID) & "',@MTDiep='" & SqlLiteral(pstrMTDiepGP) & "',@MsgError=N'" & SqlLiteral(pMsgError) & "'"

            Funtion.ConnectSQL_SR.ExeQuery(Funtion.strCn_NORVARIA, strSQL, Nothing, CommandType.Text, "", 0)

            If mMsgError.Trim <> "" Then

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unlike the update helpers, this has no Try, so ExeQuery exceptions propagate to the caller.
    ''' </summary>
    Public Sub RequestToServer_IntegrateTVAN(ByVal OID As String)
        Dim strsql As String = "EXEC Ins_Request_IntegrateTVAN '" & SqlLiteral(OID) & "'"
        Funtion.ConnectSQL_SR.ExeQuery(Funtion.strCn_NORVARIA, strsql, Nothing, CommandType.Text, "", 0)
    End Sub

    ''' <summary>
    ''' Arguments are passed in positional order, OID, MTDiep, MLTDiep; they are not named
    ''' parameters.
    ''' </summary>
    Public Sub RequestToServer_IntegrateTVAN_Other(ByVal OID As String, ByVal MTDiep As String, ByVal MLTDiep As String)
        Dim strsql As String = "EXEC Ins_Request_IntegrateTVAN_Other '" & SqlLiteral(OID) & "','" & SqlLiteral(MTDiep) & "','" & SqlLiteral(MLTDiep) & "'"
        Funtion.ConnectSQL_SR.ExeQuery(Funtion.strCn_NORVARIA, strsql, Nothing, CommandType.Text, "", 0)
    End Sub

#End Region
End Module
