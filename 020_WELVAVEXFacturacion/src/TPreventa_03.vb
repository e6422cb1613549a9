' Copies the first row of the "Encabezado" table in _Data into PV_Preventa_Encabezado, using the
' connection of the current _Transaction. The method first settles the presale number, which is
' either taken from the row or drawn from the branch "PREVENTA" counter. It then mirrors the key
' values into _Cols and builds one TInsert column by column. After the insert succeeds, it loads
' the company parameters to set _AplicaComprometido. Results go back through shared fields:
' _Preventa_Id and _Cols hold the identifiers, and _MsgError holds the reason whenever the method
' returns False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TPreventa
    Inherits TManagerTable

#Region " Tablas Temporales "
#Region " Encabezado "
    ''' <summary>
    ''' Returns True only when the insert executes. Both a failed execute and any exception leave
    ''' the reason in _MsgError prefixed with "Encabezado ".
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean
        Try
            Dim oSql As New TInsert(_Transaccion.Conexion)
            Dim dr As DataRow

            dr = _Data.Tables("Encabezado").Rows(0)
            ' A Preventa_Id of -1 marks a new presale: the next number comes from the branch
            ' counter keyed by Emp_Id, Suc_Id and "PREVENTA". Any other value is reused as it
            ' stands.
            If dr("Preventa_Id") = -1 Then
                _Preventa_Id = ContadorSucursal_Sig(dr("Emp_Id"), dr("Suc_Id"), "PREVENTA")
            Else
                _Preventa_Id = dr("Preventa_Id")
            End If

            _Cols.Preventa_Id = _Preventa_Id
            ' If the number is still -1 after this step, nothing is inserted and the method falls
            ' through to return False without setting _MsgError.
            If _Preventa_Id <> -1 Then
                _Cols.Emp_Id = dr("Emp_Id")
                _Cols.TipoDoc_id = dr("TipoDoc_id")
                _Cols.Suc_Id = dr("Suc_Id")
                _Cols.Factura_Id = dr("Preventa_Id")
                _Cols.Es_Proforma = (dr("Preventa_Tipo") = 1)

                oSql.Table = "PV_Preventa_Encabezado"
                oSql.Into("Emp_Id", New TValue(dr("Emp_Id")))
                oSql.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                oSql.Into("Suc_Id", New TValue(dr("Suc_Id")))

                ' For a new presale the row still holds -1, so the freshly obtained counter value
                ' is written instead. Otherwise the row's own number is kept.
                If dr("Preventa_Id") = -1 Then
                    oSql.Into("Preventa_Id", New TValue(_Preventa_Id))
                Else
                    oSql.Into("Preventa_Id", New TValue(dr("Preventa_Id")))
                End If

                oSql.Into("Tipo_Id", New TValue(dr("Tipo_Id")))
                oSql.Into("SubDoc_id", New TValue(dr("SubDoc_id")))
                oSql.Into("Bodega_Id", New TValue(dr("Bodega_Id")))

                oSql.Into("Cliente_Id", New TValue(dr("Cliente_Id")))
                oSql.Into("Afiliado_Id", New TValue(dr("Afiliado_Id")))

                oSql.Into("Usuario_Id", New TValue(dr("Usuario_Id")))
                oSql.Into("Vendedor_Id", New TValue(dr("Vendedor_Id")))

                oSql.Into("Preventa_Fecha", New TValue(dr("Fecha")))

                oSql.Into("Preventa_Articulos", New TValue(dr("Articulos")))
                oSql.Into("Preventa_Cliente", New TValue(dr("Cliente")))
                oSql.Into("Preventa_Costo", New TValue(dr("Costo")))
                oSql.Into("Preventa_Exento", New TValue(dr("Exento")))
                oSql.Into("Preventa_Exento_Bruto", New TValue(dr("Exento_Bruto")))
                oSql.Into("Preventa_Gravado", New TValue(dr("Gravado")))
                oSql.Into("Preventa_Gravado_Bruto", New TValue(dr("Gravado_Bruto")))
                oSql.Into("Preventa_Subtotal", New TValue(dr("Subtotal")))
                oSql.Into("Preventa_Descuento", New TValue(dr("Descuento")))
                ' Reading a column that the DataTable lacks throws an exception, and the empty
                ' Catch swallows it. The insert then goes ahead without that column and without
                ' every later column in the same Try. For example, if Descuento_Exento is absent,
                ' Descuento_Gravado is skipped too even when it exists.
                Try
                    'Se agrego esta instruccion para solucionar la incompatibilidad o mala replicacion a la Base de Datos en la Creacion de la Nota de Debito
                    oSql.Into("Preventa_Descuento_Exento", New TValue(dr("Descuento_Exento")))
                    oSql.Into("Preventa_Descuento_Gravado", New TValue(dr("Descuento_Gravado")))
                Catch ex As Exception

                End Try
                Try
                    oSql.Into("Preventa_Servicio", New TValue(dr("Servicio")))
                Catch ex As Exception

                End Try
                Try
                    oSql.Into("Ubicacion_Id", New TValue(dr("Ubicacion_Id")))
                Catch ex As Exception

                End Try

                oSql.Into("Preventa_Clase", New TValue(dr("Preventa_Clase")))
                oSql.Into("Preventa_Gasto", New TValue(dr("Gasto")))
                oSql.Into("Preventa_Impuesto", New TValue(dr("Impuesto")))
                oSql.Into("Preventa_Total", New TValue(dr("Total")))
                oSql.Into("Preventa_Porc_Desc_Global", New TValue(dr("Porcentaje_Descuento_Global")))

                oSql.Into("MonederoTarj_id", New TValue(dr("MonederoTarj_id")))
                ' A DBNull consecutive is stored as an empty string, and the same rule applies to
                ' the notes and identification texts below.
                oSql.Into("Monedero_WS_Consecutivo", New TValue(IIf(IsDBNull(dr("Monedero_WS_Consecutivo")), "", dr("Monedero_WS_Consecutivo"))))

                oSql.Into("Operacion_Id", New TValue(dr("Operacion_id")))
                oSql.Into("Cierre_id", New TValue(dr("Cierre_id")))

                oSql.Into("Caja_Id", New TValue(dr("Caja_Id")))
                oSql.Into("Factura_Id", New TValue(dr("Factura_Id")))
                oSql.Into("Factura_Fecha", New TValue(dr("Factura_Fecha")))
                oSql.Into("Estado", New TValue(dr("Estado")))

                ' The type and the proforma expiry date are only written for types above zero. For
                ' type 0 both columns are left out of the insert, so the table decides their
                ' values.
                If dr("Preventa_Tipo") > 0 Then
                    oSql.Into("Preventa_Tipo", New TValue(dr("Preventa_Tipo")))
                    oSql.Into("Preventa_Proforma_Fecha_Vence", New TValue(dr("Preventa_Proforma_Fecha_Vence")))

                End If

                oSql.Into("Preventa_Analizada", New TValue(dr("Analizada")))

                oSql.Into("Preventa_Nota_Encabezado", New TValue(IIf(IsDBNull(dr("Nota_Encabezado")), "", dr("Nota_Encabezado"))))
                oSql.Into("Preventa_Nota_Pie", New TValue(IIf(IsDBNull(dr("Nota_Pie")), "", dr("Nota_Pie"))))

                oSql.Into("Identificacion_Id", New TValue(dr("Identificacion_Id")))
                oSql.Into("Identificacion_Nombre", New TValue(dr("Identificacion_Nombre")))
                oSql.Into("Identificacion_Direccion", New TValue(IIf(IsDBNull(dr("Identificacion_Direccion")), "", dr("Identificacion_Direccion"))))
                oSql.Into("Identificacion_Correo", New TValue(IIf(IsDBNull(dr("Identificacion_Correo")), "", dr("Identificacion_Correo"))))

                oSql.Into("Preventa_Descuento_FP", New TValue(dr("Descuento_FP")))
                oSql.Into("Preventa_Descuento_Tarjeta_FP", New TValue(dr("Descuento_Tarjeta_FP")))
                Try
                    ' Within this block, missing text values become String.Empty, a missing date
                    ' becomes the current time from Now, and a missing percentage becomes 0.
                    oSql.Into("Preventa_Exonera_Tipo", New TValue(IIf(IsDBNull(dr("Preventa_Exonera_Tipo")), String.Empty, dr("Preventa_Exonera_Tipo"))))
                    oSql.Into("Preventa_Exonera_NumDoc", New TValue(IIf(IsDBNull(dr("Preventa_Exonera_NumDoc")), String.Empty, dr("Preventa_Exonera_NumDoc"))))
                    oSql.Into("Preventa_Exonera_Nombre", New TValue(IIf(IsDBNull(dr("Preventa_Exonera_Nombre")), String.Empty, dr("Preventa_Exonera_Nombre"))))
                    oSql.Into("Preventa_Exonera_Fecha", New TValue(IIf(IsDBNull(dr("Preventa_Exonera_Fecha")), Now, dr("Preventa_Exonera_Fecha"))))
                    oSql.Into("Preventa_Exonera_Porcentaje", New TValue(IIf(IsDBNull(dr("Preventa_Exonera_Porcentaje")), 0, dr("Preventa_Exonera_Porcentaje"))))
                Catch ex As Exception

                End Try
                Try
                    'Campos de retencion y Percepcion
                    oSql.Into("Preventa_Porc_Retencion", New TValue(IIf(IsDBNull(dr("Porc_Retencion")), 0, dr("Porc_Retencion"))))
                    oSql.Into("Preventa_Monto_Retencion", New TValue(IIf(IsDBNull(dr("Monto_Retencion")), 0, dr("Monto_Retencion"))))
                    oSql.Into("Preventa_Porc_Percepcion", New TValue(IIf(IsDBNull(dr("Porc_Percepcion")), 0, dr("Porc_Percepcion"))))
                    oSql.Into("Preventa_Monto_Percepcion", New TValue(IIf(IsDBNull(dr("Monto_Percepcion")), 0, dr("Monto_Percepcion"))))
                Catch ex As Exception

                End Try
                Try
                    ' The level ids default to 0, and the CC mail, activity and id format default
                    ' to empty strings.
                    oSql.Into("Nivel1_Id", New TValue(IIf(IsDBNull(dr("Nivel1_Id")), 0, dr("Nivel1_Id"))))
                    oSql.Into("Nivel2_Id", New TValue(IIf(IsDBNull(dr("Nivel2_Id")), 0, dr("Nivel2_Id"))))
                    oSql.Into("Identificacion_Correo_CC", New TValue(IIf(IsDBNull(dr("Identificacion_Correo_CC")), "", dr("Identificacion_Correo_CC"))))
                    oSql.Into("Actividad_Economica", New TValue(IIf(IsDBNull(dr("Actividad_Economica")), "", dr("Actividad_Economica"))))
                    oSql.Into("Identificacion_Id_Formato", New TValue(IIf(IsDBNull(dr("Identificacion_Id_Formato")), "", dr("Identificacion_Id_Formato"))))
                Catch ex As Exception

                End Try
                If oSql.Execute = False Then
                    ' The message appends the generated SQL text right after the provider error,
                    ' which helps trace which column or value the database rejected.
                    _MsgError = "Encabezado " & oSql.MSG_Error & oSql.SQL
                    Return False
                Else
                    ' Company parameters are loaded through the same transaction connection, keyed
                    ' by the Emp_Id just copied into _Cols.
                    Dim oPrmReg As WELVAVEX.AccesoTablas.TRegParamEmpresa = Nothing
                    Dim oPrm As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                    If oPrm.Load(_Cols.Emp_Id) = True Then
                        oPrmReg = oPrm.Param
                    End If
                    ' _AplicaComprometido is set only on a successful insert, so later steps that
                    ' consult it see the value for this presale's company.
                    _AplicaComprometido = oPrmReg.Comprometer_Existencia_Express_Preventa
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            ' This covers exceptions that escape the inner Try blocks, such as a missing mandatory
            ' column, an empty Encabezado table or a counter failure.
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function

#End Region
#End Region

End Class
