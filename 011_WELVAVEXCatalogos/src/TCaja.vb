' Data access for cash registers, which are rows of the Caja table keyed by Emp_Id, Suc_Id and
' Caja_Id. SQL is built with the AccesoDatos query objects and runs on the inherited _Transaccion
' connection. The Col record is the shared state: callers set its key fields, read methods such as
' ListKey fill it from the first result row through Record_Load, and write methods send its values
' back. Besides insert, update, delete and listing, the class checks whether a number is already
' used in the header tables, moves the per-register counter columns (Caja_Factura, Caja_Apartado,
' Caja_Devolucion, Caja_Ticket, Caja_CreditoFiscal, Caja_Nota, Caja_Anulacion), and tests whether
' the last Z close falls in the current day or month. Methods report failure by returning False
' with the reason in _MsgError, usually after logging it with Save_Msg; the two GetNext helpers
' throw instead.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Ficohsa
Imports Welvavex.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.BITACORASQL

''' <summary>
''' Builds on TManagerTable, whose _Data, _Eof, _MsgError and _Transaccion members the methods here
''' read and write. The Overrides methods are the table operations the base class declares; the
''' other public methods are extra operations on the same Caja row.
''' </summary>
Public Class TCaja
    Inherits TManagerTable

    ''' <summary>
    ''' Current register record. Its Emp_Id, Suc_Id and Caja_Id are the key that the queries,
    ''' updates and deletes below filter on, so callers must set them first. Record_Load overwrites
    ''' it from a result row, and List, ListKey and ListKey_FecCierre call Initialize on it when
    ''' they end without loading a row into it.
    ''' </summary>
    Private _Cols As New TRegCaja
    ''' <summary>
    ''' Audit log writer used only by Remove, which sets its Concepto and adds one entry after each
    ''' successful delete.
    ''' </summary>
    Dim _Bitacora As New TBitacoraSQL

    ''' <summary>
    ''' Hands the connection to TManagerTable; the methods below reach the database through the
    ''' inherited _Transaccion.Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Gives callers the record that every method reads its keys and values from. Assigning a new
    ''' TRegCaja replaces the shared instance, so later calls filter on the keys of the new object.
    ''' </summary>
    Property Col() As TRegCaja
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCaja)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a register in two steps. First it inserts into Caja with a freshly computed Caja_Id;
    ''' then, for some Formato_Pais values of the company, it creates the register's consecutive
    ''' records through TCajaResolucion. Any failure becomes an exception that is logged under
    ''' "Insert", copied to _MsgError and reported as False. This method does not undo the Caja row
    ''' when the second step fails.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim qInsert As New AccesoDatos.TInsert(_Transaccion.Conexion)

            qInsert.Table = "Caja"

            ' The new id is computed before any column is bound and is written back into _Cols, so
            ' the caller can read Col.Caja_Id afterwards and the TCajaResolucion step below uses
            ' the same id. Emp_Id and Suc_Id must already be set because GetNext_Identity counts
            ' within that company and branch. If its query fails it throws, and the catch returns
            ' False.
            _Cols.Caja_Id = GetNext_Identity()
            qInsert.Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
            qInsert.Into("Suc_Id", New AccesoDatos.TValue(_Cols.Suc_Id))
            qInsert.Into("Caja_Id", New AccesoDatos.TValue(_Cols.Caja_Id))
            qInsert.Into("Bodega_Apartado", New AccesoDatos.TValue(_Cols.Bodega_Apartado))
            qInsert.Into("Bodega_Factura", New AccesoDatos.TValue(_Cols.Bodega_Factura))
            qInsert.Into("Cliente_Id", New AccesoDatos.TValue(_Cols.Cliente_Id))
            qInsert.Into("Tipo_Id", New AccesoDatos.TValue(_Cols.Tipo_Id))
            qInsert.Into("SubDoc_Id", New AccesoDatos.TValue(_Cols.SubDoc_Id))
            qInsert.Into("Vendedor_Id", New AccesoDatos.TValue(_Cols.Vendedor_Id))
            qInsert.Into("Caja_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            ' Caja_Factura, Caja_Recibo, Caja_Operacion, Caja_Apartado and
            ' Caja_Transaccion_Ficohsa start at 0 for a new register, whatever values _Cols
            ' carries. Modify sets none of these columns. Caja_Factura and Caja_Apartado are later
            ' changed through the Numero_ and Actualizar_Consecutivo_ methods.
            qInsert.Into("Caja_Factura", New AccesoDatos.TValue(0))
            qInsert.Into("Caja_Recibo", New AccesoDatos.TValue(0))
            qInsert.Into("Caja_Operacion", New AccesoDatos.TValue(0))
            qInsert.Into("Caja_Muestra_Error", New AccesoDatos.TValue(_Cols.Muestra_Error))
            qInsert.Into("Caja_Utilizada", New AccesoDatos.TValue(_Cols.Utilizada))
            qInsert.Into("Caja_Host", New AccesoDatos.TValue(_Cols.Host))
            qInsert.Into("Caja_Apartado_Pago", New AccesoDatos.TValue(_Cols.Apartado_Pago))
            qInsert.Into("Caja_Facturacion_Negativa", New AccesoDatos.TValue(_Cols.Facturacion_Negativa))
            qInsert.Into("Caja_Facturacion_Pago", New AccesoDatos.TValue(_Cols.Facturacion_Pago))
            qInsert.Into("Caja_Cantidad_Maxima_Linea", New AccesoDatos.TValue(_Cols.Cantidad_Maxima_Linea))
            qInsert.Into("Caja_Monto_Maximo_Linea", New AccesoDatos.TValue(_Cols.Monto_Maximo_Linea))
            qInsert.Into("Caja_Monto_Maximo_Facturado", New AccesoDatos.TValue(_Cols.Monto_Maximo_Facturado))
            qInsert.Into("Caja_Monto_Maximo_Acumulado", New AccesoDatos.TValue(_Cols.Monto_Maximo_Acumulado))
            qInsert.Into("Caja_Monto_Maximo_Acumulado_Bloqueo", New AccesoDatos.TValue(_Cols.Monto_Maximo_Acumulado_Bloqueo))
            ' The update timestamp comes from the client clock (Now), not from the database clock
            ' that Fecha_CierreZ compares against.
            qInsert.Into("Caja_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            qInsert.Into("Caja_Express", New AccesoDatos.TValue(_Cols.Caja_Express))
            qInsert.Into("Caja_Apartado", New AccesoDatos.TValue(0))
            qInsert.Into("Caja_Enviar_Facturas_MonitorDesp", New AccesoDatos.TValue(_Cols.Enviar_Facturas_MonitorDesp))
            qInsert.Into("Caja_Journal", New AccesoDatos.TValue(_Cols.Caja_Journal))
            qInsert.Into("Caja_Transaccion_Ficohsa", New AccesoDatos.TValue(0))

            ' A failed insert is turned into an exception, so the single catch below does the
            ' logging and returns False, and the consecutive step is skipped.
            If Not qInsert.Execute Then
                Throw New Exception(qInsert.MSG_Error)
            End If

            ' The company parameter Formato_Pais is read through the same connection after the
            ' Caja row exists, and its value is stored in an Integer.
            Dim xParametroPais As New TParametrosEmpresa(_Transaccion.Conexion)
            Dim x As Integer = xParametroPais.ParametroValor(_Cols.Emp_Id, "Formato_Pais")

            ' Only Formato_Pais values 0, 1 and 4 trigger the bulk creation of consecutive
            ' records. For any other value Insert returns True after writing the Caja row alone.
            ' Or evaluates all three comparisons, which has no side effect here.
            If x = 0 Or x = 4 Or x = 1 Then
                Dim xTipoCaja As New TCajaResolucion(_Transaccion.Conexion)
                xTipoCaja.Col.Emp_Id = _Cols.Emp_Id
                xTipoCaja.Col.Suc_Id = _Cols.Suc_Id
                xTipoCaja.Col.Caja_Id = _Cols.Caja_Id

                ' TCajaResolucion is keyed by the three ids just written, so the Caja_Id assigned
                ' above must already be in _Cols. When Insertar_Masivo_Tipo_Consecutivo returns
                ' False, its message reaches _MsgError through the exception.
                If Not xTipoCaja.Insertar_Masivo_Tipo_Consecutivo Then
                    Throw New Exception(xTipoCaja.MSG_Error)
                End If
            End If

            Return True
        Catch ex As Exception
            ' Insert logs under the fixed label "Insert", whereas most other catch blocks in this
            ' class pass ex.Source as the label.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the editable settings of one register, matched by Emp_Id, Suc_Id and Caja_Id from
    ''' _Cols. The key columns and the counters are not in the SET list, so saving a register's
    ''' settings never moves its numbering. The counters left out are Caja_Factura, Caja_Recibo,
    ''' Caja_Operacion, Caja_Apartado, Caja_Devolucion, Caja_Ticket, Caja_CreditoFiscal, Caja_Nota
    ''' and Caja_Anulacion. A failed update is logged under "Modify"; an exception is logged under
    ''' its Source.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            qUpdate.Table = "Caja"

            qUpdate.SetValue("Bodega_Apartado", New AccesoDatos.TValue(_Cols.Bodega_Apartado))
            qUpdate.SetValue("Bodega_Factura", New AccesoDatos.TValue(_Cols.Bodega_Factura))

            qUpdate.SetValue("Cliente_Id", New AccesoDatos.TValue(_Cols.Cliente_Id))
            qUpdate.SetValue("Tipo_Id", New AccesoDatos.TValue(_Cols.Tipo_Id))
            qUpdate.SetValue("SubDoc_Id", New AccesoDatos.TValue(_Cols.SubDoc_Id))
            qUpdate.SetValue("Vendedor_Id", New AccesoDatos.TValue(_Cols.Vendedor_Id))

            qUpdate.SetValue("Caja_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            qUpdate.SetValue("Caja_Muestra_Error", New AccesoDatos.TValue(_Cols.Muestra_Error))
            qUpdate.SetValue("Caja_Utilizada", New AccesoDatos.TValue(_Cols.Utilizada))
            qUpdate.SetValue("Caja_Host", New AccesoDatos.TValue(_Cols.Host))
            qUpdate.SetValue("Caja_Apartado_Pago", New AccesoDatos.TValue(_Cols.Apartado_Pago))
            qUpdate.SetValue("Caja_Facturacion_Negativa", New AccesoDatos.TValue(_Cols.Facturacion_Negativa))
            qUpdate.SetValue("Caja_Facturacion_Pago", New AccesoDatos.TValue(_Cols.Facturacion_Pago))
            qUpdate.SetValue("Caja_Cantidad_Maxima_Linea", New AccesoDatos.TValue(_Cols.Cantidad_Maxima_Linea))
            qUpdate.SetValue("Caja_Monto_Maximo_Linea", New AccesoDatos.TValue(_Cols.Monto_Maximo_Linea))
            qUpdate.SetValue("Caja_Monto_Maximo_Facturado", New AccesoDatos.TValue(_Cols.Monto_Maximo_Facturado))
            qUpdate.SetValue("Caja_Monto_Maximo_Acumulado", New AccesoDatos.TValue(_Cols.Monto_Maximo_Acumulado))
            qUpdate.SetValue("Caja_Monto_Maximo_Acumulado_Bloqueo", New AccesoDatos.TValue(_Cols.Monto_Maximo_Acumulado_Bloqueo))
            ' Every save refreshes Caja_Fec_Actualizacion to the client's current time, even when
            ' no other value changed.
            qUpdate.SetValue("Caja_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            qUpdate.SetValue("Caja_Express", New AccesoDatos.TValue(_Cols.Caja_Express))
            qUpdate.SetValue("Caja_Enviar_Facturas_MonitorDesp", New AccesoDatos.TValue(_Cols.Enviar_Facturas_MonitorDesp))
            qUpdate.SetValue("Caja_Journal", New AccesoDatos.TValue(_Cols.Caja_Journal))

            ' All three key conditions are needed. GetNext_Identity numbers registers per company
            ' and branch, so the same Caja_Id appears in different branches.
            qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qUpdate.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "Modify")
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one register by its three keys. Only after the delete succeeds does it hand the
    ''' executed statement to the audit log.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Concepto takes the runtime type name, so an instance of a class derived from TCaja
            ' logs under that derived name.
            _Bitacora.Concepto = Me.GetType.Name

            Dim qDelete As New AccesoDatos.TDelete(_Transaccion.Conexion)

            qDelete.Table = "Caja"

            qDelete.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qDelete.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qDelete.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qDelete.Execute Then

                ' The log entry holds the table name, the SQL text that qDelete produced, the
                ' three key values from _Cols, a 0 and an empty string. The keys therefore
                ' identify the row that was just removed.
                _Bitacora.Add("Caja", qDelete.SQL, _Cols.Emp_Id, _Cols.Suc_Id, _Cols.Caja_Id, 0, "")

                ' The log is saved in its own transaction. Any error saving it is logged, its
                ' transaction rolled back, and it does not change the result, so Remove returns
                ' True whenever the delete itself succeeded.
                Try
                    _Transaccion.BeginTransaction()
                    If Not _Bitacora.Guardar Then
                        Throw New Exception(_Bitacora.MSG_Error)
                    End If
                    _Transaccion.Commit()
                Catch ex As Exception
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
                    _MsgError = ex.Message
                    _Transaccion.Rollback()
                End Try

                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qDelete.MSG_Error, "Remove")
                _MsgError = qDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one register, with its client and subdocument names, into _Cols. Both joins are LEFT
    ''' joins, so a register whose Cliente_Id or SubDoc_Id has no match is still returned, and
    ''' TIsNull fills its name columns with "NO DEFINIDO" instead of null. The result table replaces
    ''' whatever _Data held, and Record_Load copies the first row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            ' SubDocumento (alias C) is matched on Emp_Id and SubDoc_Id, and Cliente (alias B) on
            ' Emp_Id and Cliente_Id. Names are therefore looked up within the register's own
            ' company.
            Dim w_FieldJoin As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "SubDocumento", "C", True)
            w_FieldJoin.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
            w_FieldJoin.Where(New AccesoDatos.TField("A", "SubDoc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", " SubDoc_Id"))

            Dim w_Join_Cliente As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Cliente", "B", True)
            w_Join_Cliente.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            w_Join_Cliente.Where(New AccesoDatos.TField("A", "Cliente_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", " Cliente_Id"))

            ' This column list must include every column that Record_Load reads by name. If one is
            ' removed here, the lookup in Record_Load throws and ListKey returns False through its
            ' catch.
            xQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Bodega_Apartado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Bodega_Factura"))
            xQuery.Selected(New AccesoDatos.TField("A", "Cliente_Id"))
            xQuery.Selected(New AccesoDatos.TIsNull(New AccesoDatos.TField("B", "Cliente_Nombre"), New AccesoDatos.TValue("NO DEFINIDO"), "Cliente_Nombre"))
            xQuery.Selected(New AccesoDatos.TField("A", "Tipo_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "SubDoc_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Operacion"))
            xQuery.Selected(New AccesoDatos.TIsNull(New AccesoDatos.TField("C", "SubDoc_Nombre"), New AccesoDatos.TValue("NO DEFINIDO"), "SubDoc_Nombre"))
            xQuery.Selected(New AccesoDatos.TField("A", "Vendedor_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Nombre"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Factura"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Devolucion"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Recibo"))

            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Muestra_Error"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Utilizada"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Host"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Apartado_Pago"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Facturacion_Negativa"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Facturacion_Pago"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Cantidad_Maxima_Linea"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Linea"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Facturado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Acumulado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Acumulado_Bloqueo"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Express"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Apartado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Enviar_Facturas_MonitorDesp"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Fec_Ult_Cierre_Z"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Fec_Ult_Cierre_Z_Mensual"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Journal"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Transaccion_Ficohsa"))

            xQuery.From(New AccesoDatos.TFrom("Caja", "A", True))
            xQuery.From(w_FieldJoin)
            xQuery.From(w_Join_Cliente)

            xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            ' The query has three outcomes. If rows are found, the first is loaded into _Cols and
            ' the method returns True. An empty result sets _Eof, puts "No hay datos" in _MsgError
            ' and returns False without logging. A failed query is logged under "ListKey" and
            ' returns False, with _Eof left unchanged.
            If xQuery.Open Then
                If xQuery.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(xQuery.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, xQuery.MSG_Error, "ListKey")
                _MsgError = xQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with an Id/Nombre list of one company's and branch's registers, ordered by name.
    ''' Its filters come from Param, not from _Cols. It leaves _Cols initialized, so Col does not
    ''' describe a listed row afterwards.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Id", "Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Nombre", "Nombre"))

            xQuery.From(New AccesoDatos.TFrom("Caja", "A", True))

            ' Empresa and Sucursal are always applied, so a list never spans companies or
            ' branches.
            xQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
            xQuery.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Sucursal))

            ' TipoFiltro chooses at most one extra condition. TParam.Id filters on an exact
            ' Caja_Id, and TParam.Nombre applies a Parecido match of Caja_Nombre built from
            ' Param.Nombre through TConjunto. Any other value lists every register of the branch.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                xQuery.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                xQuery.Where(New AccesoDatos.TField("Caja_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If

            xQuery.OrdenBy(New AccesoDatos.TField("A", "Caja_Nombre"), AccesoDatos.TipoOrden.Ascendente)

            If xQuery.Open Then
                ' An empty result still counts as success: the method returns True with _Eof set.
                ' Callers therefore tell "no registers" apart from a failed query by _Eof, not by
                ' the return value.
                _Eof = xQuery.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(xQuery.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, xQuery.MSG_Error, "List")
                _MsgError = xQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the stored Caja_Apartado counter from the number the caller placed in
    ''' Col.Caja_Apartado, but only when ExistsTicketApartado finds that number unused for this
    ''' register. It stores the number minus one, so a request for 500 writes 499.
    ''' Actualizar_Consecutivo_Apartado, by contrast, stores Col.Caja_Apartado unchanged and skips
    ''' the check.
    ''' </summary>
    Public Function Numero_Apartado() As Boolean
        Try

            ' If the existence check fails, it returns False with _MsgError set. This method reads
            ' that False the same way as an unused number and goes on to the update.
            If Not ExistsTicketApartado(_Cols.Caja_Apartado) Then
                Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

                qUpdate.Table = "Caja"

                qUpdate.SetValue("Caja_Apartado", New AccesoDatos.TValue(_Cols.Caja_Apartado - 1))
                qUpdate.SetValue("Caja_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

                If qUpdate.Execute Then
                    Return True
                Else
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "Numero_Apartado")
                    _MsgError = qUpdate.MSG_Error
                    Return False
                End If
            Else
                ' A number that is already used is reported only through _MsgError, without
                ' Save_Msg, and the stored counter stays as it was.
                _MsgError = "Ya existe un Apartado con el número " & _Cols.Caja_Apartado
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as Numero_Apartado, for invoices. ExistsTicketFactura checks
    ''' Col.Factura against both ticket and invoice headers. If the number is unused, Caja_Factura
    ''' is set to Col.Factura minus one, so a request for 1201 stores 1200. A number already in use
    ''' returns False with a message naming it, and nothing is logged.
    ''' </summary>
    Public Function Numero_Factura() As Boolean
        Try
            If Not ExistsTicketFactura(_Cols.Factura) Then
                Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

                qUpdate.Table = "Caja"

                ' The subtraction happens on the client, before the value is bound. Col.Factura
                ' keeps the requested value, which is the number that
                ' Registrar_Cambio_Numero_Bitacora records as Bitacora_Numero_Cambio.
                qUpdate.SetValue("Caja_Factura", New AccesoDatos.TValue(_Cols.Factura - 1))
                qUpdate.SetValue("Caja_Fec_Actualizacion", New AccesoDatos.TValue(Now))

                qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

                If qUpdate.Execute Then
                    Return True
                Else
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "Numero_Factura")
                    _MsgError = qUpdate.MSG_Error
                    Return False
                End If
            Else
                _MsgError = "Ya existe una factura con el número " & _Cols.Factura
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one row to Inv_Bitacora_Cambio_Num_Factura recording a change of this register's
    ''' invoice number. The row holds the user, the previous number passed in, the current
    ''' Col.Factura as the new number, and a timestamp from the client clock. Col.Factura must
    ''' therefore hold the new number when this method is called.
    ''' </summary>
    Public Function Registrar_Cambio_Numero_Bitacora(ByVal pUsuario_Id As Integer, ByVal pNumero_Anterior As Long) As Boolean
        Try
            Dim qInsert As New AccesoDatos.TInsert(_Transaccion.Conexion)

            qInsert.Table = "Inv_Bitacora_Cambio_Num_Factura"

            qInsert.Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
            qInsert.Into("Suc_Id", New AccesoDatos.TValue(_Cols.Suc_Id))
            qInsert.Into("Caja_Id", New AccesoDatos.TValue(_Cols.Caja_Id))

            ' GetNext_Bitacora runs its MAX query while the insert is being built. If that query
            ' fails it throws, nothing is inserted, and the catch logs the error under the
            ' exception Source and returns False. The id is unique only per register, because the
            ' maximum is taken within the three keys.
            qInsert.Into("Bitacora_Id", New AccesoDatos.TValue(GetNext_Bitacora))
            qInsert.Into("Bitacora_Fecha", New AccesoDatos.TValue(Now))
            qInsert.Into("Usuario_Id", New AccesoDatos.TValue(pUsuario_Id))
            qInsert.Into("Bitacora_Numero_Original", New AccesoDatos.TValue(pNumero_Anterior))
            qInsert.Into("Bitacora_Numero_Cambio", New AccesoDatos.TValue(_Cols.Factura))


            If qInsert.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qInsert.MSG_Error, "Registrar_Cambio_Numero_Bitacora")
                _MsgError = qInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Col.Factura into Caja_Factura as it is, with no existence check and no minus-one
    ''' step; compare Numero_Factura. A Col.Factura of 1200 leaves 1200 stored.
    ''' </summary>
    Public Function Actualizar_Consecutivo_Factura() As Boolean
        Try
            Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            qUpdate.Table = "Caja"

            qUpdate.SetValue("Caja_Factura", New AccesoDatos.TValue(_Cols.Factura))
            qUpdate.SetValue("Caja_Fec_Actualizacion", New AccesoDatos.TValue(Now))

            qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qUpdate.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "Actualizar_Consecutivo_Factura")
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like Actualizar_Consecutivo_Factura for Caja_Apartado: Col.Caja_Apartado is stored
    ''' unchanged, and Apartado_Encabezado is not consulted.
    ''' </summary>
    Public Function Actualizar_Consecutivo_Apartado() As Boolean
        Try
            Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            qUpdate.Table = "Caja"

            qUpdate.SetValue("Caja_Apartado", New AccesoDatos.TValue(_Cols.Caja_Apartado))
            qUpdate.SetValue("Caja_Fec_Actualizacion", New AccesoDatos.TValue(Now))

            qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qUpdate.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "Actualizar_Consecutivo_Apartado")
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores Col.Devolucion into Caja_Devolucion unchanged. Obtener_Factura_Numero reads this same
    ''' column for the Devolucion consecutive and Actualiza_NumeroTipoConsecutivo increments it, so
    ''' this call also overwrites that counter.
    ''' </summary>
    Public Function Actualizar_Consecutivo_Devolucion() As Boolean
        Try
            Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            qUpdate.Table = "Caja"

            qUpdate.SetValue("Caja_Devolucion", New AccesoDatos.TValue(_Cols.Devolucion))
            qUpdate.SetValue("Caja_Fec_Actualizacion", New AccesoDatos.TValue(Now))

            qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qUpdate.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "Actualizar_Consecutivo_Apartado")
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells whether this register has already used an invoice number. It searches
    ''' Ticket_Encabezado first and, only when nothing is found there, Factura_Encabezado, with the
    ''' same conditions on both. A hit in either table returns True. If either pass fails to run,
    ''' the failure is logged under "Exists", _MsgError is set and the method returns False, the
    ''' same value as "not found".
    ''' </summary>
    Public Function ExistsTicketFactura(ByVal pNuevaFactura_id As Long) As Boolean
        Try
            Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            xQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))

            xQuery.From(New AccesoDatos.TFrom("Ticket_Encabezado", "A", True))

            xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNuevaFactura_id))
            ' Besides the AND conditions, TipoDoc_id values 1 and 4 are added through WhereOR.
            ' TQuery decides how these OR terms are grouped with the key conditions in the
            ' generated SQL.
            xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
            xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(4))

            If xQuery.Open Then
                If xQuery.RowCount = 0 Then
                    ' Clear resets the query builder, so the second pass starts from empty select,
                    ' from and where lists instead of adding to the first query.
                    xQuery.Clear()

                    xQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))

                    xQuery.From(New AccesoDatos.TFrom("Factura_Encabezado", "A", True))

                    xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                    xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                    xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
                    xQuery.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNuevaFactura_id))
                    xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
                    xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(4))

                    If xQuery.Open Then
                        ' In the second pass, any matching row in Factura_Encabezado means the
                        ' number is taken.
                        Return xQuery.RowCount > 0
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, xQuery.MSG_Error, "Exists")
                        _MsgError = xQuery.MSG_Error
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, xQuery.MSG_Error, "Exists")
                _MsgError = xQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells whether this register has already used a layaway number, by searching
    ''' Apartado_Encabezado on Apartado_Id. It has the same two-pass structure, the same TipoDoc_id
    ''' terms and the same failure handling as ExistsTicketFactura, so a failed query also returns
    ''' False.
    ''' </summary>
    Public Function ExistsTicketApartado(ByVal pNuevoApartado_id As Long) As Boolean
        Try
            Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            xQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))

            xQuery.From(New AccesoDatos.TFrom("Apartado_Encabezado", "A", True))

            xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Apartado_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNuevoApartado_id))
            xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
            xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(4))

            If xQuery.Open Then
                If xQuery.RowCount = 0 Then
                    xQuery.Clear()

                    xQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))

                    xQuery.From(New AccesoDatos.TFrom("Apartado_Encabezado", "A", True))

                    xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
                    xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
                    xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
                    xQuery.Where(New AccesoDatos.TField("A", "Apartado_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pNuevoApartado_id))
                    xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(1))
                    xQuery.WhereOR(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(4))

                    If xQuery.Open Then
                        Return xQuery.RowCount > 0
                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, xQuery.MSG_Error, "Exists")
                        _MsgError = xQuery.MSG_Error
                        Return False
                    End If
                Else
                    Return True
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, xQuery.MSG_Error, "Exists")
                _MsgError = xQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one register into _Cols like ListKey, but from Caja alone, without the client and
    ''' subdocument joins. Cliente_Nombre and SubDoc_nombre are selected as empty constants so the
    ''' row still has every column Record_Load reads. After this call, Col.Cliente_Nombre and
    ''' Col.SubDoc_Nombre are empty strings rather than looked-up names.
    ''' </summary>
    Public Function ListKey_FecCierre() As Boolean
        Try
            Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            xQuery.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Bodega_Apartado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Bodega_Factura"))
            xQuery.Selected(New AccesoDatos.TField("A", "Cliente_Id"))
            xQuery.Selected(New AccesoDatos.TValue("", "Cliente_Nombre"))
            xQuery.Selected(New AccesoDatos.TField("A", "Tipo_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "SubDoc_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Operacion"))
            xQuery.Selected(New AccesoDatos.TValue("", "SubDoc_nombre"))
            xQuery.Selected(New AccesoDatos.TField("A", "Vendedor_Id"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Nombre"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Factura"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Devolucion"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Recibo"))

            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Muestra_Error"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Utilizada"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Host"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Apartado_Pago"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Facturacion_Negativa"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Facturacion_Pago"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Cantidad_Maxima_Linea"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Linea"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Facturado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Acumulado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Monto_Maximo_Acumulado_Bloqueo"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Express"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Apartado"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Enviar_Facturas_MonitorDesp"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Fec_Ult_Cierre_Z"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Fec_Ult_Cierre_Z_Mensual"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Journal"))
            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Transaccion_Ficohsa"))

            xQuery.From(New AccesoDatos.TFrom("Caja", "A", True))

            xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If xQuery.Open Then
                If xQuery.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(xQuery.Data)
                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                ' A failed query is raised as an exception so the catch logs it under
                ' "ListKey_FecCierre". An empty result is not logged.
                Throw New Exception(xQuery.MSG_Error)
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey_FecCierre")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the register's Caja_Fec_Ult_Cierre_Z falls on the database server's
    ''' current day. The comparison runs in SQL on both dates formatted as YYYYMMdd, so the time of
    ''' day is ignored: a Z close earlier today matches, and one from yesterday does not. A missing
    ''' row, a non-matching date or a failed query all give False; only an exception is logged.
    ''' </summary>
    Public Function Fecha_CierreZ() As Boolean
        Dim Existe As Boolean = False

        Try
            Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            xQuery.Selected(New AccesoDatos.TField("A", "Caja_Fec_Ult_Cierre_Z"))

            xQuery.From(New AccesoDatos.TFrom("Caja", "A", True))

            xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            ' Getdate() is given as a field expression, so the day compared is the database
            ' server's, not the client Now used by the write methods in this class.
            xQuery.Where(New AccesoDatos.TDateTOString(New AccesoDatos.TField("A", "Caja_Fec_Ult_Cierre_Z"), AccesoDatos.FormatoFechas.YYYYMMdd, ""),
                         AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TDateTOString(New AccesoDatos.TField("", "Getdate()"), AccesoDatos.FormatoFechas.YYYYMMdd, ""))

            If xQuery.Open Then
                Existe = xQuery.RowCount > 0
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Existe = False
        End Try

        ' This line runs on every path, including after an exception, so the method always leaves
        ' _Transaccion.Conexion closed.
        _Transaccion.Conexion.Close()

        Return Existe
    End Function

    ''' <summary>
    ''' Returns True when the last monthly Z close falls in the database's current year and month.
    ''' Both dates are fetched as YYYYMMdd strings and only their first six characters are compared,
    ''' so a close on any day of this month matches and one from last month does not. A null stored
    ''' date cannot convert to a string for Mid; that throws into the catch and gives False.
    ''' </summary>
    Public Function Fecha_CierreZMensual() As Boolean
        Dim Existe As Boolean = False

        Try
            Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            xQuery.Selected(New AccesoDatos.TDateTOString(New AccesoDatos.TField("A", "Caja_Fec_Ult_Cierre_Z_Mensual"), AccesoDatos.FormatoFechas.YYYYMMdd, "Fec_Z_Mensual"))
            ' Getdate() goes through the same formatter, so both strings share the YYYYMMdd layout
            ' that the six-character comparison below relies on.
            xQuery.Selected(New AccesoDatos.TDateTOString(New AccesoDatos.TField("Getdate()"), AccesoDatos.FormatoFechas.YYYYMMdd, "Fec_Actual"))

            xQuery.From(New AccesoDatos.TFrom("Caja", "A", True))

            xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If xQuery.Open Then
                If xQuery.RowCount > 0 Then
                    ' Mid is 1-based, so positions 1 to 6 of a YYYYMMdd string are the year and
                    ' the month.
                    If Mid(xQuery.Data.Rows(0)("Fec_Z_Mensual"), 1, 6) = Mid(xQuery.Data.Rows(0)("Fec_Actual"), 1, 6) Then
                        Existe = True
                    End If
                End If
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Existe = False
        End Try

        ' As in Fecha_CierreZ, the connection is closed on every path before the result is
        ' returned.
        _Transaccion.Conexion.Close()

        Return Existe
    End Function

    ''' <summary>
    ''' Reads one consecutive counter of the register into _Data as a single column named Id. The
    ''' counter is chosen by the name of a TSubTipoConsecutivo member:
    ''' TSubTipoConsecutivo.Nota.ToString gives "Nota", which selects Caja_Nota. The value is left
    ''' in _Data.Tables(0) for the caller; _Cols is not changed and Record_Load is not called. An
    ''' empty result returns True with _Eof set.
    ''' </summary>
    Function Obtener_Factura_Numero(ByVal pSubDoc_Tipo_Consecutivo As String) As Boolean
        Try
            Dim qQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

            ' The If blocks are independent, and each compares against the exact enum member name.
            ' A string that matches no member adds no column to the select.
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Ticket.ToString Then
                qQuery.Selected(New AccesoDatos.TField("A", "Caja_Ticket", "Id"))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.CreditoFiscal.ToString Then
                qQuery.Selected(New AccesoDatos.TField("A", "Caja_CreditoFiscal", "Id"))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Devolucion.ToString Then
                qQuery.Selected(New AccesoDatos.TField("A", "Caja_Devolucion", "Id"))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Nota.ToString Then
                qQuery.Selected(New AccesoDatos.TField("A", "Caja_Nota", "Id"))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Anulacion.ToString Then
                qQuery.Selected(New AccesoDatos.TField("A", "Caja_Anulacion", "Id"))
            End If

            qQuery.From(New AccesoDatos.TFrom("Caja", "A", True))

            qQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qQuery.Open Then
                _Eof = qQuery.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(qQuery.Data)
                _MsgError = ""

                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qQuery.MSG_Error, "Obtener_Factura_Numero")
                _MsgError = qQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Advances one consecutive counter by one, chosen by TSubTipoConsecutivo member name as in
    ''' Obtener_Factura_Numero. The increment is written in the SQL as the column plus 1, so it
    ''' applies to the value stored when the statement runs, not to a value read earlier. A stored
    ''' Caja_Nota of 41 becomes 42, whatever copy the caller holds.
    ''' </summary>
    Function Actualiza_NumeroTipoConsecutivo(ByVal pSubDoc_Tipo_Consecutivo As String) As Boolean
        Try
            Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            qUpdate.Table = "Caja"

            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Ticket.ToString Then
                qUpdate.SetValue("Caja_Ticket", New AccesoDatos.TExpOperation(New AccesoDatos.TField("", "Caja_Ticket"), AccesoDatos.OperacionExp.Suma, New AccesoDatos.TValue(1)))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.CreditoFiscal.ToString Then
                qUpdate.SetValue("Caja_CreditoFiscal", New AccesoDatos.TExpOperation(New AccesoDatos.TField("", "Caja_CreditoFiscal"), AccesoDatos.OperacionExp.Suma, New AccesoDatos.TValue(1)))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Devolucion.ToString Then
                qUpdate.SetValue("Caja_Devolucion", New AccesoDatos.TExpOperation(New AccesoDatos.TField("", "Caja_Devolucion"), AccesoDatos.OperacionExp.Suma, New AccesoDatos.TValue(1)))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Nota.ToString Then
                qUpdate.SetValue("Caja_Nota", New AccesoDatos.TExpOperation(New AccesoDatos.TField("", "Caja_Nota"), AccesoDatos.OperacionExp.Suma, New AccesoDatos.TValue(1)))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Anulacion.ToString Then
                qUpdate.SetValue("Caja_Anulacion", New AccesoDatos.TExpOperation(New AccesoDatos.TField("", "Caja_Anulacion"), AccesoDatos.OperacionExp.Suma, New AccesoDatos.TValue(1)))
            End If

            qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qUpdate.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "Actualiza_NumeroTipoConsecutivo")
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets one consecutive counter directly to pDoc_Inicio, chosen by the same enum-name match.
    ''' After Caja_Ticket is set to 1000, one call to Actualiza_NumeroTipoConsecutivo with "Ticket"
    ''' leaves 1001 stored.
    ''' </summary>
    Function SetInicializaNumero_TipoConsecutivo(ByVal pSubDoc_Tipo_Consecutivo As String, pDoc_Inicio As Long) As Boolean
        Try
            Dim qUpdate As New AccesoDatos.TUpdate(_Transaccion.Conexion)

            qUpdate.Table = "Caja"

            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Ticket.ToString Then
                qUpdate.SetValue("Caja_Ticket", New AccesoDatos.TValue(pDoc_Inicio))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.CreditoFiscal.ToString Then
                qUpdate.SetValue("Caja_CreditoFiscal", New AccesoDatos.TValue(pDoc_Inicio))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Devolucion.ToString Then
                qUpdate.SetValue("Caja_Devolucion", New AccesoDatos.TValue(pDoc_Inicio))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Nota.ToString Then
                qUpdate.SetValue("Caja_Nota", New AccesoDatos.TValue(pDoc_Inicio))
            End If
            If pSubDoc_Tipo_Consecutivo = AccesoTablas.TSubTipoConsecutivo.Anulacion.ToString Then
                qUpdate.SetValue("Caja_Anulacion", New AccesoDatos.TValue(pDoc_Inicio))
            End If

            qUpdate.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            qUpdate.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            qUpdate.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            If qUpdate.Execute Then
                Return True
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, qUpdate.MSG_Error, "SetInicializaNumero_TipoConsecutivo")
                _MsgError = qUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into _Cols. Callers must first load a table with at least
    ''' one row and all the columns read here, as ListKey and ListKey_FecCierre do. Initialize runs
    ''' first, and then each field is assigned from the row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Caja_Id = .Item("Caja_Id")
            ' Nullable text columns fall back to "" and nullable counters to 0 through IIf. IIf
            ' evaluates both branches, which does no harm here because reading a null item just
            ' returns DBNull.
            _Cols.Bodega_Apartado = IIf(Not IsDBNull(.Item("Bodega_Apartado")), .Item("Bodega_Apartado"), "")
            _Cols.Bodega_Factura = IIf(Not IsDBNull(.Item("Bodega_Factura")), .Item("Bodega_Factura"), "")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            _Cols.Cliente_Nombre = .Item("Cliente_Nombre")
            _Cols.Tipo_Id = .Item("Tipo_Id")
            _Cols.SubDoc_Id = .Item("SubDoc_Id")
            _Cols.Operacion_id = .Item("Caja_Operacion")
            ' SubDoc_nombre finds the column that ListKey aliases as SubDoc_Nombre, because
            ' DataTable column lookup ignores case by default.
            _Cols.SubDoc_Nombre = .Item("SubDoc_nombre")
            _Cols.Vendedor_Id = .Item("Vendedor_Id")
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Caja_Nombre")), .Item("Caja_Nombre"), "")
            _Cols.Factura = IIf(Not IsDBNull(.Item("Caja_Factura")), .Item("Caja_Factura"), 0)
            _Cols.Devolucion = IIf(Not IsDBNull(.Item("Caja_Devolucion")), .Item("Caja_Devolucion"), 0)
            _Cols.Recibo = IIf(Not IsDBNull(.Item("Caja_Recibo")), .Item("Caja_Recibo"), 0)

            _Cols.Muestra_Error = IIf(Not IsDBNull(.Item("Caja_Muestra_Error")), .Item("Caja_Muestra_Error"), "")
            _Cols.Utilizada = IIf(Not IsDBNull(.Item("Caja_Utilizada")), .Item("Caja_Utilizada"), "")
            _Cols.Host = IIf(Not IsDBNull(.Item("Caja_Host")), .Item("Caja_Host"), "")
            _Cols.Apartado_Pago = IIf(Not IsDBNull(.Item("Caja_Apartado_Pago")), .Item("Caja_Apartado_Pago"), "")
            _Cols.Facturacion_Negativa = IIf(Not IsDBNull(.Item("Caja_Facturacion_Negativa")), .Item("Caja_Facturacion_Negativa"), "")
            _Cols.Facturacion_Pago = IIf(Not IsDBNull(.Item("Caja_Facturacion_Pago")), .Item("Caja_Facturacion_Pago"), "")
            _Cols.Cantidad_Maxima_Linea = IIf(Not IsDBNull(.Item("Caja_Cantidad_Maxima_Linea")), .Item("Caja_Cantidad_Maxima_Linea"), "")
            _Cols.Monto_Maximo_Linea = IIf(Not IsDBNull(.Item("Caja_Monto_Maximo_Linea")), .Item("Caja_Monto_Maximo_Linea"), "")
            _Cols.Monto_Maximo_Facturado = IIf(Not IsDBNull(.Item("Caja_Monto_Maximo_Facturado")), .Item("Caja_Monto_Maximo_Facturado"), "")
            _Cols.Monto_Maximo_Acumulado = IIf(Not IsDBNull(.Item("Caja_Monto_Maximo_Acumulado")), .Item("Caja_Monto_Maximo_Acumulado"), "")
            _Cols.Monto_Maximo_Acumulado_Bloqueo = IIf(Not IsDBNull(.Item("Caja_Monto_Maximo_Acumulado_Bloqueo")), .Item("Caja_Monto_Maximo_Acumulado_Bloqueo"), "")
            _Cols.Caja_Express = IIf(Not IsDBNull(.Item("Caja_Express")), .Item("Caja_Express"), 0)
            _Cols.Caja_Apartado = IIf(Not IsDBNull(.Item("Caja_Apartado")), .Item("Caja_Apartado"), 0)
            _Cols.Enviar_Facturas_MonitorDesp = IIf(Not IsDBNull(.Item("Caja_Enviar_Facturas_MonitorDesp")), .Item("Caja_Enviar_Facturas_MonitorDesp"), 0)
            ' The two Z-close dates are converted with CType and no null check, unlike most
            ' columns above. These columns must therefore hold a date for Record_Load to finish,
            ' since converting DBNull to Date throws.
            _Cols.Fec_Ult_Cierre_Z = CType(.Item("Caja_Fec_Ult_Cierre_Z"), Date)
            _Cols.Fec_Ult_Cierre_Z_Mensual = CType(.Item("Caja_Fec_Ult_Cierre_Z_Mensual"), Date)
            _Cols.Caja_Journal = .Item("Caja_Journal")
            _Cols.Transaccion_Ficohsa = .Item("Caja_Transaccion_Ficohsa")
        End With
    End Sub

    ''' <summary>
    ''' Next Caja_Id within one company and branch: the highest existing id plus one. Existing
    ''' ids 1, 2 and 5 give 6. A branch with no registers gives 1; a failed query throws.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

        ' MAX over zero rows still returns one row whose Maximo is null. That is why the code
        ' tests for DBNull instead of checking for a missing row.
        xQuery.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Caja_id"), "Maximo"))

        xQuery.From(New AccesoDatos.TFrom("Caja", "A", True))

        xQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
        xQuery.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))


        If xQuery.Open Then
            If Not IsDBNull(xQuery.Data.Rows(0)("Maximo")) Then
                Return (xQuery.Data.Rows(0)("Maximo") + 1)
            Else
                Return 1
            End If
        Else
            Throw New Exception(xQuery.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Next audit id for the number-change log, counted per register. Existing 1 to 7 gives 8,
    ''' and an empty log gives 1; a failed query throws.
    ''' </summary>
    Protected Function GetNext_Bitacora() As Long
        Dim xQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

        xQuery.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Bitacora_Id"), "Maximo"))

        xQuery.From(New AccesoDatos.TFrom("Inv_Bitacora_Cambio_Num_Factura", "A", True))

        xQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
        xQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
        xQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))


        If xQuery.Open Then
            ' Null handling matches GetNext_Identity: a register with no log rows yet gets
            ' Bitacora_Id 1.
            If Not IsDBNull(xQuery.Data.Rows(0)("Maximo")) Then
                Return (xQuery.Data.Rows(0)("Maximo") + 1)
            Else
                Return 1
            End If
        Else
            Throw New Exception(xQuery.MSG_Error)
        End If
    End Function

End Class
