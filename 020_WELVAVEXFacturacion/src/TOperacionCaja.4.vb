' Manages cash-register shift records in Caja_Cierre for one company, branch and register: opening
' a new shift, finding a user's open shift, changing a shift's state and deleting its shortage
' rows. Every method takes its key values from Me._Cols and runs its SQL builders on the
' connection of Me._Transaccion. Failures are not raised to the caller; they are logged through
' Metodos.Save_Msg, usually copied into _MsgError, and reported as False. Actualiza_Estado is the
' only method here that calls BeginTransaction, Commit or RollBack itself, and it runs the
' bitácora insert, CerrarCaja and Verificar_Faltante_Cierre inside that transaction.
Imports System.Drawing.Image
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Contabilidad
Imports WELVAVEX.Catalogos
Imports InterfazAPI
Imports WELVAVEX.AccesoTablas

Partial Public Class TOperacionCaja
Inherits WELVAVEX.AccesoTablas.TManagerTable


    ''' <summary>
    ''' Deletes the Caja_Cierre_Faltante rows matching all five keys Emp_id, Suc_id, Caja_id,
    ''' Operacion_id and Cierre_id from _Cols. It opens no transaction of its own, so it runs in
    ''' whatever transaction the caller already has open on _Transaccion.
    ''' </summary>
    Public Function Borra_Faltante_Existente() As Boolean
        Try

            ' Built on the transaction's connection so the delete is part of any transaction open
            ' on it and rolls back with it.
            Dim Query As WELVAVEX.AccesoDatos.TDelete = New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            Query.Table = "Caja_Cierre_Faltante"
            Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Suc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Caja_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Operacion_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Operacion_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Cierre_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Cierre_id))

            ' Only the success of Execute is checked, not a row count, so a key with no shortage
            ' rows still returns True.
            If Query.Execute Then
                Return True
            Else
                ' The error is kept in two places: it is logged with the tag "Delete" and stored
                ' in _MsgError for the caller to read.
                Metodos.Save_Msg(Me, Query.MSG_Error, "Delete")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes _Cols.Estado and _Cols.En_Local to the Caja_Cierre row keyed by Emp_id, Suc_id,
    ''' Caja_id and Cierre_id, and runs the extra closing steps when the new state is CLOSE. Returns
    ''' True after Commit and False after RollBack; the reason is left in _MsgError.
    ''' </summary>
    Public Function Actualiza_Estado() As Boolean

        Try
            ' The transaction is opened first so that the bitácora insert, the state update,
            ' CerrarCaja and Verificar_Faltante_Cierre all commit together or are all undone
            ' together.
            Me._Transaccion.BeginTransaction()

            ' The state is upper-cased before the compare, so "close" or "Close" also counts. A
            ' bitácora row is inserted only when none exists yet, so repeated close attempts do
            ' not duplicate it. Throwing sends control to the Catch block, which rolls back.
            If Me._Cols.Estado.ToUpper = "CLOSE" Then
                If Not Me.ExistsCaja_Cierre_Bitacora Then
                    If Not Me.InsertCaja_Cierre_Bitacora Then
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If
            Dim _Estado As String = ""
            ' Reads the shift's current stored state before any change, so a shift that is already
            ' closed is never rewritten.
            Dim Query As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Query.Selected(New WELVAVEX.AccesoDatos.TField("Cierre_Estado"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Caja_Cierre", False))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Suc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Caja_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("Cierre_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Cierre_id))

            ' This branch rolls back and returns False without calling Save_Msg, unlike the Catch
            ' block below.
            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' When the stored state is already CLOSE in any casing, nothing is updated and
                    ' control falls through to Commit, returning True. For example, stored "close"
                    ' with a new Estado of "OPEN" leaves the row as it is, but a bitácora row
                    ' inserted above is still committed.
                    If Query.Data.Rows(0)("Cierre_Estado").ToString.ToUpper <> "CLOSE" Then
                        Dim udp1 As WELVAVEX.AccesoDatos.TUpdate = New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
                        udp1.Table = "Caja_Cierre"

                        udp1.SetValue("Cierre_Estado", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Estado))
                        udp1.SetValue("Cierre_En_Local", New WELVAVEX.AccesoDatos.TValue(Me._Cols.En_Local))
                        udp1.Where(New WELVAVEX.AccesoDatos.TField("Emp_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_id))
                        udp1.Where(New WELVAVEX.AccesoDatos.TField("Suc_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_id))
                        udp1.Where(New WELVAVEX.AccesoDatos.TField("Caja_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_id))
                        udp1.Where(New WELVAVEX.AccesoDatos.TField("Cierre_id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Cierre_id))

                        If udp1.Execute Then
                            ' Execute can succeed while matching no row; that case is treated as a
                            ' missing shift and rolled back through the exception.
                            If udp1.RowAfected > 0 Then
                                ' These steps run only after the row update succeeded and only
                                ' when closing. CerrarCaja receives _Cols.Fecha_Cierre and runs
                                ' before the shortage check. A False from either call throws,
                                ' which undoes the state update and the bitácora insert.
                                If Me._Cols.Estado.ToUpper = "CLOSE" Then
                                    If Not Me.CerrarCaja(Me._Cols.Fecha_Cierre) Then Throw New Exception(_MsgError)
                                    If Not Me.Verificar_Faltante_Cierre Then Throw New Exception(_MsgError)
                                End If

                            Else
                                Throw New Exception("No se encontró el cierre")
                            End If
                        Else
                            Throw New Exception(_MsgError)
                        End If
                    End If
                Else
                    ' No row exists for the key: the shift is reported as not found and the Catch
                    ' block rolls back.
                    Throw New Exception("No se encontró el cierre")
                End If
            Else
                _MsgError = Query.MSG_Error
                Me._Transaccion.RollBack()
                Return False
            End If

            ' Reached in two cases: after a successful update with its closing steps, or when the
            ' stored state was already CLOSE.
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception

            ' Undoes everything done since BeginTransaction, then logs the message and keeps it in
            ' _MsgError.
            Me._Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts a new shift. It reads the register's record by Emp_Id, Suc_Id and Caja_Id, takes the
    ''' next shift number from it, and saves the row through Insert. The caller must fill the other
    ''' _Cols fields beforehand, and this method opens no transaction itself.
    ''' </summary>
    Public Function Apertura() As Boolean
        Try
            Dim _Caja As New WELVAVEX.Catalogos.TCaja(Me._Transaccion.Conexion)

            _Caja.Col.Emp_Id = Me._Cols.Emp_id
            _Caja.Col.Suc_Id = Me._Cols.Suc_id
            _Caja.Col.Caja_Id = Me._Cols.Caja_id

            ' When the register cannot be read, its own MSG_Error becomes the message, which is
            ' logged and stored through the Catch block.
            If _Caja.ListKey Then

                ' The new shift id is the register's Operacion_id plus one, so 41 gives Cierre_id
                ' 42. The register's counter is not changed here.
                Me._Cols.Cierre_id = _Caja.Col.Operacion_id + 1

                If Me.Insert Then
                    Return True
                Else
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(_Caja.MSG_Error)
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the shift in state OPEN for this company, branch, register and user, and loads it into
    ''' the object. Returns True when at least one row is found and False when there is none or on
    ''' error.
    ''' </summary>
    Public Function Abierta_operacion() As Boolean
        Try

            Dim Query As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Operacion_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_id"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Fecha_Apertura"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Fecha_Cierre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Estado"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Monto_Apertura_Efect"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Monto_Apertura_Art"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_Efectivo"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_Tarjeta"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_Cheque"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_Cupon"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_Monedero"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_NotaCredito"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_Puntos"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_FP_CoPago"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Ret_Efectivo"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Ret_Tarjeta"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Ret_Cheque"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Ret_Cupon"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Ret_Monedero"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Ret_NotaCredito"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones_Credito"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones_Efectivo"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Deposito"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Redondeo"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Retiro_Monto_Apertura"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Inicial_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Final_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Articulos_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Exento_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Gravado_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Descuento_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Impuesto_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Redondeo_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Creditos_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Notas_Credito_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Creditos_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Devoluciones_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Notas_Credito_TC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Contados_TC"))

            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Articulos_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Exento_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Gravado_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Descuento_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Impuesto_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Redondeo_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Creditos_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Notas_Credito_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Creditos_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Devoluciones_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Notas_Credito_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Contados_FC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Articulos_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Exento_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Gravado_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Descuento_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Impuesto_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Redondeo_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Creditos_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Notas_Credito_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Creditos_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Devoluciones_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Notas_Credito_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Contados_CF"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Articulos_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Exento_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Gravado_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Descuento_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Impuesto_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Redondeo_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Creditos_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Notas_Credito_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Creditos_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Devoluciones_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Notas_Credito_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Contados_NC"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Articulos_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Exento_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Gravado_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Descuento_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Impuesto_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Redondeo_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Creditos_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Devoluciones_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Notas_Credito_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Creditos_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Devoluciones_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Notas_Credito_ND"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Cierre_No_Contados_ND"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("Caja_Cierre", "A", True))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_id))
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Usuario_ID"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Usuario_id))
            ' The state is matched against the literal "OPEN" in the query, whereas
            ' Actualiza_Estado upper-cases before it compares.
            Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Cierre_Estado"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("OPEN"))

            If Query.Open() Then

                ' The whole result table is attached, so when more than one open row matches, none
                ' are dropped here.
                If Query.RowCount > 0 Then
                    ' Clear runs before the table is added so the data set holds only this result
                    ' when Record_Load fills _Cols from it.
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(Query.Data)
                    Me.Record_Load()
                    Return True
                Else
                    ' With no open shift, _Eof is set and Initialize resets _Cols. This also wipes
                    ' the Emp_id, Suc_id, Caja_id and Usuario_id the caller set, so they must be
                    ' filled again before the object is reused.
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else

                ' The query failure is logged under the method's name, but _MsgError is not set on
                ' this path.
                Metodos.Save_Msg(Me, Query.MSG_Error, "Abierta_operacion")
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including one from Clear or Record_Load, is logged and stored in
            ' _MsgError, and the method returns False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
