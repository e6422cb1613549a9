' Reads and writes rows of the Tipo_Cliente table, each keyed by Emp_Id plus Tipo_Id, through
' query objects built on the connection of the inherited _Transaccion. Col holds the one record
' being worked on: callers fill it before Insert, Modify, Remove or ListKey, and ListKey fills it
' back through Record_Load. List leaves an Id/Nombre result set in the inherited _Data, while
' Lista returns the same rows as objects. Failures are caught, passed to MENSAJES.Metodos.Save_Msg
' and kept in _MsgError, and the method returns False, or Nothing from Lista.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TTipoCliente
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every method: its Emp_Id and Tipo_Id select the row for Modify,
    ''' Remove and ListKey, and Insert overwrites its Tipo_Id.
    ''' </summary>
    Private _Cols As New TRegTipoCliente
    Public Property Col() As TRegTipoCliente
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTipoCliente)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Log writer used only by Remove to record each successful delete.
    ''' </summary>
    Private _Bitacora As New BITACORASQL.TBitacoraSQL

    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Emp_Id must be set before calling, because the new Tipo_Id is counted within that company.
    ''' When the call succeeds, the id it assigned can be read back from Col.Tipo_Id.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As New AccesoDatos.TInsert(_Transaccion.Conexion)

            ' Replaces any Tipo_Id the caller set. GetNext_Identity throws if its query fails, and
            ' the Catch below turns that into a False result.
            _Cols.Tipo_Id = GetNext_Identity()

            With Sql
                .Table = "Tipo_Cliente"
                .Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
                .Into("Tipo_Id", New AccesoDatos.TValue(_Cols.Tipo_Id))
                .Into("Tipo_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
                .Into("Tipo_Descuento", New AccesoDatos.TValue(_Cols.Descuento))
                .Into("Tipo_Precio", New AccesoDatos.TValue(_Cols.Precio))
                ' The update timestamp comes from the local clock at the moment of the call, not
                ' from anything in Col.
                .Into("Tipo_Fec_Actualizacion", New AccesoDatos.TValue(Now))
                .Into("Tipo_Acepta_Desc_Factura_Contado", New AccesoDatos.TValue(_Cols.Desc_FactContado))
                .Into("Tipo_Acepta_Desc_Factura_Credito", New AccesoDatos.TValue(_Cols.Desc_FactCredito))
                .Into("Tipo_Solicita_Permiso_Facturar", New AccesoDatos.TValue(_Cols.Solicita_Permiso_Facturar))
                .Into("Tipo_Cobrar_Flete_Facturas_Monto", New AccesoDatos.TValue(_Cols.Cobrar_Flete_Facturas_Monto))
                .Into("Tipo_Obliga_Cargar_Monedero", New AccesoDatos.TValue(_Cols.Obliga_Cargar_Monedero))
                If Not .Execute Then Throw New Exception(Sql.MSG_Error)
            End With

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the row that matches Col's Emp_Id and Tipo_Id. The key
    ''' columns themselves are never changed.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            With Sql
                .Table = "Tipo_Cliente"
                .SetValue("Tipo_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Tipo_Descuento", New TValue(_Cols.Descuento))
                .SetValue("Tipo_Precio", New TValue(_Cols.Precio))
                .SetValue("Tipo_Fec_Actualizacion", New AccesoDatos.TValue(Now))
                .SetValue("Tipo_Acepta_Desc_Factura_Contado", New AccesoDatos.TValue(_Cols.Desc_FactContado))
                .SetValue("Tipo_Acepta_Desc_Factura_Credito", New AccesoDatos.TValue(_Cols.Desc_FactCredito))
                .SetValue("Tipo_Solicita_Permiso_Facturar", New AccesoDatos.TValue(_Cols.Solicita_Permiso_Facturar))
                .SetValue("Tipo_Cobrar_Flete_Facturas_Monto", New AccesoDatos.TValue(_Cols.Cobrar_Flete_Facturas_Monto))
                .SetValue("Tipo_Obliga_Cargar_Monedero", New AccesoDatos.TValue(_Cols.Obliga_Cargar_Monedero))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Tipo_Id"), , New TValue(_Cols.Tipo_Id))
                If Not .Execute Then Throw New Exception(Sql.MSG_Error)
            End With

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The delete runs first. The log entry is written and committed only after the delete has
    ''' succeeded.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            ' Tags the log entry with this class's type name, "TTipoCliente".
            _Bitacora.Concepto = Me.GetType.Name


            Dim Sql As New AccesoDatos.TDelete(_Transaccion.Conexion)
            With Sql
                .Table = "Tipo_Cliente"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Tipo_Id"), , New TValue(_Cols.Tipo_Id))
                If .Execute Then

                    ' Logs the exact delete statement text that was just executed, together with
                    ' the company id.
                    _Bitacora.Add("Tipo_Cliente", Sql.SQL, _Cols.Emp_Id, 0, 0, 0, "")

                    Try

                        ' The transaction is begun only after the delete has executed, so a
                        ' rollback here undoes only the log write.
                        _Transaccion.BeginTransaction()
                        If Not _Bitacora.Guardar Then Throw New Exception(_Bitacora.MSG_Error)
                        _Transaccion.Commit()

                    Catch ex As Exception
                        _Transaccion.RollBack()
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
                        ' A failure to save the log is recorded in _MsgError, but execution falls
                        ' through to Return True, because the row is already deleted.
                        _MsgError = ex.Message
                    End Try

                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Unlike the inner handlers, this one passes ex.Source as the place name instead of a
            ' fixed method name.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row for Col's Emp_Id and Tipo_Id. Returns True and fills Col only when at
    ''' least one row comes back.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "Tipo_Nombre"))
                .Selected(New TField("A", "Tipo_Descuento"))
                .Selected(New TField("A", "Tipo_Precio"))
                .Selected(New TField("A", "Tipo_Acepta_Desc_Factura_Contado"))
                .Selected(New TField("A", "Tipo_Acepta_Desc_Factura_Credito"))
                .Selected(New TField("A", "Tipo_Solicita_Permiso_Facturar"))
                .Selected(New TField("A", "Tipo_Cobrar_Flete_Facturas_Monto"))
                .Selected(New TField("A", "Tipo_Obliga_Cargar_Monedero"))
                .From(New TFrom("Tipo_Cliente", "A", True))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Tipo_Id"), , New TValue(_Cols.Tipo_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clearing first leaves _Data with just this result, which puts it at
                        ' Tables(0), the table Record_Load reads.
                        Clear()
                        _Data.Tables.Add(Sql.Data)
                        Record_Load()
                        Return True
                    Else
                        ' When nothing matches, _Eof is set, the message "No hay datos" is stored
                        ' and Col is reinitialized, so callers must check the False result before
                        ' using Col.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always filters by Param.Empresa. TipoFiltro Id adds an exact id match, Nombre adds a
    ''' Parecido match on the name, and any other value lists the whole company, ordered by name.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Sql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            With Sql
                ' Aliases Id and Nombre are the column names a caller reading _Data will see.
                .Selected(New TField("A", "Tipo_Id", "Id"))
                .Selected(New TField("A", "Tipo_Nombre", "Nombre"))
                .From(New TFrom("Tipo_Cliente", "A", True))
                .Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("Tipo_Id"), , New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "Tipo_Nombre"), TipoOrden.Ascendente)
                If .Open Then
                    ' An empty result still returns True; only _Eof tells the caller that no rows
                    ' came back.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    _MsgError = ""
                    ' Col is reset, so after List it no longer holds any previously loaded record.
                    _Cols.Initialize()
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                    _MsgError = Sql.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but does not touch _Data, _Eof or Col. A query with no rows
    ''' yields an empty list, while an error yields Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegTipoCliente)
        Try

            Dim list As New List(Of TRegTipoCliente)
            Dim q As New AccesoDatos.TQuery(_Transaccion.Conexion)
            With q
                .Selected(New TField("A", "Tipo_Id", "Id"))
                .Selected(New TField("A", "Tipo_Nombre", "Nombre"))
                .From(New TFrom("Tipo_Cliente", "A", True))
                .Where(New TField("Emp_Id"), , New TValue(Param.Empresa))
                If Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("Tipo_Id"), , New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("Tipo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "Tipo_Nombre"), TipoOrden.Ascendente)
                If .Open Then
                    ' Only Tipo_Id and Nombre are filled in each returned object; the other fields
                    ' keep whatever TRegTipoCliente gives them by default.
                    list = (From A In .Data.Rows
                                Select New TRegTipoCliente With {.Tipo_Id = A("Id"), .Nombre = A("Nombre")}).ToList
                Else
                    Throw New Exception(q.MSG_Error)
                End If
            End With

            Return list

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of Tables(0), so it relies on ListKey having just placed a
    ''' non-empty result there.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Tipo_Id = .Item("Tipo_Id")
            ' Name, discount and price fall back to "" and 0 when the column is null. The five
            ' flag columns below are assigned as read.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Tipo_Nombre")), .Item("Tipo_Nombre"), "")
            _Cols.Descuento = IIf(Not IsDBNull(.Item("Tipo_Descuento")), .Item("Tipo_Descuento"), 0)
            _Cols.Precio = IIf(Not IsDBNull(.Item("Tipo_Precio")), .Item("Tipo_Precio"), 0)
            _Cols.Desc_FactContado = .Item("Tipo_Acepta_Desc_Factura_Contado")
            _Cols.Desc_FactCredito = .Item("Tipo_Acepta_Desc_Factura_Credito")
            _Cols.Solicita_Permiso_Facturar = .Item("Tipo_Solicita_Permiso_Facturar")
            _Cols.Cobrar_Flete_Facturas_Monto = .Item("Tipo_Cobrar_Flete_Facturas_Monto")
            _Cols.Obliga_Cargar_Monedero = .Item("Tipo_Obliga_Cargar_Monedero")
        End With

    End Sub

    ''' <summary>
    ''' Takes the maximum Tipo_id within Col's company and adds one. For example, if company 3 has
    ''' ids 1, 2 and 7, the result is 8. With no rows, the maximum comes back as DBNull and the
    ''' result is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim q As New AccesoDatos.TQuery(_Transaccion.Conexion)
        With q
            .Selected(New TMax(New TField("A", "Tipo_id"), "Maximo"))
            .From(New TFrom("Tipo_Cliente", "A", True))
            .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            If .Open Then
                Return If(IsDBNull(q.Data.Rows(0).Item("Maximo")), 1, q.Data.Rows(0).Item("Maximo") + 1)
            Else
                ' Throws instead of returning a sentinel, so the caller's exception handling has
                ' to deal with a failed lookup.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

End Class
