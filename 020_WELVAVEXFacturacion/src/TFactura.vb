' Saves an invoice or ticket held in a DataSet as one database transaction. Insert copies the
' first "Encabezado" row into the record, then calls a fixed chain of Insertar_* helpers for
' lines, promotions, discounts, taxes, payment forms, services and other related tables; a False
' from any of them raises an exception carrying _MsgError, and everything rolls back. Depending on
' document type and general parameters, it also queues the document for receivables or accounting,
' records inventory movement for a layaway, marks committed coupons as used, and queues
' contingency invoices. Insert_FACTCEDI reuses Insert and changes only the queue origin, through
' the shared _Origen_Cola_FE field. DescomprometeExpress reads a ticket's lines back and queues
' negative committed quantities through TColaComprometido.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports WELVAVEX.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports System.Runtime.CompilerServices
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.ASIENTOSLDCOM.OPERACIONES
Imports WELVAVEX.InterfazContable
Imports InterfazAPI
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TFactura
    Inherits TManagerTable
    Private Const ClasificacionCXC As String = "CXC"
    ''' <summary>
    ''' Classification passed to Insertar_Cola_Documento when a ticket is queued for automatic
    ''' accounting.
    ''' </summary>
    Private Const ClasificacionConta As String = "CON"
    ''' <summary>
    ''' Document type written on every committed-stock queue row this class creates.
    ''' </summary>
    Private Const TipoFactura As String = "FAC"

#Region "Propiedades"

    ''' <summary>
    ''' Filled from the header row at the start of Insert; later steps read its keys (Emp_Id,
    ''' Factura_Id, FP_Cupon and others) from here.
    ''' </summary>
    Private _Cols As New TRegFactura
    Private _ColsPrefactura As TRegPrefactura
    Private _OperacionCaja As TOperacionCaja
    Private _Devolucion As New TRegDevolucion
    Private _Detalle As DataTable
    Private _Servicios As DataTable
    Private _Descuento As DataTable
    Private _Promocion As DataTable
    Private _Impuestos As DataTable
    Private _Gasto As DataTable '#fact_gasto
    Private _Articulo_Gasto As DataTable
    Private _Encabezado As DataTable
    Private _Encuesta As DataTable
    Private _FormaPago As DataTable
    Private _FactDespCedi As DataTable
    Private _Bonificaciones As DataTable
    Private _Observaciones As DataTable
    Private _Servicio_Impuesto As DataTable
    Private _Detalle_Lote As DataTable
    ' Origin a contingency invoice is queued under: "PV", or "CE" while Insert_FACTCEDI saves.
    Private _Origen_Cola_FE As String = "PV"
    Private _ListaPrecios As Long
    ''' <summary>
    ''' Insert overwrites this from a company parameter, so a value set through the property before
    ''' calling Insert does not last into that call.
    ''' </summary>
    Private _AplicaComprometidoExpress As Boolean = False
    Private _AplicaComprometidoCEDI As Boolean
    Private Sincronizacion As Boolean = False
    Private _enTicket As Boolean
    Private _RegCaja As TRegCaja
    Private _Regalia_Id As Long

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The base constructor must run first because it provides _Transaccion, whose connection the
    ''' cash-operation object reuses. The DataTable fields have no initializer, so they stay Nothing
    ''' unless Crear_Estructuras_Tablas, called only when loadstruct is True, or other code assigns
    ''' them.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico, Optional ByVal loadstruct As Boolean = False)
        MyBase.New(pConexion)
        _OperacionCaja = New WELVAVEX.Facturacion.TOperacionCaja(_Transaccion.Conexion)
        If loadstruct Then Me.Crear_Estructuras_Tablas()
    End Sub
#End Region

#Region "Propiedades"

    Public Property Devolucion() As TRegDevolucion
        Get
            Return _Devolucion
        End Get
        Set(ByVal value As TRegDevolucion)
            _Devolucion = value
        End Set
    End Property

    Public Property Col() As TRegFactura
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegFactura)
            _Cols = value
        End Set
    End Property


    Public Property ColPrefactura() As TRegPrefactura
        Get
            Return _ColsPrefactura
        End Get
        Set(ByVal value As TRegPrefactura)
            _ColsPrefactura = value
        End Set
    End Property


    Public ReadOnly Property Servicios() As DataTable
        Get
            Return _Servicios
        End Get
    End Property

    Public ReadOnly Property Detalle() As DataTable
        Get
            Return _Detalle
        End Get
    End Property

    Public ReadOnly Property Servicio_Impuesto() As DataTable
        Get
            Return _Servicio_Impuesto
        End Get
    End Property

    Public ReadOnly Property Detalle_Lote() As DataTable
        Get
            Return _Detalle_Lote
        End Get
    End Property

    Public ReadOnly Property Observaciones() As DataTable
        Get
            Return _Observaciones
        End Get
    End Property

    Public ReadOnly Property Descuento() As DataTable
        Get
            Return _Descuento
        End Get
    End Property

    Public ReadOnly Property Promocion() As DataTable
        Get
            Return _Promocion
        End Get
    End Property


    Public ReadOnly Property Impuestos() As DataTable
        Get
            Return _Impuestos
        End Get
    End Property

    Public ReadOnly Property Gasto() As DataTable
        Get
            Return _Gasto
        End Get
    End Property

    Public ReadOnly Property Articulo_Gasto() As DataTable
        Get
            Return _Articulo_Gasto
        End Get
    End Property


    Public ReadOnly Property Encabezado() As DataTable
        Get
            Return _Encabezado
        End Get
    End Property

    Public ReadOnly Property Encuesta() As DataTable
        Get
            Return _Encuesta
        End Get
    End Property

    Public ReadOnly Property FormaPago() As DataTable
        Get
            Return _FormaPago
        End Get
    End Property

    Public ReadOnly Property Bonificaciones() As DataTable
        Get
            Return _Bonificaciones
        End Get
    End Property

    Property AplicaComprometidoExpress() As Boolean
        Get
            Return _AplicaComprometidoExpress
        End Get
        Set(ByVal value As Boolean)
            _AplicaComprometidoExpress = value
        End Set
    End Property

    Property AplicaComprometidoCEDI() As Boolean
        Get
            Return _AplicaComprometidoCEDI
        End Get
        Set(ByVal value As Boolean)
            _AplicaComprometidoCEDI = value
        End Set
    End Property

    Public Property Sincroniza() As Boolean
        Get
            Return Sincronizacion
        End Get
        Set(ByVal value As Boolean)
            Sincronizacion = value
        End Set
    End Property

    Public Property RegCaja() As TRegCaja
        Get
            Return _RegCaja
        End Get
        Set(ByVal value As TRegCaja)
            _RegCaja = value
        End Set
    End Property

    Public ReadOnly Property Regalia_Id() As Long
        Get
            Return _Regalia_Id
        End Get
    End Property

#End Region

#Region "Métodos Generador"

    Public Overrides Function Insert() As Boolean

        ' Every step below runs inside one transaction opened here, and Commit is reached only if
        ' no step threw. Insert never lets an exception escape: it reports through its Boolean
        ' result and _MsgError.
        Try
            _Transaccion.BeginTransaction()
            'Establecer Campos del Encabezado

            Dim _Row As DataRow = _Data.Tables("Encabezado").Rows(0)

            ' The header is taken from row 0 of "Encabezado"; an empty table throws, and the Catch
            ' rolls back and returns False. The assignments rely on implicit conversion from the
            ' row's Object values.
            _Cols.Emp_Id = _Row("Emp_Id")
            _Cols.TipoDoc_id = _Row("TipoDoc_id")

            _Cols.Suc_Id = _Row("Suc_Id")
            _Cols.Caja_Id = _Row("Caja_Id")

            _Cols.Factura_Id = _Row("Factura_Id")

            _Cols.Factura_Origen = _Row("Factura_Origen")

            _Cols.MonederoTarj_id = _Row("MonederoTarj_id")

            _Cols.Fecha = _Row("Fecha")

            _Cols.FP_Apartado = _Row("FP_Apartado")
            _Cols.Apartado_Id = _Row("Apartado_Id")

            _Cols.FP_Cupon = _Row("FP_Cupon")

            _Cols.Usuario_Id = _Row("Usuario_Id")

            ' True when any payment-form row has Tipo_Id = 11; together with FP_Cupon > 0, it
            ' decides whether sponsor coupons are moved from committed to used near the end.
            Dim AplicaComprometidoCupon As Boolean
            AplicaComprometidoCupon = False
            Dim Rows_FormaPago() As DataRow = _Data.Tables("FormaPago").Select("Tipo_Id = 11", "")
            If Rows_FormaPago.Length > 0 Then AplicaComprometidoCupon = True

            Dim _PE As New WELVAVEX.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            ' Only a parameter value equal to "SI" turns this on; any other value, including an
            ' empty one, leaves it False.
            _AplicaComprometidoExpress = IIf(_PE.ParametroValor(_Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI", True, False)

            Dim param As New WELVAVEX.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            ' Loaded once, here; its flags later choose which interface queue, if any, receives
            ' the document.
            param.Load()

            'Inserta en Tablas Relacionadas
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
            ' Each helper is called only if all earlier ones succeeded. The first failure throws
            ' its _MsgError, skips the rest and goes to the rollback, so no partial invoice is
            ' committed.
            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Promocion() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Patrocinador() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Descuento() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Descuento_Nota() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Alertas() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Impuestos() Then Throw New Exception(_MsgError)
            If Not Insertar_FormaPago() Then Throw New Exception(_MsgError)
            If Not Insertar_Servicios() Then Throw New Exception(_MsgError)
            If Not Insertar_Servicios_Impuesto() Then Throw New Exception(_MsgError)
            If Not Insertar_Encuesta() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Bonificacion() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Serie() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Lote() Then Throw New Exception(_MsgError)
            If Not Insertar_Observaciones() Then Throw New Exception(_MsgError)

            'Insertar cupones patrocinadores
            If Not Insertar_Detalle_Cupon() Then Throw New Exception(_MsgError)

            'Insertar pendientes entrega
            If Not Insertar_Detalle_PendientesEntrega() Then Throw New Exception(_MsgError)

            'Insertar servicio externo
            If Not Insertar_Detalle_ServExterno() Then Throw New Exception(_MsgError)

            'Insertar Aseguradora
            If Not Insertar_Detalle_Aseguradora() Then Throw New Exception(_MsgError)

            'Insertar Convenio
            If Not Insertar_Detalle_Convenio() Then Throw New Exception(_MsgError)

            'Insertar Laboratorio
            If Not Insertar_Detalle_Laboratorio() Then Throw New Exception(_MsgError)

            'Insertar Promocion Patrocinador Cupon
            If Not Insertar_Detalle_Promocion_Patrocinador_Cupon() Then Throw New Exception(_MsgError)

            'Cola de Facturas a generar la interfaz contable
            If _Cols.TipoDoc_id = WELVAVEX.AccesoTablas.TTipoDoc.Facturas Then
                ' Invoices are queued for receivables only when automatic CXC transmission is off
                ' and basic FAS maintenance is on. An Automatica interface uses
                ' Insertar_Factura_CXC; any other value uses the SAP variant. With automatic
                ' transmission on, nothing is queued here.
                If Not param.Param.Transmitir_CXC_Auto Then

                    If param.Param.Mantenimientos_Basicos_FAS Then
                        If param.Param.Interfaz_Financiera = TTipoInterfaz.Automatica Then
                            If Not Insertar_Factura_CXC() Then Throw New Exception(_MsgError)
                        Else
                            If Not Insertar_Factura_CXC_SAP() Then Throw New Exception(_MsgError)
                        End If

                    End If

                End If
            ElseIf _Cols.TipoDoc_id = WELVAVEX.AccesoTablas.TTipoDoc.Ticket Then
                ' Tickets go to the accounting queue only when automatic accounting transmission
                ' is on. Document types other than invoice and ticket reach neither queue.
                If param.Param.Transmitir_Conta_Auto Then
                    If Not Insertar_Cola_Documento(ClasificacionConta) Then Throw New Exception(_MsgError)
                End If
            End If

            ' Runs for every document type, after the interface queues and before the layaway
            ' movement.
            If Not Insertar_Express(_Cols.Usuario_Id) Then Throw New Exception(_MsgError)

            'Inserta en Movimiento Inventario solo si hubo creacion de Apartado
            If _Cols.FP_Apartado > 0 And _Cols.Apartado_Id > 0 Then

                ' Needs both a layaway payment form and a layaway id above zero; with only one of
                ' them set, no inventory movement is written.
                If Not Insertar_Movimiento_Inventario() Then Throw New Exception(_MsgError)

            End If

            'Actualizar estado de cupon comprometido a Utilizado
            If _Cols.FP_Cupon > 0 AndAlso AplicaComprometidoCupon Then
                ' Example: FP_Cupon = 1 with a Tipo_Id 11 payment row updates the coupons;
                ' FP_Cupon = 1 without such a row skips the update.
                If Not Actualizar_Estado_Cupones_Patrocinador() Then Throw New Exception(_MsgError)
            End If

            ' A positive contingency number queues the document for later e-invoice sending,
            ' with origin "PV" ("CE" when Insert_FACTCEDI saves it).
            If _Row("Factura_Num_Contingencia") > 0 Then
                ' The header's Factura_Num_Contingencia must be above zero; the queued origin
                ' comes from _Origen_Cola_FE, which Insert_FACTCEDI switches for the length of its
                ' call.
                If Not Insertar_Cola_FE(_Origen_Cola_FE) Then Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Insert = True

        Catch ex As Exception

            ' The message is kept before the rollback so callers can read _MsgError after a False
            ' result; Save_Msg also records it with the exception source.
            _MsgError = ex.Message
            Me._Transaccion.RollBack()

            Save_Msg(Me, ex.Message, ex.Source)

            Insert = False

        End Try

    End Function

    ''' <summary>
    ''' Saves, as Insert does, an invoice the CEDI dispatch (part 012, TDespacho) built; a
    ''' contingency invoice is queued with origin "CE".
    ''' </summary>
    Public Function Insert_FACTCEDI() As Boolean
        ' The Finally resets the field even if Insert fails, so a later plain Insert call on the
        ' same object queues its contingency row as "PV" again.
        _Origen_Cola_FE = "CE"
        Try
            Return Insert()
        Finally
            _Origen_Cola_FE = "PV"
        End Try
    End Function

    ''' <summary>
    ''' Writes one FE_Cola_Contingencia row keyed by the header's company, branch, register,
    ''' document type, subtype and invoice id, using a TInsert built on the transaction's
    ''' connection.
    ''' </summary>
    Private Function Insertar_Cola_FE(ByVal pOrigen As String) As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            Dim _Row As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Insert.Clear()

            _Insert.Table = "FE_Cola_Contingencia"

            _Insert.Into("Emp_Id", New TValue(_Row("Emp_Id")))
            _Insert.Into("Suc_Id", New TValue(_Row("Suc_Id")))
            _Insert.Into("Caja_Id", New TValue(_Row("Caja_Id")))
            _Insert.Into("TipoDoc_id", New TValue(_Row("TipoDoc_id")))
            _Insert.Into("SubDoc_id", New TValue(_Row("SubDoc_id")))
            _Insert.Into("Factura_Id", New TValue(_Row("Factura_Id")))
            ' Only "CE" maps to the stored origin "FACTCEDI"; any other argument is stored as
            ' "PV".
            If pOrigen = "CE" Then
                _Insert.Into("Cola_Origen", New TValue("FACTCEDI"))
            Else
                _Insert.Into("Cola_Origen", New TValue("PV"))
            End If
            ' A new queue row starts with zero attempts, and both its queue date and last-send
            ' date set to now.
            _Insert.Into("Cola_Fecha", New TValue(Now))
            _Insert.Into("Cola_MSG_ERROR", New TValue("Contingencia generada en PV."))
            _Insert.Into("Cola_Intento", New TValue(0))
            _Insert.Into("Cola_Ultima_Envio", New TValue(Now))
            _Insert.Into("Factura_Numero_Acceso", New TValue(_Row("Factura_Numero_Acceso")))
            ' The FE identifier column is filled from the header's Factura_Numero_CAI value.
            _Insert.Into("Factura_Identificador_FE", New TValue(_Row("Factura_Numero_CAI")))

            If Not _Insert.Execute() Then
                Throw New Exception(_Insert.MSG_Error)
            End If

            Insertar_Cola_FE = True
        Catch ex As Exception
            ' The method name is prefixed so that, once Insert rethrows it, the message shows
            ' which step failed.
            _MsgError = "Insertar_Cola_FE " & ex.Message
            Insertar_Cola_FE = False
        End Try
    End Function

    ''' <summary>
    ''' Builds one TColaComprometido row for the current invoice. It takes company and invoice id
    ''' from _Cols, so it relies on Insert or other code having loaded the header first.
    ''' </summary>
    Private Function Insertar_Cola_Comprometido(ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pArticulo_Id As String, ByVal pCantidad As Double) As Boolean
        Try
            Dim _Mov_Inventario As New TColaComprometido(_Transaccion.Conexion)
            With _Mov_Inventario.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = pSuc_Id
                .Bodega_id = pBodega_Id
                .Articulo_id = pArticulo_Id

                .Fecha = Now

                ' The quantity is stored negated: a line of 3 units becomes -3, and -2.5 becomes
                ' 2.5.
                .Cantidad = pCantidad * -1

                .Documento_Tipo = TipoFactura

                .Documento_Id = _Cols.Factura_Id


            End With

            ' A failed insert returns False here without changing _MsgError.
            If Not _Mov_Inventario.Insert() Then
                Insertar_Cola_Comprometido = False
                Exit Function
            End If

            Insertar_Cola_Comprometido = True
        Catch ex As Exception
            _MsgError = ex.Message
            Insertar_Cola_Comprometido = False
        End Try
    End Function

    ''' <summary>
    ''' Queries Ticket_Detalle for lines whose company, document type, branch, register and invoice
    ''' id match _Cols, and queues a release for each line's article, warehouse and quantity.
    ''' </summary>
    Private Function DescomprometeExpress() As Boolean

        Dim Q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        Q.Selected(New TField("A", "Articulo_Id"))
        Q.Selected(New TField("A", "Bodega_Id"))
        Q.Selected(New TField("A", "Detalle_Cantidad"))

        Q.From(New TFrom("Ticket_Detalle", "A", True))

        Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Q.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
        Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Q.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
        Q.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

        ' When the query does not open, execution falls past this block and the function returns
        ' the Boolean default, False.
        If Q.Open Then
            For Each W As DataRow In Q.Data.Rows
                ' The branch comes from the header rather than the line. The loop stops at the
                ' first failing line, and rows queued for earlier lines are kept unless the
                ' surrounding transaction is rolled back.
                If Not Insertar_Cola_Comprometido(_Cols.Suc_Id, CInt(W.Item("Bodega_Id")), CStr(W.Item("Articulo_Id")), CDbl(W.Item("Detalle_Cantidad"))) Then Return False
            Next
            Return True
        End If

    End Function

#Region "Modifica "
    Public Overrides Function Modify() As Boolean
        Return Nothing
    End Function
#End Region

#Region "Elimina"
    Public Overrides Function Remove() As Boolean
        Return Nothing
    End Function
#End Region

#End Region

End Class
