Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports System.Xml
Imports [Select].Pdf
Imports PrivoDor

''' <summary>
''' Module that takes one encrypted request file from the DATA folder, builds an XML declaration
''' from remote data, signs it with a token, optionally posts it onward, stores the signed content
''' and reports each stage through ReportSignStatus.
''' </summary>
Module Sign_DKTD_HDDT_01
    ''' <summary>
    ''' Runs one request end to end. It decrypts the first matching file and splits it into at least
    ''' nine semicolon fields. It then validates and deletes the file, loads company configuration,
    ''' builds and signs the XML, posts it when allowed and saves it. Once "RECEIVE" has been
    ''' reported, most exits report "ERROR" or, at the end, "SIGNED" under the same requestID.
    ''' </summary>
    Sub SignProcess()
        Dim decKey As String = ""

        ' Paths are resolved from the executable's folder, not the working directory, so DATA and
        ' the output "files" folder sit beside the assembly.
        Dim currentPath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        Dim DataPath As String = currentPath & "\DATA"
        DirExistsFolder(DataPath)
        ' Only listFile(0) is handled per call, and any other matching files wait for later calls.
        ' Directory.GetFiles does not guarantee an order, so which pending file runs first is not
        ' fixed.
        Dim listFile = Directory.GetFiles(DataPath, "DKTD_HDDT_01_*.log")

        If listFile.Length = 0 Then Exit Sub
        Dim requestFile As String = listFile(0)
        WriteLogs(True, "LoadDataFile START", requestFile, CreateLogFile(LogType.INFO), True)
        ' Read whole file to String
        Dim wholeFile = ""
        Dim strData = ""
        ' If reading or decrypting fails, the file is deleted so the same broken request is not
        ' picked up again on the next call.
        Try
            wholeFile = File.ReadAllText(requestFile)
            strData = DecryptNORSAVAN(wholeFile, decKey)
        Catch ex As Exception
            WriteLogs(False, "LoadDataFile", ex.Message, CreateLogFile(LogType.ERROR), True)
            File.Delete(requestFile)
            Exit Sub
        End Try


        ' Expected field order is: 0 request kind, 1 sign status, 2 "kind:taxcode", 3 process
        ' name, 4 OID, 5 report base API, 6 report action, 7 login triple and 8 merchantID. Fields
        ' beyond index 8 are ignored.
        Dim data = strData.Split(";")
        ' An exception inside this block is logged under "File.Delete", and the method then
        ' continues reading the fields below.
        Try
            If data.Length < 9 Then
                WriteLogs(False, "LoadDataFile", "Missing partition data (only " & data.Length & " / 9 fields", CreateLogFile(LogType.ERROR), True)
                File.Delete(requestFile)
                Exit Sub
            End If


            Dim REQ As String = data(0)
            ' The comparison is case-insensitive, so "dktd_hddt_01" is accepted. A file of any
            ' other kind is deleted without a log entry.
            If REQ.ToUpper <> "DKTD_HDDT_01" Then
                ' not my request
                File.Delete(requestFile)
                Exit Sub
            End If
        Catch ex As Exception
            WriteLogs(False, "File.Delete", "Lỗi xóa file: " & requestFile, CreateLogFile(LogType.ERROR), True)

        End Try
        Dim signStatus = data(1)
        Dim objTaxcodeInfo = data(2).Split(":")
        Dim processName = data(3)
        Dim OID = data(4)

        Dim reportBaseAPI = data(5)
        Dim reportAction = data(6)
        ' The separator is the multi-character string "(-_-)!", and StringSplitOptions.None keeps
        ' empty parts. For example, "host(-_-)!user(-_-)!pw" gives three parts, and
        ' "host(-_-)!(-_-)!pw" also gives three, with an empty user.
        Dim loginParts = data(7).Split(New String() {"(-_-)!"}, StringSplitOptions.None)


        Dim merchantID = data(8)
        ' Single quotes are stripped before the emptiness check because merchantID is later placed
        ' inside a quoted EXEC argument. A value of only quotes and spaces counts as missing.
        merchantID = merchantID.Replace("'", "").Trim
        If merchantID = "" Then
            WriteLogs(False, "LoadDataFile", "Missing merchantID fields", CreateLogFile(LogType.ERROR), True)
            File.Delete(requestFile)
            Exit Sub
        End If


        ' Combines the OID with 10 random characters, so repeated runs for the same OID report
        ' under different IDs. OID "A1" yields "A1_" followed by ten characters.
        Dim requestID As String = OID & "_" & RandomString(10, True)
        ' Derived from the status field. "21" gives ProcessType "2" with isCountersign True, while
        ' "2" or "20" leaves isCountersign False.
        Dim ProcessType = Left(signStatus, 1)
        Dim isCountersign = False
        If signStatus.Length > 1 Then
            If signStatus.Substring(1, 1) = "1" Then
                isCountersign = True
            End If
        End If


        If loginParts.Length < 3 Then
            WriteLogs(False, "LoadDataFile", "Missing server, user or password", CreateLogFile(LogType.ERROR), True)
            File.Delete(requestFile)
            Exit Sub
        End If
        Dim strHost As String = loginParts(0)
        Dim username As String = loginParts(1)
        Dim strPassword As String = loginParts(2)
        ' strCn keeps the raw parts and feeds the DBHelpEx below. The shared strCn_NORVARIA and
        ' strCn_PVAT use trimmed parts and two different catalogs.
        Dim strCn = "Data Source=" & strHost & ";Initial Catalog=NorsavanNORVARIA; User Id=" & username & "; Password=" & strPassword & ";"

        strCn_NORVARIA = "Data Source=" & strHost.Trim & ";Initial Catalog=NorsavanNORVARIA; User Id= " & username.Trim & "; Password=" & strPassword.Trim & ";"
        strCn_PVAT = "Data Source=" & strHost.Trim & ";Initial Catalog=NorsavanControlNORVARIA; User Id= " & username.Trim & "; Password=" & strPassword.Trim & ";"

        ' First status report, sent only after the credentials and merchantID have passed
        ' validation. Earlier exits report nothing.
        ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "RECEIVE", "OK", "")

        Dim isCheckAllowCKS As Boolean = True
        Dim strMST As String
        ' The field must contain a colon. "DN:123" gives strMST "123" and turns the token check
        ' on, while "CN:123" gives the same strMST with the check off.
        If objTaxcodeInfo.Length > 1 Then
            strMST = objTaxcodeInfo(1)
            isCheckAllowCKS = IIf(objTaxcodeInfo(0) = "DN", True, False)
        Else
            WriteLogs(False, "File.Delete", "objTaxcodeInfo invalid format: " & data(2), CreateLogFile(LogType.ERROR), True)
            File.Delete(requestFile)
            Exit Sub
        End If


        ' The request file is deleted only here on the success path. From this point failures are
        ' reported instead of being left for a retry.
        File.Delete(requestFile)
        WriteLogs(False, "getFile", requestID & " | Thực thi request start ", CreateLogFile(LogType.DEBUG), True)
        Dim msgError = ""

        Dim dba As DBHelpEx = New DBHelpEx(strCn, 36000, True)

        Dim strSQL As String = ""
        Dim taxvanCode = ""
        Dim taxvanSiteID = ""
        Dim taxvanTaxCode = ""
        Dim gvanTaxCode = ""
        Dim baseLink As String = ""
        Dim baseLinkAPI As String = ""


        ' Only the first row of the first table is read. It supplies the TVAN code (uppercased),
        ' the site ID, both tax codes and the two link parts used for every later remote call.
        Dim DataMaster As DataSet = dba.SelectQuery("EXEC norsavanConfigure.dbo.norsavanGetCompanyInfo '" & merchantID & "'", Nothing, CommandType.Text)
        If Not (DataMaster Is Nothing) AndAlso Not (DataMaster.Tables.Count = 0) AndAlso Not (DataMaster.Tables(0).Rows.Count = 0) Then
            Dim dtr As DataRow = DataMaster.Tables(0).Rows(0)
            taxvanCode = Funtion.retString(dtr("TvanCode")).ToUpper

            taxvanSiteID = Funtion.retString(dtr("GvanSiteID"))
            gvanTaxCode = Funtion.retString(dtr("GvanTaxCode"))
            taxvanTaxCode = Funtion.retString(dtr("TvanTaxCode"))
            baseLink = Funtion.retString(dtr("BaseLink"))
            baseLinkAPI = Funtion.retString(dtr("BaseLinkPortList"))
        Else
            msgError = "TVAN CONFIG Not FOUND> '" & OID & "|" & merchantID & "'"
            WriteLogs(False, "SignProcess", msgError, CreateLogFile(LogType.ERROR), False)
            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", msgError, "")
            Exit Sub
        End If

        If String.IsNullOrEmpty(baseLink) Then
            msgError = "TVAN BaseLink CONFIG Not FOUND> '" & OID & "|" & merchantID & "'"
            WriteLogs(False, "SignProcess", msgError, CreateLogFile(LogType.ERROR), False)
            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", msgError, "")
            Exit Sub
        End If
        ' SecondsOfDay is passed into RetnAPILink, and the link is rebuilt with a fresh value
        ' before each later remote call instead of reusing this one.
        Dim epochTime As String = norsavanApplicationFunction.SecondsOfDay.ToString
        Dim link_api As String
        link_api = norsavanApplicationFunction.RetnAPILink(epochTime, baseLink, baseLinkAPI, "")
        Dim fileName As String
        Try

            ' Output goes to one folder per day named yyyyMMdd under "files". CreateDirectory does
            ' nothing when the folder already exists.
            Dim outputDir = IO.Path.Combine(currentPath, "files", Now.ToString("yyyyMMdd"))

            Directory.CreateDirectory(outputDir)
            fileName = "tk-" & OID & ".xml"


            ' A rerun for the same OID on the same day overwrites this unsigned file, because the
            ' name depends only on the OID.
            Dim xmlFileTemp = IO.Path.Combine(outputDir, fileName)
            ' CreateXMLFile_API fills msgError through its ByRef parameter, so the logged text
            ' comes from the failing query or build step.
            If Not CreateXMLFile_API(currentPath, OID, xmlFileTemp, msgError, link_api) Then
                WriteLogs(False, "SignProcess - TK01", msgError, CreateLogFile(LogType.ERROR), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", msgError, "")
                Exit Sub
            End If

            Dim xDoc As XmlDocument = New XmlDocument
            xDoc.Load(xmlFileTemp)
            ' Lowercased with hyphens removed. OID "AB-12" gives "tk-ab12", which is passed to the
            ' signer below.
            Dim toKhai_Id = "tk-" & OID.ToLower.Replace("-", "")

            Dim companyName As String = ""
            Dim taxCode As String = ""

            Try
                ' If either node is missing, SelectSingleNode returns Nothing and InnerText
                ' throws. The catch then reports "EXCEPTION".
                Dim xNodeTNNT As XmlNode = xDoc.SelectSingleNode("//TKhai/DLTKhai/TTChung/TNNT")
                companyName = xNodeTNNT.InnerText

                Dim xNodeMST As XmlNode = xDoc.SelectSingleNode("//TKhai/DLTKhai/TTChung/MST")
                taxCode = xNodeMST.InnerText

            Catch ex As Exception
                WriteLogs(False, "TK01/SignProcess", ex.Message, CreateLogFile(LogType.ERROR), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "EXCEPTION", "")

                Exit Sub
            End Try
            Dim tokenInfo As SignTokenEx = New SignTokenEx


            ' A token is selected by strMST only when the tax-code field started with "DN".
            ' Otherwise SignXmlFile_Ex2 runs on a SignTokenEx without this selection.
            If isCheckAllowCKS Then
                If Not tokenInfo.SelectTokenForMerchant(strMST, "", False, "") Then
                    WriteLogs(False, "SelectTokenForMerchant", "Không tìm thấy token cks, mst: " & strMST, CreateLogFile(LogType.ERROR), True)
                    ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "TOKEN_NOT_FOUND", "")
                    Exit Sub
                End If
            End If


            WriteLogs(True, "OK", requestID & "0.GET TOKEN DONE", CreateLogFile(LogType.DEBUG), True)
            ' Every ".xml" in the path is replaced with the suffix plus "ddHHmmss". For example,
            ' "tk-AB.xml" becomes "tk-AB__signed_05143022.xml", so each run keeps its own signed
            ' copy.
            Dim xmlFileSigned = xmlFileTemp.Replace(".xml", "__signed_" & Now.ToString("ddHHmmss") & ".xml")
            Dim isSigned As Boolean = tokenInfo.SignXmlFile_Ex2(xmlFileTemp, xmlFileSigned, Now, "/TKhai/DSCKS/NNT", "/TKhai/DLTKhai", toKhai_Id)

            If Not isSigned Then
                WriteLogs(True, "OK", requestID & "1.SIGN  FAIL: " & tokenInfo.message, CreateLogFile(LogType.DEBUG), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "TOKEN_FAIL", "")

                Exit Sub
            End If
            WriteLogs(True, "OK", requestID & "1.SIGN  DONE", CreateLogFile(LogType.DEBUG), True)
            ' A true result alone is not trusted. The signed file must also exist before its text
            ' is read.
            If Not File.Exists(xmlFileSigned) Then
                WriteLogs(True, "OK", requestID & "1.1.CHECK File SIGN  FAIL: " & tokenInfo.message, CreateLogFile(LogType.DEBUG), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "NO_SIGNED_FILE", "")

                Exit Sub
            End If
            Dim strFileSigned As String = File.ReadAllText(xmlFileSigned)
            ' The whole signed document is Base64-encoded once, and the same string is both posted
            ' and stored through TVAN_PublicInfo_Ins.
            Dim base64Content As String = Util.EncodeBase64(strFileSigned)
            Dim tvanCodeName As String = ""
            Dim GTGT_NAME As String = ""

            ' When posting is not allowed, the signed content is still stored and "SIGNED" is
            ' reported. Only the log line marks the skipped post.
            Dim isAllowPost As Boolean = New TVANTranfer().AllowPostToTCT(strMST)


            If isAllowPost Then
                ' taxvanCode was uppercased on load, so any casing of "W.VAN" in configuration
                ' matches. Any other code leaves tvanCodeName empty and fails at the check after
                ' this block, before anything is stored.
                If taxvanCode = "W.VAN" Then

                    tvanCodeName = "GARNEVAN"
                    Dim GTGT_SITEID = gvanTaxCode
                    ' The "V" prefix is added to the configured tax code. GTGT_NAME joins
                    ' gvanTaxCode with the uppercased OID without hyphens, so "G1" and "ab-1" give
                    ' "G1AB1".
                    Dim GTGT_TaxCode = "V" & taxvanTaxCode

                    GTGT_NAME = GTGT_SITEID & OID.Replace("-", "").ToUpper

                    ' The configured tax code plus 32 uppercase hex digits from a new GUID. The
                    ' same value is written as both Guid and OID_Process below.
                    Dim GUID_VALUE As String = taxvanTaxCode & System.Guid.NewGuid.ToString.ToUpper.Replace("-", "")

                    Dim epochTimePost As String = norsavanApplicationFunction.SecondsOfDay.ToString
                    link_api = norsavanApplicationFunction.RetnAPILink(epochTimePost, baseLink, baseLinkAPI, "")

                    If Not norsavanApplicationFunction.PostTCT_Other(OID, link_api, norsavanApplicationFunction._actTVAN_postToKhai, base64Content, GUID_VALUE, taxvanSiteID, taxCode, "2.0.0", 1, "100", companyName, GTGT_SITEID, GTGT_TaxCode, msgError, "NNT gửi tờ khai") Then
                        WriteLogs(False, "SignProcess", msgError, CreateLogFile(LogType.ERROR), True)
                        ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", msgError, "")
                        Exit Sub
                    End If

                    ' Update Claim Guid
                    strSQL = " Update TVAN_Declaration set Guid='" & GUID_VALUE & "', OID_Process='" & GUID_VALUE & "' where oid='" & Funtion.SafeSqlStr(OID, True) & "'"
                    Dim epochTime1 As String = norsavanApplicationFunction.SecondsOfDay.ToString
                    Dim link_api1_1 As String
                    link_api1_1 = norsavanApplicationFunction.RetnAPILink(epochTime1, baseLink, baseLinkAPI, "")

                    ' wsdlDbAccess signals failure only through msgError, which is why the
                    ' non-empty check follows instead of a return-value check.
                    norsavanApplicationFunction.wsdlDbAccess(link_api1_1 & norsavanApplicationFunction._actTVAN_WSDL, strSQL, msgError, "POS")

                    If msgError <> "" Then
                        WriteLogs(False, "SignProcess", msgError, CreateLogFile(LogType.ERROR), True)
                        ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", msgError, "")
                        Exit Sub
                    End If
                    ' Runs only after the GUID update has succeeded, and passes that same
                    ' GUID_VALUE with "100".
                    norsavanApplicationFunction.RequestToServer_IntegrateTVAN_Other(OID, GUID_VALUE, "100")

                End If

                If tvanCodeName = "" Then
                    msgError = "TVAN CONFIG NOT FOUND> TvanCode:" & taxvanCode
                    WriteLogs(False, "SignProcess", msgError, CreateLogFile(LogType.ERROR), True)
                    ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", msgError, "")
                    Exit Sub
                End If
            Else
                WriteLogs(False, "SignProcess", "SIGN OK - NO POST CQT BY CONFIG", CreateLogFile(LogType.ERROR), True)
            End If

            ' Base64 text contains no quote characters, so it goes into the literal without
            ' SafeSqlStr. The N prefix on @TNNT keeps the name as a Unicode literal.
            strSQL = "Exec TVAN_PublicInfo_Ins"
            strSQL &= " @Oid= '" & Funtion.SafeSqlStr(OID, True) & "',"
            strSQL &= " @MST= '" & Funtion.SafeSqlStr(taxCode, True) & "',"
            strSQL &= " @xmlTDiepBase64= '" & base64Content & "',"
            strSQL &= " @TNNT= N'" & Funtion.SafeSqlStr(companyName, True) & "'"

            Dim epochTime2 As String = norsavanApplicationFunction.SecondsOfDay.ToString
            Dim link_api1_2 As String
            link_api1_2 = norsavanApplicationFunction.RetnAPILink(epochTime2, baseLink, baseLinkAPI, "")

            norsavanApplicationFunction.wsdlDbAccess(link_api1_2 & norsavanApplicationFunction._actTVAN_WSDL, strSQL, msgError, "POS")

            If msgError <> "" Then
                WriteLogs(False, "SignProcess", msgError, CreateLogFile(LogType.ERROR), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", msgError, "")
                Exit Sub
            End If
            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "SIGNED", "OK", "")

        Catch ex As Exception
            Dim errMsg As String = ex.Message
            If Not ex.InnerException Is Nothing Then
                errMsg &= " - " & ex.InnerException.Message
            End If

            WriteLogs(False, "Exception", requestID & " | " & errMsg, CreateLogFile(LogType.ERROR), True)
            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "Exception", "")
        End Try

    End Sub
    Private Function CreateXMLFile(appPath As String, master As DataTable, detail As DataTable, saveToFile As String, ByRef errMsg As String) As Boolean
        If master.Rows.Count = 0 Then
            errMsg = "DATA_OID_NOTFOUND"
            Return False
        End If
        Dim dtrMaster As DataRow = master.Rows(0)

        Dim strTempPath As String = IO.Path.Combine(appPath, "NORVARIA", "Template", "sys_template_tk01.xml")
        Dim strTransform As String = File.ReadAllText(strTempPath)
        strTransform = strTransform.Replace("@PBan@", xmlInner_Ex(dtrMaster("PBan")))
        strTransform = strTransform.Replace("@HThuc@", xmlInner_Ex(dtrMaster("HThuc")))

        strTransform = strTransform.Replace("@TNNT@", xmlInner_Ex(dtrMaster("TNNT")))
        strTransform = strTransform.Replace("@MST@", xmlInner_Ex(dtrMaster("MST")))
        strTransform = strTransform.Replace("@CQTQLy@", xmlInner_Ex(dtrMaster("CQTQLy")))
        strTransform = strTransform.Replace("@MCQTQLy@", xmlInner_Ex(dtrMaster("MCQTQLy")))

        strTransform = strTransform.Replace("@NLHe@", xmlInner_Ex(dtrMaster("NLHe")))
        strTransform = strTransform.Replace("@DCLHe@", xmlInner_Ex(dtrMaster("DCLHe")))
        strTransform = strTransform.Replace("@DCTDTu@", xmlInner_Ex(dtrMaster("DCTDTu")))
        strTransform = strTransform.Replace("@DTLHe@", xmlInner_Ex(dtrMaster("DTLHe")))

        strTransform = strTransform.Replace("@DDanh@", xmlInner_Ex(dtrMaster("DDanh")))
        ' The date is formatted as yyyy-MM-dd before passing through xmlInner_Ex, so the time part
        ' is dropped.
        strTransform = strTransform.Replace("@NLap@", xmlInner_Ex(Format(dtrMaster("NLap"), "yyyy-MM-dd")))

        Dim isCMa As Boolean = True
        ' isCMa is true unless HTHDon equals "KCMa" ignoring case. CMa and KCMa are therefore
        ' always opposite, so "kcma" gives CMa 0 and KCMa 1.
        If dtrMaster("HTHDon").ToString.ToUpper = "KCMa".ToUpper Then isCMa = False
        strTransform = strTransform.Replace("@CMa@", IIf(isCMa, 1, 0))
        strTransform = strTransform.Replace("@KCMa@", IIf(isCMa, 0, 1))

        ' CMTMTTien is emitted as 1 only for isCMa with CMaTuMayTT true. In every other case the
        ' whole element is cut out of the template.
        If isCMa AndAlso retBoolean(dtrMaster("CMaTuMayTT")) Then
            strTransform = strTransform.Replace("@CMTMTTien@", 1)
        Else
            strTransform = RemoveSubString(strTransform, "<CMTMTTien>", "</CMTMTTien>", "")
        End If


        ' These are substring checks on the uppercased field, so several flags can be 1 at once.
        ' For example, "NNTDBKKhan,CDLQTCTN" sets NNTDBKKhan and CDLQTCTN.
        Dim gTNNT As String = dtrMaster("HTGDLHDDT").ToString.ToUpper
        strTransform = strTransform.Replace("@NNTDBKKhan@", IIf(gTNNT.Contains("NNTDBKKhan".ToUpper), 1, 0))
        strTransform = strTransform.Replace("@NNTKTDNUBND@", IIf(gTNNT.Contains("NNTKTDNUBND".ToUpper), 1, 0))
        strTransform = strTransform.Replace("@CDLTTDCQT@", IIf(gTNNT.Contains("CDLTTDCQT".ToUpper), 1, 0))
        strTransform = strTransform.Replace("@CDLQTCTN@", IIf(gTNNT.Contains("CDLQTCTN".ToUpper), 1, 0))

        Dim isCDDu As Boolean = True
        ' Unlike the substring checks above, this one needs a whole-value match ignoring case.
        ' Anything other than "CDDu" sets CBTHop to 1.
        If dtrMaster("PThuc").ToString.ToUpper <> "CDDu".ToUpper Then isCDDu = False


        strTransform = strTransform.Replace("@CDDu@", IIf(isCDDu, 1, 0))
        strTransform = strTransform.Replace("@CBTHop@", IIf(isCDDu, 0, 1))


        ' Each invoice-type flag below is 1 when the uppercased LHDSDung contains that code
        ' anywhere, so a list of codes sets every one it names.
        Dim hSD As String = dtrMaster("LHDSDung").ToString.ToUpper

        strTransform = strTransform.Replace("@HDGTGT@", IIf(hSD.Contains("HDGTGT".ToUpper), 1, 0))
        strTransform = strTransform.Replace("@HDBHang@", IIf(hSD.Contains("HDBHang".ToUpper), 1, 0))
        strTransform = strTransform.Replace("@HDBTSCong@", IIf(hSD.Contains("HDBTSCong".ToUpper), 1, 0))
        strTransform = strTransform.Replace("@HDBHDTQGia@", IIf(hSD.Contains("HDBHDTQGia".ToUpper), 1, 0))

        strTransform = strTransform.Replace("@HDKhac@", IIf(hSD.Contains("HDKhac".ToUpper), 1, 0))


        strTransform = strTransform.Replace("@CTu@", IIf(hSD.Contains("CTu".ToUpper), 1, 0))

        ' With an empty detail table the list stays "<DSCTSSDung></DSCTSSDung>" and still replaces
        ' the template block.
        Dim subConnect = "<DSCTSSDung>"


        For Each tr As DataRow In detail.Rows

            Dim sub_item As String = "<CTS>"
            sub_item &= createXMLNode("TTChuc", tr("TTChuc"), True, 0)
            sub_item &= createXMLNode("Seri", tr("Seri"), True, 0)
            ' Both validity dates use the same format with the literal T, keeping seconds and
            ' dropping fractions.
            sub_item &= createXMLNode("TNgay", Format(tr("TNgay"), "yyyy-MM-ddTHH:mm:ss"), True, 0)
            sub_item &= createXMLNode("DNgay", Format(tr("DNgay"), "yyyy-MM-ddTHH:mm:ss"), True, 0)

            ' An HThuc of "0" is written as 1, and any other value is kept. So "0" becomes 1 and
            ' "2" stays 2.
            sub_item &= createXMLNode("HThuc", IIf(tr("HThuc").ToString = "0", 1, tr("HThuc")), True, 0)
            sub_item &= "</CTS>"


            subConnect &= sub_item
        Next
        subConnect &= "</DSCTSSDung>"
        ' The template's DSCTSSDung block is replaced with the built list through RemoveSubString,
        ' the same helper used to drop CMTMTTien.
        strTransform = RemoveSubString(strTransform, "<DSCTSSDung>", "</DSCTSSDung>", subConnect)


        ' WriteAllText overwrites any existing file at saveToFile.
        File.WriteAllText(saveToFile, strTransform)

        Return True

    End Function
    ''' <summary>
    ''' Runs two remote GET queries through wsdlDbAccess, one for the master data and one for the
    ''' token details. A Nothing result from either returns False, with errMsg set by that call.
    ''' Otherwise the first table of each goes to CreateXMLFile.
    ''' </summary>
    Private Function CreateXMLFile_API(appPath As String, oid As String, saveToFile As String, ByRef errMsg As String, baseLink As String) As Boolean

        Dim SQl As String = "exec Inv_TK01_GetDetail '" & SafeSqlStr(oid, True) & "'"
        Dim master As DataSet = norsavanApplicationFunction.wsdlDbAccess(baseLink & norsavanApplicationFunction._actTVAN_WSDL, SQl, errMsg, "GET")

        If master Is Nothing Then Return False

        SQl = "exec Inv_TK01_GetDetail_TokenInfo '" & SafeSqlStr(oid, True) & "'"

        Dim detail As DataSet = norsavanApplicationFunction.wsdlDbAccess(baseLink & norsavanApplicationFunction._actTVAN_WSDL, SQl, errMsg, "GET")

        If detail Is Nothing Then Return False

        Return CreateXMLFile(appPath, master.Tables(0), detail.Tables(0), saveToFile, errMsg)



    End Function
    ''' <summary>
    ''' Reads both parts from a single procedure call over a direct connection. It expects the
    ''' master rows in table 0 and the detail rows in table 1 of the same result, unlike the API
    ''' variant, which uses a separate procedure for the details.
    ''' </summary>
    Private Function CreateXMLFile_DB(appPath As String, oid As String, saveToFile As String, ByRef errMsg As String, dbTVANConnStr As String) As Boolean

        Dim dba As DBHelpEx = New DBHelpEx(dbTVANConnStr, 36000, True)

        Dim dt As DataSet = dba.SelectQuery("exec Inv_TK01_GetDetail '" & SafeSqlStr(oid, True) & "'", Nothing, CommandType.Text)
        Return CreateXMLFile(appPath, dt.Tables(0), dt.Tables(1), saveToFile, errMsg)

    End Function
End Module
