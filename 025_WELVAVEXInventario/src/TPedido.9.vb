' Private helpers for one order record, which is keyed by company, branch and order id. They
' delete the order's detail rows, read its transport flag, and load its detail lines with article
' data into the _Data dataset. They also check the header state before a caller goes on, map an
' equivalent article to its main article id, load company and exchange-rate data, and update
' header state columns. Each database call runs on _Transaccion.Conexion, and all but the
' preparation update take their keys from _Cols. Most failures are logged with Save_Msg and stored
' in _MsgError, and the method returns False or an empty string instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES

Partial Public Class TPedido
    Inherits TManagerTable

#Region "Propiedades"

#End Region

#Region "Funciones y Sub Generadas"

#Region "RemoverDetalle"
    ''' <summary>
    ''' Deletes every Pedido_Detalle row matching all three keys in _Cols, so it clears the whole
    ''' order detail in one call. Execute failures and exceptions both leave their text in _MsgError
    ''' and return False.
    ''' </summary>
    Private Function RemoverDetalle() As Boolean
        Try
            Dim _Delete As New TDelete(_Transaccion.Conexion)
            _Delete.Table = "Pedido_Detalle"
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Delete.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

            If _Delete.Execute = True Then
                Return True

            Else
                Save_Msg(Me, _Delete.MSG_Error, "RemoverDetalle")
                _MsgError = _Delete.MSG_Error
                Return False
            End If

        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "Ver_Aplica_Transporte"
    ''' <summary>
    ''' Reads Pedido_Transporte from the order header into _Cols.Transporte, converting it with
    ''' CBool.
    ''' </summary>
    Private Function Ver_Aplica_Transporte() As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Pedido_Transporte"))
            _Query.From(New TFrom("Pedido_Encabezado", "A", True))
            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("A", "Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            If _Query.Open = True Then
                ' Assumes the header row exists. If the query returns no rows, Rows(0) throws, and
                ' the Catch block turns that into False with the exception text in _MsgError.
                _Cols.Transporte = CBool(_Query.Data.Rows(0)("Pedido_Transporte"))
                Return True
            Else
                ' Unlike the exception path, this branch only logs the query error and does not
                ' set _MsgError.
                Save_Msg(Me, _Query.MSG_Error, "Ver_Aplica_Transporte")
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Llenar_Detalle"
    ''' <summary>
    ''' Builds one inner join of Pedido_Detalle (A) and Articulo_Info (B) for the current order. It
    ''' adds the result to _Data as a table named "Detalle", which the rest of the class can then
    ''' read by that name.
    ''' </summary>
    Private Function LlenarDetallePedido() As Boolean

        Try
            Dim _query As New TQuery(_Transaccion.Conexion)
            _query.Selected(New TField("A", "Emp_Id"))
            _query.Selected(New TField("A", "Suc_Id"))
            _query.Selected(New TField("A", "Pedido_Id"))
            _query.Selected(New TField("A", "Detalle_Id"))
            _query.Selected(New TField("A", "Articulo_Id"))
            _query.Selected(New TField("B", "Articulo_Nombre"))
            _query.Selected(New TField("A", "SubPedido_Id"))
            _query.Selected(New TField("A", "Detalle_Transito"))
            _query.Selected(New TField("A", "Detalle_Estado"))
            _query.Selected(New TField("A", "Detalle_Fecha"))
            ' Some columns are returned under other names (Sugerido_Original, Pedidos_Especiales,
            ' Sugerido_Diferencia), so code that reads the "Detalle" table must use these aliases
            ' and not the stored column names.
            _query.Selected(New TField("A", "Detalle_Sugerido", "Sugerido_Original"))
            _query.Selected(New TField("A", "Detalle_Cantidad"))
            _query.Selected(New TField("A", "Detalle_Despachado"))
            _query.Selected(New TField("A", "Detalle_Despachado_Consig"))
            _query.Selected(New TField("A", "Detalle_Despachado_Firme"))
            _query.Selected(New TField("A", "Detalle_Precio_Unitario"))
            _query.Selected(New TField("A", "Detalle_Costo_Bruto"))
            _query.Selected(New TField("A", "Detalle_Descuento"))
            _query.Selected(New TField("A", "Detalle_Impuesto"))
            _query.Selected(New TField("A", "Detalle_Costo_Neto"))
            _query.Selected(New TField("B", "Articulo_Decimales"))
            _query.Selected(New TField("A", "Detalle_Demanda"))
            _query.Selected(New TField("A", "Detalle_Pedido_Esp", "Pedidos_Especiales"))
            _query.Selected(New TField("A", "Detalle_Sugerido_Diferencia", "Sugerido_Diferencia"))
            _query.Selected(New TField("A", "Detalle_Existencia"))
            _query.Selected(New TField("A", "Detalle_Existencia_Cedi"))
            _query.Selected(New TField("A", "Detalle_PromedioVentaDiaria"))
            _query.Selected(New TField("A", "Detalle_Rotacion_EnDias"))
            _query.Selected(New TField("A", "Detalle_Minimo_Existencia"))
            _query.Selected(New TField("A", "Detalle_Maximo_Existencia"))
            _query.Selected(New TField("A", "Detalle_Cantidad_Minima"))
            _query.Selected(New TField("A", "Detalle_Cant_Transito"))
            _query.Selected(New TField("A", "Detalle_Factor_Unitario"))

            ' Both tables are listed in the From clause, and the join conditions are written as
            ' the last two Where filters below.
            _query.From(New TFrom("Articulo_Info", "B", True))
            _query.From(New TFrom("Pedido_Detalle", "A", True))
            _query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _query.Where(New TField("A", "Pedido_id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            ' These two comparisons link fields, not values, so a detail line whose article has no
            ' Articulo_Info row for the same company is left out of the result.
            _query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            _query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))

            If _query.Open = True Then
                _query.Data.TableName = "Detalle"
                ' A DataSet rejects a second table with the same name, so calling this twice on
                ' the same _Data throws. The Catch block then turns that into False, so the
                ' existing "Detalle" table must be removed before a reload.
                _Data.Tables.Add(_query.Data)
                Return True
            Else
                Save_Msg(Me, _query.MSG_Error, "LlenarDetallePedido")
                Return False

            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "Validar"

#Region "Validar_Pedido_Creado"
    ''' <summary>
    ''' Returns an empty string when the order may go ahead, and otherwise the message to show. The
    ''' states AP, PR, RE and AN each block with their own message, and any other state passes. For
    ''' example, state "PR" returns the "en proceso de preparación" text.
    ''' </summary>
    Private Function ValidaEstadoPedido() As String
        Try
            Dim _Estado As String = ""
            If ListPedido(_Estado) = True Then
                If _Estado = "AP" Then
                    Throw New Exception("El Pedido CEDI " & _Cols.Pedido_Id & " ya fue aplicado por otro usuario.")
                ElseIf _Estado = "PR" Then
                    Throw New Exception("El Pedido CEDI " & _Cols.Pedido_Id & " esta en proceso de preparación.")
                ElseIf _Estado = "RE" Then
                    Throw New Exception("El Pedido CEDI " & _Cols.Pedido_Id & " ya fue recibido.")
                ElseIf _Estado = "AN" Then
                    Throw New Exception("El Pedido CEDI " & _Cols.Pedido_Id & " fue anulado por otro usuario.")
                End If
            Else
                Throw New Exception("El Pedido CEDI " & _Cols.Pedido_Id & " fue eliminado por otro usuario.")
            End If
            Return ("")
        Catch ex As Exception
            ' Messages are raised as exceptions only to jump here, so the caller gets the text as
            ' a return value, never an exception.
            Return (ex.Message)
        End Try
    End Function

#End Region

#Region "Validar_Pedido_Creado"
    ''' <summary>
    ''' A looser check than ValidaEstadoPedido: only state AN or a missing header blocks. Orders
    ''' already in AP, PR or RE pass, and the result is an empty string.
    ''' </summary>
    Private Function ValidaEstadoPedido_Anular() As String
        Try
            Dim _Estado As String = ""
            If ListPedido(_Estado) = True Then
                If _Estado = "AN" Then
                    Throw New Exception("El Pedido CEDI " & _Cols.Pedido_Id & " fue anulado por otro usuario.")
                End If
            Else
                Throw New Exception("El Pedido CEDI " & _Cols.Pedido_Id & " fue eliminado por otro usuario.")
            End If
            Return ("")
        Catch ex As Exception
            Return (ex.Message)
        End Try
    End Function

#End Region

#Region "Validar_Existencia_Pedido"
    ''' <summary>
    ''' Reads Pedido_Estado_Interfaz from the header, adding CEDI_Id to the three usual keys. An
    ''' empty string comes back for no matching row, a failed query, or an exception, so a caller
    ''' cannot tell these cases apart by the result alone.
    ''' </summary>
    Private Function ValidaPedido_Estado_Interfaz() As String
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Pedido_Estado_Interfaz"))
            _Query.From(New TFrom("Pedido_Encabezado", "A", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            _Query.Where(New TField("CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            If _Query.Open = True Then
                If _Query.RowCount > 0 Then
                    ' A null value in this column makes CStr throw, and the Catch block then
                    ' returns an empty string and records the message.
                    Return (CStr(_Query.Data.Rows(0).Item("Pedido_Estado_Interfaz")))
                Else
                    Return ("")
                End If
            Else
                Return ("")
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ("")
        End Try
    End Function

#End Region

#End Region

#End Region


#Region "Funciones Propias"

#Region "Determina_Equivalente"
    ''' <summary>
    ''' Maps an equivalent article id back to its main article. With a row Articulo_Id "100",
    ''' Equivalente_Id "200" for the company, passing "200" returns "100". Passing "300" with no
    ''' such row returns "300" unchanged.
    ''' </summary>
    Private Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)


            _Query.Selected(New TField("A", "Articulo_Id"))
            _Query.From(New TFrom("Articulo_Equivalente", "A", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Query.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            If _Query.Open = True Then
                If _Query.RowCount > 0 Then
                    ' If several rows share the same Equivalente_Id, only the first row the query
                    ' returns is used.
                    Return (CStr(_Query.Data.Rows(0).Item("Articulo_Id")))
                Else
                    Return (pArt_id)
                End If
            Else
                _MsgError = _Query.MSG_Error
                ' Query failure and exceptions also fall back to the input id. They record
                ' _MsgError but call no Save_Msg, so the caller keeps going with the unmapped id.
                Return (pArt_id)
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return (pArt_id)
        End Try
    End Function

#End Region

#Region "Cargar_Moneda"

    Private Function Cargar_Moneda() As Boolean

        ' Loads the company parameters. If Load fails, _ParamEmpresa keeps whatever value it held
        ' before this call.
        Dim _Datos As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)

        If _Datos.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = _Datos.Param
        End If

        _Moneda_Tipo_Cambio = New Catalogos.TMonedaCambio(_Transaccion.Conexion)
        ' Uses the current local time and the dollar currency from _ParamEmpresa to ask the
        ' exchange-rate catalog for its differential, which the object keeps in
        ' _Moneda_Tipo_Cambio.
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)

    End Function
#End Region

#Region "ListaPedido"

    ''' <summary>
    ''' Returns True and writes the header's Pedido_Estado into pEstado only when a row matches the
    ''' three _Cols keys. A missing row returns False with pEstado untouched and no message
    ''' recorded.
    ''' </summary>
    Private Function ListPedido(ByRef pEstado As String) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Pedido_Estado"))
            _Query.From(New TFrom("Pedido_Encabezado", "A", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Query.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            If _Query.Open = True Then
                If _Query.RowCount > 0 Then
                    pEstado = CStr(_Query.Data.Rows(0).Item("Pedido_Estado"))
                    Return True
                End If
            Else
                ' A failed query is raised so that the Catch block logs it under "ListPedido" and
                ' sets _MsgError.
                Throw New Exception(_Query.MSG_Error)
            End If
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListPedido")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Modificar_Estado_Interfaz"
    ''' <summary>
    ''' Writes pEstado to Pedido_Estado_Interfaz of the header selected by the _Cols keys. No state
    ''' check is made here, so callers run any needed check (such as ValidaPedido_Estado_Interfaz)
    ''' first.
    ''' </summary>
    Public Function Modificar_Estado_Interfaz(pEstado As String) As Boolean
        Try

            Dim _Update As New TUpdate(_Transaccion.Conexion)
            _Update.Table = "Pedido_Encabezado"
            _Update.SetValue("Pedido_Estado_Interfaz", New TValue(pEstado))
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Update.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

            If _Update.Execute = True Then
                Return True
            Else
                Save_Msg(Me, _Update.MSG_Error, "Modificar_Estado_Interfaz")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "Modificar_Estado_A_Preparado"
    ''' <summary>
    ''' Sets the header to state "PR" with the current local time and the given user as preparer.
    ''' Unlike the other helpers, it takes its keys from its arguments, not from _Cols, so it can
    ''' update an order other than the loaded one.
    ''' </summary>
    Public Function Modificar_Estado_Pedido_Preparado(pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pUsuario_Id As Integer) As Boolean
        Try

            Dim _Update As New TUpdate(_Transaccion.Conexion)
            _Update.Table = "Pedido_Encabezado"
            _Update.SetValue("Pedido_Estado", New TValue("PR"))
            _Update.SetValue("Pedido_Fecha_Prepara", New TValue(Now))
            _Update.SetValue("Pedido_Usuario_Prepara", New TValue(pUsuario_Id))
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            _Update.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(pPedido_Id))

            If _Update.Execute = True Then
                Return True
            Else
                ' The error is logged under the name "Modificar_Estado_Pedido_Int", so searches of
                ' the message log must use that text.
                Save_Msg(Me, _Update.MSG_Error, "Modificar_Estado_Pedido_Int")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function
#End Region

#End Region


End Class
