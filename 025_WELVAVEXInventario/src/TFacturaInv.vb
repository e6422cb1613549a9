' Loads one sale document by its five-part key (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id)
' into _Data as a set of named tables. It reads the Ticket tables first and falls back to the
' history path when no header is found there. ListKey builds the header query, left-joins
' Factura_Devolucion to decide whether service lines count, and then adds the detail, lot, tax,
' service and service-tax tables. Each table comes from a helper that takes a flag choosing work
' or history tables and that filters by the key held in Col, so Col must be filled before ListKey
' runs. Failures are logged through Metodos.Save_Msg and left in _MsgError while the method
' returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Partial Public Class TFacturaInv
    Inherits TManagerTable
    ''' <summary>
    ''' Holds the record whose five key fields (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id)
    ''' filter every query in this class, so it must be populated before ListKey is called.
    ''' </summary>
    Private _Cols As New TRegFactura
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Assigning a new TRegFactura replaces the whole key source, so the next ListKey call queries
    ''' the document described by the new instance rather than editing the old one.
    ''' </summary>
    Public Property Col As TRegFactura
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegFactura)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Return True
    End Function
    Public Overrides Function Modify() As Boolean
        Return True
    End Function
    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' CUANDO SE TRABAJA CON EL CONSECUTIVO PRINCIPAL DE CADA TIPO DE DOCUMENTO DE INVENTARIO
    Public Overrides Function ListKey() As Boolean
        ' Every exception raised inside, including the explicit throws for a lot-loading error or
        ' a failed header query, ends in the Catch below, so callers only see False plus the text
        ' in _MsgError.
        Try
            Dim _Select As New TQuery(_Transaccion.Conexion)
            Dim _DtImpuesto As DataTable = Nothing
            Dim _DtServicios As DataTable = Nothing
            Dim _DtServiciosImpuestos As DataTable = Nothing

            ' SE CARGAN LOS DATOS QUE SE VAN A UTILIZAR PARA EL FROM O JOIN DE LA CONSULTA
            Dim _Case As New TCase(New TIsNull(New TField("FD", "Devolucion_Id"), New TValue(0)), New TValue(0), "Factura_Servicios")
            _Case.AddWhen(New TValue(0), New TField("A", "Factura_Servicios"))
            ' A left join keeps headers that have no return; the five conditions below tie the
            ' return to this exact invoice through its TipoDoc_Factura, Suc_Factura and
            ' Caja_Factura columns rather than the return's own key columns.
            Dim _Join As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "FD", True)
            _Join.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
            _Join.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Factura"))
            _Join.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Factura"))
            _Join.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Factura"))
            _Join.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))
            ' *****************************************************************+++++++++++
            ' EN ESTA PRIMERA PARTE SE EJECUTA CONSULTA SOBRE LA TABLA "Ticket_Encabezado"
            ' *****************************************************************+++++++++++
            _Select.Selected(New TField("A", "Emp_Id"))
            _Select.Selected(New TField("A", "TipoDoc_id"))
            _Select.Selected(New TField("A", "Suc_Id"))
            _Select.Selected(New TField("A", "Caja_Id"))
            _Select.Selected(New TField("A", "Factura_Id"))
            _Select.Selected(New TField("A", "Tipo_Id"))
            _Select.Selected(New TField("A", "SubDoc_id"))
            _Select.Selected(New TField("A", "Bodega_Id"))
            _Select.Selected(New TField("A", "Cliente_Id"))
            _Select.Selected(New TField("A", "Factura_Cliente"))
            _Select.Selected(New TField("A", "Factura_Cliente_Telefono"))
            _Select.Selected(New TField("A", "Factura_Cliente_Direccion"))
            _Select.Selected(New TField("A", "Factura_Cliente_Cedula"))
            _Select.Selected(New TField("A", "Factura_Cliente_Plazo"))
            _Select.Selected(New TField("A", "Factura_Cliente_Precio"))
            _Select.Selected(New TField("A", "Operacion_id"))
            _Select.Selected(New TField("A", "Cierre_id"))
            _Select.Selected(New TField("A", "Usuario_Id"))
            _Select.Selected(New TField("A", "Factura_Usuario"))
            _Select.Selected(New TField("A", "Vendedor_Id"))
            _Select.Selected(New TField("A", "Factura_Vendedor"))
            _Select.Selected(New TField("A", "Factura_Fecha"))
            _Select.Selected(New TField("A", "Factura_Articulos"))
            _Select.Selected(New TField("A", "Factura_Puntos"))
            _Select.Selected(New TField("A", "Factura_Costo"))
            _Select.Selected(New TField("A", "Factura_Exento"))
            _Select.Selected(New TField("A", "Factura_Exento_Bruto"))
            _Select.Selected(New TField("A", "Factura_Gravado"))
            _Select.Selected(New TField("A", "Factura_Gravado_Bruto"))
            _Select.Selected(New TField("A", "Factura_Subtotal"))
            _Select.Selected(New TField("A", "Factura_Descuento"))
            _Select.Selected(New TField("A", "Factura_Impuesto"))
            _Select.Selected(New TField("A", "Factura_Gasto"))
            _Select.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            _Select.Selected(New TField("A", "Factura_Redondeo"))
            _Select.Selected(New TField("A", "Factura_Total"))
            _Select.Selected(New TField("A", "Factura_Saldo"))
            _Select.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            _Select.Selected(New TField("A", "Factura_AcumMonedero"))
            _Select.Selected(New TField("A", "MonederoTarj_id"))
            _Select.Selected(New TField("A", "Factura_OnLine"))
            _Select.Selected(New TField("A", "Factura_FP_Efectivo"))
            _Select.Selected(New TField("A", "Factura_FP_Tarjeta"))
            _Select.Selected(New TField("A", "Factura_FP_Cheque"))
            _Select.Selected(New TField("A", "Factura_FP_Monedero"))
            _Select.Selected(New TField("A", "Factura_FP_NotaCredito"))
            _Select.Selected(New TField("A", "Factura_FP_Cupon"))
            _Select.Selected(New TField("A", "Factura_FP_Puntos"))
            _Select.Selected(New TField("A", "Factura_Costo_Dolar"))
            _Select.Selected(New TField("A", "Factura_Cedi"))
            _Select.Selected(New TField("A", "PreFactura_id"))
            _Select.Selected(New TField("A", "Factura_Unidad_Simbolo"))
            _Select.Selected(New TField("A", "Serie_id"))
            _Select.Selected(New TField("A", "Resolucion_id"))
            _Select.Selected(New TField("A", "Identificacion_Id"))
            _Select.Selected(New TField("A", "Identificacion_Nombre"))
            _Select.Selected(New TField("A", "Identificacion_Direccion"))
            _Select.Selected(New TField("A", "Factura_Estado"))
            _Select.Selected(New TField("A", "Factura_Descuento_FP"))
            _Select.Selected(New TField("A", "Factura_Descuento_Tarjeta_FP"))
            _Select.Selected(New TField("A", "Factura_Numero"))
            _Select.Selected(New TField("A", "Factura_Clave_Numerica"))
            _Select.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            _Select.Selected(New TField("A", "Factura_Folio_Electronico"))
            _Select.Selected(New TField("A", "Factura_Correo"))
            _Select.Selected(New TField("A", "Formato_Id_Identificacion"))
            _Select.Selected(New TField("A", "Factura_Exonera_Tipo"))
            _Select.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            _Select.Selected(New TField("A", "Factura_Exonera_Nombre"))
            _Select.Selected(New TField("A", "Factura_Exonera_Fecha"))
            _Select.Selected(New TField("A", "Factura_Exonera_Porcentaje"))
            ' The computed CASE column is selected last, so the header table carries
            ' Factura_Servicios already adjusted for returns, and the service branches below read
            ' that value instead of the raw column.
            _Select.Selected(_Case)

            _Select.From(New TFrom("Ticket_Encabezado", "A", True))
            _Select.From(_Join)

            ' These five equality filters use the key from _Cols; a key field left at its default
            ' simply matches no row and sends control to the history branch.
            _Select.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Select.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Select.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Select.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Select.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If _Select.Open Then
                ' *****************************************************************+++++++++++
                ' SI EXISTE EN LA TABLA DE TRABAJO
                ' SE OBTIENEN LOS RESULTADOS OBTENIDOS SOBRE EL QUERY
                ' *****************************************************************+++++++++++
                If _Select.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' _MsgError is cleared before Consultar_Detalle_Lote so that the check right
                    ' after it reacts only to an error set during that call, not to a message left
                    ' by an earlier run.
                    _MsgError = ""

                    ' SE OBTIENEN LOS DETALLES DE LA TABLA DE TICKET PRINCIPAL CORRESPONDIENTES A LA TABLA DE TRABAJO
                    Dim _Dt_Lote As DataTable = Me.Consultar_Detalle_Lote(False)

                    ' SI HAY ERROR EN LA DEVOLUCION DE LOS DATOS, ENTONCES SE ORIGINA UN MENSAJE DE ERROR
                    If _MsgError <> "" Then
                        Throw New System.Exception(_MsgError)
                    End If

                    ' SE CAMBIA EL NOMBRE DE LA TABLA ENCABEZADO EN CASO DE SER NECESARIO
                    _Select.Data.TableName = "Encabezado"
                    ' SE AGREGA LA TABLA DEL SELECT AL DATATABLE PRINCIPAL
                    _Data.Tables.Add(_Select.Data)

                    ' SE AGREGA DETALLE 
                    _Data.Tables.Add(Consultar_Detalle(True))
                    ' SE CARGA DETALLE LOTE
                    _Data.Tables.Add(_Dt_Lote)
                    ' SE CARGA IMPUESTO
                    If Cargar_Impuestos(False, _DtImpuesto) Then
                        _Data.Tables.Add(_DtImpuesto)
                    End If
                    ' SERVICIOS
                    If Cargar_Servicios(False, _DtServicios) Then
                        ' Rows(0) is safe here because RowCount was checked above; a value of 0
                        ' (no services, or a linked return) still adds the table, but emptied, so
                        ' readers get the Servicios columns with no rows.
                        If _Select.Data.Rows(0).Item("Factura_Servicios") > 0 Then
                            _Data.Tables.Add(_DtServicios)
                        Else
                            _DtServicios.Rows.Clear()
                            _Data.Tables.Add(_DtServicios)
                        End If
                    End If
                    ' SERVICIOS IMPUESTOS
                    If Cargar_Servicios_Impuestos(False, _DtServiciosImpuestos) Then
                        If _Select.Data.Rows(0).Item("Factura_Servicios") > 0 Then
                            _Data.Tables.Add(_DtServiciosImpuestos)
                        Else
                            _DtServiciosImpuestos.Rows.Clear()
                            _Data.Tables.Add(_DtServiciosImpuestos)
                        End If
                    End If
                Else
                    ' *****************************************************************+++++++++++
                    ' SI NO EXISTE EN LA TABLA DE TRABAJO
                    ' SE OBTIENEN LOS RESULTADOS SOBRE LA TABLA DE HISTORICO 
                    ' *****************************************************************+++++++++++
                    If Not Me.Consultar_Historico() Then
                        _MsgError = "No hay datos"
                        Return False
                    End If

                    ' Reset again so that the lot check below tests only what
                    ' Consultar_Detalle_Lote reports for the history tables.
                    _MsgError = ""
                    ' SE OBTIENEN LOS DETALLES DE LA TABLA DE TICKET HISTORICA CORRESPONDIENTES A LA TABLA DE TRABAJO
                    Dim _Dt_Lote As DataTable = Me.Consultar_Detalle_Lote(True)
                    ' SI HAY ERROR EN LA DEVOLUCION DE LOS DATOS, ENTONCES SE ORIGINA UN MENSAJE DE ERROR
                    If _MsgError <> "" Then
                        Throw New Exception(_MsgError)
                    End If
                    ' SE AGREGAN LOS DATOS DE LA TABLA DE HISTORICO DEL DETALLE AL DATA PRINCIPAL
                    _Data.Tables.Add(Me.Consultar_Detalle_Historico(True))

                    ' SE AGREGAN LOS DATOS DE LA TABLA DE HISTORICO DEL DETALLE LOTE AL DATA PRINCIPAL
                    _Data.Tables.Add(_Dt_Lote)


                    ' Uses the history flag so tax rows come from the same table family as the
                    ' header found in history.
                    If Cargar_Impuestos(True, _DtImpuesto) Then
                        _Data.Tables.Add(_DtImpuesto)
                    End If

                    ' SERVICIOS
                    If Cargar_Servicios(True, _DtServicios) Then
                        ' Unlike the work branch, this reads the header through
                        ' _Data.Tables("Encabezado"), so it relies on that table being present
                        ' after Consultar_Historico; if it is missing the lookup yields Nothing
                        ' and the resulting exception is caught below and returned as False.
                        If _Data.Tables("Encabezado").Rows(0).Item("Factura_Servicios") > 0 Then
                            _Data.Tables.Add(_DtServicios)
                        Else
                            _DtServicios.Rows.Clear()
                            _Data.Tables.Add(_DtServicios)
                        End If
                    End If

                    ' SERVICIOS IMPUESTOS
                    If Cargar_Servicios_Impuestos(True, _DtServiciosImpuestos) Then
                        ' Applies the same greater-than-zero test to the history header before
                        ' keeping or emptying the service-tax rows.
                        If _Data.Tables("Encabezado").Rows(0).Item("Factura_Servicios") > 0 Then

                            _Data.Tables.Add(_DtServiciosImpuestos)
                        Else
                            _DtServiciosImpuestos.Rows.Clear()
                            _Data.Tables.Add(_DtServiciosImpuestos)
                        End If
                    End If

                End If
                ' True is returned when either branch completes, even if some optional tables
                ' (taxes, services, service taxes) were skipped because their helper returned
                ' False.
                Return True
            Else
                ' A failed header query is turned into an exception so that it passes through the
                ' single Catch, which logs it and copies its text into _MsgError.
                Throw New System.Exception(_Select.MSG_Error)
            End If
        Catch ex As Exception
            ' The message is both logged and stored in _MsgError, and that stored text is what
            ' callers read after a False result.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#Region "Servicio "
    ''' <summary>
    ''' Loads the service lines for the key in _Cols into pDtServicios, naming the table
    ''' "Servicios"; pBuscar_Histo picks the history table instead of the working ticket table. It
    ''' returns True only when the query opens, and the output parameter is left unchanged
    ''' otherwise.
    ''' </summary>
    Private Function Cargar_Servicios(ByVal pBuscar_Histo As Boolean, ByRef pDtServicios As DataTable) As Boolean
        Try
            Dim _Select As New TQuery(_Transaccion.Conexion)
            _Select.Selected(New TField("A", "Emp_id"))
            _Select.Selected(New TField("A", "TipoDoc_id"))
            _Select.Selected(New TField("A", "Suc_id"))
            _Select.Selected(New TField("A", "Caja_id"))
            _Select.Selected(New TField("A", "Factura_id"))
            _Select.Selected(New TField("A", "Servicio_id"))
            ' Aliases rename Detalle_Monto, Detalle_Impuesto and Detalle_Total to Monto, Impuesto
            ' and Total, so consumers of the Servicios table must use the short names, while
            ' Detalle_Saldo keeps its name.
            _Select.Selected(New TField("A", "Detalle_Monto", "Monto"))
            _Select.Selected(New TField("A", "Detalle_Impuesto", "Impuesto"))
            _Select.Selected(New TField("A", "Detalle_Total", "Total"))
            _Select.Selected(New TField("A", "Detalle_Saldo", "Detalle_Saldo"))

            ' The flag comes from ListKey: True when the header was found only in history, so the
            ' service rows come from the same source as the header.
            If pBuscar_Histo Then
                _Select.From(New TFrom("Factura_Detalle_Servicio", "A", True))
            Else
                _Select.From(New TFrom("Ticket_Detalle_Servicio", "A", True))
            End If
            _Select.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Select.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Select.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Select.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Select.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If _Select.Open Then
                _Select.Data.TableName = "Servicios"
                pDtServicios = _Select.Data
                Return True
            Else
                ' A query that fails to open is logged with the method name as source but does not
                ' set _MsgError, so ListKey just omits the table and can still return True.
                Metodos.Save_Msg(Me, _Select.MSG_Error, "Cargar_Servicios")
                Return False
            End If
        Catch ex As Exception
            ' Exceptions, unlike a failed open, are also copied into _MsgError, which ListKey does
            ' not check after this call.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the tax rows attached to each service line of the document into a table named
    ''' "Servicio_Impuesto", with the same key filter and the same work/history switch as
    ''' Cargar_Servicios. Each row carries the applied percentage together with the original and
    ''' exemption percentages.
    ''' </summary>
    Private Function Cargar_Servicios_Impuestos(ByVal pBuscar_Histo As Boolean, ByRef pDtServiciosImpuestos As DataTable) As Boolean
        Try
            Dim _Select As New TQuery(_Transaccion.Conexion)
            _Select.Selected(New TField("A", "Emp_Id"))
            _Select.Selected(New TField("A", "TipoDoc_id"))
            _Select.Selected(New TField("A", "Suc_Id"))
            _Select.Selected(New TField("A", "Caja_Id"))
            _Select.Selected(New TField("A", "Factura_Id"))
            _Select.Selected(New TField("A", "Servicio_Id"))
            _Select.Selected(New TField("A", "Impuesto_Id"))
            _Select.Selected(New TField("A", "Impuesto_Porc"))
            _Select.Selected(New TField("A", "Impuesto_Monto"))
            _Select.Selected(New TField("A", "Impuesto_Porc_Original"))
            _Select.Selected(New TField("A", "Impuesto_Porc_Exoneracion"))
            ' True reads the history service-tax table so these rows match the history service
            ' lines loaded with the same flag.
            If pBuscar_Histo Then
                _Select.From(New TFrom("Factura_Detalle_Servicio_Impuesto", "A", True))
            Else
                _Select.From(New TFrom("Ticket_Detalle_Servicio_Impuesto", "A", True))
            End If
            _Select.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Select.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Select.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Select.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Select.Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' On success the query's own table is handed back by reference after renaming; ListKey
            ' then keeps it or clears its rows depending on the header's Factura_Servicios.
            If _Select.Open Then
                _Select.Data.TableName = "Servicio_Impuesto"
                pDtServiciosImpuestos = _Select.Data
                Return True
            Else
                ' As in Cargar_Servicios, a failed open is only logged and leaves _MsgError as it
                ' was, so the caller sees just a False return.
                Metodos.Save_Msg(Me, _Select.MSG_Error, "Cargar_Servicios_Impuestos")
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
    
End Class
