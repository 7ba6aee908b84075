' Sends electronic invoices to a tax gateway and records the codes that come back.
' InsTVANRequest_POS signs a batch of invoice XML into one message and posts it. InsTVANRequest
' loads one signed invoice from the database and acts on the configured TvanCode. For W.VAN it
' stores a message code, posts through PostTCT, then looks up the authority code with
' WSDL_TVANTracuuMTDiep. For V.VAN it hands the message to a stored procedure in the TVAN
' database. Every path reads company settings through GetTVANCfg and leaves failure text in
' _errorMessage for GetErrorMessage.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

''' <summary>
''' Builds, signs and posts tax messages to the gateway and records the message code and authority
''' code for each invoice. norvariaConnectionStr must be set before any call; failures are reported
''' through GetErrorMessage.
''' </summary>
Public Class TVANTranfer

    ''' <summary>
    ''' The main database connection. Both public Ins methods stop with a CFG_ERROR message before
    ''' any work when this is blank or whitespace.
    ''' </summary>
    Public norvariaConnectionStr As String = ""

    ''' <summary>
    ''' Written only into TTChung/MST of the POS message header; InsTVANRequest takes its tax codes
    ''' from configuration and invoice rows instead.
    ''' </summary>
    Public sellerTaxcode As String = ""

    ''' <summary>
    ''' Path.Combine with a single element just returns it, so this is the folder holding the
    ''' executing assembly; the POS template path is built under it.
    ''' </summary>
    Private _rootPath As String = IO.Path.Combine({IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)})

    ''' <summary>
    ''' Filled on each failure path just before the method returns Nothing or False, and read back
    ''' through GetErrorMessage. InsTVANRequest clears it on entry.
    ''' </summary>
    Private _errorMessage As String = ""

    ''' <summary>
    ''' Action paths relative to a base link that ends in "/api/" (see RetnAPILink).
    ''' InsTVANRequest_POS puts "api/" in front itself because it strips that suffix from its base.
    ''' </summary>
    Private Const _actTVAN_postToKhai = "invoices/postToKhai"

    Private Const _actTVAN_WSDL = "WSDL"

    Private Const _actTVAN_postKBHoaDon_SaiSot = "invoices/postKBHoaDon_SaiSot"

    Private Const _actTVAN_postDLHoaDon_KhongMa = "invoices/postDLHoaDon_KhongMa"

    Private Const _actTVAN_postDLHoaDon_MTT = "invoices/postHD_MTT"

    Private Const _actTVAN_postDLTongHop_HDDT = "invoices/postDLTongHop_HDDT"

    Private Const _actTVAN_postYCCapMa_HDDT = "invoices/postYCCapMa_HDDT"

    Private Const _actTVAN_TracuuMTDiep = "invoices/TracuuMTDiep"

    Private Const _actTVAN_TracuuTDiepHoaDon = "invoices/TracuuTDiepHoaDon"

    Private Const _frmXmlTDiep =
          "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<TDiep>" &
                "<TTChung>" &
                    "<PBan>1</PBan>" &
                    "<MNGui>1</MNGui>" &
                    "<MNNhan>1</MNNhan>" &
                    "<MLTDiep>1</MLTDiep>" &
                    "<MTDiep>1</MTDiep>" &
                    "<MTDTChieu>1</MTDTChieu>" &
                    "<MST>1</MST>" &
                    "<SLuong>1</SLuong>" &
                "</TTChung>" &
                "<DLieu>@TKhai</DLieu>" &
            "</TDiep>"

    Public Function GetErrorMessage() As String
        Return _errorMessage
    End Function

#Region "SEND MTT - POS"

    ''' <summary>
    ''' Returns the message code that was posted, or Nothing with _errorMessage set. Config lookup,
    ''' template loading and signing happen before the Try, so malformed invoice XML or a template
    ''' without //TDiep/DLieu throws to the caller rather than returning Nothing.
    ''' </summary>
    Public Function InsTVANRequest_POS(ByVal strXMLInvs As List(Of String), ByVal sampleName As String, merchantID As String, merchantName As String, _signerToken As SignTokenEx) As String
        If (String.IsNullOrWhiteSpace(norvariaConnectionStr)) Then
            Me._errorMessage = "CFG_ERROR.DB Connection string is empty"
            Return Nothing
        End If
        Dim gvanSiteID As String = ""
        Dim gvanTaxCode As String = ""
        Dim tvanTaxCode As String = ""
        Dim baseLinkPortList As String = ""
        Dim TvanCode As String = ""
        Dim dbTVANConnStr As String = ""
        Dim baseURL As String = ""
        Dim MTT_BaseLink As String = ""
        Dim MTT_PortList As String = ""
        ' GetTVANCfg sets its own _errorMessage and log entry on failure, so a plain Return
        ' Nothing is enough here.
        If Me.GetTVANCfg(merchantID, TvanCode, gvanSiteID, gvanTaxCode, tvanTaxCode, dbTVANConnStr, baseURL, baseLinkPortList, MTT_BaseLink, MTT_PortList) = False Then Return Nothing

        Dim xmlDoc As New XmlDocument()
        ' The template must exist under NORVARIA/Template beside the assembly. Unlike PostTCT,
        ' this message starts from a file rather than _frmXmlTDiep.
        Dim templatePath As String = Path.Combine(Me._rootPath, "NORVARIA", "Template", "td_template_mtt.xml")
        If Not System.IO.File.Exists(templatePath) Then
            Me._errorMessage = "SYS_ERROR.XmlTemplate not found>" & templatePath
            Return Nothing
        End If
        ' Whitespace is kept so the text that gets signed is the same as the text that gets
        ' posted.
        xmlDoc.PreserveWhitespace = True
        xmlDoc.Load(templatePath)

        Dim xmlTDiep_DLieu As XmlElement = xmlDoc.SelectSingleNode("//TDiep/DLieu")
        ' Each string is parsed on its own and its root element is imported into xmlDoc, because a
        ' node cannot be appended across documents. Invoices keep their list order under DLieu.
        For Each strXMLInv In strXMLInvs
            Dim xmlHDiep As New XmlDocument()
            xmlHDiep.LoadXml(strXMLInv)
            xmlTDiep_DLieu.AppendChild(xmlDoc.ImportNode(xmlHDiep.DocumentElement, True))
        Next
        ' Uppercase GUID with the hyphens removed: 32 hex characters, unique per call.
        Dim MTDiep As String = Guid.NewGuid().ToString().ToUpper.Replace("-", "")
        Dim strOID As String = tvanTaxCode & MTDiep

        ' The code is the TVAN tax code followed by the GUID hex. Hex never contains V, so the V
        ' is added whenever tvanTaxCode does not already begin with one; with tvanTaxCode "0101"
        ' the result is "V0101" plus 32 hex characters.
        If Not strOID.StartsWith("V") Then
            strOID = "V" & strOID
        End If

        ' sysSetInnerTextOfXMLnode does nothing when the template lacks a node, so a missing
        ' header element is skipped silently rather than raising.
        sysSetInnerTextOfXMLnode(xmlDoc.SelectSingleNode("//TDiep/TTChung/MLTDiep"), "206")
        sysSetInnerTextOfXMLnode(xmlDoc.SelectSingleNode("//TDiep/TTChung/MTDTChieu"), "")
        sysSetInnerTextOfXMLnode(xmlDoc.SelectSingleNode("//TDiep/TTChung/MST"), sellerTaxcode)
        sysSetInnerTextOfXMLnode(xmlDoc.SelectSingleNode("//TDiep/TTChung/SLuong"), 1)
        sysSetInnerTextOfXMLnode(xmlDoc.SelectSingleNode("//TDiep/TTChung/MTDiep"), strOID)
        sysSetInnerTextOfXMLnode(xmlDoc.SelectSingleNode("//TDiep/TTChung/MNGui"), "V" & gvanTaxCode)
        sysSetInnerTextOfXMLnode(xmlDoc.SelectSingleNode("//TDiep/TTChung/MNNhan"), "TCT")
        ' The signature goes before CKSNNT and covers DLieu, with td-hd-mtt as the signed node id.
        ' PostTCT uses its own id, td-dlhd-mtt.
        Dim nodeToSign = "//TDiep/DLieu"
        Dim nodeSignBefore = "//TDiep/CKSNNT"
        Dim signNodeID = "td-hd-mtt"

        ' Called first; SignXmlContent then receives _signerToken.dateNow as read after this call,
        ' so keep this order.
        _signerToken.GetServerDate()

        Dim SignXmlDoc As XmlDocument = _signerToken.SignXmlContent(xmlDoc,
                                          _signerToken.dateNow,
                                          nodeSignBefore,
                                          nodeToSign,
                                          signNodeID,
                                          True)
        If SignXmlDoc Is Nothing Then
            Me._errorMessage = "SYS_ERROR.SIGN XML FAIL>" & _signerToken.message
            Return Nothing
        End If

        Dim GiaiDoan As String = "TDiep HD MTT"
        Dim SoHD As String = sampleName
        ' The JSON sent to the gateway. The message code goes in OID, sampleName is used as the
        ' short code MSo, and MTCGPhap is fixed here, whereas PostTCT passes the GVAN tax code in
        ' that field.
        Dim _jsondata As New PostDataStruct With {
                             .xmlContent = SignXmlDoc.InnerXml,
                             .MLTDiep = "206",
                             .OID = strOID,
                             .TNNT = merchantName,
                             .MTCGPhap = "0000000000",
                             .DGiai = GiaiDoan,
                             .MSo = SoHD
                            }

        ' ::: Khởi tạo api connect
        Dim apiLink As String = Me.RetnAPILink(Me.SecondsOfDay.ToString, MTT_BaseLink, MTT_PortList, "")
        Dim postRequestLink As String = "api/" & _actTVAN_postDLHoaDon_MTT
        apiLink = apiLink.TrimEnd("/")
        If apiLink.EndsWith("/api") Then
            apiLink = apiLink.Substring(0, apiLink.Length - 4)
        End If

        Dim client As New RestClient(apiLink)
        Dim request As New RestRequest(postRequestLink, Method.POST)
        Try
            Dim JsonData As String = JsonConvert.SerializeObject(_jsondata)
            ' The body is JSON that has already been serialized by Newtonsoft, so the field names
            ' of PostDataStruct are the wire keys.
            request.AddJsonBody(JsonData)

            Dim response As IRestResponse = client.Execute(request)

            ' A non-OK status (0 on a transport failure) returns Nothing, as an exception does.
            WriteLogs(True, "InsTVANRequest_POS>>" & apiLink & ">>" & postRequestLink, response.StatusCode & ":" & response.Content, CreateLogFile(LogType.INFO), False)
            If response.StatusCode <> HttpStatusCode.OK Then
                Me._errorMessage = "SYS_ERROR.POST MTT FAIL>" & response.StatusCode & ":" & response.Content
                Return Nothing
            End If
        Catch ex As Exception
            Me._errorMessage = GetExMsg(ex)
            WriteLogs(False, "InsTVANRequest_POS>>" & apiLink & ">>" & postRequestLink, "SYS_ERROR." & Me._errorMessage, CreateLogFile(LogType.ERROR), False)
            Return Nothing

        End Try

        ' Only an HTTP 200 reaches this line; the code the gateway received is returned so the
        ' caller can track the message.
        Return strOID
    End Function

    ''' <summary>
    ''' Reads one company's gateway settings into the ByRef outputs and returns True. When the
    ''' procedure returns no table or no row, it sets _errorMessage, logs and returns False, and the
    ''' outputs are left as passed.
    ''' </summary>
    Private Function GetTVANCfg(ByVal merchantID As String,
                                Optional ByRef TvanCode As String = "",
                                Optional ByRef GvanSiteID As String = "",
                                Optional ByRef GvanTaxCode As String = "",
                                Optional ByRef TvanTaxCode As String = "",
                                Optional ByRef dbTVANConnStr As String = "",
                                Optional ByRef baseURL As String = "",
                                Optional ByRef BaseLinkPortList As String = "",
                                Optional ByRef MTT_BaseLink As String = "",
                                Optional ByRef MTT_PortList As String = ""
                                ) As Boolean

        Dim db As New DBHelpEx(norvariaConnectionStr, 36000, True)
        ' The id is embedded as a quoted literal with single quotes doubled, so O'Hara becomes
        ' 'O''Hara'. A Nothing merchantID throws on Replace before the query runs.
        Dim sqlCmd = $"EXEC norsavanConfigure.dbo.norsavanGetCompanyInfo '" & merchantID.Replace("'", "''") & "'"
        Dim ds As DataSet = db.SelectQuery(sqlCmd, Nothing, CommandType.Text)
        If (ds IsNot Nothing AndAlso ds.Tables.Count <> 0 AndAlso ds.Tables(0).Rows.Count <> 0) Then
            ' Only the first row is used if the procedure returns several.
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            ' Uppercased here. That is why the case-sensitive "F.VAN" test in InsTVANRequest still
            ' matches whatever case the database row holds.
            TvanCode = Funtion.retString(dr("TvanCode")).ToUpper
            GvanSiteID = Funtion.retString(dr("GvanSiteID"))
            GvanTaxCode = Funtion.retString(dr("GvanTaxCode"))
            TvanTaxCode = Funtion.retString(dr("TvanTaxCode"))
            ' BaseDbCn holds an encrypted connection string; InsTVANRequest decrypts it before
            ' use.
            dbTVANConnStr = Funtion.retString(dr("BaseDbCn"))
            baseURL = Funtion.retString(dr("BaseLink"))
            BaseLinkPortList = Funtion.retString(dr("BaseLinkPortList"))
            MTT_BaseLink = Funtion.retString(dr("MTT_BaseLink"))
            MTT_PortList = Funtion.retString(dr("MTT_PortList"))
        Else
            Me._errorMessage = "SYS_ERROR.TVAN CONFIG Not FOUND>CmpnID:" & merchantID
            WriteLogs(False, "InsTVANRequest", Me._errorMessage, CreateLogFile(LogType.ERROR), False)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Serialized field by field with JsonConvert, so each public field name becomes a JSON key the
    ''' gateway reads. Renaming a field changes the request format. Unset fields go out as "" and
    ''' xmlContentByte goes out as null.
    ''' </summary>
    Private Class PostDataStruct
        Public xmlContent As String = ""
        Public xmlContentByte() As Byte
        ''' <summary>
        ''' Kiểu dữ liệu phái gửi: 200 cấp Mã/203 với HĐ không mã/ 999 với hồ sơ khác
        ''' </summary>
        Public MLTDiep As String = ""
        Public OID As String = ""
        Public TNNT As String = "" '500 kí tự: Tên người nộp thuế
        Public MTDiepVAN As String = ""
        Public MTCGPhap As String = ""
        Public CTTCGPhap As String = ""
        Public ConfirmStep As String = ""
        Public DGiai As String = "" 'Description
        Public MSo As String = "" ' Mã số - Ngắn Gin không quá 30 kí tự
        Public SVRSite As String = "" ' Ten site
    End Class

#End Region


    ''' <summary>
    ''' Sends one stored invoice by its oid and returns the message code, or Nothing with
    ''' _errorMessage set. When the W.VAN code cannot be saved it returns an empty string instead.
    ''' For W.VAN the authority code is written to pMCCQT once the lookup succeeds. dbTVANConnStr,
    ''' TvanCode and baseURL return the values read from configuration, and dbTVANConnStr is
    ''' returned decrypted.
    ''' </summary>
    Public Function InsTVANRequest(ByVal oid As String,
                       ByVal invccode As String,
                       ByVal sampleID As String,
                       ByVal invSign As String,
                       merchantID As String,
                       Optional ByVal sampleSign As String = "",
                       Optional ByVal appvSite As String = "",
                       Optional ByRef dbTVANConnStr As String = "",
                       Optional ByRef pcsEmail As String = "",
                       Optional ByRef pMCCQT As String = "",
                       Optional ByRef TvanCode As String = "",
                       Optional ByRef baseURL As String = "",
                       Optional _signerToken As SignTokenEx = Nothing
                       ) As String
        If (String.IsNullOrWhiteSpace(norvariaConnectionStr)) Then
            Me._errorMessage = "CFG_ERROR.DB Connection string is empty"
            Return Nothing
        End If
        Dim db As New DBHelpEx(norvariaConnectionStr, 36000, True)
        Me._errorMessage = ""
        Dim sellerGvanSiteID As String = ""
        Dim gvanTaxCode As String = ""
        Dim tvanTaxCode As String = ""
        Dim baseLinkPortList As String = ""
        Dim sqlCmd As String
        ' ::: Auto Check TVAN CMPN Config 
        Dim MTT_BaseLink As String = ""
        Dim MTT_PortList As String = ""
        If Me.GetTVANCfg(merchantID, TvanCode, sellerGvanSiteID, gvanTaxCode, tvanTaxCode, dbTVANConnStr, baseURL, baseLinkPortList, MTT_BaseLink, MTT_PortList) = False Then Return Nothing

        ' V.VAN needs this database, but the check applies to every TvanCode.
        If (String.IsNullOrEmpty(dbTVANConnStr)) Then
            Me._errorMessage = "TVAN BaseDbCn CONFIG Not FOUND> '" & oid & "|" & merchantID & "'"
            WriteLogs(False, "InsTVANRequest", Me._errorMessage, CreateLogFile(LogType.ERROR), False)
            Return Nothing
        End If

        Try
            ' Decryption failure is reported with the oid and merchant and stops the send.
            dbTVANConnStr = DecryptNORSAVAN(dbTVANConnStr, "YOUR_SECRET_KEY")
        Catch ex As Exception
            _errorMessage = "TVAN BaseDbCn CONFIG ERROR> '" & oid & "|" & merchantID & "'" & GetExMsg(ex)
            WriteLogs(False, "InsTVANRequest", Me._errorMessage, CreateLogFile(LogType.ERROR), False)
            Return Nothing
        End Try

        Try

            Dim info As String = "merchantID=" & merchantID & ";OID=" & oid & ";SampleID:=" & sampleID
            Dim invInfoSql = "exec GetInvoiceSignedContent @oid, @sampleID, @merchantID, @invccode"
            ' The stored procedure gets all four keys as parameters, and only its first table and
            ' first row are read.
            Dim TVANDt As DataTable = db.SelectQuery(invInfoSql,
                New List(Of SqlClient.SqlParameter)({
                    db.CreateSqlParam("@oid", SqlDbType.NVarChar, -1, oid),
                    db.CreateSqlParam("@sampleID", SqlDbType.NVarChar, -1, sampleID),
                    db.CreateSqlParam("@merchantID", SqlDbType.NVarChar, -1, merchantID),
                    db.CreateSqlParam("@invccode", SqlDbType.NVarChar, -1, invccode)
                }),
                CommandType.Text).Tables(0)
            If TVANDt.Rows.Count = 0 Then
                Me._errorMessage = "SYS_ERROR.GetInvoiceSignedContent '" & oid & "'.. EMPTY"
                WriteLogs(False, "InsTVANRequest", Me._errorMessage, CreateLogFile(LogType.ERROR), False)
                Return Nothing
            End If

            Dim TVANRow As DataRow = TVANDt.Rows(0)
            ' TaxNumber becomes MST in PostTCT and is the value checked against excludeMST.txt. A
            ' DBNull in these columns throws and ends in the outer Catch.
            Dim taxNumber As String = TVANRow("TaxNumber")
            Dim merchantName As String = TVANRow("MerchantName")

            ' Hóa đơn M tính tiền - cha nó gán prefix là C
            Dim IsHDMTT As Boolean = invSign.StartsWith("C")
            Dim IsInvcContentbinary As Boolean = TVANRow("IsInvcContentbinary")

            ' Hóa đơn trong Norvaria có dánh dấu mã M không?
            Dim IsMarkedMCCQT As Boolean = (invSign.Substring(3, 1) = "M")


            'GIAI DOAN DANG KY TONG HOP BANG MSCDK
            If IsInvcContentbinary Then

                ' A random last folder name keeps concurrent sends of the same invoice from
                ' overwriting each other's file.
                Dim tmpFolder As String = Path.Combine({Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "temp", merchantID, "sendToCQT", sampleID, invccode & "_" & RandomStringByGuid()})

                IO.Directory.CreateDirectory(tmpFolder)
                Dim content() As Byte = TVANRow("InvcContent")

                InvContentHelper.CreateXmlFileFromContent(content, tmpFolder)
                Dim fName As String = Util.CreateSlug(invSign & "_" & invccode, "_", 32)
                ' The signed XML is expected as <slug>signed.xml inside tmpFolder, where the slug
                ' is built from invSign and invccode.
                Dim filePath As String = Path.Combine(tmpFolder, fName & "signed.xml")
                If Not System.IO.File.Exists(filePath) Then
                    WriteLogs(False, "CreateXmlFileFromContent", "FILE NOT FOUND - PATH: " & filePath, CreateLogFile(LogType.ERROR), False)
                    Return Nothing
                End If
                Dim XmlFileContent As String = System.IO.File.ReadAllText(filePath)
                Dim invContentDataBase64 As String = ""

                Try
                    ' Unmarked invoices have the whole MCCQT element removed before encoding;
                    ' marked ones keep it.
                    If Not IsMarkedMCCQT Then XmlFileContent = Util.RemoveSubString(XmlFileContent, "<MCCQT>", "</MCCQT>", "")
                    invContentDataBase64 = Util.EncodeBase64(XmlFileContent)

                Catch ex As Exception
                    _errorMessage = "SYS_ERROR.EncodeBase64>" & info & "|" & Util.GetExMsg(ex)
                    WriteLogs(False, "EncodeBase64", Me._errorMessage, CreateLogFile(LogType.ERROR), False)
                    Return Nothing
                End Try

                ' retString makes a Nothing result compare equal to "", so an empty encoding stops
                ' here as well.
                If Funtion.retString(invContentDataBase64) = "" Then
                    _errorMessage = info & ":EncodeBase64 empty"
                    WriteLogs(False, "EncodeBase64", Me._errorMessage, CreateLogFile(LogType.ERROR), False)
                    Return Nothing
                End If
                Try
                    ' Only the XML file is removed, and a failed delete is ignored because the
                    ' content is already in memory.
                    IO.File.Delete(filePath)
                Catch xEx As Exception

                End Try

                ' ::: TVAN : Connect 2 Tax system

                ' State 1: Preparing Data Request send to CQT

                Dim MST As String = gvanTaxCode

                ' "V" plus the TVAN tax code. It is later passed as PostTCT's TVAN argument and
                ' becomes the MNGui sender.
                Dim PBan As String = "V" & tvanTaxCode

                ' The hyphenated GUID is used as @Oid by the V.VAN procedure; MTDiepGP is the GVAN
                ' tax code followed by the same GUID without hyphens.
                Dim MTDiep As String = Guid.NewGuid().ToString().ToUpper ' before Insert to DB!
                Dim MTDiepGP As String = MST & MTDiep.Replace("-", "") ' before Insert to DB!

                Dim MTDiepVAN As String = ""

                'HD mau != MLTDiep && HdonMoi
                Dim IsHdonKhongMa As Boolean = invSign.StartsWith("K")
                Dim executeGetNewMCCQT As String = ""
                Dim msgPostAuthInvoices As String = ""

                ' The test uses ToUpper, although GetTVANCfg has already uppercased TvanCode.
                If (TvanCode.ToUpper = "W.VAN") Then
                    ' wVAN: mỗi HĐ 1 mã giao dịch MTD duy nhất!
                    MST = gvanTaxCode
                    PBan = "V" & tvanTaxCode

                    MTDiepGP = MST & MTDiep.Replace("-", "") ' before Insert to DB!

                    ' W.VAN uses a second GUID, behind the TVAN tax code, so this code is
                    ' unrelated to MTDiepGP until the reset below.
                    MTDiepVAN = tvanTaxCode & Guid.NewGuid().ToString().ToUpper.Replace("-", "") ' before Insert to DB!

                    msgPostAuthInvoices = ""

                    ' ::: Khởi tạo api connect
                    Try
                        ' > Insert TVAN_MTD
                        sqlCmd = "update norvaria_invoices set MTDiep=@MTDiep where oid=@oid ;"
                        ' The code is saved on the invoice before posting, so a message accepted
                        ' by the gateway can always be matched back to this oid.
                        db.ExeQuery(sqlCmd,
                            New List(Of SqlClient.SqlParameter)({
                                db.CreateSqlParam("@MTDiep", SqlDbType.NVarChar, -1, MTDiepVAN),
                                db.CreateSqlParam("@oid", SqlDbType.NVarChar, -1, oid)
                            }),
                            CommandType.Text)

                    Catch ex As Exception
                        WriteLogs(False, "ConnectSQL_SR.ExeQuery", info & ":" & ex.Message, CreateLogFile(LogType.ERROR), False)
                        ' Insert failed >>> Reset last: TVANMaDinhDanhMTD 
                        sqlCmd = "Exec getRequest_CheckTrsfVAN_ToAgaint_v22 @oid,0 ;"
                        db.ExeQuery(sqlCmd,
                            New List(Of SqlClient.SqlParameter)({
                                db.CreateSqlParam("@oid", SqlDbType.NVarChar, -1, oid)
                            }),
                            CommandType.Text)

                        Return ""
                    End Try

                    ' The seconds-of-day value spreads calls across the configured ports.
                    Dim apiLink As String = Me.RetnAPILink(Me.SecondsOfDay.ToString, baseURL, baseLinkPortList, "")

                    Dim postRequestLink As String = ""
                    Dim MLTDiep As String = ""
                    Dim PBanMDDT As String = "2.0.0"
                    ' Picks the message type. "K26TAB" starts with K and gives 203 with no
                    ' authority code. "C26MAB" gives 206 with version 2.0.1, and PostTCT then
                    ' requires the signer. "C26TAB" gives 200, a request for an authority code.
                    If IsHdonKhongMa Then
                        ' Hdơn Mới ) HĐƠn gửi cho khách hay Nội bộ) + (Hdơn riêng hay tổng hợp): >> ko Cần cấp mã
                        postRequestLink = _actTVAN_postDLHoaDon_KhongMa
                        MLTDiep = "203"
                    Else
                        If IsMarkedMCCQT Then
                            postRequestLink = _actTVAN_postDLHoaDon_MTT
                            MLTDiep = "206"
                            PBanMDDT = "2.0.1"
                        Else
                            postRequestLink = _actTVAN_postYCCapMa_HDDT
                            MLTDiep = "200"
                        End If

                    End If

                    ' Positional mapping to PostTCT: taxNumber goes in as MST, PBanMDDT as PBan,
                    ' the local MST (GVAN tax code) as GVAN, and the local PBan ("V" plus TVAN tax
                    ' code) as TVAN. PostTCT returns True without posting when the tax code is
                    ' excluded, and that case continues as a success.
                    If Not PostTCT(oid, invccode, sampleID, invSign, merchantID, apiLink, postRequestLink, invContentDataBase64, MTDiepVAN, "DA", taxNumber, PBanMDDT, 1, MLTDiep, merchantName, MST, PBan, msgPostAuthInvoices, _signerToken) Then
                        Me._errorMessage = msgPostAuthInvoices

                        WriteLogs(False, "PostTCT", "ERROR: " & Me._errorMessage, CreateLogFile(LogType.ERROR), False)
                        pMCCQT = ""
                        Return Nothing

                    Else ' E_PostTCT Pass:
                        'GIAI DOAN TRACUU MTDiep

                        If Not IsHdonKhongMa Then
                            ' A short pause gives the gateway time to issue the code before the
                            ' first lookup. The lookup URL is the "/api/" base plus the action.
                            System.Threading.Thread.Sleep(1500)
                            apiLink = apiLink & _actTVAN_TracuuMTDiep

                            ' WSDL_TVANTracuuMTDiep returns False only on a non-OK status or an
                            ' exception inside its Try. An OK reply without maCQT returns True and
                            ' is only written to the error log, so that case is not queued here.
                            If Not WSDL_TVANTracuuMTDiep(oid, MTDiepVAN, pMCCQT, apiLink, sampleID, merchantID, pcsEmail, False, "") Then

                                RequestToServer_IntegrateTVAN(oid)
                            End If

                        End If
                    End If

                    ' ::: Reset:
                    MTDiepGP = MTDiepVAN

                End If

                ' V.VAN makes no HTTP call: the message goes to a stored procedure in the
                ' decrypted TVAN database and the code is then saved on the invoice. pMCCQT is not
                ' set on this path.
                If (TvanCode.ToUpper = "V.VAN") Then
                    'vvan: theo quy trình 51-52-32 trong doanh nghiệp thi có n Hdơn được tạo 1 mã giao dịch MTDiep lưu lên TCT và lưu số HĐ hoặc luu cứng?  --> ttxlthuế đại lý: chuyển qua vvan và thực hiên nối bảng lưu lại vào vvan ( ref vvan)
                    If IsHdonKhongMa Then
                        ' Hdơn Mới ) HĐƠn gửi cho khách hay Nội bộ) + (Hdơn riêng hay tổng hợp): >> ko Cần cấp mã ==>
                        executeGetNewMCCQT = "PostRequest_DLHoaDon_KhongMa_HDDT"
                    Else
                        executeGetNewMCCQT = "PostRequest_YCCapMa_HDDT"

                    End If
                    MTDiepGP = MST & MTDiep.Replace("-", "") ' before Insert to DB!

                    '================= VVAN KO cấp mã +>> SQL  --check update từ sql, nếu có thì update thứ tự CQThuế, vvan
                    Dim dbVVan As New DBHelpEx(dbTVANConnStr, 36000, True)
                    ' The procedure name itself is the command text, with the same 203/200 split
                    ' as W.VAN. MTDiepGP is passed as both MTDiep and MTDiepGoc, and the seller's
                    ' GvanSiteID as SessionID.
                    dbVVan.ExeQuery(executeGetNewMCCQT,
                        New List(Of SqlClient.SqlParameter)({
                            dbVVan.CreateSqlParam("@Oid", SqlDbType.VarChar, 100, MTDiep),
                            dbVVan.CreateSqlParam("@valuExc", SqlDbType.Int, 0, 0),
                                dbVVan.CreateSqlParam("@PBan", SqlDbType.VarChar, 10, "2.0.0"),
                                dbVVan.CreateSqlParam("@MNGui", SqlDbType.VarChar, 50, MST),
                                dbVVan.CreateSqlParam("@MNNhan", SqlDbType.VarChar, 50, PBan),
                                dbVVan.CreateSqlParam("@MTDiep", SqlDbType.VarChar, 50, MTDiepGP),
                                dbVVan.CreateSqlParam("@MTDTChieu", SqlDbType.VarChar, 50, ""),
                                dbVVan.CreateSqlParam("@MTDiepGoc", SqlDbType.VarChar, 50, MTDiepGP),
                                dbVVan.CreateSqlParam("@MST", SqlDbType.VarChar, 20, taxNumber),
                                dbVVan.CreateSqlParam("@SLuong", SqlDbType.Int, 0, 1),
                                dbVVan.CreateSqlParam("@xmlTDiepBase64", SqlDbType.VarChar, -1, invContentDataBase64),
                                dbVVan.CreateSqlParam("@TNNT", SqlDbType.NVarChar, 500, merchantName),
                                dbVVan.CreateSqlParam("@SessionID", SqlDbType.VarChar, 50, sellerGvanSiteID)
                        }),
                            CommandType.StoredProcedure)

                    ' > Insert TVAN_MTD
                    sqlCmd = "update norvaria_invoices set MTDiep=@MTDiep where oid=@oid ;"
                    db.ExeQuery(sqlCmd,
                        New List(Of SqlClient.SqlParameter)({
                            db.CreateSqlParam("@MTDiep", SqlDbType.NVarChar, -1, MTDiepGP),
                            db.CreateSqlParam("@oid", SqlDbType.NVarChar, -1, oid)
                        }),
                        CommandType.Text)

                End If

                ' GetTVANCfg has uppercased TvanCode, so this matches any case. A TvanCode other
                ' than W.VAN, V.VAN or F.VAN reaches the next line with MTDiepGP, and nothing has
                ' been posted or saved.
                If (TvanCode = "F.VAN") Then
                    _errorMessage = "SYS_ERROR.TvanCode > NOT SUPPORT"
                    Return Nothing
                End If

                Return MTDiepGP & ""

            End If

        Catch ex As Exception
            ' Every exception thrown inside the Try ends here as Nothing, including those from the
            ' lookup and queue calls.
            _errorMessage = "Exception: " & Util.GetExMsg(ex)
            WriteLogs(False, "InsTVANRequest", Me._errorMessage, CreateLogFile(LogType.ERROR), False)
            Return Nothing

        End Try

        ' Reached only when IsInvcContentbinary is False; the message points the user to the tax
        ' portal's history.
        _errorMessage = "Hãy truy cập trang web https://hoadondientu.gdt.gov.vn/ để kiểm tra lại lịch sử truyền nhận !"
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the base link plus "/api/", choosing a port from a "|"-separated list by taskID
    ''' modulo the entry count. With "8080|8081|8082" and taskID 605, 605 Mod 3 = 2, giving
    ''' base:8082/api/. An empty entry or an empty list drops the port, and an empty base or a
    ''' non-numeric taskID returns "".
    ''' </summary>
    Private Function RetnAPILink(taskID As String, ByVal pstrTvanBaseLink As String, pstrTvanBaseLinkPortList As String, Optional ByRef pstrExceptionMessage As String = "") As String
        Try

            If pstrTvanBaseLink <> "" Then
                If pstrTvanBaseLinkPortList <> "" Then
                    ' Splitting "8080|" yields two entries, so every other taskID lands on the
                    ' empty one and gets no port.
                    Dim numberPort As Integer = CInt(taskID) Mod (pstrTvanBaseLinkPortList.Split("|"c)).Length
                    Dim curPort As String = ((pstrTvanBaseLinkPortList.Split("|"c))(numberPort))
                    If curPort.Trim <> "" Then
                        Return pstrTvanBaseLink & ":" & curPort & "/api/"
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
    ''' Counts seconds since midnight of today's local date read as UTC;
    ''' at 00:10:05 UTC on the same date it returns 605. Abs keeps the value non-negative when the
    ''' two dates differ. Its only use here is picking a port.
    ''' </summary>
    Private Function SecondsOfDay() As Integer
        Dim dayStart As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0, DateTimeKind.Utc)
        Dim timeSpan As TimeSpan = Now.ToUniversalTime - dayStart
        ' Floor and Abs work on Double, and the result is converted implicitly to the Integer
        ' return type.
        Return Math.Abs(Math.Floor(timeSpan.TotalSeconds))
    End Function

#Region "POST API"
    ''' <summary>
    ''' Wraps one Base64 invoice in a _frmXmlTDiep message, signs it when MLTDiep is 206, and posts
    ''' it as JSON to BaseLink plus the action. Returns True on HTTP 200, and also when
    ''' AllowPostToTCT refuses MST, which leaves a note in errMessage. Every failure returns False
    ''' with the reason in errMessage.
    ''' </summary>
    Private Function PostTCT(ByVal oid As String,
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
                             Optional _signerToken As SignTokenEx = Nothing) As Boolean
        Dim phatTDiepBy_NNT = ""
        Dim xmlStr = ""
        ' A V anywhere in the code, not only at the start, leaves it unchanged; otherwise one is
        ' put in front. This prefixed code is sent as both MTDiep and MTDiepVAN.
        Dim editMTDiepPrefix As String = IIf(mTDiepVAN.Contains("V"), mTDiepVAN, "V" & mTDiepVAN)
        Dim client As RestClient
        Dim request As RestRequest
        Dim apiParam = ""

        Try

            If xmlTDiepBase64 <> "" Then

                Dim xmlTDiepDOM As New XmlDocument
                Dim xmlHDiepRoot As New XmlDocument

                ' Set before LoadXml so the posted text keeps the same whitespace the signature
                ' covers.
                xmlTDiepDOM.PreserveWhitespace = True
                xmlTDiepDOM.LoadXml(_frmXmlTDiep)

                '1. Phiên bản
                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/PBan"), PBan)

                '2. Loại thông điệp
                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/MLTDiep"), MLTDiep)
                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/MTDTChieu"), "") 'default = "" / MTD Hủy
                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/MST"), MST)
                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/SLuong"), SLuong.ToString)

                ' The decoded invoice must be well-formed XML with one root, or LoadXml throws
                ' into the outer Catch.
                xmlHDiepRoot.LoadXml(Util.DecodeBase64(xmlTDiepBase64))

                Dim nodeCopy = TryCast(xmlTDiepDOM.SelectSingleNode("//TDiep/DLieu"), XmlElement)

                Dim nodeToSignID As String = "td-dlhd-mtt"

                If nodeCopy IsNot Nothing Then
                    ' RemoveAll drops the "@TKhai" placeholder and any attributes. The Id is then
                    ' set so the signer can find DLieu by nodeToSignID.
                    nodeCopy.RemoveAll()
                    nodeCopy.SetAttribute("Id", nodeToSignID)
                    nodeCopy.AppendChild(xmlTDiepDOM.ImportNode(xmlHDiepRoot.DocumentElement, True))
                End If

                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/MTDiep"), editMTDiepPrefix)
                ' TVAN is the caller's "V" plus TVAN tax code, used as the sender; the receiver is
                ' always "TCT".
                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/MNGui"), TVAN)
                sysSetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/TTChung/MNNhan"), "TCT")

                ' Unsigned messages, types 200 and 203, are posted as built here.
                xmlStr = xmlTDiepDOM.InnerXml

                Dim debugTDiepPath As String = ""

                If MLTDiep = "206" Then

                    If _signerToken Is Nothing Then
                        errMessage = "_signerToken Nothing"
                        Return False
                    End If

                    ' _frmXmlTDiep has no CKSNNT, so it is appended as the last child of TDiep.
                    ' The signer needs it as the anchor for the signature.
                    If xmlTDiepDOM.SelectSingleNode("//TDiep/CKSNNT") Is Nothing Then
                        Dim xmlElementCKS As XmlElement = xmlTDiepDOM.CreateElement("CKSNNT")

                        xmlTDiepDOM.SelectSingleNode("//TDiep").AppendChild(xmlElementCKS)

                    End If

                    Dim SignXmlDoc As XmlDocument = _signerToken.SignXmlContent(xmlTDiepDOM,
                                          _signerToken.dateNow,
                                          "//TDiep/CKSNNT",
                                          "//TDiep/DLieu",
                                          nodeToSignID,
                                          False)
                    If SignXmlDoc Is Nothing Then
                        errMessage = "HĐ M.tính tiền >> Sign TDiep by NNT>>FAIL" & _signerToken.message
                        Return False
                    End If

                    xmlStr = SignXmlDoc.InnerXml

                    ' A copy of the signed message is written for inspection, and any failure to
                    ' write it is ignored. Its path is reported only when posting is refused by
                    ' configuration.
                    Try
                        Dim testPath As String = Path.Combine(Application.StartupPath, "temp", merchantID, "test-post-tct")
                        IO.Directory.CreateDirectory(testPath)
                        debugTDiepPath = Path.Combine(testPath, CreateSlug(MLTDiep & "-" & oid, "-", 32) & "signed.xml")
                        IO.File.WriteAllText(debugTDiepPath, xmlStr)

                    Catch ex As Exception

                    End Try

                End If

                ' Checked after building and signing, so an excluded tax code still produces a
                ' debug file but never reaches the gateway.
                If Not AllowPostToTCT(MST) Then
                    errMessage = "NO PostToTCT By Config >>" & MST & ">>FileData: " & debugTDiepPath
                    Return True
                End If

                Dim TDiep_SoHDon As String = ""
                ' Builds a short label from the invoice header, for example "1/C26TAB - SHĐ:15". A
                ' missing node gives an empty part rather than an error.
                TDiep_SoHDon = sysRetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/KHMSHDon")) & "/" & sysRetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/KHHDon")) & " - SHĐ:" & sysRetInnerTextOfXMLnode(xmlTDiepDOM.SelectSingleNode("//TDiep/DLieu/HDon/DLHDon/TTChung/SHDon"))

                Dim isSignedByNnt As Boolean = True
                Dim _jsondata As New PostDataStruct With {
                             .xmlContent = xmlStr,
                             .MLTDiep = MLTDiep,
                             .OID = oid,
                             .TNNT = TNNT,
                             .MTDiepVAN = editMTDiepPrefix,
                             .MTCGPhap = GVAN,
                             .DGiai = "Hóa đơn chờ cấp mã CQT",
                             .MSo = TDiep_SoHDon,
                             .SVRSite = winSectionID
                            }
                apiParam = JsonConvert.SerializeObject(_jsondata)

                Try
                    client = New RestClient(BaseLink)
                    request = New RestRequest(actTVAN_postHDDT, Method.POST)

                    request.AddJsonBody(apiParam)

                    Dim response As IRestResponse = client.Execute(request)
                    ' A transport failure leaves StatusCode at 0, so it takes this branch too. An
                    ' empty body is replaced by a message carrying the status code.
                    If Not response.StatusCode = HttpStatusCode.OK Then
                        errMessage = response.Content
                        If String.IsNullOrWhiteSpace(errMessage) Then errMessage = "iResponse.Content>>Empty | iResponse.StatusCode>>" & response.StatusCode
                        Return False
                    End If
                Catch ex As Exception
                    errMessage = ex.Message
                    If ex.InnerException IsNot Nothing Then errMessage = errMessage & "|" & ex.InnerException.Message

                    Return False
                End Try
            Else
                errMessage = "Nội dung xmlTDiepBase64 null"
                Return False
            End If

        Catch ex As Exception
            errMessage = ex.Message
            If ex.InnerException IsNot Nothing Then errMessage = errMessage & "|" & ex.InnerException.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Puts the oid on a queue table through Ins_Request_IntegrateTVAN. Exceptions are not caught
    ''' here and go to the caller.
    ''' </summary>
    Private Sub RequestToServer_IntegrateTVAN(ByVal OID As String)
        Dim execInsertRES As String = "EXEC Ins_Request_IntegrateTVAN @OID"
        Dim db As New DBHelpEx(norvariaConnectionStr, 36000, True)
        db.ExeQuery(execInsertRES,
            New List(Of SqlClient.SqlParameter)({
                db.CreateSqlParam("@OID", SqlDbType.NVarChar, -1, OID)
            }),
            CommandType.Text)
    End Sub

    ''' <summary>
    ''' Looks up the authority code for a message code by GET and saves it with the invoice. Returns
    ''' True for any HTTP 200, even one without maCQT. It returns False for a non-OK status, a parse
    ''' or save-step exception, or an empty _strPath. pMsgExecute carries the detail, and it is
    ''' empty only after a successful save.
    ''' </summary>
    Private Function WSDL_TVANTracuuMTDiep(Optional pstrOID As String = "",
                                           Optional pstrMTDiep As String = "",
                                           Optional ByRef pstrMCCQT As String = "",
                                           Optional _strPath As String = "",
                                           Optional pSampleID As String = "",
                                           Optional pCmpnID As String = "",
                                           Optional pCsEmail As String = "",
                                           Optional IsCustomSendMail As Boolean = False,
                                           Optional ByRef pMsgExecute As String = "") As Boolean
        Dim MTDiepVAN As String = ""
        ' The same V rule as PostTCT, so the lookup uses the code exactly as it was posted.
        If Not pstrMTDiep.Contains("V") Then
            MTDiepVAN = "V" & pstrMTDiep
        Else
            MTDiepVAN = pstrMTDiep
        End If

        If _strPath.Trim <> "" Then
            Dim sucess As Boolean = True
            Dim request As New RestSharp.RestRequest With {
                .Method = Method.GET,
                .RequestFormat = DataFormat.Json
            }

            ' The code is appended without URL encoding. It is built from tax codes and hex
            ' digits, so it needs none.
            _strPath += "?MTDiep=" & MTDiepVAN

            Dim client = New RestSharp.RestClient(_strPath)
            ' Late-bound Object calls, which VB compiles only with Option Strict off. Send and
            ' Wait sit outside the Try, so their exceptions go to the caller.
            Dim responseTask As Object = client.ExecuteTaskAsync(request)
            responseTask.Wait()
            Dim iResponse As Object = responseTask.Result

            Try
                If iResponse.StatusCode = HttpStatusCode.OK Then
                    Dim resultJson As JObject = JsonConvert.DeserializeObject(iResponse.Content)
                    ' A reply without maCQT leaves pstrMCCQT as the caller passed it.
                    If resultJson.GetValue("maCQT") IsNot Nothing Then
                        pstrMCCQT = resultJson.GetValue("maCQT").ToString
                    End If

                    If pstrMCCQT <> "" Then
                        ' When a code is present, all five of these keys must exist; a missing one
                        ' throws on ToString and ends in the Catch as False.
                        Dim xmlContentBase64 As String = resultJson.GetValue("xmlContentBase64").ToString
                        Dim MST As String = resultJson.GetValue("mst").ToString
                        Dim SHDon As String = resultJson.GetValue("soHDon").ToString
                        Dim KHMSHDon As String = resultJson.GetValue("khieuMauHDon").ToString
                        Dim KHHDon As String = resultJson.GetValue("khieuHDon").ToString

                        ' The unprefixed code is saved, matching what InsTVANRequest stored in
                        ' norvaria_invoices. A failed save still returns True below, with the
                        ' reason only in pMsgExecute.
                        If UpdateMCQTtoBill(pstrOID, pstrMTDiep, xmlContentBase64, MST, SHDon, KHMSHDon, KHHDon, pstrMCCQT, pSampleID, pCmpnID, pCsEmail, IsCustomSendMail) Then
                            pMsgExecute = ""
                        Else
                            pMsgExecute = "MCCQT NOT OK ! " & iResponse.Content

                        End If

                    Else
                        pMsgExecute = "MCCQT NOT OK ! " & iResponse.Content
                        UpdateMCQT_Erlog(pstrOID, pstrMTDiep, iResponse.Content)
                    End If

                    Return True
                Else
                    pMsgExecute = "MCCQT NOT OK ! " & iResponse.Content
                    UpdateMCQT_Erlog(pstrOID, pstrMTDiep, iResponse.Content)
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
    ''' Saves the authority code, invoice numbers and returned XML through
    ''' Insert_InvContent_MCCQT_v22, using named parameters. It returns False only when the call
    ''' throws; the exception is swallowed.
    ''' </summary>
    Private Function UpdateMCQTtoBill(ByVal pstrOID As String, ByVal pstrMTDiepGP As String,
                                  ByVal pinvContentDataBase64 As String, ByVal MST As String, ByVal SHDon As String, ByVal KHMSHDon As String, ByVal KHHDon As String,
                                  ByVal MCCQT As String, ByVal pSampleID As String,
                                  ByVal pCmpnID As String, ByVal pCsEmail As String, ByVal IsCustomSendMail As Boolean) As Boolean
        Dim sqlCmd, msgError As String
        sqlCmd = ""
        msgError = ""

        Try
            sqlCmd = "exec Insert_InvContent_MCCQT_v22 @MTDiep=@MTDiep," &
                    "@NNT=@NNT, @SHDon=@SHDon, @KHMSHDon=@KHMSHDon, @KHHDon=@KHHDon, @MCCQT=@MCCQT, @XMLContentBase64=@XMLContentBase64," &
                             "@SampleID = @SampleID, @OID =@OID, @csEmail =@csEmail, @CmpnID =@CmpnID," &
                             "@IsCustomSendMail=@IsCustomSendMail"

            Dim db As New DBHelpEx(norvariaConnectionStr, 36000, True)
            db.ExeQuery(sqlCmd,
                New List(Of SqlClient.SqlParameter)({
                    db.CreateSqlParam("@MTDiep", SqlDbType.NVarChar, -1, pstrMTDiepGP),
                    db.CreateSqlParam("@NNT", SqlDbType.NVarChar, -1, MST),
                    db.CreateSqlParam("@SHDon", SqlDbType.NVarChar, -1, SHDon),
                    db.CreateSqlParam("@KHMSHDon", SqlDbType.NVarChar, -1, KHMSHDon),
                    db.CreateSqlParam("@KHHDon", SqlDbType.NVarChar, -1, KHHDon),
                    db.CreateSqlParam("@MCCQT", SqlDbType.NVarChar, -1, MCCQT),
                    db.CreateSqlParam("@XMLContentBase64", SqlDbType.VarChar, -1, pinvContentDataBase64),
                    db.CreateSqlParam("@SampleID", SqlDbType.NVarChar, -1, pSampleID),
                    db.CreateSqlParam("@OID", SqlDbType.NVarChar, -1, pstrOID),
                    db.CreateSqlParam("@csEmail", SqlDbType.NVarChar, -1, pCsEmail),
                    db.CreateSqlParam("@CmpnID", SqlDbType.NVarChar, -1, pCmpnID),
                    db.CreateSqlParam("@IsCustomSendMail", SqlDbType.Int, 0, IIf(IsCustomSendMail, 1, 0))
                }),
                CommandType.Text)

            If msgError.Trim <> "" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the gateway's reply against the oid and message code. Any exception is swallowed, so
    ''' a logging failure never changes the lookup's result.
    ''' </summary>
    Private Sub UpdateMCQT_Erlog(ByVal pstrOID As String, ByVal pstrMTDiepGP As String,
                              ByVal pMsgError As String)
        Dim sqlCmd, msgError As String
        sqlCmd = ""
        msgError = ""
        Try

            sqlCmd = "exec Insert_InvContent_MCCQT_v22Erlog " &
                    "@OID=@OID," &
                    "@MTDiep=@MTDiep,@MsgError=@MsgError"
            Dim db As New DBHelpEx(norvariaConnectionStr, 36000, True)
            db.ExeQuery(sqlCmd,
                New List(Of SqlClient.SqlParameter)({
                    db.CreateSqlParam("@OID", SqlDbType.NVarChar, -1, pstrOID),
                    db.CreateSqlParam("@MTDiep", SqlDbType.NVarChar, -1, pstrMTDiepGP),
                    db.CreateSqlParam("@MsgError", SqlDbType.NVarChar, -1, pMsgError)
                }),
                CommandType.Text)

            If msgError.Trim <> "" Then
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads excludeMST.txt from the startup folder on each call. A missing file allows every tax
    ''' code. Lines starting with "#" are skipped, and an exact, case-sensitive match refuses
    ''' posting.
    ''' </summary>
    Public Function AllowPostToTCT(ByVal taxCode As String) As Boolean
        Dim strPath As String = Path.Combine(Application.StartupPath, "excludeMST.txt")
        If File.Exists(strPath) Then
            Dim lines() As String = File.ReadAllLines(strPath)
            For Each singleLine As String In lines
                ' VB Trim strips only spaces, then every tab is removed. " 0101\t" becomes "0101",
                ' but in "0101 \t" the space before the tab survives and the line will not match.
                singleLine = Trim(singleLine).Replace(vbTab, "")
                If Not singleLine.StartsWith("#") AndAlso singleLine = taxCode Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

#Region "Xu ly XmlNode"
    ''' <summary>
    ''' Trả về nội dung của thẻ
    ''' </summary>
    Private Function sysRetInnerTextOfXMLnode(ByVal _xmlNode As Object) As String
        ' Late-bound InnerText; a missing node reads as "" so optional header fields cannot throw.
        Return If(_xmlNode IsNot Nothing, _xmlNode.InnerText, "")
    End Function

    ''' <summary>
    ''' Returns False and changes nothing when the node is missing. Callers here ignore the result,
    ''' so absent elements are skipped silently. A number passed in becomes its text, so 1 becomes
    ''' "1".
    ''' </summary>
    Private Function sysSetInnerTextOfXMLnode(ByVal _xmlNode As Object, ByVal pInnerText As String) As Boolean
        If _xmlNode IsNot Nothing Then
            _xmlNode.InnerText = pInnerText
            Return True
        End If
        Return False
    End Function

#End Region
#End Region

End Class
