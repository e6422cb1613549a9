' Works with cash-register closings held in Caja_Cierre, as part of a TManagerTable subclass.
' Record_Load copies the loaded closing row into _Cols, and the other methods read their key
' filters from it (Emp_id, Suc_id, Caja_id, Cierre_id, Operacion_id), so _Cols must be filled
' before they run. GetNext_Identity numbers closings separately for each company, branch and
' register. Cargar_Forma_Pago_Recibo gathers the payments of a set of receipts.
' Verificar_Faltante_Cierre decides whether a cash shortage must be recorded for the closing. The
' private methods report errors by setting _MsgError and returning Nothing or False rather than
' letting exceptions escape.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.OperadoresFiltros
Imports WELVAVEX.Seguridad.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion.Facturacion
Imports Welvavex.Parametros.Parametros

Partial Public Class TOperacionCaja
    Inherits TManagerTable

    ''' <summary>
    ''' Resets _Cols, then copies every field from the first row of the first table in _Data, so
    ''' _Data must hold at least one row or Rows(0) throws. Key columns keep their plain names,
    ''' while every closing figure comes from a column prefixed Cierre_; the Articulos_Cant_* fields
    ''' map to columns without the _Cant part.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        With _Cols
            .Initialize()
            Dim Row As DataRow = _Data.Tables(0).Rows(0)

            .Emp_id = Row("Emp_id")
            .Suc_id = Row("Suc_id")
            .Caja_id = Row("Caja_id")
            .Cierre_id = Row("Cierre_id")
            .Operacion_id = Row("Operacion_id")
            .Usuario_id = Row("Usuario_id")
            .Fecha_Apertura = Row("Cierre_Fecha_Apertura")
            .Fecha_Cierre = Row("Cierre_Fecha_Cierre")
            .Estado = Row("Cierre_Estado")
            .Monto_Apertura_Efect = Row("Cierre_Monto_Apertura_Efect")
            .Monto_Apertura_Art = Row("Cierre_Monto_Apertura_Art")
            .FP_Efectivo = Row("Cierre_FP_Efectivo")
            .FP_Tarjeta = Row("Cierre_FP_Tarjeta")
            .FP_Cheque = Row("Cierre_FP_Cheque")
            .FP_Cupon = Row("Cierre_FP_Cupon")
            .FP_Monedero = Row("Cierre_FP_Monedero")
            .FP_NotaCredito = Row("Cierre_FP_NotaCredito")
            .FP_Puntos = Row("Cierre_FP_Puntos")
            .FP_CoPago = Row("Cierre_FP_CoPago")
            .Ret_Efectivo = Row("Cierre_Ret_Efectivo")
            .Ret_Tarjeta = Row("Cierre_Ret_Tarjeta")
            .Ret_Cheque = Row("Cierre_Ret_Cheque")
            .Ret_Cupon = Row("Cierre_Ret_Cupon")
            .Ret_Monedero = Row("Cierre_Ret_Monedero")
            .Ret_NotaCredito = Row("Cierre_Ret_NotaCredito")
            .Devoluciones = Row("Cierre_Devoluciones")
            .Devoluciones_Credito = Row("Cierre_Devoluciones_Credito")
            .Devoluciones_Efectivo = Row("Cierre_Devoluciones_Efectivo")
            .Deposito = Row("Cierre_Deposito")
            .Redondeo = Row("Cierre_Redondeo")
            .Cierre_Retiro_Monto_Apertura = Row("Cierre_Retiro_Monto_Apertura")

            ' The same thirteen fields repeat for the TC, FC, CF, NC and ND suffixes; only the TC
            ' group also carries Inicial and Final.
            .Inicial_TC = Row("Cierre_Inicial_TC")
            .Final_TC = Row("Cierre_Final_TC")
            .Articulos_Cant_TC = Row("Cierre_Articulos_TC")
            .Exento_TC = Row("Cierre_Exento_TC")
            .Gravado_TC = Row("Cierre_Gravado_TC")
            .Descuento_TC = Row("Cierre_Descuento_TC")
            .Impuesto_TC = Row("Cierre_Impuesto_TC")
            .Redondeo_TC = Row("Cierre_Redondeo_TC")
            .Creditos_TC = Row("Cierre_Creditos_TC")
            .Devoluciones_TC = Row("Cierre_Devoluciones_TC")
            .Notas_Credito_TC = Row("Cierre_Notas_Credito_TC")
            .No_Creditos_TC = Row("Cierre_No_Creditos_TC")
            .No_Devoluciones_TC = Row("Cierre_No_Devoluciones_TC")
            .No_Notas_Credito_TC = Row("Cierre_No_Notas_Credito_TC")
            .No_Contados_TC = Row("Cierre_No_Contados_TC")

            .Articulos_Cant_FC = Row("Cierre_Articulos_FC")
            .Exento_FC = Row("Cierre_Exento_FC")
            .Gravado_FC = Row("Cierre_Gravado_FC")
            .Descuento_FC = Row("Cierre_Descuento_FC")
            .Impuesto_FC = Row("Cierre_Impuesto_FC")
            .Redondeo_FC = Row("Cierre_Redondeo_FC")
            .Creditos_FC = Row("Cierre_Creditos_FC")
            .Devoluciones_FC = Row("Cierre_Devoluciones_FC")
            .Notas_Credito_FC = Row("Cierre_Notas_Credito_FC")
            .No_Creditos_FC = Row("Cierre_No_Creditos_FC")
            .No_Devoluciones_FC = Row("Cierre_No_Devoluciones_FC")
            .No_Notas_Credito_FC = Row("Cierre_No_Notas_Credito_FC")
            .No_Contados_FC = Row("Cierre_No_Contados_FC")

            .Articulos_Cant_CF = Row("Cierre_Articulos_CF")
            .Exento_CF = Row("Cierre_Exento_CF")
            .Gravado_CF = Row("Cierre_Gravado_CF")
            .Descuento_CF = Row("Cierre_Descuento_CF")
            .Impuesto_CF = Row("Cierre_Impuesto_CF")
            .Redondeo_CF = Row("Cierre_Redondeo_CF")
            .Creditos_CF = Row("Cierre_Creditos_CF")
            .Devoluciones_CF = Row("Cierre_Devoluciones_CF")
            .Notas_Credito_CF = Row("Cierre_Notas_Credito_CF")
            .No_Creditos_CF = Row("Cierre_No_Creditos_CF")
            .No_Devoluciones_CF = Row("Cierre_No_Devoluciones_CF")
            .No_Notas_Credito_CF = Row("Cierre_No_Notas_Credito_CF")
            .No_Contados_CF = Row("Cierre_No_Contados_CF")

            .Articulos_Cant_NC = Row("Cierre_Articulos_NC")
            .Exento_NC = Row("Cierre_Exento_NC")
            .Gravado_NC = Row("Cierre_Gravado_NC")
            .Descuento_NC = Row("Cierre_Descuento_NC")
            .Impuesto_NC = Row("Cierre_Impuesto_NC")
            .Redondeo_NC = Row("Cierre_Redondeo_NC")
            .Creditos_NC = Row("Cierre_Creditos_NC")
            .Devoluciones_NC = Row("Cierre_Devoluciones_NC")
            .Notas_Credito_NC = Row("Cierre_Notas_Credito_NC")
            .No_Creditos_NC = Row("Cierre_No_Creditos_NC")
            .No_Devoluciones_NC = Row("Cierre_No_Devoluciones_NC")
            .No_Notas_Credito_NC = Row("Cierre_No_Notas_Credito_NC")
            .No_Contados_NC = Row("Cierre_No_Contados_NC")

            .Articulos_Cant_ND = Row("Cierre_Articulos_ND")
            .Exento_ND = Row("Cierre_Exento_ND")
            .Gravado_ND = Row("Cierre_Gravado_ND")
            .Descuento_ND = Row("Cierre_Descuento_ND")
            .Impuesto_ND = Row("Cierre_Impuesto_ND")
            .Redondeo_ND = Row("Cierre_Redondeo_ND")
            .Creditos_ND = Row("Cierre_Creditos_ND")
            .Devoluciones_ND = Row("Cierre_Devoluciones_ND")
            .Notas_Credito_ND = Row("Cierre_Notas_Credito_ND")
            .No_Creditos_ND = Row("Cierre_No_Creditos_ND")
            .No_Devoluciones_ND = Row("Cierre_No_Devoluciones_ND")
            .No_Notas_Credito_ND = Row("Cierre_No_Notas_Credito_ND")
            .No_Contados_ND = Row("Cierre_No_Contados_ND")

            ' Only the local reference is dropped; the row itself stays in _Data.
            Row = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Returns one more than the highest Cierre_ID for this company, branch and register, so each
    ''' register has its own numbering. For example, if that register's highest Cierre_ID is 7, the
    ''' result is 8, even when another register already uses higher numbers.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Cmd As TQuery = New TQuery(_Transaccion.Conexion)

        Cmd.Selected(New TMax(New TField("A", "Cierre_ID"), "Maximo"))
        Cmd.From(New TFrom("Caja_Cierre", "A", True))
        Cmd.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Cmd.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Cmd.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))

        If Cmd.Open Then
            ' MAX over no matching rows gives NULL, so the first closing of a register gets 1.
            If IsDBNull(Cmd.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Cmd.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query is not reported here and gives the same 1 as an empty register.
            Return 1 'valor original del identity
        End If
    End Function

    ''' <summary>
    ''' Builds one Tipo/Monto row per payment of each receipt in CXC_Recibo_Pago. Company comes
    ''' from pCadenaID, while branch and register come from the loaded closing. Each receipt row
    ''' must have an ID column.
    ''' </summary>
    Private Function Cargar_Forma_Pago_Recibo(ByVal pCadenaID As Integer, ByVal pDrRecibos() As DataRow) As DataTable
        ' Any exception sets _MsgError and returns Nothing. Callers must tell Nothing (error)
        ' apart from an empty table, which is returned for an empty receipt array or for receipts
        ' with no payments.
        Try

            Dim Dt As Data.DataTable = New Data.DataTable
            ' Columns.Add with only a name creates String columns, so Tipo_Id and Pago_Total are
            ' stored as text, and Monto must be converted back before it is summed.
            Dt.Columns.Add("Tipo")
            Dt.Columns.Add("Monto")

            Dim Dr As Data.DataRow = Nothing

            ' One query object serves every receipt; the Clear at the end of each pass keeps the
            ' filters of one receipt from piling onto the next.
            Dim Cmd As New TQuery(_Transaccion.Conexion)
            For Each RowR In pDrRecibos

                Cmd.Selected(New TField("Tipo_Id"))
                Cmd.Selected(New TField("Pago_Total"))
                Cmd.From(New TFrom("CXC_Recibo_Pago", True))
                Cmd.Where(New TField("Emp_Id"), Igual, New TValue(pCadenaID))
                Cmd.Where(New TField("Suc_Id"), Igual, New TValue(_Cols.Suc_id))
                Cmd.Where(New TField("Caja_Id"), Igual, New TValue(_Cols.Caja_id))
                Cmd.Where(New TField("Recibo_Id"), Igual, New TValue(RowR("ID")))

                If Cmd.Open Then
                    ' Every payment row of each receipt is taken. Receipts with no
                    ' payment rows, or whose query fails, are skipped without an error.
                    If Cmd.RowCount > 0 Then
                        For Each RowP As Data.DataRow In Cmd.Data.Rows
                            Dr = Dt.NewRow
                            Dr.Item("Tipo") = RowP.Item("Tipo_Id")
                            Dr.Item("Monto") = RowP.Item("Pago_Total")
                            Dt.Rows.Add(Dr)
                        Next
                    End If
                End If
                ' Runs on every pass, including when Open failed, so the next receipt starts from
                ' an empty select list and empty filters.
                Cmd.Clear()
            Next

            Dt.TableName = "Forma_Pago_Recibo"
            Return Dt
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when there is nothing to record or the shortage was stored, and False with
    ''' _MsgError set when a parameter, query or store fails. Each failure is thrown inside the Try
    ''' so that all of them end in the same Catch.
    ''' </summary>
    Private Function Verificar_Faltante_Cierre() As Boolean
        Try
            Dim _Parametro As Parametros.TParametrosEmpresa = New Parametros.TParametrosEmpresa(MyBase._Transaccion.Conexion)
            ' Only a parameter value equal to "SI" turns shortage charging on; any other value
            ' leaves it off.
            Dim SeCobranFaltantes As Boolean = IIf(_Parametro.ParametroValor(_Cols.Emp_id, "Se_Cobran_Faltantes_Caja") = "SI", True, False)
            ' Converted to Double on assignment, so a non-numeric parameter throws and the method
            ' returns False. The value is only passed on to Almacenar_Cierre_Faltante.
            Dim ToleranciaMonto As Double = _Parametro.ParametroValor(_Cols.Emp_id, "Monto_Maximo_Tolerado_Faltante_Caja")

            ' When charging is off, no query runs and the method returns True at once.
            If SeCobranFaltantes = True Then
                Dim Cmd As TQuery = New TQuery(_Transaccion.Conexion)
                Cmd.Selected(New TField("Emp_Id"))
                Cmd.From(New TFrom("Caja_Cierre_Faltante", True))
                Cmd.Where(New TField("Emp_Id"), Igual, New TValue(_Cols.Emp_id))
                Cmd.Where(New TField("Suc_Id"), Igual, New TValue(_Cols.Suc_id))
                Cmd.Where(New TField("Caja_Id"), Igual, New TValue(_Cols.Caja_id))
                Cmd.Where(New TField("Operacion_Id"), Igual, New TValue(_Cols.Operacion_id))
                Cmd.Where(New TField("Cierre_id"), Igual, New TValue(_Cols.Cierre_id))

                If Cmd.Open Then
                    ' A shortage row already recorded for this closing and operation ends the
                    ' check early, so a second call does not store it twice.
                    If Cmd.RowCount > 0 Then
                        Return True
                    End If
                Else
                    Throw New Exception(Cmd.MSG_Error)
                End If
                ' Reached only when the first query found no rows; it clears the query before it
                ' is reused for the closing totals.
                Cmd.Clear()

                Cmd.Selected(New TField("Cierre_Monto_Apertura_Efect"))
                Cmd.Selected(New TField("Cierre_FP_Efectivo"))
                Cmd.Selected(New TField("Cierre_FP_Tarjeta"))
                Cmd.Selected(New TField("Cierre_FP_Cheque"))
                Cmd.Selected(New TField("Cierre_FP_Cupon"))
                Cmd.Selected(New TField("Cierre_FP_Monedero"))
                Cmd.Selected(New TField("Cierre_FP_NotaCredito"))
                Cmd.Selected(New TField("Cierre_FP_Puntos"))
                Cmd.Selected(New TField("Cierre_FP_CoPago"))

                Cmd.Selected(New TField("Cierre_Ret_Efectivo"))
                Cmd.Selected(New TField("Cierre_Ret_Tarjeta"))
                Cmd.Selected(New TField("Cierre_Ret_Cheque"))
                Cmd.Selected(New TField("Cierre_Ret_Cupon"))
                Cmd.Selected(New TField("Cierre_Ret_Monedero"))
                Cmd.Selected(New TField("Cierre_Ret_NotaCredito"))
                Cmd.From(New TFrom("Caja_Cierre", True))
                Cmd.Where(New TField("Emp_id"), Igual, New TValue(_Cols.Emp_id))
                Cmd.Where(New TField("Suc_id"), Igual, New TValue(_Cols.Suc_id))
                Cmd.Where(New TField("Caja_id"), Igual, New TValue(_Cols.Caja_id))
                Cmd.Where(New TField("Cierre_id"), Igual, New TValue(_Cols.Cierre_id))

                ' If the closing row is not found, nothing is stored and the method still returns
                ' True.
                If Cmd.Open Then
                    If Cmd.RowCount > 0 Then
                        ' Opening cash plus the cash, card, cheque, coupon, credit-note and
                        ' Monedero totals; Puntos and CoPago are selected but not added here.
                        ' Example: opening 100, cash 500 and card 300 give 900.
                        Dim MontoCierre As Double = Cmd.Data.Rows(0).Item("Cierre_FP_Efectivo") + Cmd.Data.Rows(0).Item("Cierre_FP_Tarjeta") + Cmd.Data.Rows(0).Item("Cierre_FP_Cheque") + Cmd.Data.Rows(0).Item("Cierre_FP_Cupon") + Cmd.Data.Rows(0).Item("Cierre_FP_NotaCredito") + Cmd.Data.Rows(0).Item("Cierre_FP_Monedero") + Cmd.Data.Rows(0).Item("Cierre_Monto_Apertura_Efect")
                        ' The retained total sums the same six payment kinds, without the opening
                        ' cash. Continuing the example, 550 cash and 300 card retained give 850,
                        ' so the shortage is 50.
                        Dim RetenidoCierre As Double = Cmd.Data.Rows(0).Item("Cierre_Ret_Efectivo") + Cmd.Data.Rows(0).Item("Cierre_Ret_Tarjeta") + Cmd.Data.Rows(0).Item("Cierre_Ret_Cheque") + Cmd.Data.Rows(0).Item("Cierre_Ret_Cupon") + Cmd.Data.Rows(0).Item("Cierre_Ret_NotaCredito") + Cmd.Data.Rows(0).Item("Cierre_Ret_Monedero")

                        Dim MontoFaltante As Double = MontoCierre - RetenidoCierre

                        ' A zero or negative difference (balanced or surplus) stores nothing.
                        If MontoFaltante > 0 Then
                            If Not Almacenar_Cierre_Faltante(MontoFaltante, ToleranciaMonto) Then
                                ' Rethrows the message that Almacenar_Cierre_Faltante left in
                                ' _MsgError, so the Catch writes the same text back and returns
                                ' False.
                                Throw New Exception(_MsgError)
                            End If
                        End If
                        ' -- Efectivo + Muchas formas de Pago.............................................................Efectivo retenido en caja
                    End If

                Else
                    Throw New Exception(Cmd.MSG_Error)
                End If

            End If

            ' Reached when charging is off, the closing row is missing, there is no shortage, or
            ' the shortage was stored.
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
