' Adds two query methods to the invoice table manager. Each builds SQL from AccesoDatos query
' objects on the current transaction's connection, loads the result into _Data, and reports
' success as a Boolean. Obtiene_Transacciones_Cadena counts rows in three service detail tables
' for one authorizer and chain within _Cols.Emp_Id, joins the counts with a UNION ALL, and sums
' them into one total. ListKey_Devolucion gathers the Devolucion_Id values linked to the invoice
' keyed by _Cols.Emp_Id, Suc_Id and Factura_Id, so those fields must be set before it is called.
' On success both methods call Me.Clear and then add the result table, and failures are recorded
' through Save_Msg before returning False.
Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    '-----------------------------------------------------------------------------------------
    'Este método nos ayuda a las facturas y recibos de un estado de cuenta del servicio externo
    '-----------------------------------------------------------------------------------------
    Public Function Obtiene_Transacciones_Cadena(ByVal pAutorizador_Id As Integer, ByVal pCadena_Id As Integer) As Boolean

        ' The method returns True only when the sum query opens and yields a row. If it opens with
        ' no rows, control leaves the Try with no Return, so the function gives the Boolean
        ' default False without clearing data or setting an error message.
        Try
            ' The first part counts rows in Ticket_Detalle_ServExterno. A holds the
            ' authorizer-chain link, B the branches of that chain, and C the detail rows of those
            ' branches; every join is written as an ordinary Where condition.
            Dim oSql1 As New AccesoDatos.TQuery(_Transaccion.Conexion)
            With oSql1
                ' The count is aliased "Transacciones" so the outer query can sum it by name, and
                ' all three union parts must keep this same alias and column shape.
                .Selected(New AccesoDatos.TCount(New AccesoDatos.TField("C", "Factura_Id"), "Transacciones"))
                .From(New AccesoDatos.TFrom("Autorizador_Servicio_x_Cadena", "A", True))
                .From(New AccesoDatos.TFrom("Sucursal", "B", True))
                .From(New AccesoDatos.TFrom("Ticket_Detalle_ServExterno", "C", True))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("A", "Autorizador_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pAutorizador_Id))
                .Where(New AccesoDatos.TField("A", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pCadena_Id))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                ' Branch id 0 is excluded, so only rows under a real branch are counted.
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("A", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Cadena_Id"))
                .Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
                ' Only detail rows with TipoDoc_Id 1 are counted; the receipts part uses its own
                ' Tipo_Id filter instead.
                .Where(New AccesoDatos.TField("C", "TipoDoc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Suc_Id"))
                ' Rows with a register or invoice id of 0 are left out of the count.
                .Where(New AccesoDatos.TField("C", "Caja_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("C", "Factura_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                ' This ties each detail row to the same authorizer as A. Without it, every
                ' authorizer's details in the chain's branches would be counted.
                .Where(New AccesoDatos.TField("C", "Autorizador_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Autorizador_Id"))
            End With

            ' This part matches the first in every condition and reads Factura_Detalle_ServExterno
            ' instead, so a filter change in one part must be repeated in the other two.
            Dim oSql2 As New AccesoDatos.TQuery(_Transaccion.Conexion)
            With oSql2
                .Selected(New AccesoDatos.TCount(New AccesoDatos.TField("C", "Factura_Id"), "Transacciones"))
                .From(New AccesoDatos.TFrom("Autorizador_Servicio_x_Cadena", "A", True))
                .From(New AccesoDatos.TFrom("Sucursal", "B", True))
                .From(New AccesoDatos.TFrom("Factura_Detalle_ServExterno", "C", True))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("A", "Autorizador_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pAutorizador_Id))
                .Where(New AccesoDatos.TField("A", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pCadena_Id))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("A", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Cadena_Id"))
                .Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
                .Where(New AccesoDatos.TField("C", "TipoDoc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Suc_Id"))
                .Where(New AccesoDatos.TField("C", "Caja_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("C", "Factura_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("C", "Autorizador_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Autorizador_Id"))
            End With

            ' The receipts part counts Recibo_Id in CxC_Recibo_ServExterno. It filters on Tipo_Id
            ' = 3 and excludes a Recibo_Id of 0.
            Dim oSql3 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With oSql3
                .Selected(New AccesoDatos.TCount(New AccesoDatos.TField("C", "Recibo_Id"), "Transacciones"))
                .From(New AccesoDatos.TFrom("Autorizador_Servicio_x_Cadena", "A", True))
                .From(New AccesoDatos.TFrom("Sucursal", "B", True))
                .From(New AccesoDatos.TFrom("CxC_Recibo_ServExterno", "C", True))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("A", "Autorizador_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pAutorizador_Id))
                .Where(New AccesoDatos.TField("A", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pCadena_Id))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("A", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Cadena_Id"))
                .Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
                .Where(New AccesoDatos.TField("C", "Tipo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(3))
                .Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Suc_Id"))
                .Where(New AccesoDatos.TField("C", "Caja_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("C", "Recibo_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("C", "Autorizador_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Autorizador_Id"))
            End With

            Dim oUni As New WELVAVEX.AccesoDatos.TUnion(_Transaccion.Conexion)
            With oUni
                ' UNION ALL keeps duplicate rows. With a plain UNION, two parts that both returned
                ' 5 would merge into one row, and the total would come out as 5 plus the third
                ' count instead of 10 plus it.
                .Aplicar_Union_All = True
                .AddSql(oSql1)
                .AddSql(oSql2)
                .AddSql(oSql3)
            End With

            Dim oSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With oSql
                ' The outer query sums the three counts from the derived table H; for example 4
                ' ticket rows, 2 invoice rows and 3 receipts give Transacciones = 9. An aggregate
                ' with no grouping normally returns a single row.
                .Selected(New AccesoDatos.TSum(New AccesoDatos.TField("H", "Transacciones"), "Transacciones"))
                .From(New AccesoDatos.TFrom(oUni, "H"))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Clear runs only on the success path, so a failed or empty query leaves
                        ' whatever data the object already held untouched.
                        Me.Clear()
                        _Data.Tables.Add(.Data)
                        Return True
                    End If
                Else
                    ' A failed Open is turned into an exception, so the driver's error text
                    ' reaches Save_Msg in the Catch along with this method's name.
                    Throw New System.Exception(.MSG_Error)
                End If
            End With


        Catch ex As System.Exception
            ' Here the error is saved under the method name and _MsgError is not set, unlike
            ' ListKey_Devolucion.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Obtiene_Transacciones_Cadena")
            Return False
        End Try
    End Function
    '-----------------------------------------------------------------------------------------
    'Este Método nos devuelve el listado de facturas que han sido regenradas por motivo de la devolucion
    '-----------------------------------------------------------------------------------------
    Public Function ListKey_Devolucion() As Boolean

        ' The invoice key comes from _Cols.Emp_Id, _Cols.Suc_Id and _Cols.Factura_Id. The method
        ' returns True with one Devolucion_Id per result row, or False with _Eof set when no rows
        ' match.
        Try
            Dim oSql1 As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim oSql2 As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' Aplicar_Union_All is not set on this union, unlike the counting method, so the two
            ' parts are combined with whatever the TUnion default is.
            Dim oUnion As New AccesoDatos.TUnion(_Transaccion.Conexion)

            '----------------------------------------------------------------------------------------------------------
            'para cuando se cancela una devolucion
            With oSql1
                ' Only B.Devolucion_Id is selected, and the second part selects the same single
                ' column so the two parts line up in the union.
                .Selected(New AccesoDatos.TField("B", "Devolucion_Id"))
                .From(New AccesoDatos.TFrom("Ticket_Encabezado", "A", True))
                .From(New AccesoDatos.TFrom("Factura_Devolucion", "B", True))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                ' The header must be an invoice document of Factura_Clase 1 with a register id
                ' other than 0. The linked Factura_Devolucion row must carry the Devolucion
                ' document type.
                .Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(WELVAVEX.AccesoTablas.TTipoDoc.Factura))
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                .Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))
                .Where(New AccesoDatos.TField("A", "Factura_Clase"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                .Where(New AccesoDatos.TField("B", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(WELVAVEX.AccesoTablas.TTipoDoc.Devolucion))
                ' The return row names its source invoice through Suc_Factura, Caja_Factura and
                ' Factura_Id. These three conditions match them to the header's branch, register
                ' and invoice number.
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Factura"))
                .Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Caja_Factura"))
                .Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Factura_Id"))
            End With

            '-------------------------------------------------------------------------------------------
            'para cuando todavia no ha sido cancelada la devolucion
            With oSql2
                ' This part uses the same filters and joins as the first but reads the invoice
                ' header from Factura_Encabezado instead of Ticket_Encabezado.
                .Selected(New AccesoDatos.TField("B", "Devolucion_Id"))
                .From(New AccesoDatos.TFrom("Factura_Encabezado", "A", True))
                .From(New AccesoDatos.TFrom("Factura_Devolucion", "B", True))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                .Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(WELVAVEX.AccesoTablas.TTipoDoc.Factura))
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                .Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))
                .Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))
                .Where(New AccesoDatos.TField("A", "Factura_Clase"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
                .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
                .Where(New AccesoDatos.TField("B", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(WELVAVEX.AccesoTablas.TTipoDoc.Devolucion))
                .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Factura"))
                .Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Caja_Factura"))
                .Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Factura_Id"))
            End With
            ' Each part is added once, and adding order sets the order of the parts in the
            ' combined SQL.
            oUnion.AddSql(oSql1)
            oUnion.AddSql(oSql2)

            With oUnion
                If .Open Then
                    If .RowCount > 0 Then
                        Me.Clear()
                        _Data.Tables.Add(.Data)
                        Return True
                    Else
                        ' When nothing matches, the method sets _Eof, leaves the "No hay datos"
                        ' message and resets _Cols through Initialize. The key fields that built
                        ' the query are cleared by this, so a caller has to set them again before
                        ' a retry.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Throw New System.Exception(.MSG_Error)
                End If
            End With


        Catch ex As System.Exception
            ' The exception's Source is passed as the location here, while the counting method
            ' passes its own name.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' The error text is also kept in _MsgError so callers can read it after the False
            ' return.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
