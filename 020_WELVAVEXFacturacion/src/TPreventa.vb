' Manages one pre-sale document: it writes the header and every detail table in a single
' transaction, deletes them the same way, reads headers back, and changes the header state to
' cancel, unlock or reset it. The record in _Cols is the shared key. ListKey, List, Cambiar_Estado
' and the monitor queries all take their filters from it, so callers set its key fields first.
' Query results replace whatever _Data held, because each read calls Clear before adding its
' table. ListKey and List read Factura_Encabezado, filtered to the pre-sale document type. The
' state changes and the monitor work on PV_Preventa_Encabezado. Anular and Desbloquear take their
' keys as parameters instead, and Anular also copies them into _Cols and into the private key
' fields.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Partial Public Class TPreventa
    Inherits TManagerTable
    ''' <summary>
    ''' Header record whose Emp_Id, Suc_Id, Caja_Id, Factura_Id, TipoDoc_id and Preventa_Id become
    ''' the WHERE values of most queries. ListKey on an empty result and List on every successful
    ''' read call Initialize on it, which clears the key the caller set.
    ''' </summary>
    Private _Cols As TRegPreventa
    ''' <summary>
    ''' Not created by the constructor, so it stays Nothing until a caller assigns it through
    ''' ColPrefactura.
    ''' </summary>
    Private _ColsPrefactura As TRegPrefactura
    ''' <summary>
    ''' Built on the same connection the inherited transaction wraps. The base constructor must
    ''' therefore have run before this line.
    ''' </summary>
    Private _OperacionCaja As TOperacionCaja

    ''' <summary>
    ''' Created empty in the constructor and replaceable as a whole through the Devolucion property.
    ''' </summary>
    Private _Devolucion As TRegDevolucion

    ''' <summary>
    ''' None of these tables is created by the constructor itself, so each stays Nothing unless
    ''' Crear_Estructuras_Tablas or other code assigns it.
    ''' </summary>
    Private _Detalle As DataTable
    Private _Servicios As DataTable
    Private _Pendiente_Entrega As DataTable
    Private _Descuento As DataTable
    Private _Promocion As DataTable
    Private _Gasto As DataTable
    Private _Impuestos As DataTable
    Private _Encabezado As DataTable
    Private _Encuesta As DataTable
    Private _FormaPago As DataTable
    Private _FactDespCedi As DataTable
    Private _Bonificaciones As DataTable
    Private _ListaPrecios As Long
    ''' <summary>
    ''' Starts False in the constructor and only changes through the AplicaComprometido property.
    ''' </summary>
    Private _AplicaComprometido As Boolean
    Private _Ticket As Boolean
    Private _ParamSuc As TParametrosSucursal
    ''' <summary>
    ''' Exposed read-write through Sincroniza, and False unless a caller sets it.
    ''' </summary>
    Private Sincronizacion As Boolean = False
    ''' <summary>
    ''' Anular fills this and the next three fields from its parameters just before it calls
    ''' ReversaComprometido. Until then they hold the defaults -1 and 0.
    ''' </summary>
    Private _Preventa_Id As Integer = -1
    Private _Emp_Id As Integer = 0
    Private _Suc_Id As Integer = 0
    Private _Tipo_Doc_Id As Integer = 0

    Public Sub New(ByVal pConexion As Acceso_Generico, Optional ByVal loadstruct As Boolean = False)
        ' Must come first, because the base class supplies _Transaccion and the line that builds
        ' _OperacionCaja reads its connection.
        MyBase.New(pConexion)
        Me._AplicaComprometido = False
        Me._Cols = New TRegPreventa
        Me._Devolucion = New TRegDevolucion
        Me._OperacionCaja = New TOperacionCaja(Me._Transaccion.Conexion)
        ' La estructura se cargan, con la llamada a una función sólo cuando se requieran y no siempre
        If loadstruct Then
            Me.Crear_Estructuras_Tablas()
        End If
    End Sub

    Public Property Devolucion As TRegDevolucion
        Get
            Return _Devolucion
        End Get
        Set
            Me._Devolucion = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a new record swaps the key that every _Cols-based query and update reads from that
    ''' point on.
    ''' </summary>
    Public Property Col As TRegPreventa
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegPreventa)
            Me._Cols = value
        End Set
    End Property

    Public Property ColPrefactura As TRegPrefactura
        Get
            Return Me._ColsPrefactura
        End Get
        Set(ByVal value As TRegPrefactura)
            Me._ColsPrefactura = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the field itself, so it yields Nothing while the structures have not been built.
    ''' </summary>
    Public ReadOnly Property Servicios() As DataTable
        Get
            Return Me._Servicios
        End Get
    End Property

    Public ReadOnly Property Pendiente_Entrega() As DataTable
        Get
            Return Me._Pendiente_Entrega
        End Get
    End Property

    Public ReadOnly Property Detalle() As DataTable
        Get
            Return Me._Detalle
        End Get
    End Property

    Public ReadOnly Property Descuento() As DataTable
        Get
            Return Me._Descuento
        End Get
    End Property

    Public ReadOnly Property Promocion() As DataTable
        Get
            Return Me._Promocion
        End Get
    End Property

    Public ReadOnly Property Impuestos() As DataTable
        Get
            Return Me._Impuestos
        End Get
    End Property

    Public ReadOnly Property Gasto() As DataTable
        Get
            Return Me._Gasto
        End Get
    End Property

    Public ReadOnly Property Encabezado() As DataTable
        Get
            Return Me._Encabezado
        End Get
    End Property

    Public ReadOnly Property Encuesta() As DataTable
        Get
            Return Me._Encuesta
        End Get
    End Property

    Public ReadOnly Property FormaPago() As DataTable
        Get
            Return Me._FormaPago
        End Get
    End Property

    Public ReadOnly Property Bonificaciones() As DataTable
        Get
            Return Me._Bonificaciones
        End Get
    End Property

    Public Property AplicaComprometido As Boolean
        Get
            Return _AplicaComprometido
        End Get
        Set
            Me._AplicaComprometido = value
        End Set
    End Property

    Public Property Sincroniza As Boolean
        Get
            Return Me.Sincronizacion
        End Get
        Set(value As Boolean)
            Me.Sincronizacion = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        ' All seventeen write steps share one transaction, so the pre-sale is stored completely or
        ' not at all.
        Try
            Me._Transaccion.BeginTransaction()
            ' Each step reports failure by returning False and leaving its reason in _MsgError.
            ' Throwing that text sends control to the Catch, which rolls back every row written so
            ' far.
            If Not Me.Insertar_Encabezado Then
                Throw New Exception(Me._MsgError)
            End If

            ' The header is written before any detail step, and the remaining steps run in exactly
            ' this order.
            If Not Me.Insertar_Detalle Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Promocion Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Descuento Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Insertar_Detalle_Descuento_Nota Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Gasto Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Impuestos Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Insertar_Detalle_Serie Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Insertar_Observaciones Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Servicio Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Insertar_Detalle_Servicio_Impuesto Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Insertar_Detalle_Pendiente_Entrega Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Encuesta Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Cupon Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Aseguradora Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Convenio Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Insertar_Detalle_Laboratorio Then
                Throw New Exception(Me._MsgError)
            End If
            ' Reached only when all seventeen steps returned True. A False from any step skips the
            ' commit.
            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Also catches exceptions raised inside a step, so _MsgError always ends up holding
            ' the text of whatever stopped the insert.
            Me._MsgError = ex.Message
            ' Undoes the partial writes before the error is logged and False is returned to the
            ' caller.
            Me._Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    ''' <summary>
    ''' Same pattern as Insert: one transaction, and any step returning False throws and rolls back.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Me._Transaccion.BeginTransaction()
            ' The detail, survey, promotion, discount, tax, service, laboratory, insurer,
            ' agreement and coupon deletions all run before the header.
            If Not Me.Eliminar_Detalle() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Encuesta Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Eliminar_Detalle_Promocion() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Descuento() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Descuento_Nota() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Gasto() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Impuestos() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Serie() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Observaciones() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Servicio() Then
                Throw New Exception(Me._MsgError)
            End If
            If Not Me.Eliminar_Detalle_Servicio_Impuesto() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Eliminar_Detalle_Pendiente_Entrega() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Eliminar_Detalle_Laboratorio() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Eliminar_Aseguradora() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Eliminar_Detalle_Convenio() Then
                Throw New Exception(Me._MsgError)
            End If

            If Not Me.Eliminar_Detalle_CuponDescuento() Then
                Throw New Exception(Me._MsgError)
            End If

            ' The header is deleted last, only after every dependent deletion in this transaction
            ' has succeeded.
            If Not Me.Eliminar_Encabezado Then
                Throw New Exception(Me._MsgError)
            End If

            Me._Transaccion.Commit()
            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads a single header by the full key in _Cols. It returns True only when at least one row
    ''' matches.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim q As New TQuery(Me._Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "TipoDoc_id"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Caja_Id"))
            q.Selected(New TField("A", "Factura_Id"))
            q.Selected(New TField("A", "Tipo_Id"))
            q.Selected(New TField("A", "Bodega_Id"))
            q.Selected(New TField("A", "Cliente_Id"))
            q.Selected(New TField("A", "Afiliado_Id"))
            q.Selected(New TField("A", "Usuario_Id"))
            q.Selected(New TField("A", "Vendedor_Id"))

            q.Selected(New TField("A", "Factura_Fecha"))
            q.Selected(New TField("A", "Factura_Articulos"))
            q.Selected(New TField("A", "Factura_Cliente"))
            q.Selected(New TField("A", "Factura_Puntos"))
            q.Selected(New TField("A", "Factura_Costo"))
            q.Selected(New TField("A", "Factura_Exento"))
            q.Selected(New TField("A", "Factura_Exento_Bruto"))
            q.Selected(New TField("A", "Factura_Gravado"))
            q.Selected(New TField("A", "Factura_Gravado_Bruto"))
            q.Selected(New TField("A", "Factura_Subtotal"))
            q.Selected(New TField("A", "Factura_Descuento"))
            q.Selected(New TField("A", "Factura_Gasto"))
            q.Selected(New TField("A", "Factura_Impuesto"))
            q.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            q.Selected(New TField("A", "Factura_Total"))
            q.Selected(New TField("A", "PreFactura_id"))
            q.From(New TFrom("Factura_Encabezado", "A", True))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            ' The document type is fixed to TTipoDoc.Preventa rather than taken from
            ' _Cols.TipoDoc_id, so a key that belongs to another type never matches.
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(WELVAVEX.AccesoTablas.TTipoDoc.Preventa))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))
            ' When the query itself fails, the error is logged and _Data is left as it was.
            If q.Open Then
                If q.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear runs before the result table is added, so _Data holds only this
                    ' query's rows.
                    Me.Clear()
                    Me._Data.Tables.Add(q.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    ' On no match the record is reset, so the caller's key values are gone after a
                    ' False return with "No hay datos".
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListKey")
                Me._MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same keyed query as ListKey, but it also succeeds when nothing matches.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try
            Dim q As New TQuery(Me._Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "TipoDoc_id"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Caja_Id"))
            q.Selected(New TField("A", "Factura_Id"))
            q.Selected(New TField("A", "Tipo_Id"))
            q.Selected(New TField("A", "Bodega_Id"))
            q.Selected(New TField("A", "Cliente_Id"))
            q.Selected(New TField("A", "Afiliado_Id"))
            q.Selected(New TField("A", "Usuario_Id"))
            q.Selected(New TField("A", "Vendedor_Id"))

            q.Selected(New TField("A", "Factura_Fecha"))
            q.Selected(New TField("A", "Factura_Articulos"))
            q.Selected(New TField("A", "Factura_Cliente"))
            q.Selected(New TField("A", "Factura_Puntos"))
            q.Selected(New TField("A", "Factura_Costo"))
            q.Selected(New TField("A", "Factura_Exento"))
            q.Selected(New TField("A", "Factura_Exento_Bruto"))
            q.Selected(New TField("A", "Factura_Gravado"))
            q.Selected(New TField("A", "Factura_Gravado_Bruto"))
            q.Selected(New TField("A", "Factura_Subtotal"))
            q.Selected(New TField("A", "Factura_Descuento"))
            q.Selected(New TField("A", "Factura_Gasto"))
            q.Selected(New TField("A", "Factura_Impuesto"))
            q.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            q.Selected(New TField("A", "Factura_Total"))
            q.Selected(New TField("A", "PreFactura_id"))
            q.From(New TFrom("Factura_Encabezado", "A", True))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(WELVAVEX.AccesoTablas.TTipoDoc.Preventa))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            q.Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))
            If q.Open Then
                ' An empty result still returns True, and the caller tells "found" from "not
                ' found" only through _Eof.
                Me._Eof = q.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(q.Data)
                Me._MsgError = ""
                ' Resets _Cols after loading, so a later key-based call needs the key set again.
                Me._Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "List")
                Me._MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string on success and the error text on failure, the same text it also
    ''' stores in _MsgError. It neither begins nor commits a transaction itself.
    ''' </summary>
    Public Function Cambiar_Estado(pEstado As Integer) As String

        Try

            Dim UP As TUpdate = New TUpdate(Me._Transaccion.Conexion)
            With UP
                .Table = "PV_Preventa_Encabezado"
                .SetValue("Estado", New TValue(pEstado))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Preventa_Id))
                ' Only a header whose current Estado is 2 or 3 is updated. A successful Execute
                ' that touches no row still returns "". For example, a pre-sale in state 1 is left
                ' unchanged and the call reports success.
                .Where(New TField("Estado"), OperadoresFiltros.En, New TConjunto("3,2"))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return ""
        Catch ex As Exception
            _MsgError = "Cambiar_Estado Preventa " & ex.Message
            Return _MsgError
        End Try
    End Function

    Public Function Anular(ByVal pEmp_Id As Integer,
                       ByVal pTipoDoc_id As Integer,
                       ByVal pSuc_Id As Integer,
                       ByVal pPreventa_Id As Long) As Boolean
        Dim bTransaccion As Boolean = False
        Try
            ' These three fields are set so that Consulta_Estado can look up the pre-sale before
            ' anything is written.
            Me._Cols.Emp_Id = pEmp_Id
            Me._Cols.Suc_Id = pSuc_Id
            Me._Cols.Preventa_Id = pPreventa_Id

            ' The state is checked before any transaction starts. 2 (invoiced), 3 (cancelled) and
            ' -1 (lookup error) each stop the cancel with their own message.
            Dim iEstado As Integer = Me.Consulta_Estado()

            If iEstado = 2 Then
                Throw New Exception("La preventa ya se encuentra facturada, no puede anularse. Verificar.")
            End If
            If iEstado = 3 Then
                Throw New Exception("La preventa ya se encuentra anulada, no puede volver a anularse. Verificar.")
            End If

            If iEstado = -1 Then
                Throw New Exception("La preventa no se pudo anular ya que hubo un error al consultarla, verifique registro de mensajes de error.")
            End If
            ' bTransaccion records that the transaction is now open, so the Catch rolls back only
            ' when there is something to roll back.
            Me._Transaccion.BeginTransaction()
            bTransaccion = True
            Dim UP As WELVAVEX.AccesoDatos.TUpdate = New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            With UP
                .Table = "PV_Preventa_Encabezado"
                ' The update has no Estado filter and relies on the check above. The key
                ' parameters, not _Cols, select the row.
                .SetValue("Estado", New TValue(3))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(pPreventa_Id))

                If .Execute Then
                    ' Zero rows affected means the key matched nothing. That is raised as an error
                    ' carrying the message and the SQL text.
                    If .RowAfected > 0 Then
                        Me._Emp_Id = pEmp_Id
                        Me._Tipo_Doc_Id = pTipoDoc_id
                        Me._Suc_Id = pSuc_Id
                        ' Narrows a Long to Integer. An id above 2,147,483,647 (for example
                        ' 2,147,483,648) throws OverflowException, so Anular returns False
                        ' and the state update is rolled back.
                        Me._Preventa_Id = CInt(pPreventa_Id)
                        ' The reversal runs inside the same transaction as the state change. If it
                        ' returns False, its _MsgError is thrown and the rollback also undoes
                        ' Estado 3.
                        If Me.ReversaComprometido Then
                            Me._Transaccion.Commit()
                            Return True
                        End If
                        Throw New Exception(Me._MsgError)
                    Else
                        Throw New Exception(.MSG_Error & .SQL)
                    End If
                Else
                    Throw New Exception(.MSG_Error & .SQL)
                End If
            End With
        Catch ex As Exception
            Me._MsgError = "Preventa Anular: " & ex.Message
            ' The early state checks throw before the transaction opens, and in that case no
            ' rollback is attempted.
            If bTransaccion Then
                Me._Transaccion.RollBack()
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets Estado back to 0 without checking the current state and without opening its own
    ''' transaction. It returns False, with the message and SQL in _MsgError, when no row matches.
    ''' </summary>
    Public Function Desbloquear(ByVal pEmp_Id As Integer,
                       ByVal pTipoDoc_id As Integer,
                       ByVal pSuc_Id As Integer,
                       ByVal pPreventa_Id As Long) As Boolean
        Try
            Dim UP As WELVAVEX.AccesoDatos.TUpdate = New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            With UP
                .Table = "PV_Preventa_Encabezado"
                .SetValue("Estado", New TValue(0))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(pPreventa_Id))

                If .Execute Then
                    If .RowAfected > 0 Then
                        Return True
                    Else
                        Me._MsgError = "Preventa Desbloquear " & .MSG_Error & .SQL
                        Return False
                    End If
                Else
                    Me._MsgError = "Preventa Desbloquear " & .MSG_Error & .SQL
                    Return False
                End If
            End With
        Catch ex As Exception
            Me._MsgError = "Preventa Desbloquear " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The pre-sale monitor (part 015 TPreventas): reads PV_Preventa_Encabezado rows of the branch
    ''' in _Cols (Emp_Id, Suc_Id) into _Data as table "Encabezado". pSoloPendientes keeps those
    ''' neither invoiced (2) nor cancelled (3), oldest first; pPreventa_Id above 0 selects that
    ''' pre-sale (False with "No hay datos" when it is not there); pPorTipoDoc adds _Cols.TipoDoc_id.
    ''' </summary>
    Private Function Listar_Monitor(pSoloPendientes As Boolean, pPreventa_Id As Long, pPorTipoDoc As Boolean) As Boolean
        Try
            Dim q As New TQuery(Me._Transaccion.Conexion)
            q.Selected(New TField("A", "Emp_Id"))
            q.Selected(New TField("A", "TipoDoc_Id"))
            q.Selected(New TField("A", "Suc_Id"))
            q.Selected(New TField("A", "Preventa_Id"))
            q.Selected(New TField("A", "Estado"))
            q.Selected(New TField("A", "Cliente_Id"))
            q.Selected(New TField("A", "Preventa_Cliente"))
            q.Selected(New TField("A", "Vendedor_Id"))
            q.Selected(New TField("A", "Usuario_Id"))
            q.Selected(New TField("A", "Preventa_Fecha"))
            q.Selected(New TField("A", "Preventa_Articulos"))
            q.Selected(New TField("A", "Preventa_Total"))
            q.From(New TFrom("PV_Preventa_Encabezado", "A", True))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            ' Filters are added only as requested. For example, (True, 0, False) filters by
            ' Emp_Id, Suc_Id and Estado 0 or 1, while (False, 7, False) filters by Emp_Id, Suc_Id
            ' and Preventa_Id 7 in any state.
            If pPorTipoDoc Then q.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
            If pPreventa_Id > 0 Then q.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(pPreventa_Id))
            If pSoloPendientes Then q.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("0,1"))
            q.OrdenBy(New TField("A", "Preventa_Fecha"), TipoOrden.Ascendente)
            If q.Open Then
                Me._Eof = q.RowCount <= 0
                Me.Clear()
                ' The table is renamed before it is added, so callers can find it in _Data by the
                ' name "Encabezado".
                q.Data.TableName = "Encabezado"
                Me._Data.Tables.Add(q.Data)
                ' Without a specific id, an empty list is still a success. Only a lookup of one
                ' pre-sale turns "no rows" into False.
                If Me._Eof And pPreventa_Id > 0 Then
                    Me._MsgError = "No hay datos"
                    Return False
                End If
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "Listar_Monitor")
                Me._MsgError = q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>The pending pre-sales of the branch in _Cols.</summary>
    Public Function List_Monitor() As Boolean
        ' Returns True with _Eof set when the branch has no pending pre-sales.
        Return Listar_Monitor(True, 0, False)
    End Function

    ''' <summary>The header of the pre-sale keyed by _Cols (Emp_Id, Suc_Id, Preventa_Id), in any state.</summary>
    Public Function ListKey_Monitor() As Boolean
        ' A Preventa_Id of 0 or less adds no id filter, so the call lists every header of the
        ' branch.
        Return Listar_Monitor(False, Me._Cols.Preventa_Id, False)
    End Function

    ''' <summary>The pre-sale keyed by _Cols (with TipoDoc_id) while it is still pending on the monitor.</summary>
    Public Function ListKey_Monitor_Preventa() As Boolean
        ' Filters by type and id and keeps only states 0 and 1. A pre-sale that is already
        ' invoiced or cancelled comes back as False with "No hay datos".
        Return Listar_Monitor(True, Me._Cols.Preventa_Id, True)
    End Function

    ''' <summary>The header of the pre-sale whose number (_Cols.Numero) the branch gave out.</summary>
    Public Function ListKey_Numero_Sucursal() As Boolean
        ' Rejects non-numeric text before CLng can throw. For example, "A12" returns False at
        ' once.
        If Not IsNumeric(Me._Cols.Numero) Then
            Me._MsgError = "No hay datos"
            Return False
        End If
        ' The number is matched against the Preventa_Id column. A value of "0" or a negative one
        ' passes IsNumeric but adds no id filter, so the call returns every header of the branch.
        Return Listar_Monitor(False, CLng(Me._Cols.Numero), False)
    End Function

End Class
