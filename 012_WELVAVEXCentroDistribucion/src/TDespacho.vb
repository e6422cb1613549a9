' Manages dispatch headers in the Inv_Despacho_Encabezado table for a distribution center. It can
' insert a header, load one dispatch with its detail and lot tables, list dispatches through a
' stored procedure, and update a dispatch inside a transaction. The working record is kept in
' _Cols for the header and _ColsDetalleLote for lots. Callers fill these through Col and Cols_Lote
' before calling Insert, ListKey or Modify. Each update checks the stored state first, then runs
' header, detail and lot steps in a fixed order and rolls back on the first failure. Errors are
' reported by returning False, with the text in _MsgError and a log entry written through
' Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion
Imports Welvavex.Parametros

Imports System.Threading
Imports System.Data.SqlClient

Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.FacturacionElectronica.WCF_FE
Imports WELVAVEX.Comunicacion.WCF_Email

Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Inventario

Partial Public Class TDespacho
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Current header record. Insert writes its values, ListKey filters on its key fields and
    ''' refills it through Record_Load, and Modify works from it.
    ''' </summary>
    Private _Cols As TRegDespacho
    ''' <summary>
    ''' Lot-level detail record that goes with the header, exposed through Cols_Lote.
    ''' </summary>
    Private _ColsDetalleLote As TRegDespachoDetalleLote
    Private _ParamEmpresa As TParametrosEmpresa
    Private _ParamSucursal As TParametrosSucursal

    Private _Caja As WELVAVEX.Catalogos.TCaja
    Private _OperacionCaja As WELVAVEX.Facturacion.TOperacionCaja
    Private _Factura As WELVAVEX.Facturacion.TFactura
    Private _Cliente As WELVAVEX.Catalogos.TCliente
    Private _Subdocumento As TSubDocumento
    Private _PreFactura As TPrefacProforma
    Private _CajaResolucion As TCajaResolucion

    Private _FacturaSub As System.Data.DataTable
    Private _ArticuloFact As System.Data.DataTable
    Private _FacturasGeneradas As ArrayList
    Private _SubPedidosXImprimir As List(Of TRegDespacho)
    Private _Factura_Directo As Boolean


    Private _SucursalActual As String
    Private _SucEmail As String
    Private _ClienteActual As String
    Private _DocumentoActual As Integer
    Private _ClienteTelefono As String
    Private _ClienteDireccion As String
    Private _ClienteEmail As String
    Private _DestinoEmail As String
    Private _EmpresaNombre As String


    'FACTURA
    Private _CBTotal As Double
    Private _DescTotal As Double
    Private _ImpuestoTotal As Double
    Private _GastoTotal As Double
    Private _CNTotal As Double
    Private _DtDetalle As DataTable
    Private _TituloHtml As String
    Private _Cant_Lineas As Integer
    Private _DetalleFact As TRegArrayFacturas
    ''' <summary>
    ''' Both resolution flags start False, so neither option is active unless something sets it.
    ''' </summary>
    Private _Usa_Solo_Resolucion_Activa As Boolean = False
    Private _Usa_Ambas_Resoluciones_AC_PE As Boolean = False

    Private _FacturaExonerada As Boolean
    Private _PorcExoneracion As Double

    Private _DatosFactura As System.Data.DataSet

    'FACTURA - ELECTRO 
    Private _Factura_Electronica As TFacturaElectronica
    Private _ExisteExoneracion As Boolean = False

    Private _feClient As WELVAVEX.FacturacionElectronica.WCF_FE.FacturaElectronicaClient
    Private _FEReceptor As WELVAVEX.FacturacionElectronica.Receptor
    Private _FETipoIdentificacion As WELVAVEX.FacturacionElectronica.TipoIdentificacion

    ''' <summary>
    ''' _Desp_Estatus and _Desp_Estado_Preparado hold the same code "PR", so changing one does not
    ''' change the other.
    ''' </summary>
    Private Const _Desp_Comentario As String = "Subpedido Redistribuido"
    Private Const _Desp_Estatus As String = "PR"
    Private Const _Desp_Estado_Preparado As String = "PR"
    Private Const _Desp_Estado_Auditado As String = "AU"

    Private _Esquema_Email_Factura As Integer = 7

    ''' <summary>
    ''' Passes the connection to the base manager and creates empty header and lot records, so Col
    ''' and Cols_Lote are not Nothing right after construction.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegDespacho()
        _ColsDetalleLote = New TRegDespachoDetalleLote
    End Sub

    ''' <summary>
    ''' The setter replaces the record object itself, so later Insert or ListKey calls read and
    ''' write the instance the caller assigned.
    ''' </summary>
    Public Property Col() As TRegDespacho
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegDespacho)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the list reference itself, so callers can change its contents even though the
    ''' property is read-only.
    ''' </summary>
    Public ReadOnly Property FacturasGeneradas As ArrayList
        Get
            Return _FacturasGeneradas
        End Get
    End Property

    ''' <summary>
    ''' Like FacturasGeneradas, this hands out the live list rather than a copy.
    ''' </summary>
    Public ReadOnly Property SubPedidosXImprimir() As List(Of TRegDespacho)
        Get
            Return Me._SubPedidosXImprimir
        End Get
    End Property

    Public Property Cols_Lote() As TRegDespachoDetalleLote
        Get
            Return _ColsDetalleLote
        End Get
        Set(ByVal Value As TRegDespachoDetalleLote)
            _ColsDetalleLote = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one insert with every header column taken from _Cols. It does not open a transaction,
    ''' so it joins whatever transaction the caller has started on Transaccion.Conexion. ListKey
    ''' reads columns such as Desp_Impreso and Desp_Fecha_Activado that this insert does not set.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim iInsert As New TInsert(Transaccion.Conexion)

            ' Any SubPedido_Id the caller set is overwritten before the insert is built. If the
            ' insert then fails, _Cols still holds the newly fetched id.
            Me._Cols.SubPedido_Id = GetNext_Identity()              ''Asigna la llave primaria 

            iInsert.Table = "Inv_Despacho_Encabezado"

            iInsert.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            iInsert.Into("CEDI_Id", New TValue(Me._Cols.CEDI_Id))
            iInsert.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
            iInsert.Into("Bodega_CEDI", New TValue(Me._Cols.Bodega_CEDI))
            iInsert.Into("Pedido_Id", New TValue(Me._Cols.Pedido_Id))
            iInsert.Into("SubPedido_Id", New TValue(Me._Cols.SubPedido_Id))
            iInsert.Into("Guia_id", New TValue(Me._Cols.Guia_id))
            iInsert.Into("Cliente_id", New TValue(Me._Cols.Cliente_Id))
            iInsert.Into("Desp_tipo", New TValue(Me._Cols.Tipo))
            iInsert.Into("Desp_Subtotal", New TValue(Me._Cols.Subtotal))
            iInsert.Into("Desp_Descuento", New TValue(Me._Cols.Descuento))
            iInsert.Into("Desp_Impuesto", New TValue(Me._Cols.Impuesto))
            iInsert.Into("Desp_Total", New TValue(Me._Cols.Total))
            iInsert.Into("Desp_Precio_Total", New TValue(Me._Cols.Precio_Total))
            iInsert.Into("Desp_Comentario", New TValue(Me._Cols.Comentario))
            iInsert.Into("Desp_Estado", New TValue(Me._Cols.Estado))
            iInsert.Into("Desp_Original_Lineas", New TValue(Me._Cols.Original_Lineas))
            iInsert.Into("Desp_Original_Cantidad", New TValue(Me._Cols.Original_Cantidad))
            iInsert.Into("Desp_Despachado_Lineas", New TValue(Me._Cols.Despachado_Lineas))
            iInsert.Into("Desp_Despachado_Cantidad", New TValue(Me._Cols.Despachado_Cantidad))
            iInsert.Into("Desp_Fecha_Prepara", New TValue(Me._Cols.Fecha_Prepara))
            iInsert.Into("Desp_Usuario_Prepara", New TValue(Me._Cols.Usuario_Prepara))
            iInsert.Into("Desp_Fecha_Auditoria", New TValue(Me._Cols.Fecha_Auditoria))
            iInsert.Into("Desp_Usuario_Auditoria", New TValue(Me._Cols.Usuario_Auditoria))
            iInsert.Into("Desp_Fecha_Aplicado", New TValue(Me._Cols.Fecha_Aplicado))
            iInsert.Into("Desp_Usuario_Aplica", New TValue(Me._Cols.Usuario_Aplica))
            iInsert.Into("Desp_Fecha_Transporte", New TValue(Me._Cols.Fecha_Transporte))
            iInsert.Into("Desp_Fecha_Recibido", New TValue(Me._Cols.Fecha_Recibido))
            iInsert.Into("Desp_Fecha_Anulado", New TValue(Me._Cols.Fecha_Anulado))
            iInsert.Into("Desp_Usuario_Anula", New TValue(Me._Cols.Usuario_Anula))
            iInsert.Into("Desp_Fecha_Conteo", New TValue(Me._Cols.Fecha_Conteo))
            iInsert.Into("Desp_Usuario_Conteo", New TValue(Me._Cols.Usuario_Conteo))

            ' On failure the provider's error text is both logged and kept in _MsgError. The
            ' caller only sees False and must read MsgError for the reason.
            If iInsert.Execute Then

                Return True
            Else
                Metodos.Save_Msg(Me, iInsert.MSG_Error, "Insert")
                Me._MsgError = iInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs state validation and the header, detail and lot updates as a single transaction. Each
    ''' step returns False and sets _MsgError on failure, and the Throw turns that into a rollback
    ''' in the catch.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' Opened before validation so the state check and all the writes happen inside the
            ' same transaction.
            Me.Transaccion.BeginTransaction()

            'Valida si el estado que tiene al consultar es el mismo 
            'que tiene el documento en la base...
            If Not Me.ValidaEstado Then
                Throw New Exception(Me._MsgError)
            End If

            ' The order matters: the header is updated before its detail rows, and the lot rows go
            ' last, after the detail lines they belong to.
            If Not Actualizar_Encabezado() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Actualizar_Detalle() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Actualizar_Detalle_Lotes() Then
                Throw New Exception(Me._MsgError)
            End If

            Me.Transaccion.Commit()

            Return True

        Catch ex As Exception
            ' Undoes whatever steps already ran, so a failure in the lot update also discards the
            ' header and detail changes.
            Me.Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Looks up one dispatch by its five-part key (Emp_Id, CEDI_Id, Suc_Id, Pedido_Id,
    ''' SubPedido_Id), so all five must be set in _Cols beforehand. On success _Data holds the
    ''' tables "Encabezado", the detail and the lots.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim orsmodel As New TQuery(Transaccion.Conexion)

            orsmodel.Selected(New TField("A", "Emp_Id"))
            orsmodel.Selected(New TField("A", "CEDI_Id"))
            orsmodel.Selected(New TField("A", "Suc_Id"))
            orsmodel.Selected(New TField("A", "Pedido_Id"))
            orsmodel.Selected(New TField("A", "Bodega_CEDI"))
            orsmodel.Selected(New TField("A", "SubPedido_Id"))
            orsmodel.Selected(New TField("A", "Guia_id"))
            orsmodel.Selected(New TField("A", "Cliente_Id"))
            orsmodel.Selected(New TField("A", "Desp_Tipo"))
            orsmodel.Selected(New TField("A", "Desp_Subtotal"))
            orsmodel.Selected(New TField("A", "Desp_Descuento"))
            orsmodel.Selected(New TField("A", "Desp_Impuesto"))
            orsmodel.Selected(New TField("A", "Desp_Total"))
            orsmodel.Selected(New TField("A", "Desp_Precio_Total"))
            orsmodel.Selected(New TField("A", "Desp_Comentario"))
            orsmodel.Selected(New TField("A", "Desp_Estado"))
            orsmodel.Selected(New TField("A", "Desp_Original_Lineas"))
            orsmodel.Selected(New TField("A", "Desp_Original_Cantidad"))
            orsmodel.Selected(New TField("A", "Desp_Despachado_Lineas"))
            orsmodel.Selected(New TField("A", "Desp_Despachado_Cantidad"))
            orsmodel.Selected(New TField("A", "Desp_Fecha_Prepara"))
            orsmodel.Selected(New TField("A", "Desp_Usuario_Prepara"))
            orsmodel.Selected(New TField("A", "Desp_Fecha_Auditoria"))
            orsmodel.Selected(New TField("A", "Desp_Usuario_Auditoria"))
            orsmodel.Selected(New TField("A", "Desp_Fecha_Aplicado"))
            orsmodel.Selected(New TField("A", "Desp_Usuario_Aplica"))
            orsmodel.Selected(New TField("A", "Desp_Fecha_Transporte"))
            orsmodel.Selected(New TField("A", "Desp_Fecha_Recibido"))
            orsmodel.Selected(New TField("A", "Desp_Fecha_Anulado"))
            orsmodel.Selected(New TField("A", "Desp_Usuario_Anula"))
            orsmodel.Selected(New TField("A", "Desp_Fecha_Activado"))
            orsmodel.Selected(New TField("A", "Desp_Usuario_Activa"))
            orsmodel.Selected(New TField("A", "Desp_Impreso"))
            orsmodel.Selected(New TField("A", "Desp_Impreso_Fecha"))
            orsmodel.Selected(New TField("A", "Desp_Usuario_Despacha"))
            orsmodel.Selected(New TField("A", "Desp_Estado_Despacho"))
            orsmodel.Selected(New TField("A", "Desp_Usuario_Conteo"))

            orsmodel.From(New TFrom("INV_Despacho_Encabezado", "A", True))

            orsmodel.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            orsmodel.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CEDI_Id))
            orsmodel.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            orsmodel.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pedido_Id))
            orsmodel.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.SubPedido_Id))

            ' Clear runs only after the query found rows. A failed or empty lookup therefore
            ' leaves whatever _Data held before.
            If orsmodel.Open Then
                If orsmodel.RowCount > 0 Then
                    _Eof = False
                    Clear()

                    orsmodel.Data.TableName = "Encabezado"
                    Me._Data.Tables.Add(orsmodel.Data)

                    ' The detail and lot tables are added after the header table, and Record_Load
                    ' runs last, once all three tables are present in _Data.
                    _Data.Tables.Add(ListarDetalle())

                    _Data.Tables.Add(ListarDetalleLotes())

                    Record_Load()
                    Return True
                Else
                    ' With no rows, _Eof is set and _Cols.Initialize is called, so callers should
                    ' not rely on the searched key values still being in Col afterwards.
                    Me._Eof = True
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, orsmodel.MSG_Error, "ListKey")
                Me._MsgError = orsmodel.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parameters are passed by position, so their order must match Inv_Despacho_List: company,
    ''' CEDI, date from, date to, state, customer, user.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim OrsList As TStoreProcedure

            OrsList = New TStoreProcedure(Transaccion.Conexion)

            OrsList.Clear()
            OrsList.ResultData = True

            OrsList.SpName = "Inv_Despacho_List"

            OrsList.Param(New TValue(Param.Empresa), TTipoParamSP.Input)
            OrsList.Param(New TValue(Param.CEDI), TTipoParamSP.Input)
            ' .Date drops the time of day. For example, a FechaDesde of 10:30 becomes midnight of
            ' the same day, and FechaHasta is also sent as midnight.
            OrsList.Param(New TValue(Param.FechaDesde.Date), TTipoParamSP.Input)
            OrsList.Param(New TValue(Param.FechaHasta.Date), TTipoParamSP.Input)
            OrsList.Param(New TValue(Param.Estado), TTipoParamSP.Input)
            OrsList.Param(New TValue(Param.Cliente), TTipoParamSP.Input)
            OrsList.Param(New TValue(Param.Usuario), TTipoParamSP.Input)

            If Not OrsList.Execute Then
                Metodos.Save_Msg(Me, "Lista monitor", OrsList.MSG_Error)
                Me._MsgError = OrsList.MSG_Error
                Return False
            End If

            ' _Data is not cleared here, and a DataSet does not accept two tables with the same
            ' name. A second call on the same instance therefore ends in the catch and returns
            ' False.
            OrsList.Data.TableName = "Monitor"
            Me._Data.Tables.Add(OrsList.Data)

            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same transactional pattern as Modify, but using the picking-web header and detail updates.
    ''' pPicking_Audita is passed to both of those steps, while pEsAplicar only reaches the detail
    ''' step.
    ''' </summary>
    Public Function Modify_PickingWeb(ByVal pPicking_Audita As Integer, ByVal pEsAplicar As Boolean) As Boolean
        Try
            Me.Transaccion.BeginTransaction()

            ' Checked inside the transaction, before any write, so a dispatch whose stored state
            ' has changed is not modified.
            If Not Me.ValidaEstado Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Actualizar_Encabezado_PickingWeb(pPicking_Audita) Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Actualizar_Detalle_PickingWeb(pPicking_Audita, pEsAplicar) Then
                Throw New Exception(Me._MsgError)
            End If

            ' The lot update runs after the detail update. Any failure here rolls back the header
            ' and detail changes already made in this call.
            If Not Despacho_Modifica_Detalle_Lote() Then
                Throw New Exception(Me._MsgError)
            End If


            Me.Transaccion.Commit()


            Return True

        Catch ex As Exception
            ' Rolls back before logging, so the transaction is closed even if logging fails to
            ' record the message.
            Me.Transaccion.RollBack()
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
