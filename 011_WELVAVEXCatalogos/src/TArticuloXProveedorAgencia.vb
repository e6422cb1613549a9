' Reads and writes rows of the Articulo_x_Proveedor_Agencia table, each keyed by company, article,
' supplier and agency, and keeps that row's discount rows in Articulo_Prov_Agencia_Descuento in
' step with it. Every statement is built with the TInsert, TUpdate, TDelete and TQuery builders on
' the connection of the inherited _Transaccion, and the shared _Cols register is both the input
' for writes and the output of ListKey. ListKey puts its result into the inherited _Data and
' Record_Load copies the first row into _Cols. List and Lista return article lists joined with
' Articulo_Info. Modify runs the row update and Salvar_Descuentos in one transaction, and
' Salvar_Descuentos reads its discount rows from _Data, so _Data must be filled before Modify is
' called. Failures come back as False or Nothing, with the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TArticuloXProveedorAgencia
    Inherits TManagerTable

    ''' <summary>
    ''' Register that carries the four key ids and the values that Insert, Modify and Remove write,
    ''' and that ListKey and Record_Load fill from a query. The Col setter replaces the whole
    ''' object.
    ''' </summary>
    Private _Cols As New TRegArticuloXProveedorAgencia

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegArticuloXProveedorAgencia
        Get
            Return _Cols
        End Get

        Set(Value As TRegArticuloXProveedorAgencia)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes every column from _Cols in one statement. It does not begin a transaction, so it runs
    ''' inside whatever transaction the caller holds, and unlike Modify it leaves the discount table
    ''' alone.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim SQL As New TInsert(_Transaccion.Conexion)
            SQL.Table = "Articulo_x_Proveedor_Agencia"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            SQL.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            SQL.Into("Agencia_Id", New TValue(_Cols.Agencia_Id))
            SQL.Into("AxPA_Parte", New TValue(_Cols.Parte))
            SQL.Into("AxPA_Costo", New TValue(_Cols.Costo))
            SQL.Into("AxPA_Desc_Financiero", New TValue(_Cols.Desc_Financiero))
            SQL.Into("AxPA_Desc_Comercial", New TValue(_Cols.Desc_Comercial))
            SQL.Into("AxPA_Disponible", New TValue(_Cols.Disponible))
            SQL.Into("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            SQL.Into("AxPA_Impuesto_Especifico", New TValue(_Cols.Impuesto_Especifico))
            SQL.Into("AxPA_Monto_Estiba", New TValue(_Cols.Monto_Estiba))
            SQL.Into("AxPA_Bonificacion_Monto", New TValue(_Cols.Monto_Bonificacion))
            SQL.Into("AxPa_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
            ' The update stamp comes from the clock at call time, not from _Cols, and Modify does
            ' the same.
            SQL.Into("AxPA_Fec_Actualizacion", New TValue(Now))

            If SQL.Execute Then
                Return True
            Else
                ' On a failed execute the builder's message goes to Save_Msg under the method name
                ' and to _MsgError for the caller, and the method returns False instead of
                ' throwing.
                Save_Msg(Me, SQL.MSG_Error, "Insert")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the non-key columns of the row that matches all four ids, so a key cannot be
    ''' changed here. It then syncs the discount rows. Both steps run in one transaction, so if
    ''' either fails, the Catch rolls back both.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim SQL As New TUpdate(_Transaccion.Conexion)
            SQL.Table = "Articulo_x_Proveedor_Agencia"
            SQL.SetValue("AxPA_Parte", New TValue(_Cols.Parte))
            SQL.SetValue("AxPA_Costo", New TValue(_Cols.Costo))
            SQL.SetValue("AxPA_Desc_Financiero", New TValue(_Cols.Desc_Financiero))
            SQL.SetValue("AxPA_Desc_Comercial", New TValue(_Cols.Desc_Comercial))
            SQL.SetValue("AxPA_Disponible", New TValue(_Cols.Disponible))
            SQL.SetValue("AxPA_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            SQL.SetValue("AxPA_Impuesto_Especifico", New TValue(_Cols.Impuesto_Especifico))
            SQL.SetValue("AxPA_Monto_Estiba", New TValue(_Cols.Monto_Estiba))
            SQL.SetValue("AxPA_Bonificacion_Monto", New TValue(_Cols.Monto_Bonificacion))
            SQL.SetValue("AxPa_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
            SQL.SetValue("AxPA_Fec_Actualizacion", New TValue(Now))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            SQL.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            SQL.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

            ' Throwing here instead of returning sends both failures to the single Catch, which is
            ' where the rollback happens. Salvar_Descuentos has already put its own message in
            ' _MsgError, so that text is what gets thrown.
            If Not SQL.Execute Then Throw New Exception(SQL.MSG_Error)
            If Not Salvar_Descuentos() Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' ex.Source is passed as the location here, where Insert and Remove pass their method
            ' name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the main row that matches all four ids. It touches no rows in
    ''' Articulo_Prov_Agencia_Descuento and opens no transaction.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim SQL As New TDelete(_Transaccion.Conexion)
            SQL.Table = "Articulo_x_Proveedor_Agencia"
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            SQL.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            SQL.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

            If SQL.Execute Then
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "Remove")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one record by key into _Cols. It returns False both when no row matches and when the
    ''' query fails, so callers must check _Eof or _MsgError to tell the two apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Articulo_Id"))
            SQL.Selected(New TField("A", "Prov_Id"))
            SQL.Selected(New TField("A", "Agencia_Id"))
            SQL.Selected(New TField("A", "AxPA_Parte"))
            SQL.Selected(New TField("A", "AxPA_Costo"))
            SQL.Selected(New TField("A", "AxPA_Desc_Financiero"))
            SQL.Selected(New TField("A", "AxPA_Desc_Comercial"))
            SQL.Selected(New TField("A", "AxPA_Disponible"))
            SQL.Selected(New TField("A", "AxPA_Factor_Empaque"))
            SQL.Selected(New TField("A", "AxPA_Impuesto_Especifico"))
            SQL.Selected(New TField("A", "AxPA_Monto_Estiba"))
            SQL.Selected(New TField("A", "AxPA_Bonificacion_Monto"))
            SQL.Selected(New TField("A", "AxPa_Precio_Maximo"))
            SQL.From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            SQL.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            ' An Agencia_Id of -1 or lower drops the agency filter, so the query can match the row
            ' for every agency. For example, with rows for agencies 1 and 2, _Data holds both rows
            ' but _Cols gets only the first.
            If _Cols.Agencia_Id > -1 Then SQL.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load always reads Tables(0) of _Data, so this result has to be the
                    ' first table there.
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                    Return True
                Else
                    ' When no row matches, _Cols is reset so it does not keep a previous record,
                    ' and the method returns False with a no-data message rather than a database
                    ' error.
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
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the article id, name, part and packing factor for one company, supplier and agency,
    ''' joined with Articulo_Info on company and article. It returns True even when no rows match,
    ''' with _Eof set, and it resets _Cols because the result is a list, not a single record.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Articulo_Id", "Id"))
            SQL.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            SQL.Selected(New TField("A", "AxPA_Parte", "Parte"))
            SQL.Selected(New TField("A", "AxPA_Factor_Empaque", "Factor"))
            SQL.From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
            SQL.From(New TFrom("Articulo_Info", "B", True))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQL.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            SQL.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(Param.Agencia))
            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If Param.TipoFiltro = TParam.Key Then
                ' The key filter first passes the code through Determina_Equivalente. For example,
                ' if Param.Articulo is stored as an Equivalente_Id of article X, the filter
                ' compares against X, not against the code that was passed in.
                SQL.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Description Then
                ' For a description search, the article name must be one of the values in
                ' Param.Nombre.
                SQL.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            If SQL.Open Then
                _Eof = (SQL.RowCount <= 0)
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, SQL.MSG_Error, "List")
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
    ''' Same columns and join as List, but the result is a list of registers. It gives an empty list
    ''' when nothing matches and Nothing when the query fails, with the message in _MsgError.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegArticuloXProveedorAgencia)
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            Dim Result As New List(Of TRegArticuloXProveedorAgencia)
            SQL.Selected(New TField("A", "Articulo_Id", "Id"))
            SQL.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            SQL.Selected(New TField("A", "AxPA_Parte", "Parte"))
            SQL.Selected(New TField("A", "AxPA_Factor_Empaque", "Factor"))
            SQL.From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
            SQL.From(New TFrom("Articulo_Info", "B", True))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQL.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            SQL.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(Param.Agencia))
            SQL.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            SQL.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Both OR conditions use the same Param.Nombre set, so a given value can match either
            ' an article id or an article name.
            SQL.WhereOR(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            SQL.WhereOR(New TField("B", "Articulo_Nombre"), OperadoresFiltros.En, New TConjunto(Param.Nombre))

            If SQL.Open Then
                ' Rows are read late-bound through Cast(Of Object). Each register gets only these
                ' four fields, and its other fields keep whatever value a new
                ' TRegArticuloXProveedorAgencia starts with.
                Result = (From A In (SQL.Data.Rows).Cast(Of Object)
                          Select New TRegArticuloXProveedorAgencia With {.Articulo_Id = A("Id"),
                .Articulo_Nombre = A("Nombre"),
                .Parte = A("Parte"),
                .Factor_Empaque = A("Factor")}).ToList
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

            Return Result
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of Tables(0) into _Cols after resetting it. It needs at least one row
    ''' and the unaliased column names that ListKey selects. The aliased columns from List (Id,
    ''' Nombre, Parte, Factor) would not be found.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
            _Cols.Agencia_Id = .Item("Agencia_Id")
            _Cols.Parte = .Item("AxPA_Parte")
            _Cols.Costo = .Item("AxPA_Costo")
            _Cols.Desc_Financiero = .Item("AxPA_Desc_Financiero")
            _Cols.Desc_Comercial = .Item("AxPA_Desc_Comercial")
            _Cols.Disponible = .Item("AxPA_Disponible")
            _Cols.Factor_Empaque = .Item("AxPA_Factor_Empaque")
            _Cols.Impuesto_Especifico = .Item("AxPA_Impuesto_Especifico")
            _Cols.Monto_Estiba = .Item("AxPA_Monto_Estiba")
            _Cols.Monto_Bonificacion = .Item("AxPA_Bonificacion_Monto")
            _Cols.Precio_Maximo = .Item("AxPa_Precio_Maximo")
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1. Insert does not call it, because the four key ids come from _Cols.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' For each row in _Data, looks up a discount by DefDesc_Id under the current key and picks an
    ''' action. If none exists and Porcentaje is above 0, it inserts; if one exists and Porcentaje
    ''' is above 0, it updates; if one exists and Porcentaje is 0 or less, it deletes; otherwise it
    ''' does nothing. For example, a new row at 5 and an existing row at 0 give one insert and one
    ''' delete. The first failure returns False, and Modify rolls back.
    ''' </summary>
    Private Function Salvar_Descuentos() As Boolean
        Try
            ' With no _Data this returns False, which makes Modify roll back the main row update
            ' as well.
            If IsNothing(_Data) Then Return False
            Dim pPorcentaje As Double = 0
            ' The three builders are reused for every row. The Clear after each successful execute
            ' drops the previous row's columns and filters before the next row adds its own.
            Dim pIns As New TInsert(_Transaccion.Conexion)
            Dim pUpd As New TUpdate(_Transaccion.Conexion)
            Dim pDel As New TDelete(_Transaccion.Conexion)

            ' Each row must have DefDesc_Id, Porcentaje, Inicio and Fin columns. If one is
            ' missing, the item access throws and the method returns False.
            For Each DR As DataRow In _Data.Tables(0).Rows
                ' Existe_Descuento also returns False when its query fails, so a failed lookup
                ' takes the insert branch, just as a missing discount does.
                If Not Existe_Descuento(DR.Item("DefDesc_Id"), pPorcentaje) Then
                    If DR.Item("Porcentaje") > 0 Then
                        With pIns
                            .Table = "Articulo_Prov_Agencia_Descuento"
                            .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            .Into("Prov_Id", New TValue(_Cols.Prov_Id))
                            .Into("Agencia_Id", New TValue(_Cols.Agencia_Id))
                            .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                            .Into("DefDesc_Id", New TValue(DR.Item("DefDesc_Id")))
                            .Into("Detalle_Porcentaje", New TValue(DR.Item("Porcentaje")))
                            .Into("Detalle_Fecha_Inicial", New TValue(DR.Item("Inicio")))
                            .Into("Detalle_Fecha_Final", New TValue(DR.Item("Fin")))

                            If Not .Execute Then
                                _MsgError = .MSG_Error
                                Return False
                            Else
                                .Clear()
                            End If
                        End With
                    End If
                Else
                    If DR.Item("Porcentaje") > 0 Then
                        With pUpd
                            .Table = "Articulo_Prov_Agencia_Descuento"
                            .SetValue("Detalle_Porcentaje", New TValue(DR.Item("Porcentaje")))
                            .SetValue("Detalle_Fecha_Inicial", New TValue(DR.Item("Inicio")))
                            .SetValue("Detalle_Fecha_Final", New TValue(DR.Item("Fin")))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                            .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                            .Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(DR.Item("DefDesc_Id")))

                            If Not .Execute Then
                                _MsgError = .MSG_Error
                                Return False
                            Else
                                .Clear()
                            End If
                        End With
                    Else
                        With pDel
                            .Table = "Articulo_Prov_Agencia_Descuento"
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                            .Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                            .Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(DR.Item("DefDesc_Id")))

                            If Not .Execute Then
                                _MsgError = .MSG_Error
                                Return False
                            Else
                                .Clear()
                            End If
                        End With
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a discount row exists for the current key and this DefDesc_Id, and
    ''' then writes its percentage into pPorcentaje. A missing row and a failed query both return
    ''' False, and only the failure sets _MsgError.
    ''' </summary>
    Private Function Existe_Descuento(pDefDesc_Id As Integer, ByRef pPorcentaje As Double) As Boolean
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("Detalle_Porcentaje"))
            SQL.From(New TFrom("Articulo_Prov_Agencia_Descuento", True))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            SQL.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))
            SQL.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            SQL.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDefDesc_Id))

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    pPorcentaje = SQL.Data.Rows(0).Item("Detalle_Porcentaje")
                    Return True
                Else
                    Return False
                End If
            Else
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns an article code into a base article id. It looks first in Articulo_Equivalente by
    ''' Equivalente_Id, then in Dum14 by Dum_Id, and otherwise returns the input unchanged. For
    ''' example, a code found in neither table comes back as it was passed. Query errors also return
    ''' the input, with _MsgError set.
    ''' </summary>
    Public Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        Try
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Articulo_Id"))
            SQL.From(New TFrom("Articulo_Equivalente", "A", True))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            SQL.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If SQL.Open() Then
                If SQL.RowCount > 0 Then
                    Return SQL.Data.Rows(0).Item("Articulo_Id")
                Else
                    ' Clear resets the builder so the second lookup can reuse the same query
                    ' object without keeping the first lookup's table or filters.
                    SQL.Clear()
                    SQL.Selected(New TField("A", "Articulo_Id"))
                    SQL.From(New TFrom("Dum14", "A", True))
                    SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    SQL.Where(New TField("A", "Dum_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
                    If SQL.Open Then
                        If SQL.RowCount > 0 Then
                            Return SQL.Data.Rows(0).Item("Articulo_Id")
                        Else
                            Return pArt_id
                        End If
                    Else
                        _MsgError = SQL.MSG_Error
                        Return pArt_id
                    End If
                End If
            Else
                _MsgError = SQL.MSG_Error
                Return pArt_id
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return pArt_id
        End Try
    End Function

End Class
