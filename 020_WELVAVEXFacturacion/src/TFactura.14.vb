' Reads and updates payment data for invoices and tickets. The exempt-invoice payment flags come
' from the ticket header table and the invoice header table, combined with a union. Approved card
' authorizations are loaded into a named table. Card payments are voided by approval code, trying
' the ticket payment table first and then the invoice one. One method resets a contingency queue
' entry's retry count. The first three methods filter on the keys already set in _Cols, so the
' caller must fill those in first. Every method reports failure by returning False and putting the
' text in _MsgError.
Option Strict On
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion.CondicionesDePago
Imports WELVAVEX.FE_TiquetesElectronicos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar


Partial Public Class TFactura
    Inherits TManagerTable


#Region "Consultas Factura"

    'Fecha::10072018
    'Descripcion::Lista las formas de pago del facutura exenta, ya sea normal o la que fue tomada de un servicio externo

    Public Function ListKey_OnLine(Optional ByVal pEstado As String = "FA", Optional ByVal pFacturaServExterno As Integer = 0) As Boolean
        Try

            ' Both queries select the same four columns in the same order so the union can line
            ' them up. The first reads Ticket_Encabezado and the second reads Factura_Encabezado,
            ' so an exempt document is found in whichever table holds it.
            Dim Oquery1 As New TQuery(_Transaccion.Conexion)
            Dim Oquery2 As New TQuery(_Transaccion.Conexion)

            Dim oUnion As New TUnion(_Transaccion.Conexion)

            With Oquery1
                Call .Selected(New TField("A", "Factura_Id"))
                Call .Selected(New TField("A", "Factura_FP_Efectivo"))
                Call .Selected(New TField("A", "Factura_FP_Tarjeta"))
                Call .Selected(New TField("A", "Factura_FP_Cheque"))

                Call .From(New TFrom("Ticket_Encabezado", "A", True))

                Call .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Call .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Factura_Exenta))
                Call .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Call .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))

                ' Only "IN" filters by external service id. Any other value, including the default
                ' "FA", filters by _Cols.Factura_Id, and pFacturaServExterno is then ignored.
                ' Example: pEstado "IN" with 57 returns rows whose Factura_Servicio_Externo is 57
                ' for this company, branch and register.
                If (pEstado = "IN") Then
                    Call .Where(New TField("A", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(pFacturaServExterno))
                Else
                    Call .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                End If

                ' Only rows with Factura_Clase equal to 1 are kept, in both halves of the union.
                Call .Where(New TField("A", "Factura_Clase"), OperadoresFiltros.Igual, New TValue(1))

            End With

            With Oquery2
                Call .Selected(New TField("A", "Factura_Id"))
                Call .Selected(New TField("A", "Factura_FP_Efectivo"))
                Call .Selected(New TField("A", "Factura_FP_Tarjeta"))
                Call .Selected(New TField("A", "Factura_FP_Cheque"))

                Call .From(New TFrom("Factura_Encabezado", "A", True))

                Call .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Call .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Factura_Exenta))
                Call .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Call .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                ' Mirrors the branch in the first query. Both must change together, or the two
                ' halves of the union would use different criteria.
                If (pEstado = "IN") Then
                    Call .Where(New TField("A", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(pFacturaServExterno))
                Else
                    Call .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                End If
                Call .Where(New TField("A", "Factura_Clase"), OperadoresFiltros.Igual, New TValue(1))

            End With

            ' Both queries must be added before Open, which runs them together as one statement.
            oUnion.AddSql(Oquery1)
            oUnion.AddSql(Oquery2)

            If oUnion.Open Then

                If oUnion.RowCount > 0 Then

                    ' Clear runs before the union result is added to _Data, so the caller reads
                    ' only this result there.
                    Call Me.Clear()
                    Call _Data.Tables.Add(oUnion.Data)

                    Return True
                Else

                    ' On an empty result this method also sets _Eof and calls _Cols.Initialize.
                    ' The other methods here do neither on an empty result.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Call _Cols.Initialize()

                    Return False
                End If

            Else
                ' A failed Open becomes an exception, so the Catch logs it and stores the message
                ' in one place.
                Throw New Exception(oUnion.MSG_Error)
            End If


        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False

        End Try
    End Function

    'Fecha:17012017
    'Descripcion::Obtine las formas de pago de la factura 
    'para la aplicacion en punto de venta con MODO TEF
    Public Function Obtiene_FormasPago_Tarjeta() As Boolean

        Try

            ' Reads the card lines saved for the invoice identified by the five keys in _Cols.
            Dim Oquery As New TQuery(_Transaccion.Conexion)

            With Oquery

                Call .Selected(New TField("STA", "Entidad"))
                Call .Selected(New TField("STA", "Autorizador_Id"))
                Call .Selected(New TField("STA", "Detalle_Id"))
                ' The third argument is the output column name. Consumers read Cod_Sucursal,
                ' Numero, Cod_Comercio, Aprovacion and Cod_Caja instead of the stored column
                ' names.
                Call .Selected(New TField("STA", "Transaccion", "Cod_Sucursal"))
                Call .Selected(New TField("STA", "Tarjeta", "Numero"))
                Call .Selected(New TField("STA", "Referencia", "Referencia"))
                Call .Selected(New TField("STA", "Invoice", "Cod_Comercio"))
                Call .Selected(New TField("STA", "Autorizacion", "Aprovacion"))
                Call .Selected(New TField("STA", "Caja_Terminal", "Cod_Caja"))
                Call .Selected(New TField("STA", "MerchantID", "MerchantID"))
                Call .Selected(New TField("STA", "NumeroMerchantID", "NumeroMerchantID"))
                Call .Selected(New TField("STA", "Total"))
                Call .Selected(New TField("STA", "Guid"))
                Call .Selected(New TField("STA", "Tarjeta_id"))
                Call .Selected(New TField("STA", "Operacion_id"))
                Call .Selected(New TField("STA", "Nombre"))
                ' Invoice is selected a second time under its own name, next to the copy aliased
                ' as Cod_Comercio.
                Call .Selected(New TField("STA", "Invoice"))
                Call .Selected(New TField("STA", "Modo_Entrada"))
                Call .From(New TFrom("sckTarjeta_Autorizada", "STA", True))

                Call .Where(New TField("STA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Call .Where(New TField("STA", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                Call .Where(New TField("STA", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Call .Where(New TField("STA", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                Call .Where(New TField("STA", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                ' Only rows with Trans_Id "AV" and Estado "AP" are returned.
                Call .Where(New TField("STA", "Trans_Id"), OperadoresFiltros.Igual, New TValue("AV"))
                Call .Where(New TField("STA", "Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                ' Ordering by Detalle_Id returns the card lines in the order they were recorded.
                Call Oquery.OrdenBy(New TField("STA", "Detalle_Id"), TipoOrden.Ascendente)

            End With

            If Oquery.Open Then

                If Oquery.RowCount > 0 Then
                    ' The table is named so callers can find it in _Data by name. Unlike
                    ' ListKey_OnLine, this method does not call Clear first.
                    Oquery.Data.TableName = "FormasPagoTarjetas"
                    Call _Data.Tables.Add(Oquery.Data)
                    _MsgError = String.Empty
                    Return True
                Else
                    ' An empty result only sets the message, and leaves _Eof and _Cols unchanged.
                    _MsgError = "No hay datos"
                    Return False
                End If

            Else
                Throw New Exception(Oquery.MSG_Error)
            End If


        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False

        End Try

    End Function


    'Fecha::21012019
    'Descripcion::Coloca el estado de anulado la forma de pago tarjeta 
    'mediante el codigo de aprovacion
    Public Function Anulacion_FormaPago_Tarjeta(ByVal pPago_Aprovacion As String) As Boolean

        Try

            ' The ticket payment table is tried first. Its key column is Ticket_Id, but it is
            ' compared with _Cols.Factura_Id.
            Dim Oquery As New TUpdate(_Transaccion.Conexion)

            With Oquery
                Call .Clear()

                .Table = "Ticket_Forma_Pago"
                Call .SetValue("Pago_Anulado", New TValue(1))

                Call .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Call .Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                Call .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                Call .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                Call .Where(New TField("Ticket_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                Call .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
                ' Rows whose Pago_Id is 0 are never voided.
                Call .Where(New TField("Pago_Id"), OperadoresFiltros.Diferente, New TValue(0))
                Call .Where(New TField("Pago_Aprovacion"), OperadoresFiltros.Igual, New TValue(pPago_Aprovacion))

                If .Execute() Then

                    ' When the ticket update matched no row, the same filters are applied to
                    ' Factura_Forma_Pago, with Factura_Id as the key column.
                    If .RowAfected > 0 Then

                        Return True

                    Else
                        'en el caso de la factura
                        Dim Oquery2 As New TUpdate(_Transaccion.Conexion)

                        With Oquery2
                            Call .Clear()

                            .Table = "Factura_Forma_Pago"
                            Call .SetValue("Pago_Anulado", New TValue(1))

                            Call .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            Call .Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                            Call .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            Call .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                            Call .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                            Call .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
                            Call .Where(New TField("Pago_Id"), OperadoresFiltros.Diferente, New TValue(0))
                            Call .Where(New TField("Pago_Aprovacion"), OperadoresFiltros.Igual, New TValue(pPago_Aprovacion))

                            ' This branch returns True whenever the update runs, even if it
                            ' matched zero rows. True therefore only means that one of the two
                            ' statements executed.
                            If .Execute() Then
                                Return True
                            Else
                                Throw New Exception(Oquery2.MSG_Error)
                            End If

                        End With

                    End If
                Else
                    ' A failure of the first update stops the method before the invoice table is
                    ' tried.
                    Throw New Exception(Oquery.MSG_Error)
                End If

            End With


        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False

        End Try

    End Function

    'Fecha::12082016
    'Descripcion::Pone en ceros la cola_intentos para que se puedan reenviar de 
    'nuevo si estas estan caidas el status se pude consultar en el servicio o por push,
    'en caso de faltar alguna factura se debe verificar los datos de la factura esten
    'bien completos, de lo contrario continuaran de manera indefinida en contingencia
    Public Function BitacoraFE_Reenviar_Facturas(ByVal pCola_id As Integer) As Boolean

        Try

            ' Sets Cola_Intento to 0 for a single queue row chosen by pCola_id. The _Cols keys are
            ' not used here.
            Dim oquery As New TUpdate(_Transaccion.Conexion)

            With oquery

                .Table = "FE_Cola_Contingencia"
                Call .SetValue("Cola_Intento", New TValue(0))
                '1para que solo tome una factura con esta condicion
                Call .Where(New TField("cola_id"), OperadoresFiltros.Igual, New TValue(pCola_id))

                ' Success depends only on Execute. For example, an id that matches no row still
                ' returns True.
                If .Execute Then
                    Return True
                Else
                    _MsgError = oquery.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            ' Unlike the other three methods, this one does not call Save_Msg. The error is only
            ' kept in _MsgError.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
