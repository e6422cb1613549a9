' Manages one cash-register closing row in the Caja_Cierre table through the TManagerTable base,
' with the record in _Cols supplying both the key and the amounts for every operation. Insert
' wraps three steps in one transaction and commits only when all of them succeed. Modify adds the
' amounts in _Cols onto the stored row, Remove deletes the row matching the key plus the user, and
' ListKey reads one row back into _Cols and fills in the user's name. Each method reports failure
' by returning False with the reason in _MsgError, and logs database errors through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad


Partial Public Class TOperacionCaja
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the closing record that every operation reads. Its key fields (Emp_id, Suc_id,
    ''' Caja_id, Cierre_id) select the row, and its amount fields carry the values to write. It
    ''' starts as a new TRegCajaCierre, so its members can be read before anything is assigned.
    ''' </summary>
    Dim _Cols As New TRegCajaCierre

    ''' <summary>
    ''' Callers set the key and amount fields through this property before calling the operations,
    ''' and ListKey writes its results back into the same record. Assigning a new record replaces it
    ''' for all later calls.
    ''' </summary>
    Public Property Col() As TRegCajaCierre
        Get

            Return _Cols
        End Get
        Set(ByVal value As TRegCajaCierre)

            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Hands the connection to the base class. The methods below run their statements on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub


    ''' <summary>
    ''' Runs the three insert steps as one unit. Each step must return True, or the transaction is
    ''' rolled back and nothing is committed.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' The transaction begins here rather than in each step, so the header, detail and
            ' operation writes commit or roll back together.
            _Transaccion.BeginTransaction()

            ' A False return becomes an exception that carries the step's _MsgError, so every
            ' failure reaches the single rollback in the Catch block. The order matters: if the
            ' header fails, the detail and the operation update never run.
            If Not InsertEncabezado() Then Throw New Exception(_MsgError)

            If Not InsertDetalle() Then Throw New Exception(_MsgError)

            If Not ActualizarCajaoperacion() Then Throw New Exception(_MsgError)


            ' Reached only after all three steps have returned True.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception

            ' For a step failure, ex.Message is the step's own _MsgError, so that text is both
            ' logged and kept.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Undoes any step that had already written, for example a header inserted before the
            ' detail failed.
            _Transaccion.RollBack()
            Return False
        End Try

    End Function
 
    ''' <summary>
    ''' Accumulates rather than overwrites: each listed column becomes its stored value plus the
    ''' matching _Cols amount. For example, a stored Cierre_Total of 100 and a _Cols.Total of 25
    ''' leave 125, and calling Modify twice with the same record adds 50. It opens no transaction of
    ''' its own and runs on _Transaccion.Conexion.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim Upd As New TUpdate(_Transaccion.Conexion)
            With Upd
                .Table = "Caja_Cierre"


                ' The article count goes through the same sum expression as the money columns.
                ' Columns not listed here, such as the _TC and _FC groups read by ListKey, keep
                ' their stored values.
                .SetValue("Cierre_Articulos", New TExpOperation(New TField("Cierre_Articulos"), OperacionExp.Suma, New TValue(_Cols.Articulos_Cantidad)))

                .SetValue("Cierre_Costo", New TExpOperation(New TField("Cierre_Costo"), OperacionExp.Suma, New TValue(_Cols.Costo)))
                .SetValue("Cierre_Exento", New TExpOperation(New TField("Cierre_Exento"), OperacionExp.Suma, New TValue(_Cols.Exento)))
                .SetValue("Cierre_Exento_Bruto", New TExpOperation(New TField("Cierre_Exento_Bruto"), OperacionExp.Suma, New TValue(_Cols.Exento_Bruto)))
                .SetValue("Cierre_Gravado", New TExpOperation(New TField("Cierre_Gravado"), OperacionExp.Suma, New TValue(_Cols.Gravado)))
                .SetValue("Cierre_Gravado_Bruto", New TExpOperation(New TField("Cierre_Gravado_Bruto"), OperacionExp.Suma, New TValue(_Cols.Gravado_Bruto)))
                .SetValue("Cierre_Subtotal", New TExpOperation(New TField("Cierre_Subtotal"), OperacionExp.Suma, New TValue(_Cols.Subtotal)))
                .SetValue("Cierre_Descuento", New TExpOperation(New TField("Cierre_Descuento"), OperacionExp.Suma, New TValue(_Cols.Descuento)))
                .SetValue("Cierre_Impuesto", New TExpOperation(New TField("Cierre_Impuesto"), OperacionExp.Suma, New TValue(_Cols.Impuesto)))
                .SetValue("Cierre_Gasto", New TExpOperation(New TField("Cierre_Gasto"), OperacionExp.Suma, New TValue(_Cols.Gasto)))
                .SetValue("Cierre_Servicio", New TExpOperation(New TField("Cierre_Servicio"), OperacionExp.Suma, New TValue(_Cols.Servicio)))
                .SetValue("Cierre_Total_Sin_Redondeo", New TExpOperation(New TField("Cierre_Total_Sin_Redondeo"), OperacionExp.Suma, New TValue(_Cols.Total_Sin_Redondeo)))
                .SetValue("Cierre_Total", New TExpOperation(New TField("Cierre_Total"), OperacionExp.Suma, New TValue(_Cols.Total)))
                .SetValue("Cierre_Redondeo", New TExpOperation(New TField("Cierre_Redondeo"), OperacionExp.Suma, New TValue(_Cols.Redondeo)))


                ' The FP_ columns are summed the same way. Cierre_FP_Puntos and Cierre_FP_CoPago
                ' are read by ListKey but are not changed here.
                .SetValue("Cierre_FP_Efectivo", New TExpOperation(New TField("Cierre_FP_Efectivo"), OperacionExp.Suma, New TValue(_Cols.FP_Efectivo)))
                .SetValue("Cierre_FP_Tarjeta", New TExpOperation(New TField("Cierre_FP_Tarjeta"), OperacionExp.Suma, New TValue(_Cols.FP_Tarjeta)))
                .SetValue("Cierre_FP_Cheque", New TExpOperation(New TField("Cierre_FP_Cheque"), OperacionExp.Suma, New TValue(_Cols.FP_Cheque)))
                .SetValue("Cierre_FP_Cupon", New TExpOperation(New TField("Cierre_FP_Cupon"), OperacionExp.Suma, New TValue(_Cols.FP_Cupon)))
                .SetValue("Cierre_FP_Monedero", New TExpOperation(New TField("Cierre_FP_Monedero"), OperacionExp.Suma, New TValue(_Cols.FP_Monedero)))
                .SetValue("Cierre_FP_NotaCredito", New TExpOperation(New TField("Cierre_FP_NotaCredito"), OperacionExp.Suma, New TValue(_Cols.FP_NotaCredito)))

                ' The four key fields pick one closing. Usuario_id is not part of this filter,
                ' unlike in Remove.
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                .Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))

                ' On failure, the update's own error text is logged and returned.
                If Not .Execute() Then

                    Save_Msg(Me, Upd.MSG_Error, "Modify")
                    _MsgError = Upd.MSG_Error
                    Return False

                End If

            End With
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the closing row that matches the key in _Cols and returns the Execute result
    ''' directly.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New TDelete(_Transaccion.Conexion)

            With Del

                .Table = "Caja_Cierre"


                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))

                ' With Usuario_id added, the row is removed only when it also carries the user set
                ' in _Cols. That field must be filled, for example by ListKey, before calling.
                .Where(New TField("Usuario_id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_id))
                .Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))


                If .Execute Then

                    Return True

                Else


                    Save_Msg(Me, Del.MSG_Error, "Delete")
                    _MsgError = Del.MSG_Error
                    Return False

                End If

            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the closing identified by the four key fields in _Cols and loads it back into the same
    ''' record. It returns True only when a row was found. When no row matches, _Cols is reset and
    ''' _Eof is set; when the query fails, _Cols is left as it was.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try


            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query

                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Caja_id"))
                .Selected(New TField("A", "Cierre_id"))
                .Selected(New TField("A", "Operacion_id"))
                .Selected(New TField("A", "Usuario_id"))
                .Selected(New TField("A", "Cierre_Fecha_Apertura"))
                .Selected(New TField("A", "Cierre_Fecha_Cierre"))
                .Selected(New TField("A", "Cierre_Estado"))
                .Selected(New TField("A", "Cierre_Monto_Apertura_Efect"))
                .Selected(New TField("A", "Cierre_Monto_Apertura_Art"))
                ' Unlike Modify, this read also covers the FP_Puntos, FP_CoPago, Ret_,
                ' Devoluciones and Deposito columns.
                .Selected(New TField("A", "Cierre_FP_Efectivo"))
                .Selected(New TField("A", "Cierre_FP_Tarjeta"))
                .Selected(New TField("A", "Cierre_FP_Cheque"))
                .Selected(New TField("A", "Cierre_FP_Cupon"))
                .Selected(New TField("A", "Cierre_FP_Monedero"))
                .Selected(New TField("A", "Cierre_FP_NotaCredito"))
                .Selected(New TField("A", "Cierre_FP_Puntos"))
                .Selected(New TField("A", "Cierre_FP_CoPago"))
                .Selected(New TField("A", "Cierre_Ret_Efectivo"))
                .Selected(New TField("A", "Cierre_Ret_Tarjeta"))
                .Selected(New TField("A", "Cierre_Ret_Cheque"))
                .Selected(New TField("A", "Cierre_Ret_Cupon"))
                .Selected(New TField("A", "Cierre_Ret_Monedero"))
                .Selected(New TField("A", "Cierre_Ret_NotaCredito"))
                .Selected(New TField("A", "Cierre_Devoluciones"))
                .Selected(New TField("A", "Cierre_Devoluciones_Credito"))
                .Selected(New TField("A", "Cierre_Devoluciones_Efectivo"))
                .Selected(New TField("A", "Cierre_Deposito"))
                .Selected(New TField("A", "Cierre_Redondeo"))
                .Selected(New TField("A", "Cierre_Retiro_Monto_Apertura"))

                ' Five groups of columns follow, with the suffixes _TC, _FC, _CF, _NC and _ND.
                ' Each group has the same thirteen measures, and the _TC group adds initial and
                ' final values.
                .Selected(New TField("A", "Cierre_Inicial_TC"))
                .Selected(New TField("A", "Cierre_Final_TC"))
                .Selected(New TField("A", "Cierre_Articulos_TC"))
                .Selected(New TField("A", "Cierre_Exento_TC"))
                .Selected(New TField("A", "Cierre_Gravado_TC"))
                .Selected(New TField("A", "Cierre_Descuento_TC"))
                .Selected(New TField("A", "Cierre_Impuesto_TC"))
                .Selected(New TField("A", "Cierre_Redondeo_TC"))
                .Selected(New TField("A", "Cierre_Creditos_TC"))
                .Selected(New TField("A", "Cierre_Devoluciones_TC"))
                .Selected(New TField("A", "Cierre_Notas_Credito_TC"))
                .Selected(New TField("A", "Cierre_No_Creditos_TC"))
                .Selected(New TField("A", "Cierre_No_Devoluciones_TC"))
                .Selected(New TField("A", "Cierre_No_Notas_Credito_TC"))
                .Selected(New TField("A", "Cierre_No_Contados_TC"))


                .Selected(New TField("A", "Cierre_Articulos_FC"))
                .Selected(New TField("A", "Cierre_Exento_FC"))
                .Selected(New TField("A", "Cierre_Gravado_FC"))
                .Selected(New TField("A", "Cierre_Descuento_FC"))
                .Selected(New TField("A", "Cierre_Impuesto_FC"))
                .Selected(New TField("A", "Cierre_Redondeo_FC"))
                .Selected(New TField("A", "Cierre_Creditos_FC"))
                .Selected(New TField("A", "Cierre_Devoluciones_FC"))
                .Selected(New TField("A", "Cierre_Notas_Credito_FC"))
                .Selected(New TField("A", "Cierre_No_Creditos_FC"))
                .Selected(New TField("A", "Cierre_No_Devoluciones_FC"))
                .Selected(New TField("A", "Cierre_No_Notas_Credito_FC"))
                .Selected(New TField("A", "Cierre_No_Contados_FC"))

                .Selected(New TField("A", "Cierre_Articulos_CF"))
                .Selected(New TField("A", "Cierre_Exento_CF"))
                .Selected(New TField("A", "Cierre_Gravado_CF"))
                .Selected(New TField("A", "Cierre_Descuento_CF"))
                .Selected(New TField("A", "Cierre_Impuesto_CF"))
                .Selected(New TField("A", "Cierre_Redondeo_CF"))
                .Selected(New TField("A", "Cierre_Creditos_CF"))
                .Selected(New TField("A", "Cierre_Devoluciones_CF"))
                .Selected(New TField("A", "Cierre_Notas_Credito_CF"))
                .Selected(New TField("A", "Cierre_No_Creditos_CF"))
                .Selected(New TField("A", "Cierre_No_Devoluciones_CF"))
                .Selected(New TField("A", "Cierre_No_Notas_Credito_CF"))
                .Selected(New TField("A", "Cierre_No_Contados_CF"))


                .Selected(New TField("A", "Cierre_Articulos_NC"))
                .Selected(New TField("A", "Cierre_Exento_NC"))
                .Selected(New TField("A", "Cierre_Gravado_NC"))
                .Selected(New TField("A", "Cierre_Descuento_NC"))
                .Selected(New TField("A", "Cierre_Impuesto_NC"))
                .Selected(New TField("A", "Cierre_Redondeo_NC"))
                .Selected(New TField("A", "Cierre_Creditos_NC"))
                .Selected(New TField("A", "Cierre_Devoluciones_NC"))
                .Selected(New TField("A", "Cierre_Notas_Credito_NC"))
                .Selected(New TField("A", "Cierre_No_Creditos_NC"))
                .Selected(New TField("A", "Cierre_No_Devoluciones_NC"))
                .Selected(New TField("A", "Cierre_No_Notas_Credito_NC"))
                .Selected(New TField("A", "Cierre_No_Contados_NC"))

                .Selected(New TField("A", "Cierre_Articulos_ND"))
                .Selected(New TField("A", "Cierre_Exento_ND"))
                .Selected(New TField("A", "Cierre_Gravado_ND"))
                .Selected(New TField("A", "Cierre_Descuento_ND"))
                .Selected(New TField("A", "Cierre_Impuesto_ND"))
                .Selected(New TField("A", "Cierre_Redondeo_ND"))
                .Selected(New TField("A", "Cierre_Creditos_ND"))
                .Selected(New TField("A", "Cierre_Devoluciones_ND"))
                .Selected(New TField("A", "Cierre_Notas_Credito_ND"))
                .Selected(New TField("A", "Cierre_No_Creditos_ND"))
                .Selected(New TField("A", "Cierre_No_Devoluciones_ND"))
                .Selected(New TField("A", "Cierre_No_Notas_Credito_ND"))
                .Selected(New TField("A", "Cierre_No_Contados_ND"))

                .From(New TFrom("Caja_Cierre", "A", True))

                ' The filter operator is left to the parameter's default. The same four key fields
                ' as in Modify select the row.
                .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Caja_id"), , New TValue(_Cols.Caja_id))
                .Where(New TField("A", "Cierre_id"), , New TValue(_Cols.Cierre_id))


                If .Open Then

                    If .RowCount > 0 Then

                        ' Clear runs before the new table is added and Record_Load runs after it,
                        ' so the load reads the rows this query returned.
                        _Eof = False
                        Clear()

                        _Data.Tables.Add(.Data)
                        Record_Load()

                        'Llenar Nombre del Usuario
                        Dim oUsuario As New TSegUsuario(_Transaccion.Conexion)
                        oUsuario.Col.Usuario_Id = _Cols.Usuario_id
                        ' The name lookup uses the Usuario_id that was just loaded. If it finds
                        ' nothing, Usuario keeps its current value and ListKey still returns True.
                        If oUsuario.ListKey Then
                            _Cols.Usuario = oUsuario.Col.Nombre
                        End If

                        ' Runs last, once the record and the user name are in place.
                        Determina_Articulos()


                        Return True

                    Else

                        ' No matching closing: _Cols is reset so that stale values from an earlier
                        ' read do not feed Modify or Remove. Nothing is logged in this case.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        Return False

                    End If
                Else

                    ' A failed query is logged and its error returned, and _Cols is left
                    ' unchanged.
                    Save_Msg(Me, Query.MSG_Error, "ListKey")
                    _MsgError = Query.MSG_Error
                    Return False

                End If

            End With

        Catch ex As Exception
            ' Any exception, including one from the user lookup or from Determina_Articulos, ends
            ' here with False, even after _Cols was already loaded.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
