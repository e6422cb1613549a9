' Stamps and reads dispatch headers in Inv_Despacho_Encabezado through the current transaction's
' connection. The update methods return an empty string on success, or the data layer's error text
' or an exception message on failure. Imprimir and the ListKey_Auditoria variants return a
' Boolean, set _MsgError on failure, and put their results into _Data after calling Clear. The key
' filters come from _Cols (Emp_Id, Suc_Id, CEDI_Id, Pedido_Id and, in some methods, SubPedido_Id),
' so those values must be set before any call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Facturacion
Imports System.ServiceModel
Partial Public Class TDespacho
    Inherits TManagerTable

    ''' <summary>
    ''' Stamps the audit user and the local clock time on every header whose Consecutivo is in
    ''' pConsecutivos. The result is "" on success, Query.MSG_Error when Execute reports failure, or
    ''' the exception message when something throws.
    ''' </summary>
    Public Function Actualizar_Usuario_Auditoria(ByVal pUsuario_Id As Integer, ByVal pConsecutivos As String) As String
        Dim msg As String = ""
        Try

            Dim Query As New TUpdate(_Transaccion.Conexion)
            Query.Table = "Inv_Despacho_Encabezado"
            Query.SetValue("Desp_Usuario_Auditoria", New TValue(pUsuario_Id))
            Query.SetValue("Desp_Fecha_Auditoria", New TValue(Now))
            ' Consecutivo membership is the only filter. pConsecutivos goes to TConjunto
            ' unchanged, so its format must be what TConjunto expects for an IN list.
            Query.Where(New TField("Consecutivo"), OperadoresFiltros.En, New TConjunto(pConsecutivos))
            If Not Query.Execute Then
                Return Query.MSG_Error
            End If
        Catch ex As Exception
            msg = ex.Message
        End Try

        Return msg
    End Function


    ''' <summary>
    ''' Does the same as Actualizar_Usuario_Auditoria but writes the count user and count date
    ''' columns. It uses the same Consecutivo list filter and the same empty-string-on-success
    ''' result.
    ''' </summary>
    Public Function Actualizar_Usuario_Conteo(ByVal pUsuario_Id As Integer, ByVal pConsecutivos As String) As String
        Dim msg As String = ""
        Try

            Dim Query As New TUpdate(_Transaccion.Conexion)
            Query.Table = "Inv_Despacho_Encabezado"
            Query.SetValue("Desp_Usuario_Conteo", New TValue(pUsuario_Id))
            Query.SetValue("Desp_Fecha_Conteo", New TValue(Now))
            Query.Where(New TField("Consecutivo"), OperadoresFiltros.En, New TConjunto(pConsecutivos))
            If Not Query.Execute Then
                Return Query.MSG_Error
            End If
        Catch ex As Exception
            msg = ex.Message
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Writes _Cols.Comentario and also sets Desp_Facturado to True in the same statement. The
    ''' filter stops at Pedido_Id with no SubPedido_Id, so every subpedido row of the order is
    ''' updated. For example, subpedidos 1 and 2 of one order both receive the comment and the
    ''' invoiced flag.
    ''' </summary>
    Public Function ActualizarComentario() As String
        Dim msg As String = ""
        Try

            Dim Query As New TUpdate(_Transaccion.Conexion)
            Query.Table = "Inv_Despacho_Encabezado"
            Query.SetValue("Desp_Comentario", New TValue(_Cols.Comentario))
            ' The invoiced flag is set on every call, even when the comment itself is unchanged.
            Query.SetValue("Desp_Facturado", New TValue(True))

            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Query.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

            If Not Query.Execute Then
                Return Query.MSG_Error
            End If
        Catch ex As Exception
            msg = ex.Message
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Marks a dispatch as printed and records the local time. Unlike ActualizarComentario, the
    ''' filter includes SubPedido_Id, so only that one subpedido's header is affected.
    ''' </summary>
    Public Function ActualizarBanderaImpresion() As String
        Dim msg As String = ""
        Try

            Dim Query As New TUpdate(_Transaccion.Conexion)
            Query.Table = "Inv_Despacho_Encabezado"
            Query.SetValue("Desp_Impreso", New TValue(True))
            Query.SetValue("Desp_Impreso_Fecha", New TValue(Now))

            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Query.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Query.Where(New TField("SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            If Not Query.Execute Then
                Return Query.MSG_Error
            End If
        Catch ex As Exception
            msg = ex.Message
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Runs INV_Despacho_IMP and, on success, adds its result rows to _Data as table "Despacho" and
    ''' returns True. On failure it logs the error, stores it in _MsgError and returns False.
    ''' </summary>
    Public Function Imprimir() As Boolean
        Dim result As Boolean = False
        Dim sp As TStoreProcedure

        Try

            sp = New TStoreProcedure(_Transaccion.Conexion)

            sp.ResultData = True
            sp.SpName = "INV_Despacho_IMP"
            ' Parameters are positional, so their order (Emp, CEDI, Suc, Pedido, SubPedido) must
            ' match the procedure's signature. Note that CEDI comes before Suc here, which differs
            ' from the filter order used elsewhere in this class.
            sp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.CEDI_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Pedido_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.SubPedido_Id), TTipoParamSP.Input)

            If Not sp.Execute Then
                Metodos.Save_Msg(Me, sp.MSG_Error, "Imprimir")
                _MsgError = sp.MSG_Error
                result = False
                ' Exit Try skips Clear and the table add and goes straight to Return result. A
                ' failed call therefore leaves whatever _Data already held.
                Exit Try
            End If

            ' Clear runs only after the procedure succeeds, before the new table is added.
            Clear()
            sp.Data.TableName = "Despacho"
            _Data.Tables.Add(sp.Data)
            result = True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Loads the header joined to Sucursal for the five _Cols keys, then the line detail, then the
    ''' lot detail. Every failure is raised as an exception so that one catch block logs it, sets
    ''' _MsgError and returns False. True is returned only when all three steps succeed.
    ''' </summary>
    Public Function ListKey_Auditoria() As Boolean
        Dim Query As TQuery
        Dim result As Boolean

        Try
            Query = New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("B", "Suc_Id"))
            ' Builds the Sucursal column from Suc_Id and Suc_Nombre joined by " - ". For example,
            ' branch 3 named Centro gives "3 - Centro".
            Query.Selected(New TConcat("B", "Suc_Id", "B", "Suc_Nombre", "Sucursal", " - "))
            ' Returns the preparation date as a day-month-year string named Fecha instead of a
            ' date value.
            Query.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.ddMMYYYY, "Fecha"))
            Query.Selected(New TField("A", "Desp_Comentario", "Comentario"))
            Query.Selected(New TField("A", "Desp_Estado", "Estado"))
            Query.Selected(New TField("A", "Desp_Original_Lineas", "Lineas"))
            Query.Selected(New TField("A", "Desp_Transporte", "Transporte"))
            Query.Selected(New TField("A", "Desp_Transporte_Fecha", "Fecha_Transporte"))
            Query.Selected(New TField("A", "Bodega_CEDI"))
            Query.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Query.From(New TFrom("Sucursal", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Query.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            ' These two conditions join each header to its branch on both company and branch, so a
            ' Suc_Id shared by two companies cannot match the wrong branch.
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            If Not Query.Open Then
                Throw New Exception(Query.MSG_Error)
            End If

            Clear()
            Query.Data.TableName = "Encabezado"
            _Data.Tables.Add(Query.Data)

            ' The Encabezado table is added before this check, so a dispatch that is not found
            ' still leaves an empty Encabezado table in _Data when False is returned.
            If Query.RowCount = 0 Then
                Throw New Exception("El Despacho no fue encontrado")
            End If

            ' Passes the first row's Estado to the detail loader. A null Estado makes CStr throw,
            ' which ends in the catch and returns False.
            If Not Obtener_Detalle_Despacho(CStr(_Data.Tables("Encabezado").Rows(0)("Estado"))) Then
                ' The thrown message appends whatever _MsgError holds at that point to the fixed
                ' prefix.
                Throw New Exception("Problemas al obtener el detalle del despacho. " & _MsgError)
            End If

            ' Lots are loaded only after the line detail has succeeded.
            If Not Obtener_Detalle_Despacho_Lotes() Then
                Throw New Exception("Problemas al obtener el detalle de los lotes del despacho. " & _MsgError)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            result = False
        End Try

        ' result is assigned only in the catch block; the success path returns True directly.
        Return result
    End Function

    ''' <summary>
    ''' Does the same header load as ListKey_Auditoria but without Bodega_CEDI, and it returns the
    ''' result of Obtener_Detalle_Despacho_PickingWeb with no lot step. An open failure is handled
    ''' inline rather than by throwing.
    ''' </summary>
    Public Function ListKey_Auditoria_PickingWeb() As Boolean
        Dim Query As TQuery

        Try
            Query = New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("B", "Suc_Id"))
            Query.Selected(New TConcat("B", "Suc_Id", "B", "Suc_Nombre", "Sucursal", " - "))
            Query.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.ddMMYYYY, "Fecha"))
            Query.Selected(New TField("A", "Desp_Comentario", "Comentario"))
            Query.Selected(New TField("A", "Desp_Estado", "Estado"))
            Query.Selected(New TField("A", "Desp_Original_Lineas", "Lineas"))
            Query.Selected(New TField("A", "Desp_Transporte", "Transporte"))
            Query.Selected(New TField("A", "Desp_Transporte_Fecha", "Fecha_Transporte"))
            Query.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Query.From(New TFrom("Sucursal", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Query.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            If Query.Open Then
                Clear()
                Query.Data.TableName = "Encabezado"
                _Data.Tables.Add(Query.Data)

                If Query.RowCount <= 0 Then
                    ' When no header row is found, Exit Try goes to the final Return False without
                    ' setting _MsgError, so the caller gets False but no new message.
                    Exit Try
                End If

                ' The method's result is whatever the picking-web detail loader returns for the
                ' first row's Estado.
                Return Obtener_Detalle_Despacho_PickingWeb(CStr(_Data.Tables("Encabezado").Rows(0)("Estado")))

            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey_Auditoria_PickingWeb")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Does the same as the PickingWeb variant but also selects Bodega_CEDI and delegates to
    ''' Obtener_Detalle_Despacho_HandHeld. A header that is not found again returns False with
    ''' _MsgError unchanged.
    ''' </summary>
    Public Function ListKey_Auditoria_HandHeld() As Boolean
        Dim Query As TQuery

        Try
            Query = New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("B", "Suc_Id"))
            Query.Selected(New TConcat("B", "Suc_Id", "B", "Suc_Nombre", "Sucursal", " - "))
            Query.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Prepara"), FormatoFechas.ddMMYYYY, "Fecha"))
            Query.Selected(New TField("A", "Desp_Comentario", "Comentario"))
            Query.Selected(New TField("A", "Desp_Estado", "Estado"))
            Query.Selected(New TField("A", "Desp_Original_Lineas", "Lineas"))
            Query.Selected(New TField("A", "Desp_Transporte", "Transporte"))
            Query.Selected(New TField("A", "Desp_Transporte_Fecha", "Fecha_Transporte"))
            Query.Selected(New TField("A", "Bodega_CEDI"))
            Query.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Query.From(New TFrom("Sucursal", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Query.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            If Query.Open Then
                Clear()
                Query.Data.TableName = "Encabezado"
                _Data.Tables.Add(Query.Data)

                If Query.RowCount <= 0 Then
                    Exit Try
                End If

                Return Obtener_Detalle_Despacho_HandHeld(CStr(_Data.Tables("Encabezado").Rows(0)("Estado")))

            Else
                ' Query errors from this method are logged under the name "ListKey_Auditoria".
                Save_Msg(Me, Query.MSG_Error, "ListKey_Auditoria")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
        ' This line is reached only through Exit Try, when the header query returns no rows.
        Return False
    End Function

End Class
