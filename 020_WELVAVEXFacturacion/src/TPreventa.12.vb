' Loads one presale or invoice from the database into DataTables, one per section: header,
' promotions, observations and survey answers. Each loader builds a TQuery on the connection of
' _Transaccion, adds its columns, one source table and equality filters taken from _Cols, then
' opens the query. On success the result is renamed after its section and returned through the
' ByRef argument. Every loader returns False on failure, and an exception also leaves its message
' in _MsgError. _Cols.Factura_Id is the document number for the invoice and presale tables alike,
' so the _Cols key fields must be set before any loader runs.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TPreventa
    Inherits TManagerTable

    ''' <summary>
    ''' Reads the header of a finished sale, with its totals and payment-form amounts. pBuscar_Histo
    ''' picks the source table: True reads Factura_Encabezado and False reads Ticket_Encabezado.
    ''' Both tables are queried with the same column list, so every selected column must exist in
    ''' each of them.
    ''' </summary>
    Private Function Cargar_Encabezado(pBuscar_Histo As Boolean, ByRef pDtEncabezado As DataTable) As Boolean
        Try
            ' The query runs on the connection held by _Transaccion, the same one the other
            ' loaders in this class use.
            Dim lsql As New TQuery(_Transaccion.Conexion)
            lsql.Selected(New TField("Emp_Id"))
            lsql.Selected(New TField("TipoDoc_id"))
            lsql.Selected(New TField("Suc_Id"))
            lsql.Selected(New TField("Caja_Id"))
            lsql.Selected(New TField("Factura_Id"))
            lsql.Selected(New TField("Tipo_Id"))
            lsql.Selected(New TField("SubDoc_id"))
            lsql.Selected(New TField("Bodega_Id"))
            lsql.Selected(New TField("Cliente_Id"))
            lsql.Selected(New TField("Afiliado_Id"))
            lsql.Selected(New TField("Operacion_id"))
            lsql.Selected(New TField("Cierre_id"))
            lsql.Selected(New TField("Usuario_Id"))
            lsql.Selected(New TField("Vendedor_Id"))
            lsql.Selected(New TField("Factura_Fecha"))
            lsql.Selected(New TField("Factura_Articulos"))
            lsql.Selected(New TField("Factura_Cliente"))
            lsql.Selected(New TField("Factura_Puntos"))
            lsql.Selected(New TField("Factura_Costo"))
            lsql.Selected(New TField("Factura_Exento"))
            lsql.Selected(New TField("Factura_Exento_Bruto"))
            lsql.Selected(New TField("Factura_Gravado"))
            lsql.Selected(New TField("Factura_Gravado_Bruto"))
            lsql.Selected(New TField("Factura_Subtotal"))
            lsql.Selected(New TField("Factura_Descuento"))
            lsql.Selected(New TField("Factura_Descuento_Exento"))
            lsql.Selected(New TField("Factura_Descuento_Gravado"))
            lsql.Selected(New TField("Factura_Gasto"))
            lsql.Selected(New TField("Factura_Impuesto"))
            lsql.Selected(New TField("Factura_Total_Sin_Redondeo"))
            lsql.Selected(New TField("Factura_Redondeo"))
            lsql.Selected(New TField("Factura_Total"))
            lsql.Selected(New TField("Factura_Saldo"))
            lsql.Selected(New TField("Factura_Porc_Desc_Global"))
            lsql.Selected(New TField("Factura_AcumMonedero"))
            lsql.Selected(New TField("MonederoTarj_id"))

            ' The column list goes on past the totals into the Factura_FP_ amounts and the link
            ' fields below. A column added here must exist in both possible source tables.
            lsql.Selected(New TField("Factura_OnLine"))
            lsql.Selected(New TField("Factura_FP_Efectivo"))
            lsql.Selected(New TField("Factura_FP_Tarjeta"))
            lsql.Selected(New TField("Factura_FP_Cheque"))
            lsql.Selected(New TField("Factura_FP_Monedero"))
            lsql.Selected(New TField("Factura_FP_NotaCredito"))
            lsql.Selected(New TField("Factura_FP_Cupon"))
            lsql.Selected(New TField("Factura_FP_Puntos"))
            lsql.Selected(New TField("Factura_FP_Apartado"))
            lsql.Selected(New TField("Factura_Costo_Dolar"))
            lsql.Selected(New TField("Factura_Cedi"))


            lsql.Selected(New TField("PreFactura_id"))
            lsql.Selected(New TField("Factura_Servicios"))
            lsql.Selected(New TField("Factura_Costo_Bonificacion"))
            lsql.Selected(New TField("Asiento_id"))
            lsql.Selected(New TField("Factura_Apartado_Id"))

            ' The second TFrom argument is True in every loader in this class.
            If pBuscar_Histo Then
                lsql.From(New TFrom("Factura_Encabezado", True))
            Else
                lsql.From(New TFrom("Ticket_Encabezado", True))
            End If

            ' This overload filters on five key values, Caja_Id included. The presale loaders
            ' below filter on only four and ignore the register.
            lsql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lsql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lsql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lsql.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            lsql.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' If Open fails, pDtEncabezado is left as the caller passed it and _MsgError is not
            ' set here. Callers should rely on the return value, not on the table.
            If lsql.Open Then
                ' The header is named Encabezado in both overloads, so callers can tell it apart
                ' from the Promociones, Observaciones and Encuesta tables.
                lsql.Data.TableName = "Encabezado"
                pDtEncabezado = lsql.Data

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Only the exception message is kept, and the caller sees a plain False, the same as a
            ' failed Open.
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overload without pBuscar_Histo that reads the presale header from PV_Preventa_Encabezado. It
    ''' returns customer identification, notes, exoneration data and classification fields instead
    ''' of totals.
    ''' </summary>
    Private Function Cargar_Encabezado(ByRef pDtEncabezado As DataTable) As Boolean
        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)
            lsql.Selected(New TField("Emp_Id"))
            lsql.Selected(New TField("TipoDoc_id"))
            lsql.Selected(New TField("Suc_Id"))
            lsql.Selected(New TField("Caja_Id"))
            lsql.Selected(New TField("Preventa_Id"))
            lsql.Selected(New TField("Tipo_Id"))
            lsql.Selected(New TField("SubDoc_id"))
            lsql.Selected(New TField("Bodega_Id"))
            lsql.Selected(New TField("Preventa_Porc_Desc_Global"))
            lsql.Selected(New TField("Preventa_Nota_Encabezado"))
            lsql.Selected(New TField("Preventa_Nota_Pie"))
            lsql.Selected(New TField("Ubicacion_Id"))
            lsql.Selected(New TField("Identificacion_Id"))
            lsql.Selected(New TField("Identificacion_Nombre"))
            lsql.Selected(New TField("Identificacion_Direccion"))
            lsql.Selected(New TField("Preventa_Descuento_FP"))
            lsql.Selected(New TField("Preventa_Descuento_Tarjeta_FP"))
            lsql.Selected(New TField("Preventa_Exonera_Tipo"))
            lsql.Selected(New TField("Preventa_Exonera_NumDoc"))
            lsql.Selected(New TField("Preventa_Exonera_Nombre"))
            lsql.Selected(New TField("Preventa_Exonera_Fecha"))
            lsql.Selected(New TField("Preventa_Exonera_Porcentaje"))
            lsql.Selected(New TField("Preventa_Clase"))
            lsql.Selected(New TField("Nivel1_Id"))
            lsql.Selected(New TField("Nivel2_Id"))
            lsql.Selected(New TField("Identificacion_Correo"))
            lsql.Selected(New TField("Identificacion_Correo_CC"))
            lsql.Selected(New TField("Identificacion_Id_Formato"))
            lsql.Selected(New TField("Actividad_Economica"))

            ' The presale header has a single source table. Unlike the overload above, it has no
            ' history choice.
            lsql.From(New TFrom("PV_Preventa_Encabezado", True))

            lsql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lsql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lsql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' The presale number is matched against _Cols.Factura_Id. For example, with Factura_Id
            ' 125 and the other keys equal, the row with Preventa_Id 125 is read. Caja_Id plays no
            ' part, so a presale is found whatever register is set in _Cols.
            lsql.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If lsql.Open Then
                lsql.Data.TableName = "Encabezado"
                pDtEncabezado = lsql.Data

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the promotion rows attached to the presale's detail lines. Despite its name,
    ''' pDtEncabezado receives the promotions table, not a header.
    ''' </summary>
    Private Function Cargar_Promociones(ByRef pDtEncabezado As DataTable) As Boolean
        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)
            lsql.Selected(New TField("Emp_Id"))
            lsql.Selected(New TField("TipoDoc_id"))
            lsql.Selected(New TField("Suc_Id"))
            lsql.Selected(New TField("Preventa_Id"))
            lsql.Selected(New TField("Detalle_Id"))
            lsql.Selected(New TField("Articulo_Id"))
            lsql.Selected(New TField("Promocion_Tipo"))
            lsql.Selected(New TField("Promocion_Id"))
            lsql.Selected(New TField("Promocion_Nombre"))
            lsql.Selected(New TField("Promocion_Precio"))

            ' Rows carry Detail_Id and Articulo_Id. A caller can therefore match each promotion to
            ' its detail line; more than one row may come back per presale.
            lsql.From(New TFrom("PV_Preventa_Detalle_Promocion", True))

            lsql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lsql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lsql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lsql.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If lsql.Open Then
                ' Named Promociones so it does not clash with the Encabezado table.
                lsql.Data.TableName = "Promociones"
                pDtEncabezado = lsql.Data

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' As in the other loaders, an exception leaves the ByRef table unchanged.
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the observations recorded for the presale from PV_Preventa_Detalle_Observacion. It
    ''' uses the same four-value filter as the other presale loaders, written inside a With block.
    ''' </summary>
    Private Function Cargar_Observaciones(ByRef pDtObservaciones As DataTable) As Boolean
        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)
            With lsql
                .Selected(New TField("Emp_Id"))
                .Selected(New TField("TipoDoc_Id"))
                .Selected(New TField("Suc_Id"))
                .Selected(New TField("Preventa_Id"))
                .Selected(New TField("Observ_Id"))
                .Selected(New TField("GrupoObs_Id"))
                .Selected(New TField("Observ_Custom_Id"))
                .Selected(New TField("FacObs_Valor"))
                .Selected(New TField("FacObs_Nombre"))
                .Selected(New TField("FacObs_Resultado"))
                .Selected(New TField("FacObs_Fec_Actualizacion"))

                ' FacObs_Fec_Actualizacion is selected along with the value and result columns.
                ' The rows come back in whatever order Open produces, since no ordering is added.
                .From(New TFrom("PV_Preventa_Detalle_Observacion", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                If .Open Then

                    ' The table is renamed Observaciones before it is handed out through
                    ' pDtObservaciones.
                    .Data.TableName = "Observaciones"
                    pDtObservaciones = .Data
                    Return True
                Else

                    Return False
                End If
            End With
        Catch ex As Exception
            ' The Return False inside the Catch also ends the With block.
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the survey questions and answers stored for the presale. Here the selected columns are
    ''' qualified with the table alias A.
    ''' </summary>
    Private Function Cargar_Encuesta(ByRef pDtEncuesta As DataTable) As Boolean
        Try
            Dim lsql As New TQuery(_Transaccion.Conexion)
            lsql.Selected(New TField("A", "Emp_id"))
            lsql.Selected(New TField("A", "TipoDoc_id"))
            lsql.Selected(New TField("A", "Suc_id"))
            lsql.Selected(New TField("A", "Preventa_id"))
            lsql.Selected(New TField("A", "Pregunta_id"))
            lsql.Selected(New TField("A", "Detalle_Fecha"))
            lsql.Selected(New TField("A", "Detalle_Pregunta"))
            lsql.Selected(New TField("A", "Detalle_Respuesta"))

            ' The alias A given here is the one the selected fields refer to. If it is changed,
            ' the Selected lines must change with it.
            lsql.From(New TFrom("PV_Preventa_Encuesta", "A", True))

            ' The filter fields are left unqualified. With PV_Preventa_Encuesta as the only
            ' source, they resolve to the same columns as the A-qualified ones.
            lsql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lsql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lsql.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lsql.Where(New TField("Preventa_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If lsql.Open Then
                ' Named Encuesta, the fourth section name next to Encabezado, Promociones and
                ' Observaciones.
                lsql.Data.TableName = "Encuesta"
                pDtEncuesta = lsql.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' The message is stored in _MsgError and the caller gets False, the same failure
            ' signal as the other loaders.
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
