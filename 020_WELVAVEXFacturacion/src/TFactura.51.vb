' Copies one order's detail rows from staging tables whose names end in "_Par" into the matching
' Exp_ tables, one table per function: sub-order taxes, discounts, promotions, coupons, insurer
' data, insurer payment forms and observations. Each function builds an INSERT ... SELECT with
' TInsert on the connection held by _Transaccion. Every target column is paired with the
' same-named source column, and the source is filtered by pEmp_Id, pCC_Id and pOrden_Id. Each
' function returns True when Execute succeeds; otherwise it returns False and leaves a message
' with a short per-table prefix in _MsgError. None of them calls another, commits or rolls back,
' so the caller decides the sequence and what to do with the shared connection when one returns
' False.
Option Strict Off
Option Explicit On
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.Parametros
Imports System.Math


Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable


    ''' <summary>
    ''' Copies the sub-order tax rows from Exp_Suborden_Detalle_Impuesto_Par into
    ''' Exp_Suborden_Detalle_Impuesto. Errors never leave the function; they become a False result
    ''' plus text in _MsgError.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_SubOrdenDetalleImpuesto(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean
        '2014.11.03
        Try

            ' The insert is built on _Transaccion.Conexion rather than on a new connection, so it
            ' runs on the same connection as the rest of the order's copies. If _Transaccion is
            ' Nothing, the resulting exception is caught below and reported as False.
            Dim Insert_Orden_SubOrdenImp As New TInsert(_Transaccion.Conexion)

            With Insert_Orden_SubOrdenImp
                .Table = "Exp_Suborden_Detalle_Impuesto"
                ' Each Into pairs a destination column with the source column of the same name.
                ' The staging table and the destination must therefore share these column names,
                ' or the generated statement cannot run.
                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("CC_Id", New TField("CC_Id"))
                .Into("Orden_Id", New TField("Orden_Id"))
                .Into("Suc_Id", New TField("Suc_Id"))
                .Into("Articulo_Id", New TField("Articulo_Id"))

                .Into("Impuesto_Id", New TField("Impuesto_Id"))
                .Into("Impuesto_Porc", New TField("Impuesto_Porc"))
                .Into("Impuesto_Cantidad", New TField("Impuesto_Cantidad"))
                .Into("Impuesto_Precio", New TField("Impuesto_Precio"))

                ' The original and exemption percentages are copied next to Impuesto_Porc. No
                ' percentage or amount is recomputed here; the destination gets exactly what
                ' staging holds.
                .Into("Impuesto_Porc_Original", New TField("Impuesto_Porc_Original"))
                .Into("Impuesto_Porc_Exoneracion", New TField("Impuesto_Porc_Exoneracion"))

                ' Rows are read from the staging copy of the table, whose name adds the _Par
                ' suffix to the destination name.
                .From(New TFrom("Exp_Suborden_Detalle_Impuesto_Par", True))

                ' These three conditions narrow the SELECT to one order. With pEmp_Id 1, pCC_Id 2
                ' and pOrden_Id 500, only staging rows carrying those three values are copied.
                ' Nothing here deletes staging rows, so they remain after the copy.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            ' Execute reports failure through its return value and MSG_Error rather than by
            ' throwing, so it is turned into an exception here to reach the single Catch. Success
            ' depends only on this result; the number of rows copied, including zero, is never
            ' checked.
            If Not Insert_Orden_SubOrdenImp.Execute() Then
                Throw New Exception(Insert_Orden_SubOrdenImp.MSG_Error)
            End If

            Express_Pasa_Orden_Historia_SubOrdenDetalleImpuesto = True

        Catch ex As Exception
            ' The prefix identifies the step, e.g. "Express-SubOrdenImp " followed by the message.
            ' A caller running several copies can then tell which one stopped. Any exception,
            ' including one raised while building the insert, lands here.
            _MsgError = "Express-SubOrdenImp " & ex.Message
            Express_Pasa_Orden_Historia_SubOrdenDetalleImpuesto = False

        End Try

    End Function




    ''' <summary>
    ''' Copies discount rows for the order from Exp_Orden_Detalle_Descuento_Par. Unlike the tax,
    ''' promotion and coupon copies, it also carries Detalle_Id, so each discount stays tied to a
    ''' detail line and not only to an article.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Descuento(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean

        Try

            Dim Insert_Orden_Descu As New TInsert(_Transaccion.Conexion)

            With Insert_Orden_Descu
                .Table = "Exp_Orden_Detalle_Descuento"
                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("CC_Id", New TField("CC_Id"))
                .Into("Orden_Id", New TField("Orden_Id"))
                .Into("Suc_Id", New TField("Suc_Id"))


                ' Detalle_Id comes from staging rather than being generated, so destination rows
                ' keep the same detail numbering they had in staging.
                .Into("Detalle_Id", New TField("Detalle_Id"))
                .Into("Articulo_Id", New TField("Articulo_Id"))

                .Into("Descuento_Id", New TField("Descuento_Id"))
                .Into("Descuento_Monto", New TField("Descuento_Monto"))
                .Into("Descuento_Nombre", New TField("Descuento_Nombre"))
                .Into("Descuento_Porcentaje", New TField("Descuento_Porcentaje"))

                ' Tipo_Id and Descuento_Origen are copied unchanged. Any classification of the
                ' discount is whatever staging recorded.
                .Into("Tipo_Id", New TField("Tipo_Id"))
                .Into("Descuento_Origen", New TField("Descuento_Origen"))


                .From(New TFrom("Exp_Orden_Detalle_Descuento_Par", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If Not Insert_Orden_Descu.Execute() Then
                Throw New Exception(Insert_Orden_Descu.MSG_Error)
            End If

            Express_Pasa_Orden_Historia_Detalle_Descuento = True

        Catch ex As Exception
            ' "Express-Desc " marks a failure of the discount copy in _MsgError.
            _MsgError = "Express-Desc " & ex.Message
            Express_Pasa_Orden_Historia_Detalle_Descuento = False

        End Try

    End Function


    ''' <summary>
    ''' Copies promotion rows per article (id, name, price and type) from
    ''' Exp_Orden_Detalle_Promocion_Par. The same filter and error handling are used as in the other
    ''' copies.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Promociones(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean

        Try

            Dim Insert_Orden_Prom As New TInsert(_Transaccion.Conexion)

            With Insert_Orden_Prom
                .Table = "Exp_Orden_Detalle_Promocion"

                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("CC_Id", New TField("CC_Id"))
                .Into("Orden_Id", New TField("Orden_Id"))
                .Into("Suc_Id", New TField("Suc_Id"))
                .Into("Articulo_Id", New TField("Articulo_Id"))

                .Into("Promocion_Id", New TField("Promocion_Id"))
                .Into("Promocion_Nombre", New TField("Promocion_Nombre"))
                .Into("Promocion_Precio", New TField("Promocion_Precio"))
                .Into("Promocion_Tipo", New TField("Promocion_Tipo"))




                .From(New TFrom("Exp_Orden_Detalle_Promocion_Par", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If Not Insert_Orden_Prom.Execute() Then
                Throw New Exception(Insert_Orden_Prom.MSG_Error)
            End If

            Express_Pasa_Orden_Historia_Detalle_Promociones = True

        Catch ex As Exception
            ' "Express-Prom " marks a failure of the promotion copy.
            _MsgError = "Express-Prom " & ex.Message
            Express_Pasa_Orden_Historia_Detalle_Promociones = False

        End Try

    End Function


    ''' <summary>
    ''' Copies coupon rows per article from Exp_Orden_Detalle_Cupon_Par. This is the widest
    ''' per-article copy: coupon type, discount, percentage, amount, piece counts and
    ''' Detalle_Cupon_Monto.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Cupon(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean

        Try

            Dim Insert_Orden_Cupon As New TInsert(_Transaccion.Conexion)

            With Insert_Orden_Cupon
                .Table = "Exp_Orden_Detalle_Cupon"

                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("CC_Id", New TField("CC_Id"))
                .Into("Orden_Id", New TField("Orden_Id"))
                .Into("Suc_Id", New TField("Suc_Id"))
                .Into("Articulo_Id", New TField("Articulo_Id"))

                .Into("Promocion_Cupon_Id", New TField("Promocion_Cupon_Id"))
                .Into("Promocion_Nombre", New TField("Promocion_Nombre"))
                .Into("Promocion_Cupon_Tipo", New TField("Promocion_Cupon_Tipo"))
                .Into("Promocion_Cupon_Descuento", New TField("Promocion_Cupon_Descuento"))
                .Into("Promocion_Cupon_Porcentaje", New TField("Promocion_Cupon_Porcentaje"))
                .Into("Promocion_Cupon_Monto", New TField("Promocion_Cupon_Monto"))

                ' The base and uncharged piece counts are copied as stored. No amount is derived
                ' from them here, so any value that depends on them must already be correct in
                ' staging.
                .Into("Promocion_Cupon_Piezas_Base", New TField("Promocion_Cupon_Piezas_Base"))
                .Into("Promocion_Cupon_Piezas_Nocobradas", New TField("Promocion_Cupon_Piezas_Nocobradas"))
                .Into("Detalle_Cupon_Monto", New TField("Detalle_Cupon_Monto"))


                .From(New TFrom("Exp_Orden_Detalle_Cupon_Par", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If Not Insert_Orden_Cupon.Execute() Then
                Throw New Exception(Insert_Orden_Cupon.MSG_Error)
            End If

            Express_Pasa_Orden_Historia_Detalle_Cupon = True

        Catch ex As Exception
            ' "Express-Cup " marks a failure of the coupon copy.
            _MsgError = "Express-Cup " & ex.Message
            Express_Pasa_Orden_Historia_Detalle_Cupon = False

        End Try

    End Function


    ''' <summary>
    ''' Copies the insurer data of the order from Exp_Orden_Detalle_Aseguradora_Par. These rows
    ''' carry no Suc_Id or Articulo_Id column; they hold policy, affiliate, relationship, copay and
    ''' diagnosis fields.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Aseguradora(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean

        Try

            Dim Insert_Orden_Aseg As New TInsert(_Transaccion.Conexion)

            With Insert_Orden_Aseg
                .Table = "Exp_Orden_Detalle_Aseguradora"

                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("CC_Id", New TField("CC_Id"))
                .Into("Orden_Id", New TField("Orden_Id"))

                .Into("Aseguradora_Id", New TField("Aseguradora_Id"))
                .Into("Aseguradora_Nombre", New TField("Aseguradora_Nombre"))
                .Into("Aseguradora_Imprime_Ticket", New TField("Aseguradora_Imprime_Ticket"))
                .Into("Aseguradora_Poliza_Id", New TField("Aseguradora_Poliza_Id"))
                .Into("Poliza_Nombre", New TField("Poliza_Nombre"))
                .Into("Poliza_Numero", New TField("Poliza_Numero"))

                .Into("Poliza_Porc_Copago", New TField("Poliza_Porc_Copago"))
                .Into("Aseguradora_Poliza_Afiliado_Id", New TField("Aseguradora_Poliza_Afiliado_Id"))
                .Into("Afiliado_Nombre", New TField("Afiliado_Nombre"))
                .Into("Afiliado_Numero_Certificado", New TField("Afiliado_Numero_Certificado"))
                .Into("Parentesco_Id", New TField("Parentesco_Id"))
                .Into("Parentesco_Nombre", New TField("Parentesco_Nombre"))

                ' Copay and client amounts are copied next to Poliza_Porc_Copago and
                ' Aseguradora_Formula_Copago. Nothing here recalculates one from the other.
                .Into("Poliza_Monto_Copago", New TField("Poliza_Monto_Copago"))
                .Into("Poliza_Monto_Cliente", New TField("Poliza_Monto_Cliente"))

                ' The FP_ columns are copied onto the insurer row itself. The individual payment
                ' rows go to a separate table in
                ' Express_Pasa_Orden_Historia_Detalle_Aseguradora_FP.
                .Into("FP_Efectivo", New TField("FP_Efectivo"))
                .Into("FP_Tarjeta", New TField("FP_Tarjeta"))
                .Into("FP_Cheque", New TField("FP_Cheque"))
                .Into("FP_Monedero", New TField("FP_Monedero"))

                .Into("FP_NotaCredito", New TField("FP_NotaCredito"))
                .Into("FP_Cupon", New TField("FP_Cupon"))

                .Into("ListadoMediReclamo", New TField("ListadoMediReclamo"))

                .Into("CodDiagnostico", New TField("CodDiagnostico"))

                .Into("Aseguradora_Formula_Copago", New TField("Aseguradora_Formula_Copago"))

                .From(New TFrom("Exp_Orden_Detalle_Aseguradora_Par", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If Not Insert_Orden_Aseg.Execute() Then
                Throw New Exception(Insert_Orden_Aseg.MSG_Error)
            End If

            Express_Pasa_Orden_Historia_Detalle_Aseguradora = True

        Catch ex As Exception
            ' "Express-Aseg " marks a failure of the insurer copy.
            _MsgError = "Express-Aseg " & ex.Message
            Express_Pasa_Orden_Historia_Detalle_Aseguradora = False

        End Try

    End Function


    ''' <summary>
    ''' Copies the insurer payment rows from Exp_Orden_Detalle_Aseguradora_FP_Par. Each row brings
    ''' its payment data, bank, card, wallet and currency identifiers, and references to other
    ''' records.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Aseguradora_FP(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean
        Try

            Dim Insert_Orden_AsegFP As New TInsert(_Transaccion.Conexion)

            With Insert_Orden_AsegFP
                .Table = "Exp_Orden_Detalle_Aseguradora_FP"
                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("CC_Id", New TField("CC_Id"))
                .Into("Orden_Id", New TField("Orden_Id"))

                .Into("Tipo_Id", New TField("Tipo_Id"))
                .Into("Pago_Id", New TField("Pago_Id"))
                .Into("Pago_Fecha", New TField("Pago_Fecha"))
                .Into("Pago_Numero", New TField("Pago_Numero"))
                .Into("Pago_Descripcion", New TField("Pago_Descripcion"))
                .Into("Pago_Aprobacion", New TField("Pago_Aprobacion"))
                .Into("Banco_Id", New TField("Banco_Id"))
                .Into("MonederoTarj_Id", New TField("MonederoTarj_Id"))
                .Into("Moneda_Id", New TField("Moneda_Id"))
                .Into("Tarjeta_id", New TField("Tarjeta_id"))
                ' Pago_Total, Pago_Total_Moneda and Pago_Total_Tipo_Cambio are copied side by side
                ' without conversion. Whatever relation staging holds between them is carried over
                ' unchanged.
                .Into("Pago_Total", New TField("Pago_Total"))
                .Into("Pago_Total_Moneda", New TField("Pago_Total_Moneda"))
                .Into("Pago_Total_Tipo_Cambio", New TField("Pago_Total_Tipo_Cambio"))
                .Into("Pago_Suc_Ref", New TField("Pago_Suc_Ref"))
                .Into("Pago_Caj_Ref", New TField("Pago_Caj_Ref"))
                .Into("Pago_Fac_Ref", New TField("Pago_Fac_Ref"))
                .Into("Pago_Fecha_Vencimiento", New TField("Pago_Fecha_Vencimiento"))
                .Into("Pago_Cupon_Automatico", New TField("Pago_Cupon_Automatico"))

                .From(New TFrom("Exp_Orden_Detalle_Aseguradora_FP_Par", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If Not Insert_Orden_AsegFP.Execute() Then
                Throw New Exception(Insert_Orden_AsegFP.MSG_Error)
            End If

            Express_Pasa_Orden_Historia_Detalle_Aseguradora_FP = True

        Catch ex As Exception
            ' "Express-AsegFP " distinguishes this failure from the insurer-row copy above.
            _MsgError = "Express-AsegFP " & ex.Message
            Express_Pasa_Orden_Historia_Detalle_Aseguradora_FP = False

        End Try

    End Function


    ''' <summary>
    ''' Copies the order's observation rows, with group, value, custom id and name, from
    ''' Exp_Orden_Detalle_Observacion_Par.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Observacion(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean

        Try

            Dim Insert_Orden_Observ As New TInsert(_Transaccion.Conexion)

            With Insert_Orden_Observ
                .Table = "Exp_Orden_Detalle_Observacion"

                .Into("Emp_Id", New TField("Emp_Id"))
                .Into("CC_Id", New TField("CC_Id"))
                .Into("Orden_Id", New TField("Orden_Id"))

                .Into("Observ_Id", New TField("Observ_Id"))
                .Into("GrupoObs_Id", New TField("GrupoObs_Id"))
                .Into("FacObs_Valor", New TField("FacObs_Valor"))
                ' FacObs_Fec_Actualizacion is copied from staging, not set by this code. The
                ' destination therefore keeps the staging value instead of the time of this copy.
                .Into("FacObs_Fec_Actualizacion", New TField("FacObs_Fec_Actualizacion"))
                .Into("Observ_Custom_Id", New TField("Observ_Custom_Id"))
                .Into("FacObs_Nombre", New TField("FacObs_Nombre"))

                .From(New TFrom("Exp_Orden_Detalle_Observacion_Par", True))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))

            End With

            If Not Insert_Orden_Observ.Execute() Then
                Throw New Exception(Insert_Orden_Observ.MSG_Error)
            End If

            Express_Pasa_Orden_Historia_Detalle_Observacion = True

        Catch ex As Exception
            ' "Express-Observ " marks a failure of the observation copy. Like the others, it
            ' overwrites any earlier _MsgError text.
            _MsgError = "Express-Observ " & ex.Message
            Express_Pasa_Orden_Historia_Detalle_Observacion = False

        End Try

    End Function


End Class
