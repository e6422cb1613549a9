' Reads, applies, voids and clears a directed purchase stored in the Inv_Compra_Dirigida tables,
' where every row is keyed by company, branch and document id. The query methods build a TQuery
' and, on success, set _Eof, call Clear, add the result table to _Data, empty _MsgError and call
' _Cols.Initialize, in that order. The update methods stamp the header with a state code, the
' current time and a user, and two of them can then create a local order through TOrdenLocal.
' Every method catches its own errors and returns False after passing the message to Save_Msg and
' storing it in _MsgError. The private delete helpers take their key from _Cols, so _Cols must
' already hold the current record.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Partial Public Class TCompraDirigida
    Inherits TManagerTable


#Region "Campos"
#End Region

#Region "Metodos"

    ''' <summary>
    ''' Loads the detail lines of one directed purchase for a single article, joined to the article
    ''' table so the article name comes back with the stored quantities, costs and tax figures.
    ''' </summary>
    Public Overloads Function List_Detalle_Articulo_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)
            ' The incoming article code is replaced by whatever Obtener_Equivalente returns for
            ' this company before any filter is built, so the filter below uses the resolved
            ' value, not the one the caller passed.
            Param.Articulo = Me.Obtener_Equivalente(Param.Articulo, Param.Empresa)

            Q1.Selected(New TField("A", "Emp_Id"))
            Q1.Selected(New TField("A", "Suc_Id"))
            Q1.Selected(New TField("A", "CDirigida_Id"))
            Q1.Selected(New TField("A", "Detalle_Id"))
            Q1.Selected(New TField("A", "Articulo_Id"))
            Q1.Selected(New TField("B", "Articulo_Nombre"))
            Q1.Selected(New TField("A", "Detalle_Existencia"))
            Q1.Selected(New TField("A", "Detalle_Transito"))
            Q1.Selected(New TField("A", "Detalle_Minimo"))
            Q1.Selected(New TField("A", "Detalle_Maximo"))
            Q1.Selected(New TField("A", "Detalle_Rotacion_Dias"))
            Q1.Selected(New TField("A", "Detalle_PVD"))
            Q1.Selected(New TField("A", "Detalle_Sugerido"))
            Q1.Selected(New TField("A", "Detalle_Factor_Unitario"))
            Q1.Selected(New TField("A", "Detalle_Factor_Empaque"))
            Q1.Selected(New TField("A", "Detalle_Cantidad"))
            Q1.Selected(New TField("A", "Detalle_Bonifica"))
            Q1.Selected(New TField("A", "Detalle_Costo_Bruto"))
            Q1.Selected(New TField("A", "Detalle_Porc_Descuento"))
            Q1.Selected(New TField("A", "Detalle_Descuento"))
            Q1.Selected(New TField("A", "Detalle_Porc_Impuesto"))
            Q1.Selected(New TField("A", "Detalle_Impuesto"))
            Q1.Selected(New TField("A", "Detalle_Gasto"))
            Q1.Selected(New TField("A", "Detalle_Bonificacion_Monto"))
            Q1.Selected(New TField("A", "Detalle_Estado"))
            Q1.Selected(New TField("A", "Detalle_Fecha"))
            Q1.From(New TFrom("Inv_Compra_Dirigida_Detalle", "A", True))
            Q1.From(New TFrom("Articulo", "B", True))
            ' The join is written as WHERE equalities on company and article, so it acts as an
            ' inner join: a detail line whose article has no matching Articulo row for the same
            ' company is not returned.
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q1.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Q1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            ' Success means only that the query ran; a purchase with no line for that article
            ' still returns True, with _Eof set to True because RowCount is 0.
            If Q1.Open Then
                ' _Eof is taken from Q1 before Clear runs, and the new table is added only after
                ' Clear, so whatever Clear resets cannot discard this result.
                _Eof = (Q1.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                ' _Cols.Initialize runs last, after the new table is already in _Data.
                _Cols.Initialize()
                Return True
            Else
                ' Failures are logged under the operation name "List", which the read methods in
                ' this file share.
                Call Save_Msg(Me, Q1.MSG_Error, "List")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the three header totals for gross cost, discount and tax, with no join, so a
    ''' missing header gives an empty result and _Eof = True rather than a failure.
    ''' </summary>
    Public Overloads Function Totales_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "CDirigida_Costo_Bruto"))
            Q1.Selected(New TField("A", "CDirigida_Descuento"))
            Q1.Selected(New TField("A", "CDirigida_Impuesto"))
            Q1.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q1.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Q1.Open Then
                _Eof = (Q1.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, Q1.MSG_Error, "List")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the header as applied with state "AP", the current time and Param.Usuario. When
    ''' Param.Aplicar is True, it also creates the local order for the same document after the
    ''' update succeeds.
    ''' </summary>
    Public Overloads Function Aplicar_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q1 As New TUpdate(_Transaccion.Conexion)

            Q1.Table = "Inv_Compra_Dirigida_Encabezado"
            Q1.SetValue("CDirigida_Estado", New TValue("AP"))
            Q1.SetValue("CDirigida_Fecha_Aplica", New TValue(Now))
            Q1.SetValue("CDirigida_Usuario_Aplica", New TValue(Param.Usuario))
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q1.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            ' Both branches run the same header update; only the order creation afterwards depends
            ' on Param.Aplicar.
            If (Param.Aplicar) Then
                If Q1.Execute Then
                    Dim P1 As New TOrdenLocal(_Transaccion.Conexion)
                    ' The Throw below is caught by this method's own Catch, so a failed order
                    ' insert makes the method return False even though the header update has
                    ' already executed. CInt(Param.Id) throws for a non-numeric id, and that error
                    ' ends up in the same Catch.
                    If Not P1.Insert_Boleta_Local_Compra_Dirigida(Param.Empresa, Param.Sucursal, CInt(Param.Id)) Then
                        Throw New Exception(_MsgError)
                    End If

                    Return True
                Else
                    Call Save_Msg(Me, Q1.MSG_Error, "Update")
                    _MsgError = Q1.MSG_Error
                    Return False
                End If
            Else
                ' Without Param.Aplicar, only the header state, date and user change, and no order
                ' is created.
                If Q1.Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, Q1.MSG_Error, "Update")
                    _MsgError = Q1.MSG_Error
                    Return False
                End If
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Does the same work as Aplicar_Compra_Dirigida, but takes the key and the applying user from
    ''' the first row of the "Encabezado" table already in _Data instead of from a ParamFilter.
    ''' </summary>
    Public Function CDirigida_Aplicar(ByVal CrearOrden As Boolean) As Boolean
        Try
            Dim Q1 As New TUpdate(_Transaccion.Conexion)
            ' Requires a table named "Encabezado" with at least one row. If it is missing or
            ' empty, the exception is caught below and the method returns False before any update
            ' is sent.
            Dim R1 As DataRow = Me._Data.Tables("Encabezado").Rows(0)

            Q1.Table = "Inv_Compra_Dirigida_Encabezado"
            Q1.SetValue("CDirigida_Estado", New TValue("AP"))
            Q1.SetValue("CDirigida_Fecha_Aplica", New TValue(Now))
            ' The user written here is the value already in the row's own CDirigida_Usuario_Aplica
            ' column, so the caller must fill that column before calling.
            Q1.SetValue("CDirigida_Usuario_Aplica", New TValue(R1("CDirigida_Usuario_Aplica")))
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(R1("Emp_Id")))
            Q1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(R1("Suc_Id")))
            Q1.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(R1("CDirigida_Id")))

            If (CrearOrden) Then
                If Q1.Execute Then
                    Dim P1 As New TOrdenLocal(_Transaccion.Conexion)
                    ' Each key is converted with CInt, so a DBNull or non-numeric value throws and
                    ' is caught as an "Update" failure after the header has already been updated.
                    If Not P1.Insert_Boleta_Local_Compra_Dirigida(CInt(R1("Emp_Id")), CInt(R1("Suc_Id")), CInt(R1("CDirigida_Id"))) Then
                        Throw New Exception(_MsgError)
                    End If

                    Return True
                Else
                    Call Save_Msg(Me, Q1.MSG_Error, "Update")
                    _MsgError = Q1.MSG_Error
                    Return False
                End If
            Else
                If Q1.Execute Then
                    Return True
                Else
                    Call Save_Msg(Me, Q1.MSG_Error, "Update")
                    _MsgError = Q1.MSG_Error
                    Return False
                End If
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Voids the header with state "AN", the current time and Param.Usuario. The filter checks only
    ''' the key, not the current state, so an applied document can be marked "AN" as well.
    ''' </summary>
    Public Overloads Function Anular_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q1 As New TUpdate(_Transaccion.Conexion)

            Q1.Table = "Inv_Compra_Dirigida_Encabezado"
            Q1.SetValue("CDirigida_Estado", New TValue("AN"))
            Q1.SetValue("CDirigida_Fecha_Anula", New TValue(Now))
            Q1.SetValue("CDirigida_Usuario_Anula", New TValue(Param.Usuario))
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q1.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Q1.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Q1.MSG_Error, "Update")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the full header of one directed purchase with the supplier name, joined through
    ''' Prov_Id.
    ''' </summary>
    Public Overloads Function Obtener_Encabezado_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Emp_Id"))
            Q1.Selected(New TField("A", "Suc_Id"))
            Q1.Selected(New TField("A", "CDirigida_Id"))
            Q1.Selected(New TField("A", "Bodega_Id"))
            Q1.Selected(New TField("A", "Prov_Id"))
            Q1.Selected(New TField("B", "Prov_Nombre"))
            Q1.Selected(New TField("A", "Agencia_Id"))
            Q1.Selected(New TField("A", "CDirigida_Descuento_Global"))
            Q1.Selected(New TField("A", "CDirigida_Observacion"))
            Q1.Selected(New TField("A", "CDirigida_Costo_Bruto"))
            Q1.Selected(New TField("A", "CDirigida_Descuento"))
            Q1.Selected(New TField("A", "CDirigida_Impuesto"))
            Q1.Selected(New TField("A", "CDirigida_Gasto"))
            Q1.Selected(New TField("A", "CDirigida_Bonificacion_Monto"))
            Q1.Selected(New TField("A", "CDirigida_Estado"))
            Q1.Selected(New TField("A", "CDirigida_Fecha_Crea"))
            Q1.Selected(New TField("A", "CDirigida_Usuario_Crea"))
            Q1.Selected(New TField("A", "CDirigida_Fecha_Aplica"))
            Q1.Selected(New TField("A", "CDirigida_Usuario_Aplica"))
            Q1.Selected(New TField("A", "CDirigida_Fecha_Anula"))
            Q1.Selected(New TField("A", "CDirigida_Usuario_Anula"))
            Q1.Selected(New TField("A", "CDirigida_Fecha_Entrada_Estimada"))
            Q1.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
            Q1.From(New TFrom("Proveedor", "B", True))
            ' The supplier join is also a WHERE equality, so a header whose Prov_Id has no
            ' Proveedor row comes back empty and sets _Eof, exactly as if the document did not
            ' exist.
            Q1.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
            Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q1.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Q1.Open Then
                _Eof = (Q1.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Call Save_Msg(Me, Q1.MSG_Error, "List")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every detail line of the document whose key is held in _Cols, not a single line.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Try
            Dim Q1 As New TDelete(_Transaccion.Conexion)

            Q1.Table = "Inv_Compra_Dirigida_Detalle"
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q1.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))

            If Q1.Execute Then
                Return True
            Else
                ' Save_Msg gets the method name on an execute failure, but on an exception it gets
                ' ex.Source, so the two failure paths are logged under different tags.
                Save_Msg(Me, Q1.MSG_Error, "Borrar_Detalle")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every discount row stored for the document identified by _Cols, following the same
    ''' key and error pattern as Borrar_Detalle.
    ''' </summary>
    Private Function Borrar_Descuentos() As Boolean
        Try
            Dim Q1 As New TDelete(_Transaccion.Conexion)

            Q1.Table = "Inv_Compra_Dirigida_Detalle_Desc"
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q1.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))

            If Q1.Execute Then
                Return True
            Else
                Save_Msg(Me, Q1.MSG_Error, "Borrar_Descuentos")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every tax row stored for the document identified by _Cols, using the same three-part
    ''' key as the other delete helpers.
    ''' </summary>
    Private Function Borrar_Impuestos() As Boolean
        Try
            Dim Q1 As New TDelete(_Transaccion.Conexion)

            Q1.Table = "Inv_Compra_Dirigida_Detalle_Imp"
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q1.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CDirigida_Id))

            If Q1.Execute Then
                Return True
            Else
                Save_Msg(Me, Q1.MSG_Error, "Borrar_Impuestos")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
