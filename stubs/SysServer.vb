' Stand-in for the maker's AWSysBase.SysServer, which cannot be had here. It does the real work on
' MariaDB (MySqlConnector) in place of SQL Server: the connection, a small translation of the T-SQL
' forms the code sends, the SB_* string helpers, system values, login parameters, flow numbers,
' maintain-type field names and the debug log. Only the members Fennoza.SysInterface calls, plus
' DB_Query/DB_Exec, which take their values as parameters, for the other stand-ins.
Namespace Global.Fennoza.AWSysBase

    Public Class SysServer
        Private oConn As MySqlConnection
        Private oTrans As MySqlTransaction

        Public Property ErrorMessage As String = ""
        ''' <summary>File that Sys_WriteDebug appends to.</summary>
        Public Property DebugLogFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "FennozaSysInterface.log")

        ''' <summary>Opens the connection, e.g. "Server=/run/mysqld/mysqld.sock;Protocol=Unix;User ID=root;Database=AWCargoWebHS".</summary>
        Public Sub New(ByVal strConnect As String)
            Try
                oConn = New MySqlConnection(strConnect)
                oConn.Open()
                SyncLock dicColumns
                    If dicColumns.Count = 0 Then
                        For Each r As DataRow In DB_Query("SELECT TABLE_NAME, COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()").Rows
                            If Not dicColumns.ContainsKey(CStr(r(0))) Then dicColumns(CStr(r(0))) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            dicColumns(CStr(r(0))).Add(CStr(r(1)))
                        Next
                    End If
                End SyncLock
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End Sub

        ''' <summary>Closes the connection (for the host, after each request).</summary>
        Public Sub DB_Close()
            If oConn IsNot Nothing Then oConn.Close()
        End Sub

        Public Function DB_IsConnect() As Boolean
            Return oConn IsNot Nothing AndAlso oConn.State = ConnectionState.Open
        End Function

#Region "SQL"
        ''' <summary>Runs a query whose values are passed as @p0, @p1, ...</summary>
        Public Function DB_Query(ByVal strSQL As String, ByVal ParamArray vValues() As Object) As DataTable
            Dim dt As New DataTable
            Using oCmd As MySqlCommand = MakeCommand(strSQL, vValues)
                Using oAdapter As New MySqlDataAdapter(oCmd)
                    oAdapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        ''' <summary>Runs a statement whose values are passed as @p0, @p1, ...; returns the rows it touched.</summary>
        Public Function DB_Exec(ByVal strSQL As String, ByVal ParamArray vValues() As Object) As Integer
            Using oCmd As MySqlCommand = MakeCommand(strSQL, vValues)
                Return oCmd.ExecuteNonQuery()
            End Using
        End Function

        Private Function MakeCommand(ByVal strSQL As String, ByVal vValues() As Object) As MySqlCommand
            Dim oCmd As New MySqlCommand(strSQL, oConn, oTrans)
            For i As Integer = 0 To vValues.Length - 1
                oCmd.Parameters.AddWithValue("@p" & i, If(vValues(i), DBNull.Value))
            Next
            Return oCmd
        End Function

        ''' <summary>Runs a query of the code's; the library's new queries pass their values, as @p0, @p1, ...</summary>
        Public Function DB_ExecSelectSQLTable(ByVal strSQL As String, ByVal bFlag As Boolean, ByVal ParamArray vValues() As Object) As DataTable
            Try
                Return DB_Query(TranslateSQL(strSQL), vValues)
            Catch ex As Exception
                ErrorMessage = ex.Message
                Sys_WriteDebug("DB_ExecSelectSQLTable", ex.Message & vbCrLf & strSQL)
                Return New DataTable
            End Try
        End Function

        Public Function DB_ExecSelectSQL(ByVal strSQL As String, ByVal bFlag As Boolean) As ADODB.Recordset
            Dim rs As New ADODB.Recordset
            rs.Open(DB_ExecSelectSQLTable(strSQL, bFlag))
            Return rs
        End Function

        Public Function DB_GetRecordSet(ByRef rs As ADODB.Recordset, ByVal strSQL As String, ByVal lCursorType As ADODB.CursorTypeEnum, ByVal lLockType As ADODB.LockTypeEnum, ByVal lOptions As Integer) As Boolean
            rs = DB_ExecSelectSQL(strSQL, False)
            Return True
        End Function

        Public Function DB_ExecUpdateSQL(ByVal strSQL As String, ByVal bFlag As Boolean) As Boolean
            If IsTryBatch(strSQL) Then Return ExecTryBatch(strSQL)
            Try
                DB_Exec(TranslateSQL(strSQL))
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Sys_WriteDebug("DB_ExecUpdateSQL", ex.Message & vbCrLf & strSQL)
                Return False
            End Try
        End Function

        ''' <summary>Runs an insert and returns the id it generated, or -1 when it fails.</summary>
        Public Function DB_GetInsertID(ByVal strSQL As String, ByVal bFlag As Boolean) As Integer
            If Not DB_ExecUpdateSQL(strSQL, bFlag) Then Return -1
            Return CInt(DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
        End Function

        ''' <summary>T-SQL forms the code sends, rewritten for MariaDB (sql_mode MSSQL).</summary>
        Public Shared Function TranslateSQL(ByVal strSQL As String) As String
            Dim s As String = strSQL
            s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "NOW()", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\b(\w+)\.dbo\.", "$1.", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\[?\bdbo\b\]?\.", "", RegexOptions.IgnoreCase)
            s = TranslateTop(s)
            s = Regex.Replace(s, "\bDELETE\s+(?!FROM\b)([\w.]+)\s+WHERE\b", "DELETE FROM $1 WHERE", RegexOptions.IgnoreCase)
            s = TranslateStuffForXml(s)
            s = TranslateConvert(s)
            s = TranslateConcat(s)
            s = TranslateOuterJoin(s)
            s = TranslateBackslash(s)
            Return s
        End Function

        ''' <summary>True for a T-SQL batch "Begin Try / Begin Transaction ... Commit ... End Try / Begin Catch Rollback End Catch".</summary>
        Private Shared Function IsTryBatch(ByVal strSQL As String) As Boolean
            Return Regex.IsMatch(strSQL, "^\s*BEGIN\s+TRY\b", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>The statements of a Begin Try batch, without its Try/Catch/Transaction lines: a statement ends at a ";"
        ''' or before a line that starts another (Insert, Update, Delete, Select), outside quotes.</summary>
        Private Shared Function SplitTryBatch(ByVal strSQL As String) As List(Of String)
            Dim lst As New List(Of String), sb As New Text.StringBuilder, bQuote As Boolean = False
            Dim reStart As New Regex("^\s*(INSERT|UPDATE|DELETE|SELECT|BEGIN|COMMIT|ROLLBACK|END)\b", RegexOptions.IgnoreCase)
            Dim reControl As New Regex("^(BEGIN\s+(TRY|CATCH|TRAN|TRANSACTION)|COMMIT|ROLLBACK|END\s+(TRY|CATCH))\b", RegexOptions.IgnoreCase)
            Dim AddStatement = Sub()
                                   Dim st As String = sb.ToString().Trim()
                                   If st.Length > 0 AndAlso Not reControl.IsMatch(st) Then lst.Add(st)
                                   sb.Clear()
                               End Sub
            For i As Integer = 0 To strSQL.Length - 1
                Dim c As Char = strSQL(i)
                If c = "'"c Then bQuote = Not bQuote
                If Not bQuote AndAlso c = ";"c Then
                    AddStatement()
                ElseIf Not bQuote AndAlso c = vbLf AndAlso reStart.IsMatch(strSQL.Substring(i + 1, Math.Min(40, strSQL.Length - i - 1))) Then
                    AddStatement()
                Else
                    sb.Append(c)
                End If
            Next
            AddStatement()
            Return lst
        End Function

        ''' <summary>Runs the statements of a Begin Try batch in one transaction; on an error rolls all back and, as SQL Server
        ''' does, returns False only when the Catch part raises the error again (THROW or RAISERROR).</summary>
        Private Function ExecTryBatch(ByVal strSQL As String) As Boolean
            Dim arrPart() As String = Regex.Split(strSQL, "\bBEGIN\s+CATCH\b", RegexOptions.IgnoreCase)
            oTrans = oConn.BeginTransaction()
            Try
                For Each st As String In SplitTryBatch(arrPart(0))
                    DB_Exec(TranslateSQL(st))
                Next
                oTrans.Commit()
                Return True
            Catch ex As Exception
                oTrans.Rollback()
                ErrorMessage = ex.Message
                Sys_WriteDebug("DB_ExecUpdateSQL", ex.Message & vbCrLf & strSQL)
                Return arrPart.Length > 1 AndAlso Not Regex.IsMatch(arrPart(1), "\b(THROW|RAISERROR)\b", RegexOptions.IgnoreCase)
            Finally
                oTrans = Nothing
            End Try
        End Function

        ''' <summary>"Select Top n ..." becomes "Select ... LIMIT n", the LIMIT closing that select (also in a subquery).</summary>
        Private Shared Function TranslateTop(ByVal s As String) As String
            Dim re As New Regex("\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
            Dim m As Match = re.Match(s)
            While m.Success
                Dim lEnd As Integer = ScopeEnd(s, m.Index + m.Length)
                s = s.Substring(0, lEnd) & " LIMIT " & m.Groups(2).Value & s.Substring(lEnd)
                s = s.Substring(0, m.Index) & "SELECT" & m.Groups(1).Value & " " & s.Substring(m.Index + m.Length)
                m = re.Match(s)
            End While
            Return s
        End Function

        ''' <summary>Position where the statement or subquery that is open at lStart ends.</summary>
        Private Shared Function ScopeEnd(ByVal s As String, ByVal lStart As Integer) As Integer
            Dim lDepth As Integer = 0
            Dim bQuote As Boolean = False
            For i As Integer = lStart To s.Length - 1
                Dim c As Char = s(i)
                If c = "'"c Then
                    bQuote = Not bQuote
                ElseIf Not bQuote Then
                    If c = "("c Then lDepth += 1
                    If c = ")"c Then
                        If lDepth = 0 Then Return i
                        lDepth -= 1
                    End If
                    If c = ";"c AndAlso lDepth = 0 Then Return i
                End If
            Next
            Return s.TrimEnd().Length
        End Function

        ''' <summary>STUFF((SELECT 'sep'+x FROM ... [GROUP BY x] FOR XML PATH('')),1,1,''), also inside CONVERT(VARCHAR(n),...): the list as GROUP_CONCAT.</summary>
        Private Shared Function TranslateStuffForXml(ByVal s As String) As String
            Dim re As New Regex("\bSTUFF\s*\(\s*(CONVERT\s*\(\s*N?VARCHAR\s*\(\s*\w+\s*\)\s*,\s*)?\(\s*SELECT\s+'([^']*)'\s*\+\s*(.+?)\s+FROM\s+(.+?)\s+FOR\s+XML\s+PATH\s*\(\s*''\s*\)\s*\)\s*(?(1)\)\s*),\s*1\s*,\s*\d+\s*,\s*''\s*\)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return re.Replace(s, Function(m As Match)
                                     Dim strExpr As String = m.Groups(3).Value, strFrom As String = m.Groups(4).Value, strDistinct As String = ""
                                     Dim mGroup As Match = Regex.Match(strFrom, "\s+GROUP\s+BY\s+" & Regex.Escape(strExpr) & "\s*$", RegexOptions.IgnoreCase)
                                     If mGroup.Success Then strFrom = strFrom.Substring(0, mGroup.Index) : strDistinct = "DISTINCT "
                                     Return "(SELECT GROUP_CONCAT(" & strDistinct & strExpr & " ORDER BY " & strExpr & " SEPARATOR '" & m.Groups(2).Value & "') FROM " & strFrom & ")"
                                 End Function)
        End Function

        ''' <summary>CONVERT(type, x) as CAST(x AS type); CONVERT(varchar(n), x, 23) (yyyy-mm-dd) as DATE_FORMAT.</summary>
        Private Shared Function TranslateConvert(ByVal s As String) As String
            Dim ms As MatchCollection = Regex.Matches(s, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
            For i As Integer = ms.Count - 1 To 0 Step -1
                Dim lOpen As Integer = ms(i).Index + ms(i).Length, lClose As Integer = ScopeEnd(s, lOpen)
                If lClose >= s.Length OrElse s(lClose) <> ")"c Then Continue For
                Dim arrArg As List(Of String) = SplitTop(s.Substring(lOpen, lClose - lOpen), ",")
                Dim strType As String = arrArg(0).Trim(), strStyle As String = If(arrArg.Count > 2, arrArg(2).Trim(), "")
                Dim strCast As String = Nothing
                If Regex.IsMatch(strType, "^N?(VAR)?CHAR\b", RegexOptions.IgnoreCase) Then strCast = "CHAR"
                If Regex.IsMatch(strType, "^(FLOAT|REAL)$", RegexOptions.IgnoreCase) Then strCast = "DOUBLE"
                If Regex.IsMatch(strType, "^(BIG|SMALL|TINY)?INT$", RegexOptions.IgnoreCase) Then strCast = "SIGNED"
                If Regex.IsMatch(strType, "^(DECIMAL|NUMERIC)\b|^DATE(TIME)?$", RegexOptions.IgnoreCase) Then strCast = strType
                If strCast Is Nothing OrElse arrArg.Count > 3 OrElse (strStyle <> "" AndAlso Not (strStyle = "23" AndAlso strCast = "CHAR")) Then Continue For
                Dim strNew As String = "CAST(" & arrArg(1).Trim() & " AS " & strCast & ")"
                If strStyle = "23" Then strNew = "DATE_FORMAT(" & arrArg(1).Trim() & ",'%Y-%m-%d')"
                s = s.Substring(0, ms(i).Index) & strNew & s.Substring(lClose + 1)
            Next
            Return s
        End Function

        ''' <summary>'+' next to a string (a literal, or a REPLACE, DATE_FORMAT or CAST ... AS CHAR) as the concatenation '||'.</summary>
        Private Shared Function TranslateConcat(ByVal s As String) As String
            Dim bQuote As Boolean = False, i As Integer = 0
            While i < s.Length
                If s(i) = "'"c Then bQuote = Not bQuote
                If s(i) = "+"c AndAlso Not bQuote AndAlso (IsStringBefore(s.Substring(0, i).TrimEnd()) OrElse IsStringAfter(s.Substring(i + 1).TrimStart())) Then
                    s = s.Substring(0, i) & "||" & s.Substring(i + 1)
                End If
                i += 1
            End While
            Return s
        End Function

        Private Shared Function IsStringBefore(ByVal s As String) As Boolean
            If s.EndsWith("'") Then Return True
            If Not s.EndsWith(")") Then Return False
            Dim lDepth As Integer = 0, bQuote As Boolean = False
            For i As Integer = s.Length - 1 To 0 Step -1
                If s(i) = "'"c Then bQuote = Not bQuote
                If Not bQuote AndAlso s(i) = ")"c Then lDepth += 1
                If Not bQuote AndAlso s(i) = "("c Then lDepth -= 1
                If lDepth = 0 Then Return IsStringAfter(Regex.Match(s.Substring(0, i), "\w*\s*$").Value & s.Substring(i))
            Next
            Return False
        End Function

        Private Shared Function IsStringAfter(ByVal s As String) As Boolean
            If s.StartsWith("'") OrElse Regex.IsMatch(s, "^(REPLACE|DATE_FORMAT)\s*\(", RegexOptions.IgnoreCase) Then Return True
            Dim m As Match = Regex.Match(s, "^CAST\s*\(", RegexOptions.IgnoreCase)
            Return m.Success AndAlso Regex.IsMatch(s.Substring(0, ScopeEnd(s, m.Length)), "\bAS\s+CHAR\s*$", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>Old outer joins: FROM a, b, c WHERE a.x *= b.y AND ... as FROM a JOIN c LEFT JOIN b ON a.x = b.y WHERE ...</summary>
        Private Shared Function TranslateOuterJoin(ByVal s As String) As String
            If Not s.Contains("*=") Then Return s
            Dim mFrom As Match = TopMatch(s, "\bFROM\b", 0)
            Dim mWhere As Match = If(mFrom Is Nothing, Nothing, TopMatch(s, "\bWHERE\b", mFrom.Index))
            If mWhere Is Nothing Then Return s
            Dim mEnd As Match = TopMatch(s, "\b(GROUP\s+BY|ORDER\s+BY|HAVING)\b", mWhere.Index)
            Dim lEnd As Integer = If(mEnd Is Nothing, s.Length, mEnd.Index)
            Dim dicOn As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), lstWhere As New List(Of String)
            For Each strCond As String In SplitTop(s.Substring(mWhere.Index + mWhere.Length, lEnd - mWhere.Index - mWhere.Length), "\bAND\b")
                Dim m As Match = Regex.Match(strCond, "^\s*([\w.]+)\s*\*=\s*(\w+)\.(\w+)\s*$")
                If m.Success Then
                    dicOn(m.Groups(2).Value) = If(dicOn.ContainsKey(m.Groups(2).Value), dicOn(m.Groups(2).Value) & " AND ", "") & m.Groups(1).Value & " = " & m.Groups(2).Value & "." & m.Groups(3).Value
                ElseIf strCond.Trim() <> "" Then
                    lstWhere.Add(strCond.Trim())
                End If
            Next
            ' T-SQL outer joins: a condition on the null-supplying table alone restricts the join, not the result.
            Dim dicTable As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each strItem As String In SplitTop(s.Substring(mFrom.Index + mFrom.Length, mWhere.Index - mFrom.Index - mFrom.Length), ",")
                Dim mItem As Match = Regex.Match(strItem.Trim(), "^(\w+)(?:\s+(?:AS\s+)?(\w+))?$", RegexOptions.IgnoreCase)
                If mItem.Success Then dicTable(If(mItem.Groups(2).Success, mItem.Groups(2).Value, mItem.Groups(1).Value)) = mItem.Groups(1).Value
            Next
            For Each strCond As String In lstWhere.ToArray()
                Dim strBare As String = Regex.Replace(strCond, "'[^']*'", "''")
                Dim lstAlias As New List(Of String)
                For Each mRef As Match In Regex.Matches(strBare, "(?<![\w.])(\w+)\.(\w+)") : lstAlias.Add(mRef.Groups(1).Value) : Next
                For Each mRef As Match In Regex.Matches(Regex.Replace(strBare, "(?<![\w.])\w+\.\w+", ""), "(?<![\w.@])([A-Za-z_]\w*)\b(?!\s*\()")
                    If Regex.IsMatch(mRef.Value, "^(AND|OR|NOT|IS|NULL|LIKE|IN|BETWEEN)$", RegexOptions.IgnoreCase) Then Continue For
                    Dim strCol As String = mRef.Value
                    Dim lstOwn As List(Of String) = dicTable.Keys.Where(Function(a) ColumnsOf(dicTable(a)).Contains(strCol)).ToList()
                    lstAlias.Add(If(lstOwn.Count = 1, lstOwn(0), "?"))
                Next
                Dim lstDistinct As List(Of String) = lstAlias.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
                If lstDistinct.Count = 1 AndAlso dicOn.ContainsKey(lstDistinct(0)) Then
                    dicOn(lstDistinct(0)) &= " AND " & strCond : lstWhere.Remove(strCond)
                End If
            Next
            Dim strInner As String = "", strOuter As String = "", lOuter As Integer = 0
            For Each strItem As String In SplitTop(s.Substring(mFrom.Index + mFrom.Length, mWhere.Index - mFrom.Index - mFrom.Length), ",")
                Dim strName As String = Regex.Match(strItem.Trim(), "\w+$").Value
                If dicOn.ContainsKey(strName) Then
                    strOuter &= vbCrLf & " LEFT JOIN " & strItem.Trim() & " ON " & dicOn(strName) : lOuter += 1
                Else
                    strInner &= If(strInner = "", " ", " JOIN ") & strItem.Trim()
                End If
            Next
            If lOuter < dicOn.Count Then Return s
            If lstWhere.Count = 0 Then lstWhere.Add("1=1")
            Return s.Substring(0, mFrom.Index + mFrom.Length) & strInner & strOuter & vbCrLf & " WHERE " & String.Join(vbCrLf & " AND ", lstWhere) & vbCrLf & s.Substring(lEnd)
        End Function

        ''' <summary>The columns of each table (the databases have the same tables), read when the first connection opens.</summary>
        Private Shared ReadOnly dicColumns As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        Private Shared Function ColumnsOf(ByVal strTable As String) As HashSet(Of String)
            Dim h As HashSet(Of String) = Nothing
            If dicColumns.TryGetValue(strTable, h) Then Return h
            Return New HashSet(Of String)
        End Function

        ''' <summary>A backslash in a literal is a plain character in T-SQL: doubled for MariaDB.</summary>
        Private Shared Function TranslateBackslash(ByVal s As String) As String
            Return Regex.Replace(s, "'[^']*'", Function(m As Match) m.Value.Replace("\", "\\"))
        End Function

        ''' <summary>The first match of strPattern from lStart that stands outside quotes and parentheses.</summary>
        Private Shared Function TopMatch(ByVal s As String, ByVal strPattern As String, ByVal lStart As Integer) As Match
            Dim re As New Regex("\G(?:" & strPattern & ")", RegexOptions.IgnoreCase)
            Dim lDepth As Integer = 0, bQuote As Boolean = False
            For i As Integer = lStart To s.Length - 1
                If s(i) = "'"c Then bQuote = Not bQuote
                If Not bQuote AndAlso s(i) = "("c Then lDepth += 1
                If Not bQuote AndAlso s(i) = ")"c Then lDepth -= 1
                If Not bQuote AndAlso lDepth = 0 AndAlso re.Match(s, i).Success Then Return re.Match(s, i)
            Next
            Return Nothing
        End Function

        ''' <summary>s split at each strSep (a pattern) that stands outside quotes and parentheses.</summary>
        Private Shared Function SplitTop(ByVal s As String, ByVal strSep As String) As List(Of String)
            Dim lst As New List(Of String), lStart As Integer = 0
            Dim m As Match = TopMatch(s, strSep, 0)
            While m IsNot Nothing
                lst.Add(s.Substring(lStart, m.Index - lStart))
                lStart = m.Index + m.Length
                m = TopMatch(s, strSep, lStart)
            End While
            lst.Add(s.Substring(lStart))
            Return lst
        End Function
#End Region

#Region "Settings kept in tables"
        ''' <summary>System value lID from SysSystemValue.</summary>
        Public Function DB_GetSystemValue(ByVal lID As Integer) As String
            Dim dt As DataTable = DB_Query("SELECT SystemValue FROM SysSystemValue WHERE SystemValueID=@p0", lID)
            If dt.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(dt.Rows(0)(0))
        End Function

        ''' <summary>Parameter lParaIdx of the logged-in operator, from SysLoginPara.</summary>
        Public Function LG_GetParaStr(ByVal lParaIdx As Integer) As String
            Dim dt As DataTable = DB_Query("SELECT ParaValue FROM SysLoginPara WHERE ParaIdx=@p0", lParaIdx)
            If dt.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(dt.Rows(0)(0))
        End Function

        ''' <summary>Next number of series lFlowType (SysFlowNo): its prefix, then the counter padded to its length.</summary>
        Public Function FL_GenerateFlowNo(ByVal lFlowType As Integer, ByVal strPara As String) As String
            If DB_Exec("UPDATE SysFlowNo SET FlowCurrent=LAST_INSERT_ID(FlowCurrent+1) WHERE FlowType=@p0", lFlowType) = 0 Then Return ""
            Dim lNext As Long = CLng(DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
            Dim dr As DataRow = DB_Query("SELECT FlowPrefix,FlowLength FROM SysFlowNo WHERE FlowType=@p0", lFlowType).Rows(0)
            Return SB_MyTrim(dr("FlowPrefix")) & strPara & lNext.ToString().PadLeft(CInt(dr("FlowLength")), "0"c)
        End Function

        ''' <summary>The numeric maximum of strField in strTable (filtered by strWhere) plus one, as long as strFirst; strFirst when there is none.</summary>
        Public Function SB_GetNextIndex(ByVal strTable As String, ByVal strField As String, ByVal strWhere As String, ByVal strFirst As String) As String
            Dim strSQL As String = "SELECT MAX(CAST(" & strField & " AS UNSIGNED)) FROM " & strTable
            If strWhere.Length > 0 Then strSQL &= " WHERE " & strWhere
            Dim v As Object = DB_Query(strSQL).Rows(0)(0)
            If IsDBNull(v) Then Return strFirst
            Return (CLng(v) + 1).ToString().PadLeft(strFirst.Length, "0"c)
        End Function

        ''' <summary>Field lFieldIdx (0 table, 1 number, 3 Chinese name ...) of maintain type lMTType, from SysMaintainField.</summary>
        Public Function MT_GetMaintainFieldName(ByVal lMTType As SysConst.MaintainTypeConstants, ByVal lFieldIdx As Integer) As String
            Dim dt As DataTable = DB_Query("SELECT FieldName FROM SysMaintainField WHERE MTType=@p0 AND FieldIdx=@p1", CInt(lMTType), lFieldIdx)
            If dt.Rows.Count = 0 Then Return ""
            Return SB_MyTrim(dt.Rows(0)(0))
        End Function
#End Region

#Region "String helpers"
        Public Function SB_MyTrim(ByVal vValue As Object) As String
            If vValue Is Nothing OrElse IsDBNull(vValue) Then Return ""
            Return vValue.ToString().Trim()
        End Function

        Public Function SB_MyVal(ByVal vValue As Object) As Double
            If vValue Is Nothing OrElse IsDBNull(vValue) Then Return 0
            If TypeOf vValue Is Boolean Then Return If(CBool(vValue), 1, 0)
            Return Val(vValue.ToString().Trim())
        End Function

        Public Function DB_MyDate(ByVal vValue As Object) As Date
            Dim d As Date
            If vValue IsNot Nothing AndAlso Not IsDBNull(vValue) AndAlso Date.TryParse(vValue.ToString(), d) Then Return d
            Return Date.MinValue
        End Function

        ''' <summary>Doubles single quotes so the text stays inside a SQL literal.</summary>
        Public Function SB_FormatSQLString(ByVal strValue As String) As String
            Return SB_MyTrim(strValue).Replace("'", "''")
        End Function

        Public Function SB_SeperateGetCount(ByVal strList As String, ByVal strSep As String) As Integer
            If SB_MyTrim(strList).Length = 0 Then Return 0
            Return strList.Split(New String() {strSep}, StringSplitOptions.None).Length
        End Function

        ''' <summary>Item lIdx (from 1) of the list.</summary>
        Public Function SB_SeperateGetItem(ByVal strList As String, ByVal lIdx As Integer, ByVal strSep As String) As String
            Dim arr() As String = SB_MyTrim(strList).Split(New String() {strSep}, StringSplitOptions.None)
            If lIdx < 1 OrElse lIdx > arr.Length Then Return ""
            Return arr(lIdx - 1).Trim()
        End Function
#End Region

        Public Sub Sys_WriteDebug(ByVal strTitle As String, ByVal strMsg As String)
            IO.File.AppendAllText(DebugLogFile, Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & strTitle & "] " & strMsg & vbCrLf)
        End Sub

    End Class

    ''' <summary>Stand-in for the maker's base of EDIInterface and EDIReceive.</summary>
    Public Class SysBaseCargo
        Protected G_objService As SysServer
    End Class

End Namespace
