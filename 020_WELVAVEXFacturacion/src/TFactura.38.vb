' Partial TFactura methods that read and write invoice-related tables through the shared
' `_Transaccion.Conexion`. They compute the next pending-delivery detail number, record local
' authorizer-service log rows and read back the latest state of that log for the current invoice.
' They also load the external-service setup for an authorizer and service. Read results go into
' `_Data` as new tables, and errors are reported through `_MsgError`.
' `Obtiene_Estado_Bitacora_Local_Linea` takes its key from `_Cols`, so those columns must be
' loaded before it is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the next free `Detalle_Id` for one invoice's pending-delivery lines, computed as MAX
    ''' + 1. For example, if the existing details are 1, 2 and 5, the result is 6.
    ''' </summary>
    Protected Function DetalleMaximoPendiente(ByVal pEmp_Id As Integer, pSuc_id As Integer, pCaja_Id As Integer, pFactura_id As Long) As Integer
        Dim objQry As New TQuery(_Transaccion.Conexion)
        Dim Maximo As Integer = 0

        With objQry
            .Selected(New Ld.AccesoDatos.TMax(New TField("A", "Detalle_Id"), "Maximo"))
            .From(New Ld.AccesoDatos.TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))
            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            ' The document type is fixed to the set 1 or 4 rather than taken from a parameter, so
            ' lines of both types share one numbering.
            .Where(New TField("TipoDoc_Id"), OperadoresFiltros.En, New TConjunto("1,4"))
            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
            .Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_id))
            If .Open() Then
                ' A MAX aggregate returns exactly one row, and its value is NULL when no line
                ' matches, so an invoice without pending lines starts at 1.
                If IsDBNull(.Data.Rows(0)("Maximo")) Then
                    Maximo = 1
                Else
                    Maximo = .Data.Rows(0)("Maximo") + 1
                End If
            Else
                ' A failed query raises an error, so callers can tell it apart from an
                ' empty invoice.
                Throw New Exception("DetalleMaximoPendiente " & .MSG_Error & " " & .SQL)
            End If
        End With

        Return Maximo
    End Function

#Region "LOCAL"

    ''' <summary>
    ''' Only the first row of the table is used, and an empty table fails on `Rows(0)` and returns
    ''' False through the catch. For states FA and PD, the existing log rows with the same key first
    ''' get the invoice number, then a new log row is inserted. Returns True only when every step
    ''' succeeds, and `_MsgError` holds the reason otherwise.
    ''' </summary>
    Public Function Insertar_Bitacora_Local_Recarga(ByVal pDatosBitacoraLocal As DataTable) As Boolean
        Dim Resultado As Boolean = True
        Try


            With pDatosBitacoraLocal.Rows(0)
                ' Other states skip the update and only insert.
                If (.Item("Estado").ToString = "FA") Or (.Item("Estado").ToString = "PD") Then
                    Dim UPD_T As New TUpdate(_Transaccion.Conexion)
                    With UPD_T
                        .Table = "Autorizador_Servicio_Bitacora_Local"
                        If pDatosBitacoraLocal.Rows(0).Item("Estado").ToString = "FA" Then
                            ' FA overwrites `Factura_Id` on the matched rows, whatever value they
                            ' held.
                            .SetValue("Factura_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("Factura_Id")))
                        ElseIf pDatosBitacoraLocal.Rows(0).Item("Estado").ToString = "PD" Then
                            ' PD sets the invoice number only on rows still holding 0. A row
                            ' already at 123 keeps 123, while a row at 0 takes the new number. The
                            ' number is placed into the SQL text after `CLng`, so a non-numeric
                            ' value throws and ends in the catch.
                            .SetValue("Factura_Id", New Ld.AccesoDatos.TField("case when Factura_Id = 0 then " & CLng(pDatosBitacoraLocal.Rows(0).Item("Factura_Id")) & " else Factura_Id end"))
                        End If
                        ' These five filters match every existing row carrying the same log key,
                        ' not only the latest one.
                        .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pDatosBitacoraLocal.Rows(0).Item("Emp_Id")))
                        .Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pDatosBitacoraLocal.Rows(0).Item("TipoDoc_Id")))
                        .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pDatosBitacoraLocal.Rows(0).Item("Suc_Id")))
                        .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(pDatosBitacoraLocal.Rows(0).Item("Caja_Id")))
                        .Where(New TField("BitacoraLocal_Id"), OperadoresFiltros.Igual, New TValue(pDatosBitacoraLocal.Rows(0).Item("BitacoraLocal_Id")))
                        ' Throwing here skips the insert, and the catch logs the message and
                        ' returns False.
                        If Not .Execute Then
                            Throw New Exception("Error al actualiza la llave del registro " & .MSG_Error & " " & .SQL)
                        End If
                    End With
                End If

                ' The insert runs even when the update matched no row.
                Dim Inst_T As New TInsert(_Transaccion.Conexion)
                With Inst_T
                    .Clear()
                    .Table = "Autorizador_Servicio_Bitacora_Local"
                    .Into("Emp_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("Emp_Id")))
                    .Into("TipoDoc_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("TipoDoc_Id")))
                    .Into("Suc_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("Suc_Id")))
                    .Into("Caja_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("Caja_Id")))
                    .Into("Factura_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("Factura_Id")))
                    .Into("Referencia", New TValue(pDatosBitacoraLocal.Rows(0).Item("Referencia")))
                    .Into("Autorizador_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("Autorizador_Id")))
                    .Into("Servicio_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("Servicio_Id")))
                    .Into("Monto", New TValue(pDatosBitacoraLocal.Rows(0).Item("Monto")))
                    .Into("BitacoraLocal_Id", New TValue(pDatosBitacoraLocal.Rows(0).Item("BitacoraLocal_Id")))
                    .Into("Estado", New TValue(pDatosBitacoraLocal.Rows(0).Item("Estado")))
                    .Into("Bitacora_Fecha", New TValue(pDatosBitacoraLocal.Rows(0).Item("Bitacora_Fecha")))
                    ' The target column `Servicio_Proceso` is filled from the source column named
                    ' `Proceso`.
                    .Into("Servicio_Proceso", New TValue(pDatosBitacoraLocal.Rows(0).Item("Proceso")))
                    .Into("Factura_Servicio_Externo", New TValue(pDatosBitacoraLocal.Rows(0).Item("Factura_Servicio_Externo")))
                    .Into("Servicio_Referencia", New TValue(pDatosBitacoraLocal.Rows(0).Item("Servicio_Referencia")))
                    ' An insert failure sets `_MsgError` and returns False without going through
                    ' `Save_Msg`, unlike the update failure.
                    If Not .Execute Then
                        _MsgError = "Insertar_Bitacora_Local_Recarga " & .MSG_Error & " " & .SQL
                        Resultado = False
                    End If
                End With
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insertar_Bitacora_Local_Recarga")
            _MsgError = "Insertar_Bitacora_Local_Recarga " & ex.Message
            Resultado = False
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Reads the `Estado` of the newest log row for the invoice keyed by `_Cols`. Sorting
    ''' `Bitacora_Id` in descending order with `Top = 1` keeps only the latest row.
    ''' </summary>
    Public Function Obtiene_Estado_Bitacora_Local_Linea() As Boolean
        Try

            With New TQuery(_Transaccion.Conexion)
                .Top = 1
                .Selected(New Ld.AccesoDatos.TField("A", "Estado"))
                .From(New Ld.AccesoDatos.TFrom("Autorizador_Servicio_Bitacora_Local", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                .OrdenBy(New TField("A", "Bitacora_Id"), TipoOrden.Descendente)

                ' When the query succeeds but finds no rows, control leaves the `With` without a
                ' `Return`, so the function yields the default False and leaves `_MsgError`
                ' unchanged.
                If .Open Then
                    If .RowCount > 0 Then
                        ' The one-row result is added to `_Data` for the caller to read.
                        _Data.Tables.Add(.Data)
                        Return True
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Obtiene_Estado_Bitacora_Local_Linea")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the external-service setup for one authorizer and service, and adds it to `_Data`. A
    ''' first query resolves, through the branch's chain, whether the terminal is set per chain. The
    ''' main query then builds the result, and its terminal column depends on that choice.
    ''' </summary>
    Public Function Obtiene_Datos_ServExterno_Bitacora_Local(ByVal pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer, pSuc_Id As Integer) As Boolean
        Try

            Dim Parametrizacion_Cadena As Boolean = False
            Dim Terminal As Integer = 0
            ' Sucursal, Autorizador_Servicio and Autorizador_Servicio_x_Cadena are joined through
            ' the WHERE filters, linked by company, authorizer and chain. If this query fails or
            ' finds nothing, the defaults (False and 0) are used without any error.
            Dim qryDetalleCadena As New TQuery(_Transaccion.Conexion)
            With qryDetalleCadena
                .Selected(New TField("ASe", "Autorizador_Parametrizacion_Cadena", "Parametrizacion_Cadena"))
                .Selected(New TIsNull(New TField("ASxC", "AxC_Terminal"), New TValue(0), "Terminal"))
                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Autorizador_Servicio", "ASe", True))
                .From(New TFrom("Autorizador_Servicio_x_Cadena", "ASxC", True))
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASe", "Emp_Id"))
                .Where(New TField("ASe", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(pAutorizador_Id))
                .Where(New TField("ASe", "Emp_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Emp_Id"))
                .Where(New TField("ASe", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Autorizador_Id"))
                .Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TField("ASxC", "Cadena_Id"))
                If .Open Then
                    If .RowCount > 0 Then
                        Parametrizacion_Cadena = .Data.Rows(0)("Parametrizacion_Cadena")
                        ' `TIsNull` already turns a NULL terminal into 0, and an empty value also
                        ' gives 0.
                        Terminal = IIf(String.IsNullOrEmpty(.Data.Rows(0)("Terminal")), 0, .Data.Rows(0)("Terminal"))
                    End If
                End If
            End With

            ' These two CASE columns show an article only for services whose movement is FA, and
            ' an empty string for any other movement. For example, a movement of "FA" returns
            ' `Servicio_Articulo_Id` and the article name.
            Dim Fld_CampoArticulo_Id As New Ld.AccesoDatos.TCase(New TField("A", "Servicio_Movimiento"), New TValue(""), "Articulo_Id")
            Fld_CampoArticulo_Id.AddWhen(New TValue("FA"), New TField("A", "Servicio_Articulo_Id"))
            Dim Fld_CampoArticulo_Nombre As New Ld.AccesoDatos.TCase(New TField("A", "Servicio_Movimiento"), New TValue(""), "Articulo_Nombre")
            Fld_CampoArticulo_Nombre.AddWhen(New TValue("FA"), New TField("B", "Articulo_Nombre"))

            ' The inner join drops services whose authorizer row is absent.
            Dim objJoin1 As New Ld.AccesoDatos.TJoin(TTipoJoin.Inner, "Autorizador_Servicio", "C", True)

            With objJoin1
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("C", "Autorizador_Id"))
            End With

            ' The left join keeps services without a matching article, so `Articulo_Nombre` can
            ' come back NULL even for FA.
            Dim objJoin2 As New Ld.AccesoDatos.TJoin(Ld.AccesoDatos.TTipoJoin.Left, "Articulo", "B", True)
            With objJoin2
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                .Where(New TField("A", "Servicio_Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            Dim qry1 As New TQuery(_Transaccion.Conexion)
            With qry1
                .Selected(New TField("A", "Servicio_Id"))
                .Selected(New TField("A", "Servicio_Nombre"))
                .Selected(Fld_CampoArticulo_Id)
                .Selected(Fld_CampoArticulo_Nombre)
                .Selected(New TField("A", "Servicio_Movimiento"))
                .Selected(New TField("A", "Servicio_Codigo_Externo"))
                .Selected(New TField("A", "Servicio_Pie_Pagina"))
                ' With chain setup on and `AxC_Terminal` equal to 7, the constant 7 is returned.
                ' Otherwise the authorizer's own terminal is returned, and both cases use the
                ' alias `Autorizador_Terminal` so readers see one column name.
                If Parametrizacion_Cadena Then
                    .Selected(New TValue(Terminal, "Autorizador_Terminal"))
                Else
                    .Selected(New TField("C", "Autorizador_Terminal"))
                End If
                .Selected(New TField("A", "Servicio_Empresa_Servicio_Id"))
                .Selected(New TField("A", "Servicio_Moneda"))
                .Selected(New TField("C", "Autorizador_Requiere_WebService"))
                .Selected(New TField("C", "Autorizador_Agencia"))
                .Selected(New TField("A", "Servicio_Impresion_Especial"))
                .From(New TFrom("Servicio_Externo", "A", True))
                .From(objJoin1)
                .From(objJoin2)
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(pAutorizador_Id))
                .Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(pServicio_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Data.Tables.Add(.Data)
                        Return True
                    End If
                    ' When no service matches, the method marks end of data, clears `_Cols` and
                    ' returns False with "No hay datos".
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
                ' A failed query is turned into an exception, so the catch below logs it and
                ' returns False.
                Throw New Exception(.MSG_Error)
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
