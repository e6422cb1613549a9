' Reads and updates cash-register closure rows in Caja_Cierre, each found by the Emp_id, Suc_id,
' Caja_id and Cierre_id keys held in _Cols, so callers must fill those keys first. One method
' lists the open and held closures of a branch with their billed, withdrawn and pending totals and
' flags those that need a withdrawal; the others check a closure's status, add returns and
' withdrawals, or close an operation. No method lets an exception escape: failures go to Save_Msg,
' leave their text in _MsgError and return False. The two closing methods run their steps inside
' _Transaccion and roll back on the first failed step.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.CuentasXCobrar
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES

Partial Public Class TOperacionCaja
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True only when the closure row exists and its status is CLOSE or HOLD. A missing row
    ''' gives False, and so does a failed query, which is thrown and then caught; only _MsgError
    ''' tells the two apart.
    ''' </summary>
    Public Function Exists_EstadoClose() As Boolean
        Try
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Cierre_Estado"))
            lQuery.From(New TFrom("Caja_Cierre", "A", False))

            lQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            lQuery.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            lQuery.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            lQuery.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    ' Or evaluates both comparisons; any other status, such as OPEN, yields False.
                    Return lQuery.Data.Rows(0)("Cierre_Estado") = "CLOSE" Or lQuery.Data.Rows(0)("Cierre_Estado") = "HOLD"
                End If
            Else
                Throw New Exception(lQuery.MSG_Error)
            End If
            Return False
        Catch ex As Exception
            Save_Msg(ex.Message, "Exists_EstadoClose")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the closure's Usuario_id and, when a row exists, updates it in place. The user is only
    ''' replaced when the stored value is 1, while Cierre_Retiro_Monto_Apertura is always
    ''' overwritten from _Cols. If no row matches, nothing is written and the method still returns
    ''' True.
    ''' </summary>
    Public Function Verificar_usuario() As Boolean
        Try
            Dim lQuery As New TQuery(_Transaccion.Conexion)
            lQuery.Selected(New TField("A", "Usuario_id"))
            lQuery.From(New TFrom("Caja_Cierre", "A", True))
            lQuery.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            lQuery.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            lQuery.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            lQuery.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            If lQuery.Open Then
                If lQuery.RowCount > 0 Then
                    Dim lUpdate As New TUpdate(_Transaccion.Conexion)
                    lUpdate.Table = "Caja_Cierre"
                    ' Example: stored Usuario_id 1 is replaced by _Cols.Usuario_id; stored 5 is
                    ' kept and only the opening withdrawal amount changes.
                    If lQuery.Data.Rows(0)("Usuario_id") = 1 Then
                        lUpdate.SetValue("Usuario_id", New TValue(_Cols.Usuario_id))
                    End If
                    lUpdate.SetValue("Cierre_Retiro_Monto_Apertura", New TValue(_Cols.Cierre_Retiro_Monto_Apertura))
                    lUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    lUpdate.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                    lUpdate.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                    lUpdate.Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                    If Not lUpdate.Execute Then
                        _MsgError = lUpdate.MSG_Error
                        Return False
                    End If
                End If
            Else
                Save_Msg(lQuery.MSG_Error, "Verificar_usuario")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the OPEN and HOLD closures of Param.Empresa and Param.Sucursal, joined to the user and
    ''' register tables, into _Data.Tables(0). Each row then gets its Retirar flag from its
    ''' register's accumulated-amount limit, loaded through TCaja. Returns False with _MsgError set
    ''' if the query or any per-row step fails.
    ''' </summary>
    Public Function ListOpenHold(ByVal Param As ParamFilter) As Boolean
        Try
            Dim monto_max_tolerancia As Double = 0
            Dim lCaja As TCaja
            Dim lQuery As New TQuery(_Transaccion.Conexion)

            ' The Caja column has the form "Caja_Id - Caja_Nombre"; the loop below recovers the id
            ' by cutting at the first hyphen, so this format and the loop must change together.
            Dim concatCaja As New TConcat(New TConvertToString(New TField("A", "Caja_Id")), New TField("C", "Caja_Nombre"), "Caja", " - ")
            lQuery.Selected(New TDateTOString(New TField("A", "Cierre_Fecha_Apertura"), FormatoFechas.ddmmyyyy, "Fecha"))
            Dim concatUsuario As New TConcat(New TConvertToString(New TField("A", "Usuario_Id")), New TField("B", "Usuario_Nombre"), "Usuario", " - ")
            ' Facturado is the sum of the five payment-form columns (cash, card, cheque, coupon,
            ' credit note); Monedero is not part of this sum or of Retirado.
            Dim opfp1 As New TExpOperation(New TField("A", "Cierre_FP_Efectivo"), OperacionExp.Suma, New TField("A", "Cierre_FP_Tarjeta"))
            Dim opfp2 As New TExpOperation(opfp1, OperacionExp.Suma, New TField("A", "Cierre_FP_Cheque"))
            Dim opfp3 As New TExpOperation(opfp2, OperacionExp.Suma, New TField("A", "Cierre_FP_Cupon"))
            Dim opfp As New TExpOperation(opfp3, OperacionExp.Suma, New TField("A", "Cierre_FP_NotaCredito"), "Facturado")
            Dim opret1 As New TExpOperation(New TField("A", "Cierre_Ret_Efectivo"), OperacionExp.Suma, New TField("A", "Cierre_Ret_Tarjeta"))
            Dim opret2 As New TExpOperation(opret1, OperacionExp.Suma, New TField("A", "Cierre_Ret_Cheque"))
            Dim opret3 As New TExpOperation(opret2, OperacionExp.Suma, New TField("A", "Cierre_Ret_Cupon"))
            Dim opret As New TExpOperation(opret3, OperacionExp.Suma, New TField("A", "Cierre_Ret_NotaCredito"), "Retirado")
            ' Pendiente = Facturado - Retirado; e.g. 1000 billed and 600 withdrawn gives 400 still
            ' in the register.
            Dim oppendi As New TExpOperation(opfp, OperacionExp.Resta, opret, "Pendiente")
            lQuery.Selected(New TField("A", "Operacion_Id", "Operacion_Id"))
            lQuery.Selected(New TField("A", "Cierre_id", "Cierre_id"))
            lQuery.Selected(New TField("A", "Cierre_Monto_Apertura_Efect", "Monto_Apertura"))
            lQuery.Selected(concatCaja)
            lQuery.Selected(concatUsuario)
            lQuery.Selected(opfp)
            lQuery.Selected(opret)
            lQuery.Selected(oppendi)
            ' Retirar starts as a constant False column. It is made writable after loading so the
            ' loop can set it per row.
            lQuery.Selected(New TValue(False, "Retirar"))
            lQuery.Selected(New TField("A", "Cierre_Estado", "Estado"))
            lQuery.From(New TFrom("Caja_Cierre", "A", True))
            lQuery.From(New TFrom("Seg_Usuario", "B", True))
            lQuery.From(New TFrom("Caja", "C", True))

            lQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            lQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            lQuery.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            lQuery.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Usuario_Id"))
            lQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            lQuery.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            lQuery.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            ' These two OR conditions limit the list to closures whose status is OPEN or HOLD.
            lQuery.WhereOR(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("OPEN"))
            lQuery.WhereOR(New TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("HOLD"))
            If lQuery.Open Then
                _Eof = lQuery.RowCount <= 0
                Clear()
                ' The query's DataTable is added to _Data as its first table.
                _Data.Tables.Add(lQuery.Data)
                _Data.Tables(0).Columns("Retirar").ReadOnly = False
                For Each lRow As DataRow In _Data.Tables(0).Rows
                    lCaja = New TCaja(_Transaccion.Conexion)
                    lCaja.Col.Emp_Id = Param.Empresa
                    lCaja.Col.Suc_Id = Param.Sucursal
                    ' Example: "12 - Caja Norte" gives the substring "12 ", which trims to 12. A
                    ' value with no hyphen makes Substring throw, and the whole list then returns
                    ' False.
                    lCaja.Col.Caja_Id = CInt(lRow("Caja").ToString.Substring(0, lRow("Caja").ToString.IndexOf("-")).Trim())
                    ' If the register cannot be loaded, the limit is 0, so any positive
                    ' opening-plus-pending amount is flagged.
                    If lCaja.ListKey Then
                        monto_max_tolerancia = lCaja.Col.Monto_Maximo_Acumulado
                    Else
                        monto_max_tolerancia = 0
                    End If
                    ' Example: opening 500 plus pending 400 is 900, which exceeds a limit of 800,
                    ' so Retirar becomes True. A total equal to the limit is not flagged.
                    If lRow("Monto_Apertura") + lRow("Pendiente") > monto_max_tolerancia Then
                        lRow("Retirar") = True
                    End If
                Next
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(lQuery.MSG_Error, "List")
                _MsgError = lQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds _Cols.Devoluciones to the stored Cierre_Devoluciones instead of overwriting it. For
    ''' example, 50 stored plus 20 becomes 70, and calling twice with the same value adds it twice.
    ''' </summary>
    Public Function Modify_Devoluciones() As Boolean
        Try
            Dim lUpdate As New TUpdate(_Transaccion.Conexion)
            lUpdate.Table = "Caja_Cierre"
            lUpdate.SetValue("Cierre_Devoluciones", New TExpOperation(New TField("Cierre_Devoluciones"), OperacionExp.Suma, New TValue(_Cols.Devoluciones)))

            lUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            lUpdate.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            lUpdate.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            lUpdate.Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            If lUpdate.Execute Then
                Return True
            Else
                Save_Msg(lUpdate.MSG_Error, "Modify")
                _MsgError = lUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accumulates the six withdrawal columns by adding the _Cols amounts to the stored values.
    ''' Cierre_Retiro keeps the larger of the stored and new values, and
    ''' Cierre_Retiro_Monto_Apertura is set only while its stored value is not positive.
    ''' </summary>
    Public Function Modify_Montos_Retirados() As Boolean
        Try
            Dim lUpdate As New TUpdate(_Transaccion.Conexion)
            lUpdate.Table = "Caja_Cierre"
            lUpdate.SetValue("Cierre_Ret_Efectivo", New TExpOperation(New TField("Cierre_Ret_Efectivo"), OperacionExp.Suma, New TValue(_Cols.Ret_Efectivo)))
            lUpdate.SetValue("Cierre_Ret_Tarjeta", New TExpOperation(New TField("Cierre_Ret_Tarjeta"), OperacionExp.Suma, New TValue(_Cols.Ret_Tarjeta)))
            lUpdate.SetValue("Cierre_Ret_Cheque", New TExpOperation(New TField("Cierre_Ret_Cheque"), OperacionExp.Suma, New TValue(_Cols.Ret_Cheque)))
            lUpdate.SetValue("Cierre_Ret_Cupon", New TExpOperation(New TField("Cierre_Ret_Cupon"), OperacionExp.Suma, New TValue(_Cols.Ret_Cupon)))
            lUpdate.SetValue("Cierre_Ret_Monedero", New TExpOperation(New TField("Cierre_Ret_Monedero"), OperacionExp.Suma, New TValue(_Cols.Ret_Monedero)))
            lUpdate.SetValue("Cierre_Ret_NotaCredito", New TExpOperation(New TField("Cierre_Ret_NotaCredito"), OperacionExp.Suma, New TValue(_Cols.Ret_NotaCredito)))
            ' The CASE expression is built as SQL text. For example, stored 3 with _Cols.Retiro 5
            ' becomes 5, while stored 7 stays 7.
            lUpdate.SetValue("Cierre_Retiro", New TField("", "Case when " & _Cols.Retiro.ToString & " > Cierre_Retiro then " & _Cols.Retiro.ToString & " Else Cierre_Retiro End"))
            ' InvariantCulture writes the amount with a decimal point (e.g. 150.5) whatever the
            ' machine's locale, since it goes straight into SQL text. A stored amount above 0 is
            ' never replaced.
            lUpdate.SetValue("Cierre_Retiro_Monto_Apertura", New TField("", "Case when Cierre_Retiro_Monto_Apertura > 0 then Cierre_Retiro_Monto_Apertura else " & _Cols.Cierre_Retiro_Monto_Apertura.ToString(System.Globalization.CultureInfo.InvariantCulture) & " End"))
            lUpdate.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            lUpdate.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            lUpdate.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            lUpdate.Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            If lUpdate.Execute Then
                Return True
            Else
                Save_Msg(lUpdate.MSG_Error, "Modify_Montos_Retirados")
                _MsgError = lUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the operation in a fixed order inside one transaction: insert the log row if it is
    ''' missing, update the detail, close the register at the current time, then commit. Each
    ''' helper's False becomes an exception carrying _MsgError, so every failure reaches the single
    ''' rollback.
    ''' </summary>
    Public Function CerrarOperacion() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not ExistsCaja_Cierre_Bitacora() Then
                If Not InsertCaja_Cierre_Bitacora() Then Throw New Exception(_MsgError)
            End If
            If Not Actualizar_Detalle() Then Throw New Exception(_MsgError)
            If Not CerrarCaja(Now) Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            ' This runs after the rollback, outside the transaction, and its result is not
            ' checked; the method returns False either way.
            Eliminar_Cierre_Faltante()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the company parameters before opening the transaction, so a failed load returns False
    ''' with nothing to roll back. When the company charges register shortages, it replaces the
    ''' closure's shortage record before running the same closing sequence as CerrarOperacion.
    ''' </summary>
    Public Function CerrarOperacion_Faltante(ByVal pFaltante As Double, ByVal pFaltante_Permitido As Double) As Boolean
        Try
            Dim lRegParamEmpresa As TRegParamEmpresa = Nothing
            Dim lParam_Empresa = New TParametrosEmpresa(_Transaccion.Conexion)
            If lParam_Empresa.Load(_Cols.Emp_id) Then
                lRegParamEmpresa = lParam_Empresa.Param
            Else
                _MsgError = "No se pudieron cargar los parámetros de la empresa"
                Save_Msg(_MsgError, "CerrarOperacion_Faltante")
                Return False
            End If
            _Transaccion.BeginTransaction()
            If lRegParamEmpresa.Se_Cobran_Faltantes_Caja Then
                ' Inflow counts all six payment forms plus the opening cash; outflow counts the
                ' six withdrawal forms. Example: 1200 in payments plus 300 opening is 1500, and
                ' withdrawals of 1400 leave a difference of 100.
                Dim lMonto_Flujo_Entrada As Double = _Cols.FP_Efectivo + _Cols.FP_Tarjeta + _Cols.FP_Cheque + _Cols.FP_Cupon + _Cols.FP_NotaCredito + _Cols.FP_Monedero + _Cols.Monto_Apertura_Efect
                Dim lMonto_Flujo_Salida As Double = _Cols.Ret_Efectivo + _Cols.Ret_Tarjeta + _Cols.Ret_Cheque + _Cols.Ret_Cupon + _Cols.Ret_NotaCredito + _Cols.Ret_Monedero
                Dim lMonto_Diferencia As Double = lMonto_Flujo_Entrada - lMonto_Flujo_Salida
                ' Only a positive difference stores a shortage; zero or negative stores none.
                If lMonto_Diferencia > 0 Then ' flujo de entrada de diero es mayor que la salida

                    If lRegParamEmpresa.Se_Cobran_Faltantes_Caja Then ' se cobran faltantes
                        ' The existing shortage is deleted first and the new amount is then stored
                        ' together with the company's maximum tolerated shortage. Either failure
                        ' aborts the close.
                        If Not Borra_Faltante_Existente() Then Throw New Exception(_MsgError)
                        If Not Almacenar_Cierre_Faltante(lMonto_Diferencia, lRegParamEmpresa.Monto_Maximo_Tolerado_Faltante_Caja) Then Throw New Exception(_MsgError)
                    End If
                ElseIf lMonto_Diferencia < 0 Then ' flujo de salida es mayor que ele de entrada 

                End If
            End If
            ' From here the steps match CerrarOperacion: log row, detail update, register close,
            ' commit.
            If Not ExistsCaja_Cierre_Bitacora() Then
                If Not InsertCaja_Cierre_Bitacora() Then Throw New Exception(_MsgError)
            End If
            If Not Actualizar_Detalle() Then Throw New Exception(_MsgError)
            If Not CerrarCaja(Now) Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Here the rollback comes before logging, and Eliminar_Cierre_Faltante is not called
            ' on failure.
            _Transaccion.RollBack()
            Save_Msg(ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
