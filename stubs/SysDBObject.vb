' Stand-in for the maker's business-object base, which cannot be had here: each object loads and
' saves the row of the table of its name (TableName, key KeyName), mapping its properties to the
' columns that table has. Sub-objects (Obj_*) and operations are in the classes that need them.
Namespace Global.Fennoza.AWSysBase

    Public Class SysDBObject
        Protected G_objService As SysServer
        ''' <summary>Id of the row loaded or saved last; 0 for a new object.</summary>
        Protected lMyID As Integer = 0

        Public Property ErrorMessage As String = ""

        Public Sub New()
            ClearData()
        End Sub

        Protected Overridable ReadOnly Property TableName As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Protected Overridable ReadOnly Property KeyName As String
            Get
                Return TableName & "ID"
            End Get
        End Property

        ''' <summary>False for a part keyed by its owner's id (OrderBillID): saved with the key, replacing the row.</summary>
        Protected Overridable ReadOnly Property KeyIsIdentity As Boolean = True

        Public Function SetService(ByVal objSvc As SysServer) As Boolean
            G_objService = objSvc
            Return objSvc IsNot Nothing AndAlso objSvc.DB_IsConnect()
        End Function

        ''' <summary>The properties that are plain values (not sub-objects), declared below this class.</summary>
        Private Function ValueProperties() As IEnumerable(Of PropertyInfo)
            Return Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
                Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso
                    p.DeclaringType IsNot GetType(SysDBObject) AndAlso (p.PropertyType.IsPrimitive OrElse
                    p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Decimal) OrElse p.PropertyType Is GetType(Date)))
        End Function

        Public Overridable Sub ClearData(Optional ByVal bFlag As Boolean = False)
            For Each p As PropertyInfo In ValueProperties()
                p.SetValue(Me, If(p.PropertyType Is GetType(String), "", Activator.CreateInstance(p.PropertyType)))
            Next
            lMyID = 0
        End Sub

        ''' <summary>Loads the row whose key is lID.</summary>
        Public Overridable Function LoadFromDB(ByVal lID As Integer) As Boolean
            Return LoadWhere(KeyName, lID)
        End Function

        ''' <summary>Loads the first row whose strField equals vValue.</summary>
        Protected Function LoadWhere(ByVal strField As String, ByVal vValue As Object) As Boolean
            ClearData()
            Dim dt As DataTable = G_objService.DB_Query("SELECT * FROM " & TableName & " WHERE " & strField & "=@p0", vValue)
            If dt.Rows.Count = 0 Then
                ErrorMessage = TableName & ": " & strField & "=" & CStr(vValue) & " not found"
                Return False
            End If
            For Each p As PropertyInfo In ValueProperties()
                If dt.Columns.Contains(p.Name) AndAlso Not IsDBNull(dt.Rows(0)(p.Name)) Then
                    p.SetValue(Me, CTypeDynamic(dt.Rows(0)(p.Name), p.PropertyType))
                End If
            Next
            lMyID = CInt(dt.Rows(0)(KeyName))
            Return True
        End Function

        ''' <summary>Inserts the object (no id yet) or updates its row; sets the id.</summary>
        Public Overridable Function SaveToDB() As Boolean
            Try
                Dim pKey As PropertyInfo = Me.GetType().GetProperty(KeyName)
                If pKey IsNot Nothing Then lMyID = CInt(pKey.GetValue(Me))
                Dim dtCols As DataTable = G_objService.DB_Query("SELECT * FROM " & TableName & " LIMIT 0")
                Dim lstNames As New List(Of String), lstValues As New List(Of Object)
                For Each p As PropertyInfo In ValueProperties()
                    If dtCols.Columns.Contains(p.Name) AndAlso (Not KeyIsIdentity OrElse String.Compare(p.Name, KeyName, True) <> 0) Then
                        Dim v As Object = p.GetValue(Me)
                        If TypeOf v Is Date AndAlso CDate(v) = Date.MinValue Then v = Nothing
                        lstNames.Add(p.Name)
                        lstValues.Add(v)
                    End If
                Next
                If Not KeyIsIdentity AndAlso pKey Is Nothing Then
                    lstNames.Add(KeyName)
                    lstValues.Add(lMyID)
                End If
                If Not KeyIsIdentity Then G_objService.DB_Exec("DELETE FROM " & TableName & " WHERE " & KeyName & "=@p0", lMyID)
                ' As on SQL Server, a value too long or too large for its column fails the save (MariaDB would cut it).
                Const strStrict As String = "SET STATEMENT sql_mode='MSSQL,STRICT_ALL_TABLES' FOR "
                If lMyID > 0 AndAlso KeyIsIdentity Then
                    Dim strSet As String = String.Join(",", lstNames.Select(Function(n, i) n & "=@p" & i))
                    lstValues.Add(lMyID)
                    G_objService.DB_Exec(strStrict & "UPDATE " & TableName & " SET " & strSet & " WHERE " & KeyName & "=@p" & lstNames.Count, lstValues.ToArray())
                Else
                    G_objService.DB_Exec(strStrict & "INSERT INTO " & TableName & " (" & String.Join(",", lstNames) & ") VALUES (" &
                                         String.Join(",", lstNames.Select(Function(n, i) "@p" & i)) & ")", lstValues.ToArray())
                    If KeyIsIdentity Then lMyID = CInt(G_objService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
                    If pKey IsNot Nothing Then pKey.SetValue(Me, lMyID)
                End If
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>The id the last insert on this connection generated.</summary>
        Protected Function LastID() As Integer
            Return CInt(G_objService.DB_Query("SELECT LAST_INSERT_ID()").Rows(0)(0))
        End Function

        Public Overridable Function Delete(ByVal lID As Integer) As Boolean
            Try
                G_objService.DB_Exec("DELETE FROM " & TableName & " WHERE " & KeyName & "=@p0", lID)
                Return True
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return False
            End Try
        End Function
    End Class

End Namespace
