' Lists sales documents (tickets and invoices) for the inventory module. Each function builds two
' parallel queries on the transaction's connection, one over the Ticket tables and one over the
' Factura tables, and combines them with a union. On success the combined rows are appended as a
' new table to the shared _Data dataset. On failure the function returns False and leaves the
' reason in _MsgError. Both functions need _Transaccion and its connection to be ready before they
' are called.
Option Explicit On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Imports System.Collections.Generic
Partial Public Class TFacturaInv
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True only when at least one ticket or invoice header in the filtered range contains
    ''' pParam.Articulo with a pending quantity. When the union opens but finds nothing, it sets
    ''' _MsgError to "No hay facturas" without logging, so an empty result and a query failure both
    ''' return False.
    ''' </summary>
    Public Function List_Con_Articulo(ByVal pParam As ParamFilter) As Boolean
        Try
            ' Case expression aliased Tipo over TipoDoc_id, with a branch that labels
            ' TTipoDoc.CREDITO as "CRÉDITO" and "CONTADO" as the other value. The same instance is
            ' reused in both queries, so the Tipo labels match across the union.
            Dim lExpresion As New TCase(New TField("A", "TipoDoc_id"), New TValue("CONTADO"), "Tipo")
            lExpresion.AddWhen(New TValue(TTipoDoc.CREDITO), New TValue("CRÉDITO"))

            Dim vUnion As New TUnion(_Transaccion.Conexion)
            Dim lComm As New TQuery(_Transaccion.Conexion)
            Dim lComm2 As New TQuery(_Transaccion.Conexion)

            ' Both unioned queries must select the same four columns (Id, Tipo, Fecha, Total) in
            ' the same order. Fecha comes back as ddMMYYYY text, not as a date value.
            lComm.Selected(New TField("A", "Factura_Id", "Id"))
            lComm.Selected(lExpresion)
            lComm.Selected(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))
            lComm.Selected(New TField("A", "Factura_Total", "Total"))

            ' The header and detail tables are listed without an explicit join. They are linked by
            ' the B-to-A equality conditions added below.
            lComm.From(New TFrom("Ticket_Encabezado", "A", True))
            lComm.From(New TFrom("Ticket_Detalle", "B", True))

            lComm.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            ' A TipoElemento of 100 means "both types": the single-type filter becomes an IN over
            ' the CONTADO and CREDITO ids, joined by a comma.
            If pParam.TipoElemento <> 100 Then
                lComm.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
            Else
                lComm.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(TTipoDoc.CONTADO & "," & TTipoDoc.CREDITO))
            End If
            lComm.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            lComm.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))

            lComm.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            lComm.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))
            ' The client filter applies only when Cliente is positive. A value of zero or less
            ' lists documents for every client.
            If pParam.Cliente > 0 Then
                lComm.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pParam.Cliente))
            End If
            ' Detail rows match their header on all five key columns. Dropping any one of them
            ' would pair lines with documents from another branch, register or type.
            lComm.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            lComm.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            lComm.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            lComm.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            lComm.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

            lComm.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))
            ' Raw expression passed through an alias-less TField. It keeps lines where quantity
            ' exceeds saldo: a quantity of 5 with a saldo of 2 gives 3 and the line is kept, while
            ' a saldo of 5 gives 0 and the line is excluded.
            lComm.Where(New TField("", "(B.Detalle_Cantidad - B.Detalle_Saldo)"), OperadoresFiltros.Mayor, New TValue(0))

            ' Mirrors lComm over the Factura tables. Any filter or column change must be made in
            ' both queries, or the union columns and results diverge.
            lComm2.Selected(New TField("A", "Factura_Id", "Id"))
            lComm2.Selected(lExpresion)
            lComm2.Selected(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))
            lComm2.Selected(New TField("A", "Factura_Total", "Total"))

            lComm2.From(New TFrom("Factura_Encabezado", "A", True))
            lComm2.From(New TFrom("Factura_Detalle", "B", True))

            lComm2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            If pParam.TipoElemento <> 100 Then
                lComm2.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
            Else
                lComm2.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(TTipoDoc.CONTADO & "," & TTipoDoc.CREDITO))
            End If
            lComm2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            lComm2.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))

            lComm2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            lComm2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))
            If pParam.Cliente > 0 Then
                lComm2.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pParam.Cliente))
            End If
            lComm2.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            lComm2.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            lComm2.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            lComm2.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            lComm2.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

            lComm2.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))
            lComm2.Where(New TField("", "(B.Detalle_Cantidad - B.Detalle_Saldo)"), OperadoresFiltros.Mayor, New TValue(0))
            vUnion.AddSql(lComm)
            vUnion.AddSql(lComm2)
            If vUnion.Open Then
                If vUnion.RowCount > 0 Then
                    ' Each successful call adds another table to _Data rather than replacing a
                    ' previous one.
                    _Data.Tables.Add(vUnion.Data)
                    Return True
                Else
                    _MsgError = "No hay facturas"
                    Return False
                End If
            Else
                ' A union that fails to open is logged under the tag "List", and its message is
                ' copied into _MsgError.
                Metodos.Save_Msg(Me, vUnion.MSG_Error, "List")
                _MsgError = vUnion.MSG_Error
                Return False
            End If


        Catch ex As Exception
            ' An exception raised while building or running the queries is logged with its source
            ' and reported as False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists ticket and invoice headers for one document type, branch and register within an
    ''' inclusive date range. It uses no detail join and no article or client filter, and a
    ''' TipoElemento of 100 gets no special handling here.
    ''' </summary>
    Public Function Devolucion_Lista_x_Fechas(ByVal pParam As ParamFilter) As Boolean
        Try
            Dim lComm As New TQuery(_Transaccion.Conexion)
            Dim lComm2 As New TQuery(_Transaccion.Conexion)
            Dim vUnion As New TUnion(_Transaccion.Conexion)

            lComm.Selected(New TField("A", "Factura_Id", "Id"))
            ' The constant "NA" fills the Tipo column, keeping the same column shape as
            ' List_Con_Articulo.
            lComm.Selected(New TValue("NA", "Tipo"))
            lComm.Selected(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))
            lComm.Selected(New TField("A", "Factura_Total", "Total"))

            lComm.From(New TFrom("Ticket_Encabezado", "A", True))

            lComm.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            lComm.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
            lComm.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            lComm.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            ' Both date bounds are inclusive, so documents dated exactly FechaDesde or FechaHasta
            ' are included.
            lComm.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            lComm.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))


            lComm2.Selected(New TField("A", "Factura_Id", "Id"))
            lComm2.Selected(New TValue("NA", "Tipo"))
            lComm2.Selected(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))
            lComm2.Selected(New TField("A", "Factura_Total", "Total"))

            lComm2.From(New TFrom("Factura_Encabezado", "A", True))

            lComm2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            lComm2.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
            lComm2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            lComm2.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            lComm2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            lComm2.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))

            vUnion.AddSql(lComm)
            vUnion.AddSql(lComm2)
            If vUnion.Open Then
                ' Returns True even when no rows match, so callers must check the added table's
                ' row count themselves.
                _Data.Tables.Add(vUnion.Data)
                Return True
            Else

                Metodos.Save_Msg(Me, vUnion.MSG_Error, "Devolucion_Lista_x_Fechas")
                _MsgError = vUnion.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Any exception is logged with its source, its message is stored in _MsgError, and the
            ' function returns False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
