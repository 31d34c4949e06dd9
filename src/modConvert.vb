' Translates between the identifiers of master-data records by running one lookup query through
' the SysServer object and returning the first matching value as trimmed text, or an empty string
' when nothing matches. For the type-driven functions, MT_GetMaintainFieldName gives the table
' name at index 0, the number column at index 1 and the name column at index 3. StandarCode is
' used as a literal column name. Two lookups are fixed to material barcodes and object finance
' codes, and no state is kept between calls.
Imports AWSysBase
Module modConvert
  ''' <summary>
  ''' 将标准代码转换成可操作的编号
  ''' </summary>
  Public Function CvtStdCodeToNo(ByVal G_objService As SysServer, ByVal lMTType As SysConst.MaintainTypeConstants, ByVal strStdCode As String) As String
    Dim rsTemp As ADODB.Recordset

    ' Single quotes in the input are doubled so the value stays inside one SQL string literal.
    ' Only the first returned row is read, so duplicate standard codes yield whichever row the
    ' database returns first.
    rsTemp = G_objService.DB_ExecSelectSQL("Select " & G_objService.MT_GetMaintainFieldName(lMTType, 1) _
             & " From " & G_objService.MT_GetMaintainFieldName(lMTType, 0) _
             & " Where StandarCode='" & Replace(strStdCode, "'", "''") & "'", False)
    ' EOF right after the query means no row matched, and the empty string returned then is the
    ' caller's only not-found signal.
    If rsTemp.EOF = False Then
      CvtStdCodeToNo = G_objService.SB_MyTrim(rsTemp.Fields(G_objService.MT_GetMaintainFieldName(lMTType, 1)).Value)
    Else
      CvtStdCodeToNo = ""
    End If

  End Function
  ''' <summary>
  ''' 将可操作的编号转换成标准代码
  ''' </summary>
  Public Function CvtNoToStdCode(ByVal G_objService As SysServer, ByVal lMTType As SysConst.MaintainTypeConstants, ByVal strNo As String) As String
    Dim rsTemp As ADODB.Recordset

    ' Inverse of CvtStdCodeToNo: filters on the number column and reads StandarCode by its literal
    ' name.
    rsTemp = G_objService.DB_ExecSelectSQL("Select StandarCode From " & G_objService.MT_GetMaintainFieldName(lMTType, 0) _
             & " Where " & G_objService.MT_GetMaintainFieldName(lMTType, 1) & "='" & Replace(strNo, "'", "''") & "'", False)
    If rsTemp.EOF = False Then
      CvtNoToStdCode = G_objService.SB_MyTrim(rsTemp.Fields("StandarCode").Value)
    Else
      CvtNoToStdCode = ""
    End If

  End Function
  ''' <summary>
  ''' 将名称转换成编号 默认是可以重复
  ''' </summary>
  ''' <param name="lMTType">主数据表类型</param>
  ''' <param name="strNameC">名称</param>
  ''' <param name="bEqual">是否是完全匹配</param>
  Public Function CvtNameCToNo(ByVal G_objService As SysServer, ByVal lMTType As SysConst.MaintainTypeConstants, ByVal strNameC As String, ByVal bEqual As Boolean) As String

    Dim rsTemp As ADODB.Recordset
    Dim strSQL As String = ""

    ' Exact mode compares the name column with '='. Otherwise the input is wrapped as Like
    ' '%name%', so 'Bolt' also matches 'Hex Bolt M8', and an empty name matches every non-null
    ' name, returning the first row's number.
    If bEqual = True Then
      strSQL = "Select " & G_objService.MT_GetMaintainFieldName(lMTType, 1) _
               & " From " & G_objService.MT_GetMaintainFieldName(lMTType, 0) _
               & " Where " & G_objService.MT_GetMaintainFieldName(lMTType, 3) & " ='" & Replace(strNameC, "'", "''") & "'"
    Else
      strSQL = "Select " & G_objService.MT_GetMaintainFieldName(lMTType, 1) _
               & " From " & G_objService.MT_GetMaintainFieldName(lMTType, 0) _
               & " Where " & G_objService.MT_GetMaintainFieldName(lMTType, 3) & " Like '%" & Replace(strNameC, "'", "''") & "%'"
    End If


    rsTemp = G_objService.DB_ExecSelectSQL(strSQL, False)
    ' With a partial match several rows can qualify and the query has no ORDER BY, so the number
    ' returned depends on the row order the database yields.
    If rsTemp.EOF = False Then
      CvtNameCToNo = G_objService.SB_MyTrim(rsTemp.Fields(G_objService.MT_GetMaintainFieldName(lMTType, 1)).Value)
    Else
      CvtNameCToNo = ""
    End If

  End Function
  ''' <summary>
  ''' 将编号转换成名称
  ''' </summary>
  Public Function CvtNoToNameC(ByVal G_objService As SysServer, ByVal lMTType As SysConst.MaintainTypeConstants, ByVal strNo As String) As String
    Dim rsTemp As ADODB.Recordset

    ' Reads the name column (index 3) for the record whose number column (index 1) equals strNo.
    rsTemp = G_objService.DB_ExecSelectSQL("Select " & G_objService.MT_GetMaintainFieldName(lMTType, 3) _
           & " From " & G_objService.MT_GetMaintainFieldName(lMTType, 0) _
           & " Where " & G_objService.MT_GetMaintainFieldName(lMTType, 1) _
           & "='" & Replace(strNo, "'", "''") & "'", False)
    If rsTemp.EOF = False Then
      CvtNoToNameC = G_objService.SB_MyTrim(rsTemp.Fields(G_objService.MT_GetMaintainFieldName(lMTType, 3)).Value)
    Else
      CvtNoToNameC = ""
    End If

  End Function

  Public Function CvtBarCode2CargoNo(ByVal G_objService As SysServer, ByVal strMatBarCode As String) As String

    Dim rsTemp As ADODB.Recordset

    ' Barcode lookup is fixed to MTMaterial rather than driven by a maintain type.
    rsTemp = G_objService.DB_ExecSelectSQL("Select MaterialNo From MTMaterial Where MaterialBarCode='" & Replace(strMatBarCode, "'", "''") & "'", False)
    If rsTemp.EOF = False Then
      CvtBarCode2CargoNo = G_objService.SB_MyTrim(rsTemp.Fields("MaterialNo").Value)
    Else
      CvtBarCode2CargoNo = ""
    End If


  End Function

  Public Function CvtFinCodeToNo(ByVal G_objService As SysServer, ByVal strFinCode As String) As String
    Dim rsTemp As ADODB.Recordset

    ' Same pattern against MTObject, mapping a FinCode to its ObjectNo.
    rsTemp = G_objService.DB_ExecSelectSQL("select ObjectNo from MTObject where FinCode='" & Replace(strFinCode, "'", "''") & "'", False)
    If rsTemp.EOF = False Then
      CvtFinCodeToNo = G_objService.SB_MyTrim(rsTemp.Fields("ObjectNo").Value)
    Else
      CvtFinCodeToNo = ""
    End If
  End Function
End Module
