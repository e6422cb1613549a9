' Writes a repair pre-invoice or proforma from the in-memory DataSet into database tables over the
' current transaction's connection. Insertar_Encabezado reads the first row of the first table,
' fills the shared _Cols record (including a new id from GetNext_Identity), calls Cargar_Moneda,
' and inserts the header into a table whose name and column prefixes come from _Cols.Tipo.
' Insertar_Detalle and Insertar_Bonificaciones then insert the Detalle and Bonificaciones rows
' under _Cols.Prefactura_Id, so they rely on the header having run first. Descomprometer_Repuestos
' queues a negated quantity for each detail line. Every method reports failure by returning False
' with the text in _MsgError rather than throwing.
Imports WELVAVEX.AccesoTablas

Partial Public Class TPrefacProforma
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Inserts one INV_Cola_Comprometido row per detail line with the quantity negated, so a line
    ''' with Detalle_Cantidad 3 queues -3 under document type "BRP". It stops at the first failed
    ''' insert, and rows already queued in this call are not undone here.
    ''' </summary>
    Private Function Descomprometer_Repuestos(ByVal pBodega_Id As Integer) As Boolean
        Try
            Dim vIns As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Dim vRow As Data.DataRow = Nothing
            ' The bodega comes from the parameter for every line, while company and branch come
            ' from each detail row.
            For Each vRow In Me._Data.Tables("Detalle").Rows
                ' The table is set inside the loop so each row's insert has it again after the
                ' previous row's Clear.
                vIns.Table = "INV_Cola_Comprometido"

                vIns.Into("Emp_Id", vRow("Emp_Id"))
                vIns.Into("Suc_Id", vRow("Suc_Id"))
                vIns.Into("Bodega_Id", pBodega_Id)
                vIns.Into("Articulo_Id", vRow("Articulo_Id"))
                ' Each row takes the clock at its own insert, so timestamps within one call can
                ' differ slightly.
                vIns.Into("Cola_Fecha", Now)
                vIns.Into("Cola_Cantidad", vRow("Detalle_Cantidad") * -1)
                vIns.Into("Documento_Tipo", "BRP")
                ' The document id is the header row's Reparacion_Id for all lines; an empty first
                ' table raises here and ends in the catch returning False.
                vIns.Into("Documento_Id", Me._Data.Tables(0).Rows(0).Item("Reparacion_Id"))

                If vIns.Execute Then
                    vIns.Clear()
                Else
                    Me._MsgError = vIns.MSG_Error
                    Return False
                End If

            Next


            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Must run before Insertar_Detalle and Insertar_Bonificaciones, because it assigns the
    ''' _Cols.Prefactura_Id they write as the parent key.
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean
        Try
            Dim vInsert As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Dim vRow As Data.DataRow = Me._Data.Tables(0).Rows(0)

            ' CInt, CDate and CStr throw on DBNull, so a null in any of these header columns ends
            ' in the catch and returns False before anything is inserted.
            Me._Cols.Emp_Id = CInt(vRow("Emp_Id"))
            Me._Cols.Suc_Id = CInt(vRow("Suc_Id"))
            Me._Cols.Taller_Id = CInt(vRow("Taller_Id"))

            Me._Cols.Reparacion_Id = CInt(vRow("Reparacion_Id"))
            ' The new id is kept in Prefactura_Id for both document types; for a proforma it is
            ' written as the proforma's own id here and as Proforma_Id in the detail and bonus
            ' rows.
            Me._Cols.Prefactura_Id = GetNext_Identity()
            Me._Cols.Proforma_Id = 0

            Me._Cols.Cliente_Id = CInt(vRow("Cliente_Id"))
            Me._Cols.Fecha = CDate(vRow("PrefacProf_Fecha"))
            Me._Cols.Observacion = CStr(vRow("PrefacProf_Observacion"))

            ' Runs before any insert, so a currency failure leaves nothing written for this
            ' document.
            If Not Cargar_Moneda() Then Return False

            ' The enum name drives the table and column names: with Tipo Prefactura the table is
            ' "PV_Prefactura_Encabezado" and the key column "Prefactura_Id".
            vInsert.Table = "PV_" + Me._Cols.Tipo.ToString + "_Encabezado"

            vInsert.Into("Emp_Id", vRow("Emp_Id"))
            vInsert.Into("Suc_Id", vRow("Suc_Id"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Id", Me._Cols.Prefactura_Id)
            vInsert.Into("Cliente_Id", vRow("Cliente_Id"))
            vInsert.Into("Usuario_Id", vRow("Usuario_Id"))
            vInsert.Into("Vendedor_Id", vRow("Vendedor_Id"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Fecha", vRow("PrefacProf_Fecha"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Fecha_Vencimiento", vRow("PrefacProf_Fecha_Vencimiento"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Credito", vRow("PrefacProf_Credito"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Observacion", vRow("PrefacProf_Observacion"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Nota_Encabezado", vRow("PrefacProf_Nota_Encabezado"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Nota_Pie", vRow("PrefacProf_Nota_Pie"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Articulos", vRow("PrefacProf_Articulos"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Costo", vRow("PrefacProf_Costo"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Exento", vRow("PrefacProf_Exento"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Gravado", vRow("PrefacProf_Gravado"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Subtotal", vRow("PrefacProf_Subtotal"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Descuento", vRow("PrefacProf_Descuento"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Gasto", vRow("PrefacProf_Gasto"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Impuesto", vRow("PrefacProf_Impuesto"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Total", vRow("PrefacProf_Total"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Costo_Bonificacion", vRow("PrefacProf_Costo_Bonificacion"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Transporte", vRow("PrefacProf_Transporte"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Transporte_Fecha", vRow("PrefacProf_Transporte_Fecha"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Cliente", vRow("Prefactura_Cliente"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Cliente_Ruta", vRow("PrefacProf_Cliente_Ruta"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Estado", vRow("PrefacProf_Estado"))

            ' Only a pre-invoice stores its link to the source proforma and is marked in use by
            ' the inserting user at the current time; _Cols.Proforma_Id stays 0 for a proforma.
            If Me._Cols.Tipo = tipoFactura.Prefactura Then
                vInsert.Into("Proforma_Id", vRow("Proforma_Id"))
                Me._Cols.Proforma_Id = CInt(vRow("Proforma_Id"))
                vInsert.Into("Prefactura_Porc_Descuento", vRow("PrefacProf_Porc_Descuento"))
                vInsert.Into("Prefactura_Servicios", vRow("PrefacProf_Servicios"))
                vInsert.Into("Prefactura_En_Uso", True)
                vInsert.Into("Prefactura_Usuario_Usa", vRow("Usuario_Id"))
                vInsert.Into("Prefactura_Fecha_Uso", Now)
            End If

            ' These columns carry fixed names for both document types.
            vInsert.Into("Taller_Id", vRow("Taller_Id"))
            vInsert.Into("Reparacion_Id", vRow("Reparacion_Id"))
            vInsert.Into("Identificacion_Id", vRow("Identificacion_Id"))
            vInsert.Into("Identificacion_Nombre", vRow("Identificacion_Nombre"))
            vInsert.Into("Identificacion_Direccion", vRow("Identificacion_Direccion"))

            vInsert.Into(Me._Cols.Tipo.ToString + "_TipoDoc", vRow("PrefacProf_TipoDoc"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_SubTipoDoc", vRow("PrefacProf_SubTipoDoc"))

            vInsert.Into(Me._Cols.Tipo.ToString + "_Exonera_Tipo", vRow("PrefacProf_Exonera_Tipo"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Exonera_NumDoc", vRow("PrefacProf_Exonera_NumDoc"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Exonera_Nombre", vRow("PrefacProf_Exonera_Nombre"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Exonera_Fecha", vRow("PrefacProf_Exonera_Fecha"))
            vInsert.Into(Me._Cols.Tipo.ToString + "_Exonera_Porcentaje", vRow("PrefacProf_Exonera_Porcentaje"))

            ' A single Execute writes the whole header; on failure the insert's own message is
            ' kept in _MsgError.
            If vInsert.Execute() Then
                Return True
            Else
                Me._MsgError = vInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Numbers lines from 1 in row order, so the third detail row gets Detalle_Id 3, and the
    ''' numbering restarts on every call.
    ''' </summary>
    Protected Function Insertar_Detalle() As Boolean
        Try
            Dim vInsert As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Dim vRow As Data.DataRow = Nothing
            Dim pLinea As Integer = 0

            For Each vRow In Me._Data.Tables("Detalle").Rows
                pLinea = pLinea + 1

                ' Clearing at the top of each pass means no column from the previous row carries
                ' over, even though Clear also follows each successful Execute.
                vInsert.Clear()

                vInsert.Table = "PV_" + Me._Cols.Tipo.ToString + "_Detalle"

                vInsert.Into("Emp_Id", vRow("Emp_Id"))
                vInsert.Into("Suc_Id", vRow("Suc_Id"))
                If Me._Cols.Tipo = tipoFactura.Prefactura Then
                    vInsert.Into("Prefactura_Id", Me._Cols.Prefactura_Id)
                    ' A pre-invoice line records its full quantity as committed; proforma lines
                    ' have no such column.
                    vInsert.Into("Detalle_Cantidad_Comprometida", vRow("Detalle_Cantidad"))
                Else
                    vInsert.Into("Proforma_Id", Me._Cols.Prefactura_Id)
                End If
                vInsert.Into("Detalle_Id", pLinea)
                vInsert.Into("Articulo_Id", vRow("Articulo_Id"))
                vInsert.Into("Detalle_Cantidad", vRow("Detalle_Cantidad"))
                vInsert.Into("Detalle_Costo_Unitario", vRow("Detalle_Costo_Unitario"))
                vInsert.Into("Detalle_Precio_Unitario", vRow("Detalle_Precio_Unitario"))
                vInsert.Into("Detalle_Descuento_Monto", vRow("Detalle_Descuento_Monto"))
                vInsert.Into("Detalle_Descuento_Porc", vRow("Detalle_Descuento_Porc"))
                vInsert.Into("Detalle_Gasto_Monto", vRow("Detalle_Gasto_Monto"))
                vInsert.Into("Detalle_Impuesto_Monto", vRow("Detalle_Impuesto_Monto"))
                vInsert.Into("Detalle_Impuesto_Porc", vRow("Detalle_Impuesto_Porc"))
                vInsert.Into("Detalle_Total", vRow("Detalle_Total"))
                ' The unit cost is passed to Aplica_Cambio with the company's local and dollar
                ' currency ids and the loaded rate, and the same rate is stored on the next line
                ' so the dollar figure can be traced back.
                vInsert.Into("Detalle_Costo_Unitario_Dolar", Me._Moneda_Tipo_Cambio.Aplica_Cambio(Me._Cols.Emp_Id, Me._ParamEmpresa.Moneda_Local, Me._ParamEmpresa.Moneda_Dolar, 1, Me._Moneda_Tipo_Cambio.Col.Monto, CDbl(vRow("Detalle_Costo_Unitario"))))
                vInsert.Into("Detalle_Tipo_Cambio", Me._Moneda_Tipo_Cambio.Col.Monto)
                vInsert.Into("Detalle_Tipo_Linea", vRow("Detalle_Tipo_Linea"))
                vInsert.Into("Detalle_Articulo_Principal", vRow("Detalle_Articulo_Principal"))
                ' Reading a column the DataTable lacks raises an exception; the empty catch skips
                ' just that column, so the row is still inserted without it.
                Try
                    vInsert.Into("Detalle_Porc_Precio_Sug", vRow("Detalle_Porc_Precio_Sugerido"))
                Catch w As Exception
                End Try
                ' Same optional handling for the units factor, which is read from the source
                ' column Detalle_CantXEmp.
                Try
                    vInsert.Into("Detalle_Factor_Unidades", vRow("Detalle_CantXEmp"))
                Catch h As Exception
                End Try

                vInsert.Into("Detalle_Precio_Original", vRow("Detalle_Precio_Original"))
                ' A failed insert is turned into an exception so the outer catch records the
                ' message; lines inserted before it remain.
                If vInsert.Execute Then
                    vInsert.Clear()
                Else
                    Throw New Exception(vInsert.MSG_Error)
                End If

            Next

            Return True

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Follows the Insertar_Detalle pattern over the Bonificaciones table, with its own line
    ''' numbering starting at 1 independent of the detail lines.
    ''' </summary>
    Protected Function Insertar_Bonificaciones() As Boolean
        Try
            Dim vInsert As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Dim vRow As Data.DataRow = Nothing
            Dim pLinea As Integer = 0

            For Each vRow In Me._Data.Tables("Bonificaciones").Rows
                pLinea = pLinea + 1

                vInsert.Clear()

                vInsert.Table = "PV_" + Me._Cols.Tipo.ToString + "_Detalle_Bono"

                vInsert.Into("Emp_Id", vRow("Emp_id"))
                vInsert.Into("Suc_Id", vRow("Suc_id"))
                ' The parent key column depends on the type but always holds the id from
                ' Insertar_Encabezado.
                If Me._Cols.Tipo = tipoFactura.Prefactura Then
                    vInsert.Into("Prefactura_Id", Me._Cols.Prefactura_Id)
                Else
                    vInsert.Into("Proforma_Id", Me._Cols.Prefactura_Id)
                End If
                vInsert.Into("Detalle_Id", pLinea)
                vInsert.Into("Articulo_Id", vRow("Articulo_id"))
                vInsert.Into("Detalle_Cant_Facturado", vRow("Detalle_Cant_Facturado"))
                vInsert.Into("Bonificacion_id", vRow("Bonificacion_id"))
                vInsert.Into("Articulo_bono", vRow("Articulo_bono"))
                vInsert.Into("Detalle_Cant_bono", vRow("Detalle_Cant_bono"))

                ' Any failed bonus row stops the loop through the throw below, and the outer catch
                ' returns False.
                If vInsert.Execute Then
                    vInsert.Clear()
                Else
                    Throw New Exception(vInsert.MSG_Error)
                End If

            Next

            Return True

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
