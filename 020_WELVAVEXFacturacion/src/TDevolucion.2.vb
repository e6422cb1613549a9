' Finds open return or credit-note records for this table manager, and loads the service lines of
' a document for reprinting. List_Devolucion_Nota first joins Factura_Devolucion to
' Ticket_Encabezado. If that query finds no rows, it runs the same query against
' Factura_Encabezado, so either header type can supply Factura_Clase. A match replaces the
' object's data and Record_Load loads the current record, while finding nothing sets _Eof and
' resets _Cols. Carga_Servicios_Reimpresion reads keys already held in _Cols and stores its result
' in _RegFactura.Servicios. Both methods log exceptions through Metodos.Save_Msg, set _MsgError
' and return False instead of rethrowing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TDevolucion
    Inherits TManagerTable

#Region "Metodos Publicos"

    ''' <summary>
    ''' Returns True only when one of the two header sources yields at least one row. It returns
    ''' False both when nothing matches and when an error occurs, so callers must check _MsgError to
    ''' tell these apart.
    ''' </summary>
    Public Function List_Devolucion_Nota(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Long) As Boolean
        Try
            ' Because this is an inner join, a return with no matching ticket header is dropped
            ' from this first query. The key pairs FA.Devolucion_Id with TE.Factura_Id, so the
            ' return's own id must exist as a header document id of the same type, branch and
            ' register.
            Dim _Join_ As New TJoin(TTipoJoin.Inner, "Ticket_Encabezado", "TE", True)

            With _Join_
                .Where(New TField("FA", "Emp_Id"), OperadoresFiltros.Igual, New TField("TE", "Emp_Id"))
                .Where(New TField("FA", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("TE", "TipoDoc_id"))
                .Where(New TField("FA", "Suc_Id"), OperadoresFiltros.Igual, New TField("TE", "Suc_Id"))
                .Where(New TField("FA", "Caja_Id"), OperadoresFiltros.Igual, New TField("TE", "Caja_Id"))
                .Where(New TField("FA", "Devolucion_Id"), OperadoresFiltros.Igual, New TField("TE", "Factura_Id"))
            End With
            Dim _Qy As New TQuery(_Transaccion.Conexion)
            With _Qy
                .Selected(New TField("FA", "Emp_Id"))
                .Selected(New TField("FA", "TipoDoc_id"))
                .Selected(New TField("FA", "Suc_Id"))
                .Selected(New TField("FA", "Caja_Id"))
                .Selected(New TField("FA", "Devolucion_Id"))
                .Selected(New TField("FA", "Suc_Factura"))
                .Selected(New TField("FA", "Caja_Factura"))
                .Selected(New TField("FA", "Factura_Id"))
                .Selected(New TField("FA", "Cliente_Id"))
                .Selected(New TField("FA", "Devolucion_Fecha"))
                .Selected(New TField("FA", "Devolucion_Total"))
                .Selected(New TField("FA", "Devolucion_Saldo"))
                .Selected(New TField("FA", "Devolucion_Gastado"))
                .Selected(New TField("FA", "TipoDoc_Factura"))
                ' Factura_Clase is the only column taken from the header. Every other column comes
                ' from the return table.
                .Selected(New TField("TE", "Factura_Clase"))
                .From(New TFrom("Factura_Devolucion", "FA", True))
                .From(_Join_)
                .Where(New TField("FA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                ' The two enum values are joined into a comma-separated string, which makes this
                ' an IN filter that accepts either document type.
                .Where(New TField("FA", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc.Devolucion) & "," & CStr(TTipoDoc.Nota_Credito)))
                .Where(New TField("FA", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                .Where(New TField("FA", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
                .Where(New TField("FA", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(pFactura_id))
                ' Only returns with a nonzero remaining balance and a Devolucion_Efectivo of zero
                ' qualify. A record with a balance of 0 is treated as not found, even though it
                ' exists.
                .Where(New TField("FA", "Devolucion_Saldo"), OperadoresFiltros.Diferente, New TValue(0))
                .Where(New TField("FA", "Devolucion_Efectivo"), OperadoresFiltros.Igual, New TValue(0))
                ' A failed Open is turned into an exception so that the Catch below logs it and
                ' returns False.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the result table is added, so _Data holds only this
                        ' result when Record_Load reads the first record from it.
                        Me.Clear()
                        Me._Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' Runs only when the ticket-header query succeeded but returned no rows.
                        ' It repeats the same filters with Factura_Encabezado as the header, so a
                        ' return is found through whichever header type holds its id.
                        Dim _Join_2 As New TJoin(TTipoJoin.Inner, "Factura_Encabezado", "FE", True)

                        With _Join_2
                            .Where(New TField("FA", "Emp_Id"), OperadoresFiltros.Igual, New TField("FE", "Emp_Id"))
                            .Where(New TField("FA", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("FE", "TipoDoc_id"))
                            .Where(New TField("FA", "Suc_Id"), OperadoresFiltros.Igual, New TField("FE", "Suc_Id"))
                            .Where(New TField("FA", "Caja_Id"), OperadoresFiltros.Igual, New TField("FE", "Caja_Id"))
                            .Where(New TField("FA", "Devolucion_Id"), OperadoresFiltros.Igual, New TField("FE", "Factura_Id"))
                        End With

                        Dim _Qy2 As New TQuery(_Transaccion.Conexion)
                        With _Qy2
                            .Selected(New TField("FA", "Emp_Id"))
                            .Selected(New TField("FA", "TipoDoc_id"))
                            .Selected(New TField("FA", "Suc_Id"))
                            .Selected(New TField("FA", "Caja_Id"))
                            .Selected(New TField("FA", "Devolucion_Id"))
                            .Selected(New TField("FA", "Suc_Factura"))
                            .Selected(New TField("FA", "Caja_Factura"))
                            .Selected(New TField("FA", "Factura_Id"))
                            .Selected(New TField("FA", "Cliente_Id"))
                            .Selected(New TField("FA", "Devolucion_Fecha"))
                            .Selected(New TField("FA", "Devolucion_Total"))
                            .Selected(New TField("FA", "Devolucion_Saldo"))
                            .Selected(New TField("FA", "Devolucion_Gastado"))
                            .Selected(New TField("FA", "TipoDoc_Factura"))
                            ' Here the class comes from the invoice header instead of the ticket
                            ' header. Every other selected column is identical to the first query,
                            ' so the loaded table has the same shape either way.
                            .Selected(New TField("FE", "Factura_Clase"))
                            .From(New TFrom("Factura_Devolucion", "FA", True))
                            .From(_Join_2)
                            .Where(New TField("FA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                            .Where(New TField("FA", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(CStr(TTipoDoc.Devolucion) & "," & CStr(TTipoDoc.Nota_Credito)))
                            .Where(New TField("FA", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                            .Where(New TField("FA", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
                            .Where(New TField("FA", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(pFactura_id))
                            .Where(New TField("FA", "Devolucion_Saldo"), OperadoresFiltros.Diferente, New TValue(0))
                            .Where(New TField("FA", "Devolucion_Efectivo"), OperadoresFiltros.Igual, New TValue(0))
                            If .Open Then
                                If .RowCount > 0 Then
                                    _Eof = False
                                    Me.Clear()
                                    Me._Data.Tables.Add(.Data)
                                    Record_Load()
                                    Return True
                                Else
                                    ' This point is reached only when both header sources return
                                    ' no rows. Resetting _Cols leaves no stale key from an earlier
                                    ' record for later calls, such as the service lookup below, to
                                    ' reuse.
                                    _Eof = True
                                    _MsgError = "No hay datos"
                                    _Cols.Initialize()
                                    Return False
                                End If
                            Else
                                ' Only a failed second query throws this exception. An empty
                                ' result takes the False branch above instead.
                                Throw New System.Exception("List_Devolucion_Nota: " & .MSG_Error)
                            End If
                        End With
                    End If
                Else
                    Throw New System.Exception("List_Devolucion_Nota: " & .MSG_Error)
                End If
            End With

        Catch ex As Exception
            ' All failures end here, including the query errors thrown above. The error is logged
            ' against this object and copied to _MsgError before False is returned.
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Metodos Privados"

    ''' <summary>
    ''' Reads the detail rows of the table named in pTabla, aliased A, for the document whose key is
    ''' currently in _Cols. A record must therefore be loaded before this is called. On success it
    ''' returns True even when no rows match, because Servicios then holds an empty table.
    ''' </summary>
    Private Function Carga_Servicios_Reimpresion(ByVal pTabla As String) As Boolean
        Try
            Dim _Qy As New TQuery(_Transaccion.Conexion)
            Dim _Sum As New TSum(New TField("A", "Detalle_Total"), "Servicios")

            '-------------------------------------------------------------------------------
            ' PV_Servicio
            '-------------------------------------------------------------------------------
            Dim _Join As New TJoin(TTipoJoin.Inner, "PV_Servicio", "PVS", True)
            ' This inner join drops any detail row whose service has no entry in PV_Servicio. Name
            ' and donation flag come from that table.
            With _Join
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("PVS", "Emp_Id"))
                .Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TField("PVS", "Servicio_Id"))
            End With
            ' The left join keeps services that have no tax row. If a service has several tax
            ' rows, its detail row appears once for each of them.
            Dim _Join2 As New TJoin(TTipoJoin.Left, "PV_Servicio_Impuesto", "PVSI", True)
            With _Join2
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("PVSI", "Emp_Id"))
                .Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TField("PVSI", "Servicio_Id"))
            End With
            With _Qy
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Servicio_id"))
                .Selected(New TField("PVS", "Servicio_Nombre"))
                .Selected(New TField("PVS", "Servicio_Donacion"))
                .Selected(New TField("A", "Detalle_Monto"))
                .Selected(New TField("A", "Detalle_Impuesto"))
                .Selected(New TField("A", "Detalle_Total"))
                .Selected(New TField("A", "Detalle_Saldo"))
                ' This is a raw SQL expression rather than a table field. A service with no
                ' PV_Servicio_Impuesto match gets -100 in Tiene_Imp, and a service with a tax row
                ' gets that row's Impuesto_Id.
                .Selected(New TField("isnull(PVsI.Impuesto_Id,-100) Tiene_Imp"))
                .From(New TFrom(pTabla, "A", True))
                .From(_Join)
                .From(_Join2)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                ' Lines with a Detalle_Total of zero are excluded. For example, a service line
                ' that totals 0.00 does not appear in the reprint.
                .Where(New TField("A", "Detalle_Total"), OperadoresFiltros.Diferente, New TValue(0))
                If .Open Then
                    ' The query's table is assigned directly to _RegFactura.Servicios and replaces
                    ' any earlier value.
                    _RegFactura.Servicios = .Data
                Else
                    ' A failed query leaves Servicios as Nothing and is thrown so that the
                    ' Catch below logs it and turns it into a False result.
                    _RegFactura.Servicios = Nothing
                    Throw New System.Exception("Carga_Servicios_Reimpresion: " & .MSG_Error)
                End If
                ' True is reached only after a successful Open, whether the table has rows or not.
                Return True
            End With
        Catch ex As Exception
            ' Logs the failure and keeps the message in _MsgError. When the query itself failed,
            ' Servicios was already set to Nothing.
            Call Metodos.Save_Msg(Me, ex.Message, ex.Source)

            _MsgError = ex.Message
            Return False
        End Try


    End Function

#End Region

End Class
