' Stand-in for COM ADODB (Microsoft ActiveX Data Objects), which cannot be had here: a read-only,
' forward cursor over a DataTable, with only the members Fennoza.SysInterface uses.
Namespace Global.ADODB

    Public Enum CursorTypeEnum
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
    End Enum

    Public Class Recordset
        Private dtMy As New System.Data.DataTable
        Private lPos As Integer = 0

        Friend Sub Open(ByVal dt As System.Data.DataTable)
            dtMy = dt
            lPos = 0
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return lPos >= dtMy.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' BOF here is true only when the table has no rows, whatever the position, whereas ADO
        ''' sets it when the cursor stands before the first record.
        ''' </summary>
        Public ReadOnly Property BOF As Boolean
            Get
                Return dtMy.Rows.Count = 0
            End Get
        End Property

        Public Sub MoveNext()
            lPos += 1
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(dtMy.Rows(lPos))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property
    End Class

    Public Class Fields
        Private drMy As System.Data.DataRow

        Friend Sub New(ByVal dr As System.Data.DataRow)
            drMy = dr
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then Return New Field(drMy(CStr(Index)))
                Return New Field(drMy(CInt(Index)))
            End Get
        End Property
    End Class

    Public Class Field
        Public Sub New(ByVal vValue As Object)
            Value = vValue
        End Sub

        Public Property Value As Object
    End Class

End Namespace
