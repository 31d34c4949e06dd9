Imports AWTruckBase.SysConst
Imports Newtonsoft.Json
Imports System.IO
Imports System.Xml
Imports AWSysBase.SysConst
Imports AWTruckMain.TruckConst
Imports AWWMSMain
Imports AWTruckMain

''' <summary>
''' Builds outbound EDI stock data and imports inbound material master data, storing outcomes in the
''' shared EDIResult and EDI log.
''' </summary>
Module modWMSStock
    ''' <summary>
    ''' Queries confirmed inbound stock for one customer, serialises it to a JSON array, stores it
    ''' in oResult under strMethod, posts it to the configured URL and logs the exchange. It returns
    ''' True whenever the query runs, even when the HTTP post fails; only an empty customer number
    ''' returns False.
    ''' </summary>
    Public Function SubEDI_WMSExpStockList(ByVal strMethod As String, ByVal G_objService As AWSysBase.SysServer, ByVal strCustomerNo As String, ByVal strAttSQL As String, _
                                           ByVal oResult As EDIResult, ByVal oEDIOpType As AWSysPrevlige.SysEDIOpMTType) As Boolean
        Dim objEDIOpMain As New AWSysPrevlige.SysEDIOpMain
        objEDIOpMain.SetService(G_objService)
        Dim sWriter As New System.IO.StringWriter
        Dim writer As New JsonTextWriter(sWriter)

        ' An empty customer number logs a failed EDI result and returns before any query runs.
        If strCustomerNo.Length = 0 Then
            oResult.OK = False
            oResult.ErrorMessage = "用户对应的客户不能为空!"
            objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, oResult.ErrorMessage, -1, -1, "", "", "", "", 0)
            Return False
        End If
        ' Quotes are doubled for the SQL literal, so O'Neil becomes 'O''Neil'. The caller's
        ' strAttSQL is appended verbatim after this filter, so it must begin with its own And.
        strAttSQL = " And WMSInMain.InCustomerNo='" & strCustomerNo.Replace("'", "''") & "' " & strAttSQL

        writer.WriteStartArray()
        Dim strSQL As String

        ' StkQty is the remaining quantity summed over each group, e.g. two rows with InItemQty
        ' 10/OutQty 4 and InItemQty 5/OutQty 0 give 6 + 5 = 11.
        strSQL = "Select WMSInMain.WareHouseNo,MTObject.ObjectNameC,InItemCargoNo,MaterialBarCode,MaterialNameC,SUM(WMSInItem.InItemQty-WMSInItem.InItemOutQty) AS StkQty,WMSInItem.InItemStyleNo ,WMSInItem.InItemCodeNo ,WMSInItem.InItemMatch1No ,WMSInItem.InItemMatch2No  "
        strSQL = strSQL & " From WMSInItem,WMSInMain,MTMaterial,MTObject Where WMSInItem.InMainID=WMSInMain.InMainID And WMSInItem.InItemCargoNo=MTMaterial.MaterialNo"
        ' Only inbound headers with ConfirmFlag 1 contribute stock.
        strSQL = strSQL & " And WMSInMain.WareHouseNo=MTObject.ObjectNo And WMSInMain.ConfirmFlag =1 "
        strSQL = strSQL & strAttSQL
        ' Every non-aggregated column in the select list must appear here, so a new selected
        ' column needs a matching Group By entry.
        strSQL = strSQL & " Group By InItemCargoNo,InItemStyleNo,InItemCodeNo,InItemMatch1No,InItemMatch2No,MaterialBarCode,MaterialNameC,WareHouseNo,ObjectNameC"

        ' Each grouped row becomes one JSON object; with no rows the result is an empty array
        ' "[]", which is still posted.
        Dim rsTmp As ADODB.Recordset = G_objService.DB_ExecSelectSQL(strSQL, False)
        Do While Not rsTmp.EOF
            writer.WriteStartObject()
            ' Keys go through SubMakeOutKeyWord, so the emitted names depend on that function
            ' rather than on these literals.
            writer.WritePropertyName(SubMakeOutKeyWord("CustomerNo")) : writer.WriteValue(strCustomerNo)
            writer.WritePropertyName(SubMakeOutKeyWord("WareHouseNo")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("WareHouseNo").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("WareHouseName")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("ObjectNameC").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("CgoNo")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("InItemCargoNo").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("CgoName")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("MaterialNameC").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("CgoBarCode")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("MaterialBarCode").Value))
            ' The quantity is written as a trimmed string, not a JSON number.
            writer.WritePropertyName(SubMakeOutKeyWord("CgoQty")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("StkQty").Value))
            ' Weight, volume and amount are always sent as the string "0", and package quantity as
            ' an empty string.
            writer.WritePropertyName(SubMakeOutKeyWord("CgoWt")) : writer.WriteValue("0")
            writer.WritePropertyName(SubMakeOutKeyWord("CgoVol")) : writer.WriteValue("0")
            writer.WritePropertyName(SubMakeOutKeyWord("CgoAmount")) : writer.WriteValue("0")
            writer.WritePropertyName(SubMakeOutKeyWord("CgoCodeNo")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("InItemCodeNo").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("CgoStyleNo")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("InItemStyleNo").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("CgoMatch1No")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("InItemMatch1No").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("CgoMatch2No")) : writer.WriteValue(G_objService.SB_MyTrim(rsTmp.Fields("InItemMatch2No").Value))
            writer.WritePropertyName(SubMakeOutKeyWord("CgoPkgQty")) : writer.WriteValue("")

            writer.WriteEndObject()
            rsTmp.MoveNext()
        Loop
        writer.WriteEndArray()
        ' Flush pushes the writer's buffered output into sWriter; reading the StringBuilder before
        ' this could miss the closing bracket.
        writer.Flush()

        Dim strValue As String = sWriter.GetStringBuilder.ToString
        ' oResult is marked successful before the post, so a failed post does not change what the
        ' caller sees in oResult.
        oResult.OK = True
        oResult.ErrorMessage = "获取库存成功!"
        oResult.AddRetPara(strMethod, strValue)

        Dim oHttpResultData As New EDIResult

        ' The response body lands in oHttpResultData.DataContent and is stored in the EDI log in
        ' both branches.
        Dim bOK As Boolean = SubHTTPPostData(G_objService, oEDIOpType.MTSendURL,
                     oEDIOpType.MTSendParaOther, oEDIOpType.MTSendParaData, strValue, oHttpResultData)
        ' Both branches log the same message and payload; only the two status arguments differ, 1
        ' on a successful post and 0 otherwise.
        If bOK = True Then
            objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 1, "生成数据成功!",
                                          -1, -1, "", strValue, oHttpResultData.DataContent, "URL:" & oEDIOpType.MTSendURL, 1)
        Else
            objEDIOpMain.MakeEDIResult(oEDIOpType.EDIOpTypeIdx, True, 0, "生成数据成功!",
                                          -1, -1, "", strValue, oHttpResultData.DataContent, "URL:" & oEDIOpType.MTSendURL, 0)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads an XML payload whose xsd:schema root holds MATMAS05/IDOC/E1MARAM segments; for each
    ''' segment it creates or updates a package, saves it, then saves the material linked to it and
    ''' writes the material number back onto the package. It stops at the first failed save, leaving
    ''' earlier segments already stored.
    ''' </summary>
    Public Function SubEDI_WMSImpMateril(ByVal G_objService As AWSysBase.SysServer, ByVal strEDI As String, ByVal oResult As EDIResult) As Boolean
        Try
            Dim oMaterial As New AWWMSMain.MTMaterial
            Dim oWMSMTPackage As New AWWMSMain.WMSMTPackage

            ''写入数据库中
            ''解析EDI Body 并保存
            oMaterial.SetService(G_objService)
            oWMSMTPackage.SetService(G_objService)

            Dim Nodex As XmlNode
            Dim i As Integer

            Dim xmlDoc As New XmlDocument
            ' With no resolver, external DTDs and entities are not fetched while loading.
            xmlDoc.XmlResolver = Nothing
            Dim RootNode As XmlElement
            Dim nameSR As New XmlNamespaceManager((New XmlDocument).NameTable)
            nameSR.AddNamespace("xsd", "http://www.w3.org/2001/XMLSchema")
            xmlDoc.LoadXml(strEDI)
            ' The root must be a schema element in the XML Schema namespace; any other root makes
            ' the import fail here.
            RootNode = xmlDoc.SelectSingleNode("xsd:schema", nameSR)

            If RootNode Is Nothing Then
                oResult.OK = False
                oResult.ErrorMessage = "解析XML错误！"
                SubEDI_WMSImpMateril = False
                Exit Function
            End If

            ' Child lookups use no namespace prefix, so these elements must be unqualified; a
            ' missing MATMAS05 or IDOC returns True with oResult left unchanged.
            Dim s01Node As XmlNode = RootNode.SelectSingleNode("MATMAS05")
            If s01Node Is Nothing Then
                SubEDI_WMSImpMateril = True : Exit Function
            End If

            Dim sMAINNode As XmlNode = s01Node.SelectSingleNode("IDOC")
            If sMAINNode Is Nothing Then
                SubEDI_WMSImpMateril = True : Exit Function
            End If

            Dim spNode As XmlNodeList = sMAINNode.SelectNodes("E1MARAM")
            For i = 0 To spNode.Count - 1
                Nodex = spNode.Item(i)
                If Not Nodex Is Nothing Then

                    Dim strNodeValue As String = modEDICommon.ReadXMLNodeValue(xmlDoc, Nodex, "MATNR") '物料
                    ' An empty cargo number means no material matches this MATNR, so a new
                    ' material and package are created.
                    Dim strCargoNo As String = modConvert.CvtBarCode2CargoNo(G_objService, strNodeValue)
                    If strCargoNo.Length > 0 Then
                        ' The package is loaded through the material's stored WMSPackageID, so the
                        ' material must be loaded first.
                        oMaterial.LoadFromDB(strCargoNo)
                        oWMSMTPackage.LoadFromDB(oMaterial.WMSPackageID)
                    Else
                        ' New records are cleared, flagged for insert and given the next free
                        ' MaterialNo from MTMaterial.
                        oMaterial.ClearData() : oWMSMTPackage.ClearData()
                        oMaterial.ObjStatus = SysObjStatusConstants.conObjStatus_Add
                        oWMSMTPackage.ObjStatus = SysObjStatusConstants.conObjStatus_Add
                        oMaterial.MaterialNo = G_objService.SB_GetNextIndex("MTMaterial", "MaterialNo", "", "000001")
                    End If

                    Dim xmlNodeSR As XmlNodeList = Nodex.SelectNodes("E1MARMM")
                    Dim j As Integer
                    For j = 0 To xmlNodeSR.Count
                        Dim xmlNodeUnit As XmlNode = xmlNodeSR(j)
                        If Not xmlNodeUnit Is Nothing Then
                            ' Only piece-type units (PCA, PC, STA, ST) set MinCount; other unit
                            ' rows leave it unchanged.
                            If ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "MEINH") = "PCA" Or ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "MEINH") = "PC" Or ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "MEINH") = "STA" Or ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "MEINH") = "ST" Then
                                ' UMREN 0 uses UMREZ alone to avoid dividing by zero; otherwise
                                ' UMREZ 24 with UMREN 2 gives MinCount 12.
                                If G_objService.SB_MyVal(ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "UMREN")) = 0 Then
                                    oWMSMTPackage.MinCount = G_objService.SB_MyVal(ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "UMREZ"))
                                Else
                                    oWMSMTPackage.MinCount = G_objService.SB_MyVal(ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "UMREZ")) / G_objService.SB_MyVal(ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "UMREN"))
                                End If
                            End If
                            ' SBUName is overwritten on every unit row, so the last E1MARMM's unit
                            ' wins.
                            oMaterial.SBUName = ReadXMLNodeValue(xmlDoc, xmlNodeUnit, "MEINH")
                        End If
                    Next j
                    ' The segment's base unit MEINS becomes the package style.
                    oWMSMTPackage.PackageStyle = ReadXMLNodeValue(xmlDoc, Nodex, "MEINS")
                    oWMSMTPackage.RemberCode = strNodeValue
                    oWMSMTPackage.WTCount = G_objService.SB_MyVal(ReadXMLNodeValue(xmlDoc, Nodex, "BRGEW"))
                    oWMSMTPackage.NetWTCount = G_objService.SB_MyVal(modEDICommon.ReadXMLNodeValue(xmlDoc, Nodex, "NTGEW"))
                    oWMSMTPackage.PalletCount = 1
                    ' The package is saved first so that a newly inserted package has a
                    ' WMSPackageID to put on the material.
                    If oWMSMTPackage.SaveToDB = True Then
                        oMaterial.WMSPackageID = oWMSMTPackage.WMSPackageID
                        oMaterial.MaterialBarCode = strNodeValue
                        Dim xmlNode1 As XmlNode = Nodex.SelectSingleNode("E1MTXHM")
                        If Not xmlNode1 Is Nothing Then
                            Dim xmlNodeC As XmlNode = xmlNode1.SelectSingleNode("E1MTXLM")
                            ' Chinese and English names both take the first text line under
                            ' E1MTXHM.
                            oMaterial.MaterialNameC = ReadXMLNodeValue(xmlDoc, xmlNodeC, "TDLINE")
                            oMaterial.MaterialNameE = ReadXMLNodeValue(xmlDoc, xmlNodeC, "TDLINE")
                        End If
                        oMaterial.RemberCode = strNodeValue
                        ' These fixed values are applied to every imported material regardless of
                        ' segment content.
                        oMaterial.UnitType = 12
                        Dim xmlNode2 As XmlNode = Nodex.SelectSingleNode("E1MBEWM")
                        If Not xmlNode2 Is Nothing Then
                            oMaterial.StyleName = ReadXMLNodeValue(xmlDoc, xmlNode2, "BKLAS")
                        End If
                        oMaterial.MaterialType = 2
                        oMaterial.KeepTempliture = ReadXMLNodeValue(xmlDoc, Nodex, "TEMPB") '保存温度范围
                        oMaterial.CustomerNo = "0203"
                        oMaterial.CargoCodeNo = strNodeValue
                        oMaterial.PCSPerPallet = 1
                        oMaterial.SubLevel = 1
                        oMaterial.MakingPersonNo = "EDI"
                        oMaterial.MakingDate = Now()
                        If oMaterial.SaveToDB Then
                            ' Once the material is saved, its MaterialNo is written back onto the
                            ' package row to complete the two-way link.
                            G_objService.DB_ExecUpdateSQL("update WMSMTPackage set MaterialNo='" & oMaterial.MaterialNo & "' where WMSPackageID =" & oMaterial.WMSPackageID, False)
                        Else
                            G_objService.Sys_WriteDebug("下载物信息(MTMaterial)失败", "物料代码为：" & strNodeValue & ",失败原因：" & oMaterial.ErrorMessage)
                            oResult.OK = False
                            oResult.ErrorMessage = oMaterial.ErrorMessage
                            ' The package saved above for this segment stays in the database when
                            ' the material save fails.
                            SubEDI_WMSImpMateril = False : Exit Function
                        End If

                    Else
                        oResult.OK = False
                        oResult.ErrorMessage = oWMSMTPackage.ErrorMessage
                        SubEDI_WMSImpMateril = False : Exit Function
                    End If
                    ' CInt requires a numeric MaterialNo; a non-numeric one throws and is handled
                    ' by the Catch below.
                    modSysLog.G_MakeLogB2C(G_objService, modSysLog.SysLogType.Log_MT_Maintain, "导入物料信息" & strNodeValue & "成功！", CInt(oMaterial.MaterialNo), -1, -1)

                    ' oResult is overwritten per segment, so after the loop it describes only the
                    ' last one imported.
                    oResult.OK = True
                    oResult.ErrorMessage = "导入数据成功！"
                    oResult.MainID = G_objService.SB_MyVal(oMaterial.MaterialNo)
                    oResult.MainKey = strNodeValue
                End If
            Next i

            SubEDI_WMSImpMateril = True
        Catch ex As Exception
            ' Malformed XML from LoadXml, database failures and CInt errors all end here, and the
            ' full EDI text is written to the debug log with the message.
            G_objService.Sys_WriteDebug("SubEDI_WMSImpMateril", ex.Message & "  " & strEDI)
            oResult.OK = False
            oResult.ErrorMessage = "解析JSON内容错误!" & ex.Message : SubEDI_WMSImpMateril = False : Exit Function
        End Try
        Return True

    End Function
End Module
