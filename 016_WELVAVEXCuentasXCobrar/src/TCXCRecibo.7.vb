' Provides the state-change and lookup routines for cash-register receivable receipts (Tipo_Id 3)
' and their external-service detail rows. Every method builds a TQuery or TUpdate on the
' connection of the shared _Transaccion and filters by the company, branch, register and number
' already loaded into _Cols, so callers must fill those keys first. The lookups put their result
' table into _Data after calling Clear(), and set _MsgError when nothing is found.
' UpdateEstadoCxCRecibo reads the stored state first and writes only if it is not "AN". Errors
' come back as a False return, not as an exception to the caller.
#Region "Option"
Option Strict Off
Option Explicit On
#End Region

#Region "Imports"
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

#End Region

Partial Public Class TCXCRecibo
    Inherits TManagerTable

#Region "Variables Globales"

#End Region

    ''' <summary>
    ''' Changes a receipt's state in three steps. It writes Recibo_Estado and the annulment audit
    ''' columns on CxC_Recibo, resets pTipoMensaje on CxC_Recibo_ServExterno, and then runs
    ''' TicketColaAcumulado_ReciboCxC with the same pEstado. It returns True only when all three
    ''' succeed. Each step starts only after the one before it has succeeded.
    ''' </summary>
    Public Function UpdateEstadoCxCRecibo(ByVal pEstado As String) As Boolean

        Try

            ' Starts as False and only a stored "AN" sets it to True. If no row is found, or the
            ' stored state is "AP" or any other value, the update below still runs.
            Dim vEstadoCierre As Boolean = False
            Dim vEstadoRecibo As String = String.Empty
            Dim QEstado = New TQuery(Me._Transaccion.Conexion)

            ' Reads the current state with the same six key conditions that the update uses, so
            ' the check and the write refer to the same receipt row.
            With QEstado
                .Selected(New TField("CCR", "Recibo_Estado", "Estado"))
                .From(New TFrom("CxC_Recibo", "CCR", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_ID))
                .Where(New TField("Recibo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero))
                .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                .Where(New TField("Recibo_Clase"), OperadoresFiltros.Igual, New TValue(1))

                If .Open() Then
                    If .RowCount > 0 Then
                        vEstadoRecibo = .Data.Rows(0).Item("Estado").ToString()

                        ' Values other than "AP" and "AN" match no Case, so vEstadoCierre keeps
                        ' its default of False.
                        Select Case vEstadoRecibo
                            Case "AP" : vEstadoCierre = False
                            Case "AN" : vEstadoCierre = True
                        End Select
                    End If
                End If
            End With

            ' Only a receipt already stored as "AN" is refused here. Whatever state pEstado holds,
            ' writing it is allowed in every other case.
            If vEstadoCierre = False Then

                Dim vUpdate = New TUpdate(Me._Transaccion.Conexion)

                With vUpdate
                    .Table = "CxC_Recibo"
                    ' The annulment user, timestamp, branch, register and closing id are written
                    ' on every call together with pEstado, whatever value pEstado has.
                    .SetValue("Recibo_Estado", New TValue(pEstado))
                    .SetValue("Usuario_Id_Anula", New TValue(Me._Cols.Usuario_Anula))
                    ' Now() takes the date and time of the machine running this code, not of the
                    ' database server.
                    .SetValue("Recibo_Fecha_Anula", New TValue(Now()))
                    .SetValue("Suc_Id_Anula", New TValue(Me._Cols.SucursalAnula))
                    .SetValue("Caja_Id_Anula", New TValue(Me._Cols.CajaAnula))
                    .SetValue("Cierre_Id_Anula", New TValue(Me._Cols.CierreAnula))
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                    .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_ID))
                    .Where(New TField("Recibo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero))
                    .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                    .Where(New TField("Recibo_Clase"), OperadoresFiltros.Igual, New TValue(1))
                    If .Execute Then

                        ' Runs only after the header update has succeeded. Its filter has no
                        ' Recibo_Clase condition, so every CxC_Recibo_ServExterno row with this
                        ' company, branch, register, receipt and Tipo_Id 3 is updated.
                        Dim vUpdateCxC = New TUpdate(Me._Transaccion.Conexion)

                        With vUpdateCxC
                            .Table = "CxC_Recibo_ServExterno"
                            .SetValue("pTipoMensaje", New TValue(0))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                            .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                            .Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_ID))
                            .Where(New TField("Recibo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero))
                            .Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))

                            If .Execute Then

                                ' By this point both updates above have already executed. A False
                                ' result here does not undo them inside this method.
                                If TicketColaAcumulado_ReciboCxC(pEstado) Then
                                    Return True
                                Else
                                    ' On this path this method has not set _MsgError itself, so
                                    ' the message logged is whatever value _MsgError holds after
                                    ' the ticket routine returns.
                                    Save_Msg(Me, _MsgError, "TicketColaAcumulado_ReciboCxC")
                                    Return False
                                End If
                            Else
                                _MsgError = vUpdateCxC.MSG_Error
                                Save_Msg(Me, vUpdateCxC.MSG_Error, "UpdateEstadoReciboServExterno")
                                Return False
                            End If
                        End With

                    Else
                        _MsgError = vUpdate.MSG_Error
                        Save_Msg(Me, vUpdate.MSG_Error, "UpdateEstadoReciboServExterno")
                        Return False
                    End If
                End With

            Else
                ' This is thrown inside the Try, so the Catch below handles it. The caller gets
                ' False with this text in _MsgError and no exception.
                Throw New Exception("El Recibo ya fue Anulado.")
            End If


        Catch ex As Exception
            Save_Msg(Me, ex.Message, "UpdateEstadoReciboServExterno")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Searches register receipts together with their external-service reference, amount,
    ''' authorizer and service, the customer name and the service type name. Param.TipoFiltro
    ''' chooses between an exact receipt number and a date range. All tables are joined through
    ''' equality conditions.
    ''' </summary>
    Function CxCReciboList_Busqueda(ByVal Param As ParamFilter) As Boolean

        Try

            Dim Q As New TQuery(Me._Transaccion.Conexion)
            With Q
                .Selected(New TField("CR", "Recibo_Id", "Documento"))
                .Selected(New TField("CR", "Cliente_Id", "Cliente"))
                .Selected(New TField("C", "Cliente_Nombre", "Nombre"))
                .Selected(New TField("SETi", "Tipo_Nombre", "Tipo"))
                .Selected(New TField("CRS", "pReferencia", "Num_Identificador"))
                .Selected(New TField("CRS", "pMonto", "Monto"))
                .Selected(New TField("CRS", "Autorizador_Id", "Autorizador"))
                .Selected(New TField("CRS", "Servicio_Id", "Servicio"))
                .From(New TFrom("CxC_Recibo", "CR", True))
                .From(New TFrom("CxC_Recibo_ServExterno", "CRS", True))
                .From(New TFrom("Servicio_Externo", "SE", True))
                .From(New TFrom("Servicio_Externo_Tipo", "SETi", True))
                .From(New TFrom("Cliente", "C", True))
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("CR", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(TTipoRecibo.CuentasXCobrar))
                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("CR", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
                ' Example: with FechaHasta at midnight on day D, the upper bound becomes midnight
                ' on D+1, so a receipt stamped 18:30 on day D is still included. If FechaHasta has
                ' a time part, the cut-off moves by that same amount.
                If Param.TipoFiltro = TParam.Codigo Then
                    .Where(New TField("CR", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                Else
                    .Where(New TField("CR", "Recibo_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    .Where(New TField("CR", "Recibo_Fecha"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))
                End If
                ' These conditions act as inner joins. A receipt is left out when it has no
                ' matching ServExterno row, Servicio_Externo row, type row or customer row. A
                ' receipt with several ServExterno rows appears once for each of them.
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TField("CRS", "Emp_Id"))
                .Where(New TField("CR", "Suc_Id"), OperadoresFiltros.Igual, New TField("CRS", "Suc_Id"))
                .Where(New TField("CR", "Caja_Id"), OperadoresFiltros.Igual, New TField("CRS", "Caja_Id"))
                .Where(New TField("CR", "Recibo_Id"), OperadoresFiltros.Igual, New TField("CRS", "Recibo_Id"))
                .Where(New TField("CR", "Tipo_Id"), OperadoresFiltros.Igual, New TField("CRS", "Tipo_Id"))
                .Where(New TField("CRS", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
                .Where(New TField("CRS", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("SE", "Autorizador_Id"))
                .Where(New TField("CRS", "Servicio_Id"), OperadoresFiltros.Igual, New TField("SE", "Servicio_Id"))
                .Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("SETi", "Emp_Id"))
                .Where(New TField("SE", "Servicio_Tipo"), OperadoresFiltros.Igual, New TField("SETi", "Tipo_Id"))
                .Where(New TField("CR", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("CR", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Clear() is called before the query result is added as a table of _Data.
                        Me._Eof = False
                        Clear()
                        Me._Data.Tables.Add(.Data)
                        Return True
                    Else
                        ' In the empty case _Eof becomes True and _Cols.Initialize() resets the
                        ' key values, so they must be set again before any key-based method is
                        ' called. This branch does not call Clear(), so _Data keeps whatever it
                        ' held before.
                        Me._Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        Return False
                    End If
                Else
                    ' An Open failure is logged and returned as False. It is not thrown.
                    Save_Msg(Me, .MSG_Error, "CxCReciboList_Busqueda")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "CxCReciboList_Busqueda")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the header of the receipt identified by _Cols: its number, closing id, state and the
    ''' three payment-form columns. Tipo_Id is fixed at 3 and Recibo_Clase at 1. Unlike the two
    ''' other lookups it never changes _Eof.
    ''' </summary>
    Function CxCRecibo_ListKey() As Boolean

        Try

            Dim Q As New TQuery(Me._Transaccion.Conexion)
            With Q

                .Selected(New TField("A", "Recibo_Id"))
                .Selected(New TField("A", "Cierre_Id"))
                .Selected(New TField("A", "Recibo_Estado"))
                .Selected(New TField("A", "Recibo_FP_Efectivo"))
                .Selected(New TField("A", "Recibo_FP_Tarjeta"))
                .Selected(New TField("A", "Recibo_FP_Cheque"))

                .From(New TFrom("CxC_Recibo", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_ID))
                .Where(New TField("A", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                .Where(New TField("A", "Recibo_Clase"), OperadoresFiltros.Igual, New TValue(1))

                If .Open Then
                    If .RowCount > 0 Then

                        Clear()
                        Me._Data.Tables.Add(.Data)

                        Return True
                    Else
                        _MsgError = "No hay datos"
                        ' When no row is found, the _Cols keys are reset, just as in the search
                        ' above.
                        _Cols.Initialize()

                        Return False
                    End If
                Else

                    ' Throwing here sends the Open error to the Catch, which logs it, stores it
                    ' and returns False, the same result the search above produces without
                    ' throwing.
                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "CxCRecibo_ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the approved external-service rows linked to a receipt. It matches _Cols.Numero
    ''' against Recibo_Servicio_Externo, not Recibo_Id, so the rows returned belong to whichever
    ''' receipts point to that number. The result can have several rows.
    ''' </summary>
    Function CxCRecibo_ServExterno_ListKey() As Boolean

        Try

            Dim Q As New TQuery(Me._Transaccion.Conexion)
            With Q
                .Selected(New TField("A", "Recibo_Id", "Recibo_Id"))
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
                .Selected(New TField("A", "Recibo_Servicio_Externo", "Servicio_Externo"))
                .Selected(New TField("A", "Recibo_Moneda_Tipo_Cambio", "Moneda_Tipo_Cambio"))
                .From(New TFrom("CxC_Recibo_ServExterno", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Empresa))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Sucursal))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_ID))
                .Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(3))
                .Where(New TField("A", "Recibo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(Me._Cols.Numero))
                ' Only rows whose service state is "AP" are returned. If every linked row is in
                ' another state, the result counts as "No hay datos".
                .Where(New TField("A", "Servicio_Recibo_Estado"), OperadoresFiltros.Igual, New TValue("AP"))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        Clear()
                        Me._Data.Tables.Add(.Data)

                        Return True

                    Else
                        ' _Eof becomes True in this branch, and only here and in the search above
                        ' do callers get the end-of-data flag set.
                        Me._Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        Return False
                    End If
                Else

                    Throw New Exception(.MSG_Error)
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "CxCRecibo_ServExterno_ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
