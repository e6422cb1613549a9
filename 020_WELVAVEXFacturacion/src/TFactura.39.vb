' Lists and then settles the approved external-service payment rows linked to the current invoice,
' which sit in two parallel detail tables, one for tickets and one for invoices.
' ServExterno_ListKey reads the same thirteen columns from both tables as one union and loads the
' result into the shared _Data set. Actualiza_Factura_ServExterno then moves matching rows from
' "AP" to "RE". Both methods take their keys from _Cols and use the connection held by
' _Transaccion. Both report failure by returning False with _MsgError set, never by throwing. The
' listing only selects "AP" rows, so it finds nothing for rows the update has already marked.
#Region " Imports "

Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

#End Region

Partial Public Class TFactura
    Inherits TManagerTable

#Region " Enumeraciones "

#End Region

#Region " Metodos Envio Xml Factura Electronica "


    ''' <summary>
    ''' Returns True only when at least one approved row exists, with the rows added to _Data. The
    ''' document type is fixed to TTipoDoc.FACTURA here, while the update below filters on
    ''' _Cols.TipoDoc_id.
    ''' </summary>
    Public Function ServExterno_ListKey() As Boolean
        Try
            : Dim Q1 As New TQuery(_Transaccion.Conexion)
            : Dim Q2 As New TQuery(_Transaccion.Conexion)
            : Dim UNION As New TUnion(_Transaccion.Conexion)


            With Q1
                .Selected(New TField("A", "Factura_Id", "Factura_Id"))
                .Selected(New TField("A", "FechaTransaccion", "Fecha"))
                .Selected(New TField("A", "pMonto", "Monto"))
                .Selected(New TField("A", "pReferencia", "Referencia"))
                .Selected(New TField("A", "Servicio_Empresa", "Empresa"))
                .Selected(New TField("A", "Servicio_Recibo_Moneda", "Moneda"))
                .Selected(New TField("A", "Servicio_Llave_Consulta", "Llave_Consulta"))
                .Selected(New TField("A", "Servicio_Recibo_Numero", "Numero"))
                .Selected(New TField("A", "Servicio_Recibo_Consecutivo", "Recibo"))
                .Selected(New TField("A", "NumAutorizacion", "Autorizacion"))
                .Selected(New TField("A", "Servicio_Recibo_Estado", "Estado"))
                .Selected(New TField("A", "Factura_Servicio_Externo", "Servicio_Externo"))
                .Selected(New TField("A", "Factura_Moneda_Tipo_Cambio", "Moneda_Tipo_Cambio"))


                ' The third TFrom argument is passed as True, and Q2 passes the same value.
                .From(New TFrom("Ticket_Detalle_ServExterno", "A", True))

                .where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FACTURA))
                .where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                ' Factura_Servicio_Externo is the column that ties a payment row to an invoice, so
                ' it is compared against the current Factura_Id.
                .where(New TField("A", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .where(New TField("A", "Servicio_Recibo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            End With

            ' Q2 repeats Q1's select list with the same aliases in the same order, which a SQL
            ' union needs to line its columns up. Any column added to one query must be added to
            ' the other at the same position.
            With Q2
                .Selected(New TField("A", "Factura_Id", "Factura_Id"))
                .Selected(New TField("A", "FechaTransaccion", "Fecha"))
                .Selected(New TField("A", "pMonto", "Monto"))
                .Selected(New TField("A", "pReferencia", "Referencia"))
                .Selected(New TField("A", "Servicio_Empresa", "Empresa"))
                .Selected(New TField("A", "Servicio_Recibo_Moneda", "Moneda"))
                .Selected(New TField("A", "Servicio_Llave_Consulta", "Llave_Consulta"))
                .Selected(New TField("A", "Servicio_Recibo_Numero", "Numero"))
                .Selected(New TField("A", "Servicio_Recibo_Consecutivo", "Recibo"))
                .Selected(New TField("A", "NumAutorizacion", "Autorizacion"))
                .Selected(New TField("A", "Servicio_Recibo_Estado", "Estado"))
                .Selected(New TField("A", "Factura_Servicio_Externo", "Servicio_Externo"))
                .Selected(New TField("A", "Factura_Moneda_Tipo_Cambio", "Moneda_Tipo_Cambio"))


                .From(New TFrom("Factura_Detalle_ServExterno", "A", True))

                .where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FACTURA))
                .where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .where(New TField("A", "Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .where(New TField("A", "Servicio_Recibo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            End With

            UNION.AddSql(Q1)
            UNION.AddSql(Q2)

            ' A failed open is rethrown with the union's own message, so it reaches the Catch and
            ' ends up in _MsgError like any other error.
            If UNION.Open() Then
                If UNION.RowCount > 0 Then
                    Clear()
                    _Data.Tables.Add(UNION.Data)
                    Return True
                Else
                    ' An empty result is reported as end of data: it sets _Eof, sets a message and
                    ' calls _Cols.Initialize before returning False.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Throw New Exception(UNION.MSG_Error)
            End If

        Catch ex As Exception
            ' Errors are logged through Save_Msg and kept in _MsgError for the caller.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Marks the approved ("AP") payments linked to the current invoice as registered ("RE").
    ''' </summary>
    Public Function Actualiza_Factura_ServExterno() As Boolean
        ' Updates the ticket table first and returns True as soon as it changes any row. The
        ' invoice table is only updated when no ticket row matched. For example, if two "AP"
        ' ticket rows match, T1 affects 2 rows and returns True, and T2 never runs.
        Try
            : Dim T1 = New TUpdate(_Transaccion.Conexion)
            : Dim T2 = New TUpdate(_Transaccion.Conexion)

            With T1
                .Clear()
                .Table = "Ticket_Detalle_ServExterno"
                .SetValue("Servicio_Recibo_Estado", New TValue("RE"))

                .where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .where(New TField("Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .where(New TField("Servicio_Recibo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                ' When the update succeeds but changes no rows, execution falls through to T2
                ' rather than returning.
                If .Execute() Then
                    If .RowAfected > 0 Then
                        Return True
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' If T2 also changes no rows, control reaches End Function without a Return, and the
            ' function yields the Boolean default, False. A repeat call on the same invoice
            ' behaves this way because its rows are no longer "AP".
            With T2
                .Clear()
                .Table = "Factura_Detalle_ServExterno"
                .SetValue("Servicio_Recibo_Estado", New TValue("RE"))

                .where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .where(New TField("Factura_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .where(New TField("Servicio_Recibo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                If .Execute() Then
                    If .RowAfected > 0 Then
                        Return True
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            ' Covers both the rethrown MSG_Error from either update and any other exception, and
            ' turns them into a False result.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
