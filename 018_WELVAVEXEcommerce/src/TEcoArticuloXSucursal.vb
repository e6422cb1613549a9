' Reads and writes the Eco_Articulo_x_Sucursal table, which holds one price per company, branch
' and article, as a TManagerTable subclass. The single-row operations (Insert, Modify, Remove,
' ListKey) take their key and values from the shared _Cols record, so callers fill Col before
' calling them, and ListKey copies its result back into _Cols through Record_Load. The other
' helpers take their keys as parameters: a delete by company and branch, a branch listing joined
' to Eco_Articulo for names, and a bulk update-or-insert of prices. Failures return False or
' Nothing after the message goes to Save_Msg and _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

''' <summary>
''' _Transaccion, _Data, _Eof and _MsgError are not declared here and are used as members inherited
''' from TManagerTable.
''' </summary>
Public Class TEcoArticuloXSucursal
    Inherits TManagerTable

#Region "Variebles"
    ''' <summary>
    ''' The working record: the single-row methods read their key from it, ListKey overwrites it on
    ''' a hit and resets it on a miss, and the Col property can swap it for another instance.
    ''' </summary>
    Private _Cols As New TRegEcoArticuloXSucursal
#End Region

    ''' <summary>
    ''' Every statement below is built on _Transaccion.Conexion, not on pConexion directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegEcoArticuloXSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoArticuloXSucursal)
            _Cols = value
        End Set
    End Property

#Region "Metodos Heredados"
    ''' <summary>
    ''' The four key and price columns come from _Cols, but AxS_Fec_Actualizacion is always stamped
    ''' with the local clock (Now), and AxS_Top_Venta is not written at all.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim I As New TInsert(_Transaccion.Conexion)
            I.Table = "Eco_Articulo_x_Sucursal"
            I.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            I.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            I.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            I.Into("AxS_Precio1", New TValue(_Cols.AxS_Precio1))
            I.Into("AxS_Fec_Actualizacion", New TValue(Now))

            If I.Execute Then
                Return True
            Else
                Save_Msg(Me, I.MSG_Error, "Insert")
                _MsgError = I.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Price and timestamp are rewritten for the row matching all three key columns; the key
    ''' columns are also set, to the same values they are filtered on. Only the success of Execute
    ''' is returned, and the affected-row count is not checked here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim U As New TUpdate(_Transaccion.Conexion)
            U.Table = "Eco_Articulo_x_Sucursal"
            U.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            U.SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
            U.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            U.SetValue("AxS_Precio1", New TValue(_Cols.AxS_Precio1))
            U.SetValue("AxS_Fec_Actualizacion", New TValue(Now))
            U.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            U.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If U.Execute Then
                Return True
            Else
                Save_Msg(Me, U.MSG_Error, "Modify")
                _MsgError = U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The three filters together select the rows for the exact company, branch and article held in
    ''' _Cols.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim D As New TDelete(_Transaccion.Conexion)
            D.Table = "Eco_Articulo_x_Sucursal"
            D.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            D.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            D.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If D.Execute Then
                Return True
            Else
                Save_Msg(Me, D.MSG_Error, "Remove")
                _MsgError = D.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The fourth condition compares two columns, which turns the two-table FROM into an inner join
    ''' with Eco_Articulo to fetch the article name. An article missing from Eco_Articulo therefore
    ''' gives no rows, even if its price row exists.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Articulo_Id"))
            SQL.Selected(New TField("A", "Suc_Id"))
            SQL.Selected(New TField("A", "AxS_Precio1"))
            SQL.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            SQL.Selected(New TField("A", "AxS_Top_Venta"))
            SQL.From(New TFrom("Eco_Articulo_x_Sucursal", "A", True))
            SQL.From(New TFrom("Eco_Articulo", "B", True))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so Clear runs before the new table is
                    ' added.
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                    Return True
                Else
                    ' On an empty result, _Eof marks the miss and _Cols is reset, so fields from
                    ' an earlier lookup do not linger; a failed query leaves both untouched.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, SQL.MSG_Error, "ListKey")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Param is not read: the method runs no query, returns True and leaves _Data and _Cols as they
    ''' were.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Metodos Propios"
    ''' <summary>
    ''' The filters are only Suc_Id and Emp_Id, so this deletes every article row of that branch and
    ''' company, the same rows RemoveBySucursal deletes.
    ''' </summary>
    Public Function RemoveByArticulo(ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32) As Boolean
        Try

            Dim D As New TDelete(_Transaccion.Conexion)
            D.Table = "Eco_Articulo_x_Sucursal"
            D.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            D.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If D.Execute Then
                Return True
            Else
                Save_Msg(Me, D.MSG_Error, "Remove")
                _MsgError = D.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes all article prices for one branch of one company; with no matching rows the result
    ''' still depends only on Execute succeeding.
    ''' </summary>
    Public Function RemoveBySucursal(ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32) As Boolean
        Try

            Dim D As New TDelete(_Transaccion.Conexion)
            D.Table = "Eco_Articulo_x_Sucursal"
            D.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            D.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            If D.Execute Then
                Return True
            Else
                Save_Msg(Me, D.MSG_Error, "Remove")
                _MsgError = D.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only Articulo_Id, Nombre_Articulo and AxS_Precio1 are filled in each record; the other
    ''' fields keep whatever TRegEcoArticuloXSucursal sets on creation. No rows, a failed query and
    ''' an exception all return Nothing rather than an empty list, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32) As List(Of TRegEcoArticuloXSucursal)
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            Dim Resultado As New List(Of TRegEcoArticuloXSucursal)
            SQL.Selected(New TField("A", "Articulo_Id", "Id"))
            SQL.Selected(New TField("A", "AxS_Precio1", "Precio"))
            SQL.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            SQL.From(New TFrom("Eco_Articulo_x_Sucursal", "A", True))
            SQL.From(New TFrom("Eco_Articulo", "B", True))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            SQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    ' CStr and CDbl raise an exception on a DBNull value, so a single row with a
                    ' null name or price goes to the Catch and discards the rows already
                    ' collected.
                    For Each Row As DataRow In SQL.Data.Rows
                        Dim Tmp As New TRegEcoArticuloXSucursal
                        Tmp.Articulo_Id = CStr(Row("Id"))
                        Tmp.Nombre_Articulo = CStr(Row("Nombre"))
                        Tmp.AxS_Precio1 = CDbl(Row("Precio"))
                        Resultado.Add(Tmp)
                    Next
                Else
                    Resultado = Nothing
                End If
            Else
                ' A failed Open returns Nothing here without calling Save_Msg or setting
                ' _MsgError.
                Resultado = Nothing
            End If
            Return Resultado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Upsert: each entry first tries an UPDATE of its price by company, branch and article, and
    ''' only if no row was touched is an INSERT issued. With entries (branch 3, "A1", 10.5) already
    ''' stored and (branch 3, "B2", 7) new, the first is updated in place and the second is
    ''' inserted. Processing stops at the first failure, after the earlier entries have already
    ''' executed; an empty list returns True.
    ''' </summary>
    Public Function ArticuloXSucursal_InsertaLDCOM(ByVal pEmp_Id As Int32, ByVal pListaAXS As List(Of WELVAVEX.AccesoTablas.TRegArticuloXSucursal)) As Boolean
        Try
            Dim U As New TUpdate(_Transaccion.Conexion)


            For Each AXS As TRegArticuloXSucursal In pListaAXS
                ' One TUpdate is reused for every entry. Clear runs at the start of each pass, and
                ' the table, value and three filters are set again after it.
                U.Clear()
                U.Table = "Eco_Articulo_x_Sucursal"
                U.SetValue("AxS_Precio1", New TValue(AXS.Precio1))
                U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                U.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(AXS.Suc_Id))
                U.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(AXS.Articulo_Id))
                If U.Execute Then
                    ' Zero affected rows means no row exists yet for this company, branch and
                    ' article. The INSERT that follows does not set AxS_Fec_Actualizacion, and
                    ' neither does the UPDATE.
                    If U.RowAfected = 0 Then
                        Dim I As New TInsert(_Transaccion.Conexion)
                        I.Table = "Eco_Articulo_x_Sucursal"
                        I.Into("Emp_Id", New TValue(pEmp_Id))
                        I.Into("Articulo_Id", New TValue(AXS.Articulo_Id))
                        I.Into("Suc_Id", New TValue(AXS.Suc_Id))
                        I.Into("AxS_Precio1", New TValue(AXS.Precio1))
                        If I.Execute = False Then
                            Save_Msg(Me, I.MSG_Error, "Insert")
                            _MsgError = I.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    Save_Msg(Me, U.MSG_Error, "Modify")
                    _MsgError = U.MSG_Error
                    Return False
                End If
            Next


            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "Metodos Protegidos"
    ''' <summary>
    ''' Only the first row of _Data.Tables(0) is read, and it must carry the columns of ListKey's
    ''' query, including the "Nombre" alias and AxS_Top_Venta. An empty table throws, and a DBNull
    ''' in any of these columns makes its conversion throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim R As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = CInt(R("Emp_Id"))
        _Cols.Articulo_Id = CStr(R("Articulo_Id"))
        _Cols.Suc_Id = CInt(R("Suc_Id"))
        _Cols.AxS_Precio1 = CDbl(R("AxS_Precio1"))
        _Cols.Nombre_Articulo = CStr(R("Nombre"))
        _Cols.TopVentas = CInt(R("AxS_Top_Venta"))
        R = Nothing
    End Sub
    ''' <summary>
    ''' The next id is the highest Articulo_Id for the company plus one; for example, a maximum of
    ''' 41 gives 42. With no rows it returns 1; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        ' A MAX query without GROUP BY yields exactly one row, NULL when the company has no rows,
        ' which is why Rows(0) is read without a RowCount check.
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Articulo_Id"), "Maximo"))
        SQL.From(New TFrom("Eco_Articulo_x_Sucursal", "A", True))
        SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If SQL.Open Then
            If IsDBNull(SQL.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CLng(SQL.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            Throw New Exception(SQL.MSG_Error)
        End If

    End Function
#End Region

End Class
