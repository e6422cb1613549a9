' Updates a stored pre-invoice or pro-forma document inside the shared transaction, with
' `_Cols.Tipo` choosing the table and column prefix. Modificar_Encabezado writes the header from
' the first row of `_Data`'s first table and copies the document key into `_Cols`. Each dependent
' set of rows is then replaced as a whole: a Borrar_ method deletes every row for the document and
' the matching Insertar_ method writes them again. The Borrar_ methods read the key from the
' `_Cols` fields that Modificar_Encabezado loads, so they only hit the current document once those
' fields hold it. Every method reports failure by returning False with a message in `_MsgError`
' instead of throwing.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Description
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.TExpresiones
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Facturacion

Partial Public Class TPrefacProforma
    Inherits TManagerTable

#Region "Metodos insert,update,delete de detalle y tablas dependientes"

    ''' <summary>
    ''' Builds one UPDATE whose table and column names depend on `_Cols.Tipo`. The new values are
    ''' read from the `PrefacProf_`-named columns of the data row.
    ''' </summary>
    Protected Function Modificar_Encabezado() As Boolean
        Try
            Dim _Update As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            ' Only the first row of the first table is used. An empty table throws here, and the
            ' Catch turns that into False with the exception message.
            Dim _Rw As DataRow = _Data.Tables(0).Rows(0)

            ' These key values go into `_Cols` so the delete methods that run later filter on the
            ' same company, branch and document. A DBNull in any of them makes CType throw, which
            ' is caught below.
            _Cols.Emp_Id = CType(_Rw.Item("Emp_Id"), Integer)
            _Cols.Suc_Id = CType(_Rw.Item("Suc_Id"), Integer)
            _Cols.Usuario_Id = CType(_Rw.Item("Usuario_Id"), Integer)

            ' `PrefacProf_Id` holds the document id for either type. So `_Cols.Prefactura_Id` is
            ' the key even for a proforma, and the Borrar_ methods use it in their `Proforma_Id`
            ' filters too.
            _Cols.Prefactura_Id = CType(_Rw.Item("PrefacProf_Id"), Long)
            _Cols.Taller_Id = CType(_Rw.Item("Taller_Id"), Integer)
            _Cols.Reparacion_Id = CType(_Rw.Item("Reparacion_Id"), Integer)

            ' Column names differ by type. A prefactura header also stores its linked
            ' `Proforma_Id`, the discount percentage and the services value. A proforma header
            ' only gets the client fields, and its `Proforma_Id` is kept in `_Cols`. Both branches
            ' read the client from the row column `Prefactura_Cliente`.
            If _Cols.Tipo = WELVAVEX.AccesoTablas.tipoFactura.PREFACTURA Then
                _Update.SetValue("Proforma_Id", New TValue(_Rw.Item("Proforma_Id")))
                _Update.SetValue("Prefactura_Porc_Descuento", New TValue(_Rw.Item("PrefacProf_Porc_Descuento")))
                _Update.SetValue("Prefactura_Servicios", New TValue(_Rw.Item("PrefacProf_Servicios")))
                _Update.SetValue("Prefactura_Cliente", New TValue(_Rw.Item("Prefactura_Cliente")))
                _Update.SetValue("Prefactura_Cliente_Ruta", New TValue(_Rw.Item("PrefacProf_Cliente_Ruta")))
            Else
                _Update.SetValue("Proforma_Cliente", New TValue(_Rw.Item("Prefactura_Cliente")))
                _Update.SetValue("Proforma_Cliente_Ruta", New TValue(_Rw.Item("PrefacProf_Cliente_Ruta")))
                _Cols.Proforma_Id = CType(_Rw.Item("Proforma_Id"), Integer)
            End If

            ' The table name comes from the enum member name, for example PREFACTURA gives
            ' `PV_PREFACTURA_Encabezado`. The same name prefixes the columns below, so the enum
            ' names must match the schema prefixes.
            _Update.Table = "PV_" & _Cols.Tipo.ToString() & "_Encabezado"

            ' When Cargar_Moneda returns False, the method stops before the update runs. This path
            ' sets no `_MsgError` here.
            If Not Cargar_Moneda() Then Return False

            _Update.SetValue("Cliente_Id", New TValue(_Rw.Item("Cliente_Id")))
            _Update.SetValue("Usuario_Id", New TValue(_Rw.Item("Usuario_Id")))
            _Update.SetValue("Vendedor_Id", New TValue(_Rw.Item("Vendedor_Id")))

            ' Every column from here on gets the type prefix; for example, Tipo PREFACTURA maps
            ' row `PrefacProf_Total` to column `PREFACTURA_Total`. TValue wraps the raw cell, so
            ' DBNull values are passed through as they are.
            _Update.SetValue(_Cols.Tipo.ToString() & "_Estado", New TValue(_Rw.Item("PrefacProf_Estado")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Fecha", New TValue(_Rw.Item("PrefacProf_Fecha")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Fecha_Vencimiento", New TValue(_Rw.Item("PrefacProf_Fecha_Vencimiento")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Credito", New TValue(_Rw.Item("PrefacProf_Credito")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Observacion", New TValue(_Rw.Item("PrefacProf_Observacion")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Nota_Encabezado", New TValue(_Rw.Item("PrefacProf_Nota_Encabezado")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Nota_Pie", New TValue(_Rw.Item("PrefacProf_Nota_Pie")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Articulos", New TValue(_Rw.Item("PrefacProf_Articulos")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Costo", New TValue(_Rw.Item("PrefacProf_Costo")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Exento", New TValue(_Rw.Item("PrefacProf_Exento")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Gravado", New TValue(_Rw.Item("PrefacProf_Gravado")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Subtotal", New TValue(_Rw.Item("PrefacProf_Subtotal")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Descuento", New TValue(_Rw.Item("PrefacProf_Descuento")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Gasto", New TValue(_Rw.Item("PrefacProf_Gasto")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Impuesto", New TValue(_Rw.Item("PrefacProf_Impuesto")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Total", New TValue(_Rw.Item("PrefacProf_Total")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Costo_Bonificacion", New TValue(_Rw.Item("PrefacProf_Costo_Bonificacion")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Transporte", New TValue(_Rw.Item("PrefacProf_Transporte")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Transporte_Fecha", New TValue(_Rw.Item("PrefacProf_Transporte_Fecha")))

            ' The workshop and repair ids are written under fixed names for both types, unlike the
            ' prefixed columns above.
            _Update.SetValue("Taller_Id", New TValue(_Rw.Item("Taller_Id")))
            _Update.SetValue("Reparacion_Id", New TValue(_Rw.Item("Reparacion_Id")))

            _Update.SetValue("Identificacion_Id", New TValue(_Rw.Item("Identificacion_Id")))
            _Update.SetValue("Identificacion_Nombre", New TValue(_Rw.Item("Identificacion_Nombre")))
            _Update.SetValue("Identificacion_Direccion", New TValue(_Rw.Item("Identificacion_Direccion")))

            _Update.SetValue(_Cols.Tipo.ToString() & "_TipoDoc", New TValue(_Rw.Item("PrefacProf_TipoDoc")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_SubTipoDoc", New TValue(_Rw.Item("PrefacProf_SubTipoDoc")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Exonera_Tipo", New TValue(_Rw.Item("PrefacProf_Exonera_Tipo")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Exonera_NumDoc", New TValue(_Rw.Item("PrefacProf_Exonera_NumDoc")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Exonera_Nombre", New TValue(_Rw.Item("PrefacProf_Exonera_Nombre")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Exonera_Fecha", New TValue(_Rw.Item("PrefacProf_Exonera_Fecha")))
            _Update.SetValue(_Cols.Tipo.ToString() & "_Exonera_Porcentaje", New TValue(_Rw.Item("PrefacProf_Exonera_Porcentaje")))

            ' The update is limited to one document by company, branch and the type-specific id
            ' column. All three come from the same row that supplied the `_Cols` key.
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Rw.Item("Emp_Id")))
            _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Rw.Item("Suc_Id")))
            _Update.Where(New TField(_Cols.Tipo.ToString() & "_Id"), OperadoresFiltros.Igual, New TValue(_Rw.Item("PrefacProf_Id")))
            ' Execute reports failure as a result rather than an exception, so its message is
            ' copied into `_MsgError` for the caller.
            If _Update.Execute Then
                Return True
            Else
                _MsgError = _Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception, such as a missing column or a failed cast, becomes a False result.
            ' Callers must check the return value, since nothing propagates.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the detail lines by deleting them all and inserting the current set. The insert is
    ''' tried only after a successful delete. Both steps run on `_Transaccion.Conexion`, so a failed
    ''' insert leaves the deletion inside that transaction. Borrar_Detalle also removes the bonus
    ''' rows.
    ''' </summary>
    Protected Function Modificar_Detalle() As Boolean
        Try
            If Borrar_Detalle() Then
                Return Insertar_Detalle()
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same delete-then-insert replacement, applied to the bonus rows of the document.
    ''' </summary>
    Protected Function Modificar_Bonificaciones() As Boolean
        Try
            If Borrar_Bonificaciones() Then
                Return Insertar_Bonificaciones()
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the discount rows. No insert runs when the delete fails.
    ''' </summary>
    Protected Function Modificar_Descuentos() As Boolean
        Try
            If Borrar_Descuentos() Then
                Return Insertar_Descuentos()
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the expense rows of the document with the current ones.
    ''' </summary>
    Protected Function Modificar_Gasto() As Boolean
        Try
            If Borrar_Gasto() Then
                Return Insertar_Gasto()
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the rows linking expenses to articles, using the same delete-then-insert pattern.
    ''' </summary>
    Protected Function Modificar_Articulo_Gasto() As Boolean
        Try
            If Borrar_Articulo_Gasto() Then
                Return Insertar_Articulo_Gasto()
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the tax rows. A failed delete returns False before any insert.
    ''' </summary>
    Protected Function Modificar_Impuestos() As Boolean
        Try
            If Borrar_Impuestos() Then
                Return Insertar_Impuestos()
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the promotion rows of the document with delete followed by insert.
    ''' </summary>
    Protected Function Modificar_Promociones() As Boolean
        Try
            If Borrar_Promociones() Then
                Return Insertar_Promociones()
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the service rows. It leaves the service tax rows untouched;
    ''' Modificar_Servicio_Impuesto handles both together.
    ''' </summary>
    Protected Function Modificar_Servicios() As Boolean
        Try
            If Borrar_Servicios() Then
                Return Insertar_Servicios()
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Service tax rows are deleted before the services and inserted after them, so both sets are
    ''' replaced together. Each step runs only if the previous one returned True. The first failure
    ''' returns False, and any rows already deleted stay deleted on the transaction's connection.
    ''' </summary>
    Protected Function Modificar_Servicio_Impuesto() As Boolean
        Try
            If Borrar_Servicio_Impuesto() Then
                If Borrar_Servicios() Then
                    If Insertar_Servicios() Then
                        Return Insertar_Servicio_Impuesto()
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the bonus rows first. If that fails, the detail rows are left untouched and False is
    ''' returned.
    ''' </summary>
    Protected Function Borrar_Detalle() As Boolean
        Try
            If Borrar_Bonificaciones() Then
                Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

                ' The detail table follows the same prefix rule as the header, for example
                ' `PV_PROFORMA_Detalle`.
                _Delete.Table = "PV_" & _Cols.Tipo.ToString() & "_Detalle"

                _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' Only the filter column changes with the type. The value is always
                ' `_Cols.Prefactura_Id`, which Modificar_Encabezado fills for both types.
                If _Cols.Tipo = WELVAVEX.AccesoTablas.tipoFactura.PREFACTURA Then
                    _Delete.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
                Else
                    _Delete.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
                End If

                If _Delete.Execute Then
                    Return True
                Else
                    _MsgError = _Delete.MSG_Error
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every bonus row for the document identified by company, branch and id in `_Cols`.
    ''' Borrar_Detalle calls it before deleting detail lines.
    ''' </summary>
    Protected Function Borrar_Bonificaciones() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            ' Bonus rows live in their own table per type, ending in `_Detalle_Bono`.
            _Delete.Table = "PV_" & _Cols.Tipo.ToString() & "_Detalle_Bono"

            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = WELVAVEX.AccesoTablas.tipoFactura.PREFACTURA Then
                _Delete.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            Else
                _Delete.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            End If

            If _Delete.Execute Then
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all discount rows of the document, keyed the same way as the other Borrar_ methods.
    ''' </summary>
    Protected Function Borrar_Descuentos() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            _Delete.Table = "PV_" & _Cols.Tipo.ToString() & "_Detalle_Descuento"


            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = WELVAVEX.AccesoTablas.tipoFactura.PREFACTURA Then
                _Delete.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            Else
                _Delete.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            End If

            If _Delete.Execute Then
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all expense rows of the document from the type's `_Gasto` table.
    ''' </summary>
    Protected Function Borrar_Gasto() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            _Delete.Table = "PV_" & _Cols.Tipo.ToString() & "_Gasto"

            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = WELVAVEX.AccesoTablas.tipoFactura.PREFACTURA Then
                _Delete.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            Else
                _Delete.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            End If

            If _Delete.Execute Then
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes all expense-article rows of the document. A failed delete copies the library's
    ''' message into `_MsgError`.
    ''' </summary>
    Protected Function Borrar_Articulo_Gasto() As Boolean
        Try
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            _Delete.Table = "PV_" & _Cols.Tipo.ToString() & "_Detalle_Gasto_Articulo"

            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = WELVAVEX.AccesoTablas.tipoFactura.PREFACTURA Then
                _Delete.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            Else
                _Delete.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            End If

            If _Delete.Execute Then
                Return True
            Else
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
