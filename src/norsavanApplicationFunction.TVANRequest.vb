' Sends one signed invoice to the tax authority through whichever transmission provider the
' merchant's configuration names, and records the message id it gets back. InsTVANRequest reads
' the company configuration and the invoice's stored signed content, writes that content to a
' temporary signed XML file, reads it back and Base64-encodes it. It then takes one of three
' provider paths: an HTTP post followed by a status lookup, a stored-procedure insert into the
' provider database, or a provider client post followed by a history insert. The chosen message id
' is written to norvaria_invoices.MTDiep and returned, while failures return Nothing and usually
' set errMessage. RetnAPILink, SecondsOfDay and wait support the HTTP path, and PostTCT_Other
' builds and posts a full message envelope on its own.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Xml
Imports Newtonsoft.Json
Imports RestSharp

Partial Module norsavanApplicationFunction
    ''' <summary>
    ''' Returns the message id under which the invoice was sent, an empty string when the W.VAN id
    ''' could not be saved, or Nothing on failure. Through its ByRef parameters it also hands the
    ''' caller the provider code, the decrypted provider connection string, the base link and, on
    ''' the W.VAN path, pMCCQT.
    ''' </summary>
    Function InsTVANRequest(oid As String, invccode As String, sampleID As String, invSign As String, merchantID As String, _
                                   Optional ByVal sampleSign As String = "", Optional ByVal appvSite As String = "", Optional ByRef errMessage As String = "", Optional ByRef dbTVANConnStr As String = "", _
                                    Optional ByRef pcsEmail As String = "", Optional ByRef pMCCQT As String = "", Optional ByRef TvanCode As String = "", Optional ByRef baseURL As String = "", Optional _signerToken As SignTokenEx = Nothing) As String
        Dim act As String = ""
        Dim gvanSiteID As String = ""
        Dim gvanTaxCode As String = ""
        Dim tvanTaxCode As String = ""
        ' The first row of the company configuration supplies the provider code, the site and tax
        ' codes, the encrypted provider connection string, the base link and the port list. The
        ' row is read again later for ParentSite.
        Dim dtb As DataSet = ConnectSQL_SR.getDataDs("EXEC norsavanConfigure.dbo.norsavanGetCompanyInfo '" & merchantID.Replace("'", "''") & "'", strCn_NORVARIA, True)
        If Not dtb Is Nothing AndAlso dtb.Tables.Count <> 0 AndAlso dtb.Tables(0).Rows.Count <> 0 Then
            With dtb.Tables(0).Rows(0)
                TvanCode = retString(.Item("TvanCode")).ToUpper
                gvanSiteID = retString(.Item("GvanSiteID"))
                gvanTaxCode = retString(.Item("GvanTaxCode"))
                tvanTaxCode = retString(.Item("TvanTaxCode"))
                dbTVANConnStr = retString(.Item("BaseDbCn"))
                baseURL = retString(.Item("BaseLink"))
                act = retString(.Item("BaseLinkPortList"))
            End With
        Else
            ' A missing configuration row returns Nothing without setting errMessage, unlike the
            ' checks below.
            WriteLogs(False, "InsTVANRequest", "TVAN CONFIG Not FOUND> '" & oid & "|" & merchantID & "'", CreateLogFile(LogType.ERROR), False)
            Return Nothing
        End If
        If String.IsNullOrEmpty(dbTVANConnStr) Then
            errMessage = "TVAN BaseDbCn CONFIG Not FOUND> '" & oid & "|" & merchantID & "'"
            WriteLogs(False, "InsTVANRequest", errMessage, CreateLogFile(LogType.ERROR), False)
            Return Nothing
        Else
            Try
                ' The stored connection string is kept encrypted. A decrypt failure is reported
                ' through errMessage rather than thrown.
                dbTVANConnStr = DecryptNORSAVAN(dbTVANConnStr)
            Catch ex As Exception
                errMessage = "TVAN BaseDbCn CONFIG ERROR> '" & oid & "|" & merchantID & "'" & ex.Message
                WriteLogs(False, "InsTVANRequest", errMessage, CreateLogFile(LogType.ERROR), False)
                Return Nothing
            End Try
        End If

        Try
            Dim keyLog = "merchantID=" & merchantID & ";OID=" & oid & ";SampleID:=" & sampleID
            ' Loads the invoice's signed content row by oid, sample, merchant and invoice code.
            ' Only the first row is used.
            Dim dt As DataTable = ConnectSQL_SR.getData("exec GetInvoiceSignedContent '" & Replace(oid, "'", "''") & "', '" & Replace(sampleID, "'", "''") & "', '" & Replace(merchantID, "'", "''") & "', '" & Replace(invccode, "'", "''") & "'", strCn_NORVARIA, True)


            If dt.Rows.Count = 0 Then
                WriteLogs(False, "InsTVANRequest", "GetInvoiceSignedContent '" & oid & "'.. EMPTY", CreateLogFile(LogType.ERROR), False)
                Return Nothing
            End If
            Dim row As DataRow = dt.Rows(0)
            Dim MST As String = row("TaxNumber")
            Dim TNNT As String = row("MerchantName")
            ' makeInv (first character "C") only steers the F.VAN path. The W.VAN and V.VAN paths
            ' use isTaoMa (first character "K") instead.
            Dim makeInv As Boolean = invSign.StartsWith("C")
            Dim usingXMLContent As Boolean = row("IsInvcContentbinary")
            ' Tests the fourth character of invSign, so invSign must be at least four characters
            ' long. A shorter value throws here and ends in the outer Catch with Nothing.
            Dim IsInvMTT As Boolean = invSign.Substring(4 - 1, 1) = "M"
            Dim xmlNoiDungHDonBaseSigned As String

            If (usingXMLContent = True) Then
                ' Each call gets its own folder, for example
                ' temp\merchantID\sendToCQT\sampleID\invccode_random, so concurrent sends of the
                ' same invoice do not overwrite each other's files.
                Dim TDiepForder As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "temp", merchantID, "sendToCQT", sampleID, invccode & "_" & Util.RandomStringByGuid)
                Directory.CreateDirectory(TDiepForder)
                Dim content As Byte() = CType(row("InvcContent"), Byte())
                InvContentHelper.CreateXmlFileFromContent(content, TDiepForder)
                Dim signedfileName As String = Util.CreateSlug(invSign & "_" & invccode, "_", 32).ToUpper()
                ' This name must match the file written by CreateXmlFileFromContent (SignInvoice's
                ' upper-case store name), or the send stops at the check below.
                Dim signedFilePath As String = Path.Combine(TDiepForder, signedfileName & "signed.xml")
                If Not IO.File.Exists(signedFilePath) Then
                    WriteLogs(False, "CreateXmlFileFromContent", "FILE NOT FOUND - PATH: " & signedFilePath, CreateLogFile(LogType.ERROR), False)
                    Return Nothing
                End If
                Dim signedContent As String = IO.File.ReadAllText(signedFilePath)

                xmlNoiDungHDonBaseSigned = ""
                Try
                    If IsInvMTT = False Then
                        ' The MCCQT element is stripped from the signed XML unless the fourth
                        ' invSign character marks the invoice as an M type. The stripped text is
                        ' also what F.VAN later stores as XmlContent.
                        signedContent = Util.RemoveSubString(signedContent, "<MCCQT>", "</MCCQT>", "")
                    End If
                    xmlNoiDungHDonBaseSigned = EncodeBase64(signedContent)
                Catch ex As Exception
                    WriteLogs(False, "EncodeBase64", keyLog & ":" & ex.Message, CreateLogFile(LogType.ERROR), False)
                    Return Nothing
                End Try
                If retString(xmlNoiDungHDonBaseSigned) = "" Then
                    WriteLogs(False, "EncodeBase64", keyLog & ":EncodeBase64 empty", CreateLogFile(LogType.ERROR), False)
                    Return Nothing
                End If
                ' Only the signed file is removed, and a failed delete is ignored so it cannot
                ' stop the send.
                Try
                    System.IO.File.Delete(signedFilePath)
                Catch ex As Exception

                End Try

                'Nội dung xml ----------------
                Dim MNGui As String = gvanTaxCode 'Mã doanh nghiệp bên G.VAN
                Dim MNNhan As String = "V" & tvanTaxCode 'Mã doanh nghiệp bên FTVAN_bridge
                Dim MTDiep As String = Guid.NewGuid.ToString.ToUpper
                Dim MTDiepVAN As String = MNGui & MTDiep.Replace("-", "")
                Dim MTDiep_Gui As String = ""
                Dim isTaoMa As Boolean = invSign.StartsWith("K")
                Dim postAct As String = ""
                Dim errMsg As String = ""
                Dim querry As String = ""
                If (TvanCode.ToUpper) = "W.VAN" Then
                    MNGui = gvanTaxCode 'Mã doanh nghiệp bên G.VAN
                    MNNhan = "V" & tvanTaxCode 'Mã doanh nghiệp bên FTVAN_bridge
                    MTDiepVAN = MNGui & MTDiep.Replace("-", "")
                    ' The W.VAN message id is the provider tax code followed by 32 upper-case hex
                    ' digits from a fresh GUID. It is separate from the MTDiep GUID used by the
                    ' other paths.
                    MTDiep_Gui = tvanTaxCode & Guid.NewGuid.ToString.ToUpper.Replace("-", "")
                    errMsg = ""
                    Try
                        ' The id is stored on the invoice before posting, so the later status
                        ' lookup and any retry can find the invoice by it.
                        querry = "update norvaria_invoices set MTDiep='" & Replace(MTDiep_Gui, "'", "''") & "' where oid='" & Replace(oid, "'", "''") & "' ;"
                        ConnectSQL_SR.ExeQuery(strCn_NORVARIA, querry, Nothing, CommandType.Text, "", 0)
                    Catch ex As Exception
                        WriteLogs(False, "ConnectSQL_SR.ExeQuery", keyLog & ":" & ex.Message, CreateLogFile(LogType.ERROR), False)
                        'Tạo exception để đổi luồng tạo mtdiep gắn với hdon cũ
                        querry = "Exec getRequest_CheckTrsfVAN_ToAgaint_v22 '" & Replace(oid, "'", "''") & "',0"
                        ConnectSQL_SR.ExeQuery(strCn_NORVARIA, querry, Nothing, CommandType.Text, "", 0)
                        ' Returning an empty string instead of Nothing lets the caller tell this
                        ' outcome apart from a failed send.
                        Return ""
                    End Try

                    ' The seconds elapsed in the current day act as a rotating task number that
                    ' spreads requests across the configured ports.
                    Dim API_Link As String = RetnAPILink(SecondsOfDay().ToString, baseURL, act)
                    Dim act_Ref As String = ""
                    Dim api_newPath As String = "" 'Đường dẫn api mới cho nghị định 70
                    Dim pBan_Ref As String = "2.0.0" 'Phiên bản api mới cho nghị định 70

                    ' Selects the endpoint and message type. K invoices post as 203, M-type
                    ' invoices as 206 with version 2.0.1, and all others as 200 with version
                    ' 2.0.0.
                    If (isTaoMa = True) Then
                        api_newPath = _actTVAN_postDLHoaDon_KhongMa
                        act_Ref = "203"
                    Else
                        If IsInvMTT Then
                            api_newPath = _actTVAN_postDLHoaDon_MTT
                            act_Ref = "206"
                            pBan_Ref = "2.0.1" 'Phiên bản 2.0.1 chỉ dùng với loại 206
                        Else
                            api_newPath = _actTVAN_postYCCapMa_HDDT
                            act_Ref = "200"
                        End If
                    End If

                    ' When this post fails, errMessage is set, pMCCQT is cleared and Nothing is
                    ' returned, so the caller reports the failed send.
                    If Not PostTCT(oid, invccode, sampleID, invSign, merchantID, API_Link, api_newPath, xmlNoiDungHDonBaseSigned, MTDiep_Gui, "DA", MST, pBan_Ref, 1, act_Ref, TNNT, MNGui, MNNhan, errMsg, _signerToken) Then
                        errMessage = errMsg
                        WriteLogs(False, "PostTCT", "ERROR: " & errMessage, CreateLogFile(LogType.ERROR), False)
                        pMCCQT = ""
                        Return Nothing
                    Else
                        'Request lần một
                        If isTaoMa = False Then
                            ' Message types 200 and 206 expect a code back, so after a 1.5-second
                            ' pause the status is looked up by MTDiep_Gui with pMCCQT passed
                            ' through. A failed lookup hands the invoice to
                            ' RequestToServer_IntegrateTVAN.
                            wait(1500)
                            API_Link = API_Link & _actTVAN_TracuuMTDiep

                            'Request lần hai
                            If Not WSDL_TVANTracuuMTDiep(oid, MTDiep_Gui, pMCCQT, API_Link, sampleID, merchantID, pcsEmail, False, "") Then
                                RequestToServer_IntegrateTVAN(oid)
                            End If
                        End If
                    End If
                    ' On every W.VAN path that gets this far, the returned id is the one saved on
                    ' the invoice before posting.
                    MTDiepVAN = MTDiep_Gui
                End If

                If (TvanCode.ToUpper) = "V.VAN" Then
                    If isTaoMa = True Then
                        postAct = "PostRequest_DLHoaDon_KhongMa_HDDT"
                    Else
                        postAct = "PostRequest_YCCapMa_HDDT"
                    End If
                    ' The V.VAN id is the G.VAN tax code joined to the GUID without dashes. The
                    ' dashed GUID itself goes in as @Oid, and the joined value serves as both
                    ' @MTDiep and @MTDiepGoc.
                    MTDiepVAN = MNGui & MTDiep.Replace("-", "")
                    Dim FTVAN_DBHelper As New DBHelpEx(dbTVANConnStr, 36000, True)
                    Dim sqlParams = New List(Of SqlParameter) From {FTVAN_DBHelper.CreateSqlParam("@Oid", SqlDbType.VarChar, 100, MTDiep), _
                                          FTVAN_DBHelper.CreateSqlParam("@valuExc", SqlDbType.Int, 0, 0), _
                                          FTVAN_DBHelper.CreateSqlParam("@PBan", SqlDbType.VarChar, 10, "2.0.0"), _
                                          FTVAN_DBHelper.CreateSqlParam("@MNGui", SqlDbType.VarChar, 50, MNGui), _
                                          FTVAN_DBHelper.CreateSqlParam("@MNNhan", SqlDbType.VarChar, 50, MNNhan), _
                                          FTVAN_DBHelper.CreateSqlParam("@MTDiep", SqlDbType.VarChar, 50, MTDiepVAN), _
                                          FTVAN_DBHelper.CreateSqlParam("@MTDTChieu", SqlDbType.VarChar, 50, ""), _
                                          FTVAN_DBHelper.CreateSqlParam("@MTDiepGoc", SqlDbType.VarChar, 50, MTDiepVAN), _
                                          FTVAN_DBHelper.CreateSqlParam("@MST", SqlDbType.VarChar, 20, MST), _
                                          FTVAN_DBHelper.CreateSqlParam("@SLuong", SqlDbType.Int, 0, 1), _
                                          FTVAN_DBHelper.CreateSqlParam("@xmlTDiepBase64", SqlDbType.VarChar, -1, xmlNoiDungHDonBaseSigned), _
                                          FTVAN_DBHelper.CreateSqlParam("@TNNT", SqlDbType.NVarChar, 500, TNNT), _
                                          FTVAN_DBHelper.CreateSqlParam("@SessionID", SqlDbType.VarChar, 50, gvanSiteID)
                                         }
                    ' The provider stored procedure receives the Base64 content. The invoice row
                    ' is updated only after the procedure returns without throwing.
                    FTVAN_DBHelper.ExeQuery(postAct, sqlParams, CommandType.StoredProcedure)
                    querry = "update norvaria_invoices set MTDiep='" & Replace(MTDiepVAN, "'", "''") & "' where oid='" & Replace(oid, "'", "''") & "' ;"
                    ConnectSQL_SR.ExeQuery(strCn_NORVARIA, querry, Nothing, CommandType.Text, "", 0)
                End If

                If TvanCode = "F.VAN" Then
                    Dim Ftvan_Rs As FTVAN.FTVAN_Result = New FTVAN.FTVAN_Result
                    Dim typeInv As Int16 = 200
                    ' makeInv invoices post as type 200 through the code-request client. Every
                    ' other invoice, including K ones, posts as type 203 through the no-code
                    ' client.
                    If (makeInv = True) Then
                        Dim TaoMa As New FTVAN_Post_CapMaHD
                        TaoMa.mst = MST
                        Ftvan_Rs = TaoMa.Post(xmlNoiDungHDonBaseSigned, keyLog)
                    Else
                        Dim KhongMa As New FTVAN_Post_HD_KCoMa
                        KhongMa.mst = MST
                        Ftvan_Rs = KhongMa.Post(xmlNoiDungHDonBaseSigned, keyLog)
                        typeInv = 203
                    End If
                    If (Ftvan_Rs.isSuccess = False) Then
                        ' The error text joins the provider's data and raw response after a text
                        ' substitution and is returned to the caller through errMessage.
                        Dim fkErr = (Ftvan_Rs.dataStr & vbNewLine & Ftvan_Rs.rawResponse).Replace("fpt", "<tvan>")
                        errMessage = "Lỗi chuyển hóa đơn đến TCTN: " & vbNewLine & fkErr
                        Return Nothing
                    Else
                        ' On success the provider's returned data becomes the message id used for
                        ' the history row and the invoice update.
                        Dim resultMTDiep As String = Ftvan_Rs.dataStr
                        MTDiep = resultMTDiep
                        MNGui = "V0104128565"
                        MNNhan = "V0312303803"
                        MTDiepVAN = resultMTDiep
                        ' ParentSite comes from the company row loaded at the start. A DBNull
                        ' value here throws into the outer Catch.
                        Dim ParentSite As String = dtb.Tables(0).Rows(0)("ParentSite")

                        Dim query As String = "select TaxCode from norsavanConfigure.dbo.norsavanCompanyInfo with(nolock) where CmpnID = '" & Replace(ParentSite, "'", "''") & "'"
                        Dim dtb2 = ConnectSQL_SR.getDataDs(query, strCn_NORVARIA, True).Tables(0)
                        If dtb2.Rows.Count > 0 Then
                            ' The receiver code switches to "V" plus the parent company's tax code
                            ' when that company is found. Otherwise the fixed value above stays.
                            MNNhan = "V" & dtb2.Rows(0)("TaxCode")
                        End If

                        Dim FTVAN_DBHelper As New DBHelpEx(dbTVANConnStr, 36000, True)
                        Dim sqlParams = New List(Of SqlParameter) From {FTVAN_DBHelper.CreateSqlParam("@PBan", SqlDbType.VarChar, 10, "2.0.0"), _
                                                FTVAN_DBHelper.CreateSqlParam("@MNGui", SqlDbType.VarChar, 50, MNGui), _
                                                FTVAN_DBHelper.CreateSqlParam("@MNNhan", SqlDbType.VarChar, 50, MNNhan), _
                                                FTVAN_DBHelper.CreateSqlParam("@MLTDiep", SqlDbType.VarChar, 10, typeInv), _
                                                FTVAN_DBHelper.CreateSqlParam("@MTDiep", SqlDbType.VarChar, 50, MTDiepVAN), _
                                                FTVAN_DBHelper.CreateSqlParam("@MTDTChieu", SqlDbType.VarChar, 50, ""), _
                                                FTVAN_DBHelper.CreateSqlParam("@MST", SqlDbType.VarChar, 20, MST), _
                                                FTVAN_DBHelper.CreateSqlParam("@SLuong", SqlDbType.Int, 0, 1),
                                                FTVAN_DBHelper.CreateSqlParam("@XmlContent", SqlDbType.NVarChar, -1, signedContent),
                                                    FTVAN_DBHelper.CreateSqlParam("@module", SqlDbType.NVarChar, 500, gvanSiteID),
                                                            FTVAN_DBHelper.CreateSqlParam("@DGiai", SqlDbType.NVarChar, 500, ""),
                                                                        FTVAN_DBHelper.CreateSqlParam("@IsFromVAN", SqlDbType.Int, 0, 0)
                                         }

                        ' The history row stores the signed XML text itself, not its Base64 form,
                        ' together with the type chosen above.
                        FTVAN_DBHelper.ExeQuery("Insert_GHistory", sqlParams, CommandType.StoredProcedure)
                        ' The invoice is updated only when the provider returned a non-empty id.
                        If MTDiepVAN <> "" Then
                            querry = "update norvaria_invoices set MTDiep='" & Replace(MTDiepVAN, "'", "''") & "' where oid='" & Replace(oid, "'", "''") & "' ;"
                            ConnectSQL_SR.ExeQuery(strCn_NORVARIA, querry, Nothing, CommandType.Text, "", 0)
                        End If
                    End If
                End If
                ' When TvanCode matches none of the three providers, the id generated earlier from
                ' the GUID is still returned, although nothing was sent and nothing was stored on
                ' the invoice.
                Return MTDiepVAN
            End If
        Catch ex As Exception
            WriteLogs(False, "InsTVANRequest", "Exception: " & ex.Message, CreateLogFile(LogType.ERROR), False)
            errMessage = "Exception: " & ex.Message
            Return Nothing
        End Try
        ' Reached only when the stored content is not flagged as binary XML, so no send was
        ' attempted.
        errMessage = "Hãy truy cập trang web https://hoadondientu.gdt.gov.vn/ để kiểm tra lại lịch sử truyền nhận !"
        Return Nothing
    End Function
    ''' <summary>
    ''' Blocks the calling thread for about interval milliseconds while pumping window messages, so
    ''' a UI on the same thread keeps responding.
    ''' </summary>
    Sub wait(interval As Integer)
        Dim sw As New Stopwatch
        sw.Start()
        Do While sw.ElapsedMilliseconds < interval
            Application.DoEvents()
        Loop
        sw.Stop()
    End Sub


    ''' <summary>
    ''' Builds the API root from the base link. With a port list, the taskID modulo the number of
    ''' "|"-separated entries picks the port. For example, taskID "45000" with "8081|8082|8083"
    ''' gives index 0 and link:8081/api/.
    ''' </summary>
    Function RetnAPILink(ByVal taskID As String, ByVal pstrTvanBaseLink As String, ByVal pstrTvanBaseLinkPortList As String, Optional ByRef pstrExceptionMessage As String = "") As String
        Try

            If pstrTvanBaseLink <> "" Then
                If pstrTvanBaseLinkPortList <> "" Then
                    ' taskID must parse as an integer. A non-numeric value throws, and the Catch
                    ' returns "" with the message.
                    Dim portIndex As Integer = CInt(taskID) Mod pstrTvanBaseLinkPortList.Split("|").Length
                    Dim port = pstrTvanBaseLinkPortList.Split("|")(portIndex)
                    ' A blank entry in the port list, such as in "8081||8083", falls back to the
                    ' link with no port.
                    If port.Trim <> "" Then
                        Return pstrTvanBaseLink & ":" & port & "/api/"
                    Else
                        Return pstrTvanBaseLink & "/api/"
                    End If
                Else
                    Return pstrTvanBaseLink & "/api/"
                End If
            Else
                pstrExceptionMessage = "pstrTvanBaseLink null"
                Return ""
            End If
        Catch ex As Exception
            pstrExceptionMessage = ex.Message
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Chuyển đổi DateTime sang Timestamp.
    ''' </summary>
    Function SecondsOfDay() As Int32
        ' The origin is today's local date stamped as UTC midnight, so the result counts seconds from
        ' that point. Math.Abs keeps it non-negative when the UTC date lags the
        ' local date: at 06:00 local in UTC+7 the difference is -3600 and 3600 is returned.
        Dim origin As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0, DateTimeKind.Utc)
        Dim diff As TimeSpan = Now.ToUniversalTime - origin
        Return CInt(Math.Abs(Math.Floor(diff.TotalSeconds)))
    End Function


    ''' <summary>
    ''' Wraps the decoded invoice XML in a message envelope built from the _frmXmlTDiep template,
    ''' posts it as JSON and returns True only on HTTP 200. Every failure is reported through
    ''' errMessage instead of being thrown.
    ''' </summary>
    Function PostTCT_Other(OID As String, BaseLink As String, actTVAN_postTDiep As String, xmlTDiepBase64 As String,
                     mTDiepVAN As String, winSectionID As String, MST As String, PBan As String, SLuong As Integer, MLTDiep As String, TNNT As String, GVAN As String, TVAN As String, Optional ByRef errMessage As String = "", Optional ByRef DGiai As String = "") As Boolean
        Dim MTDiep_pre As String = ""
        Dim pXml As String = ""
        ' The message id always carries a leading "V": "123ABC" becomes "V123ABC", while "V123ABC"
        ' stays as it is.
        Dim prefixedMTDiep As String = IIf(mTDiepVAN.StartsWith("V"), mTDiepVAN, "V" & mTDiepVAN)
        Dim client As RestClient
        Dim apipost As RestRequest
        Dim requestJson = ""
        Try
            If xmlTDiepBase64 <> "" Then
                Dim doc As New XmlDocument
                ' Both documents preserve whitespace, so the imported signed invoice keeps its
                ' exact text and its signature can still be checked.
                Dim doc2 As New XmlDocument With {.PreserveWhitespace = True}
                doc.PreserveWhitespace = True
                doc.LoadXml(_frmXmlTDiep)

                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/PBan"), PBan)
                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/MLTDiep"), MLTDiep)
                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/MTDTChieu"), "")
                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/MST"), MST)
                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/SLuong"), SLuong.ToString)

                ' The Base64 input must decode to well-formed XML. A parse failure is caught by
                ' the outer Catch.
                doc2.LoadXml(DecodeBase64(xmlTDiepBase64))
                Dim dLieuNode = CType(doc.SelectSingleNode("//TDiep/DLieu"), XmlElement)
                If Not dLieuNode Is Nothing Then
                    ' Any children of the template's DLieu element are replaced by the invoice
                    ' root. If DLieu is absent, the envelope is sent without the invoice.
                    dLieuNode.RemoveAll()
                    dLieuNode.AppendChild(doc.ImportNode(doc2.DocumentElement, True))
                End If
                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/MTDiep"), prefixedMTDiep)
                ' The sender is set to the TVAN argument and the receiver to the literal "TCT".
                ' The GVAN argument goes only into the JSON as MTCGPhap.
                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/MNGui"), TVAN)
                sysSetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/TTChung/MNNhan"), "TCT")

                pXml = doc.InnerXml

                ' Builds a readable invoice label from the imported invoice, for example "1/C24TAA
                ' - SHĐ:15". These fields are only present once DLieu has been filled.
                Dim MSoHDon = sysRetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/KHMSHDon"))
                MSoHDon &= "/" & sysRetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/KHHDon"))
                MSoHDon &= " - SHĐ:" & sysRetInnerTextOfXMLnode(doc.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/SHDon"))

                Dim postData As New PostDataStruct
                postData.xmlContent = pXml
                postData.MLTDiep = MLTDiep
                postData.OID = OID
                postData.TNNT = TNNT
                postData.MTDiepVAN = prefixedMTDiep
                postData.MTCGPhap = GVAN
                postData.DGiai = DGiai
                postData.MSo = MSoHDon
                postData.SVRSite = winSectionID


                ' The whole envelope travels as the xmlContent string inside this JSON object,
                ' next to the routing fields.
                requestJson = JsonConvert.SerializeObject(postData)

                Try
                    client = New RestClient(BaseLink)
                    apipost = New RestRequest(actTVAN_postTDiep, Method.POST)
                    apipost.AddJsonBody(requestJson)
                    Dim response = client.Execute(apipost)

                    ' Any status other than 200 counts as failure, and the response body is kept
                    ' in errMessage.
                    If response.StatusCode <> HttpStatusCode.OK Then
                        errMessage = BaseLink & "|" & actTVAN_postTDiep & "->wsResponse->" & response.Content
                        Return False
                    End If
                Catch ex As Exception
                    errMessage = BaseLink & "|" & actTVAN_postTDiep & "->Exeption->" & ex.Message
                    Return False
                End Try

            Else
                errMessage = "Nội dung xmlTDiepBase64 null"
                Return False
            End If
        Catch ex As Exception
            errMessage = ex.Message
            Return False
        End Try
        Return True
    End Function


End Module
