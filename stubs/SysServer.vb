' Stand-in for the maker's AWSysBase.SysServer, which cannot be had here. It does the real work on
' MariaDB (MySqlConnector) in place of SQL Server: the connection, a small translation of the T-SQL
' forms the code sends, the SB_* string helpers, system values, login parameters, flow numbers,
' maintain-type field names and the debug log. Only the members Fennoza.SysInterface calls, plus
' DB_Query/DB_Exec, which take their values as parameters, for the other stand-ins.
Imports MySqlConnector
Imports System.Text.RegularExpressions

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
                Using oReader As MySqlDataReader = oCmd.ExecuteReader()
                    dt.Load(oReader)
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

        Public Function DB_ExecSelectSQLTable(ByVal strSQL As String, ByVal bFlag As Boolean) As DataTable
            Try
                Return DB_Query(TranslateSQL(strSQL))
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
            s = TranslateLocalDate(s)
            s = TranslatePlusConcat(s)
            Return s
        End Function

        ''' <summary>A date literal written in the machine's own format (VB's Now() in SQL, e.g. '12/15/2026 18:55:12'), which SQL Server reads and MariaDB does not, becomes 'yyyy-MM-dd HH:mm:ss'.</summary>
        Private Shared Function TranslateLocalDate(ByVal s As String) As String
            Return Regex.Replace(s, "'(\d{1,4}/\d{1,2}/\d{1,4}(?: \d{1,2}:\d{2}(?::\d{2})?(?: ?[AP]M)?)?)'",
                Function(m As Match)
                    Dim d As Date
                    If Not Date.TryParse(m.Groups(1).Value, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) Then Return m.Value
                    Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss") & "'"
                End Function)
        End Function

        ''' <summary>"+" next to a string literal ('text' + x, x + 'text') is T-SQL concatenation: "||" here (PIPES_AS_CONCAT).</summary>
        Private Shared Function TranslatePlusConcat(ByVal s As String) As String
            Dim sb As New Text.StringBuilder
            Dim lPos As Integer = 0
            For Each m As Match In Regex.Matches(s, "'(?:[^']|'')*'")
                Dim strCode As String = s.Substring(lPos, m.Index - lPos)
                If lPos > 0 Then strCode = Regex.Replace(strCode, "^(\s*)\+", "$1||")
                sb.Append(Regex.Replace(strCode, "\+(\s*)$", "||$1")).Append(m.Value)
                lPos = m.Index + m.Length
            Next
            Dim strTail As String = s.Substring(lPos)
            If lPos > 0 Then strTail = Regex.Replace(strTail, "^(\s*)\+", "$1||")
            Return sb.Append(strTail).ToString()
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

        ''' <summary>Runs the statements of a Begin Try batch in one transaction; on an error rolls all back and returns False.</summary>
        Private Function ExecTryBatch(ByVal strSQL As String) As Boolean
            oTrans = oConn.BeginTransaction()
            Try
                For Each st As String In SplitTryBatch(strSQL)
                    DB_Exec(TranslateSQL(st))
                Next
                oTrans.Commit()
                Return True
            Catch ex As Exception
                oTrans.Rollback()
                ErrorMessage = ex.Message
                Sys_WriteDebug("DB_ExecUpdateSQL", ex.Message & vbCrLf & strSQL)
                Return False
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
