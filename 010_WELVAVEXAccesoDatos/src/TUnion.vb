''' <summary>
''' Combines queries into one UNION statement. AddSql queues TQuery or nested TUnion objects.
''' Genere_Query has each generate its own SQL and joins the results. Open runs the statement,
''' keeping the rows and their count, or else the error text.
''' </summary>
Public Class TUnion
    Inherits TSql

    Protected _Lista As New ArrayList
    Protected _RowCount As Long = 0
    Protected _Aplicar_Union_All As Boolean = True

    Public ReadOnly Property RowCount() As Long
        Get
            Return _RowCount
        End Get
    End Property

    Public WriteOnly Property Aplicar_Union_All() As Boolean
        Set(ByVal value As Boolean)
            _Aplicar_Union_All = value
        End Set
    End Property


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Overrides Sub Clear()
        _Lista.Clear()
        _MsgError = ""

        If Not IsNothing(_Data) Then
            _Data.Rows.Clear()
        End If

    End Sub

    Public Sub AddSql(ByVal pSql As TQuery)

        _Lista.Add(pSql)

    End Sub

    Public Sub AddSql(ByVal pSqlUnion As TUnion)
        _Lista.Add(pSqlUnion)
    End Sub

    Public Function Open() As Boolean
        Try
            Genere_Query()
            _Data = _Conexion.Seleccionar(_Sql)
            ' _RowCount changes only on success; a failed Open keeps the earlier count and data.
            _RowCount = _Data.Rows.Count
            Return True
        Catch ex As Exception
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    Public Overrides Sub Genere_Query()
        ' Each separator plus vbCr is 13 characters for "  Union All " and 9 for "  Union ".
        ' Removing 11 or 8 drops the last keyword and its vbCr but leaves two or one leading
        ' spaces.
        Dim iMaxTam As Integer = IIf(_Aplicar_Union_All, 11, 8)
        Dim oSql As TSql
        _Sql = ""
        For Each oSql In _Lista
            oSql.Genere_Query()
            _Sql &= oSql.SQL & vbCr
            _Sql &= IIf(_Aplicar_Union_All, "  Union All ", "  Union ") & vbCr
        Next
        ' With an empty list _Sql is "", so Remove gets a negative index and throws; Open catches
        ' this and returns False.
        _Sql = _Sql.Remove(_Sql.Length - iMaxTam, iMaxTam)
    End Sub
End Class
