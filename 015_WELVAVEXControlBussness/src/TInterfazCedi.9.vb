Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos.DataBaseManager.DataBase
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.RedEx
Imports WELVAVEX.cEDI.Interfaz
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Reportes
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.ValesInternos.ControlBusiness
Imports WELVAVEX.API_Interfaz
Imports WELVAVEX.AccesoTablas.TParam
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.MENSAJES.Metodos
Imports System.Web
Imports WELVAVEX.Gestion
Imports vb = Microsoft.VisualBasic

Partial Public Class TInterfazCedi
    Inherits WELVAVEX.ControlBussness.TControlBusiness

#Region "Proceso Masivo SQL"

    ''' <summary>
    ''' Sorts each pending control row of the branch into one of five intake types and runs its
    ''' process. It returns the message of the last row that failed, because each failure
    ''' overwrites MsgError, and it returns an empty string when every row succeeds.
    ''' </summary>
    Private Function Interfaz_Tercero_Recibir_Masivo_SQL(pDrSucursal As DataRow, pInterfazMasiva As TCediInterfazMasiva) As String
        Dim MsgError As String = ""
        Dim TipoTransaccion As Integer
        Try
            'Control de Proceso para uso de documentos por medio de interfaz
            Dim _Interfaz = New TCediInterfaz(_Transaccion.Conexion, pDrSucursal.Item("Emp_Id"), pDrSucursal.Item("Suc_Id"))
            If Not _Interfaz.Aplica_Interfaz Then Throw New Exception("El CEDI seleccionado no aplica interfaz")

            'Consultando documentos en la tabla de control para procesarlos
            If Not _Interfaz.List_Control_SQL() Then
                Throw New Exception(_Interfaz.MSG_Error)
            End If
            ' The loop walks a copy of the control table. Later calls on _Interfaz that refill
            ' _Interfaz.Data therefore cannot change the rows being iterated.
            Dim _TablaControl As DataTable = _Interfaz.GenerarTablaControl()
            _TablaControl = _Interfaz.Data.Tables("CEFA_SELTAVEX_CONTROL").Copy
            For Each _FilaControl As DataRow In _TablaControl.Rows
                TipoTransaccion = 0

                ' Branch order matters. Types 1 and 5 both need Referencia1 = "0" and differ
                ' only by Referencia4 = "I". The "A" and "TF" values are excluded here so
                ' those rows fall through to types 3 and 4.
                If _FilaControl.Item("Referencia1") <> "" And
                    _FilaControl.Item("Referencia1") = "0" And
                    _FilaControl.Item("Referencia4") <> "A" And
                    _FilaControl.Item("Referencia4") <> "TF" And
                    _FilaControl.Item("Referencia4") <> "I" Then
                    'Interfaz de Recepción de Ordenes
                    'Esta interfaz se usara en los locales para la recepcion de una Orden que viaja al viaja al cedi, el cedi ya la procesa internamente   a traves de una interface.
                    '1- Referencia1 = 0 

                    TipoTransaccion = 1

                ElseIf _FilaControl.Item("Referencia1") <> "" And
                       _FilaControl.Item("Referencia1") <> "0" And
                        _FilaControl.Item("Referencia4") <> "" And
                        _FilaControl.Item("Referencia4") <> "A" And
                        _FilaControl.Item("Referencia4") <> "TF" And
                        _FilaControl.Item("Referencia4") <> "I" Then
                    'Interfaz de Recepción de Pedidos
                    'Esta interfaz se usara en el cedi para la receopcion de Pedidos generados desde el local y que viaja primero hacia Cedi y luego van hacia Interplaza.
                    '1- Referencia1 Diferente de 0
                    '2- Referencia4 Tiene Pedido C/B

                    TipoTransaccion = 2

                ElseIf _FilaControl.Item("Referencia1") = "0" And
                        _FilaControl.Item("Referencia3") <> "" And
                        _FilaControl.Item("Referencia4") = "A" Then
                    'Interfaz de Ajuste de Inventario
                    '1- Referencia1 = 0
                    '2- Referencia4 = A

                    TipoTransaccion = 3

                ElseIf _FilaControl.Item("Referencia1") = "0" And
                       _FilaControl.Item("Referencia4") = "TF" Then
                    'Interfaz de Toma Fisica
                    '1- Referencia1 = 0
                    '2- Referencia4 = TF

                    TipoTransaccion = 4

                ElseIf _FilaControl.Item("Referencia1") <> "" And
                       _FilaControl.Item("Referencia1") = "0" And
                       _FilaControl.Item("Referencia4") = "I" Then
                    'Interfaz de Recepción de Ordenes InterCompany
                    '1- Referencia1 = 0 
                    '2- Referencia4 = I
                    TipoTransaccion = 5
                End If
                ' pInterfazMasiva is shared by all rows, so its type and key columns are set
                ' again for every row before dispatch.
                pInterfazMasiva.TipoInterfaz = pDrSucursal.Item("Interfaz_Cedi_Tipo")
                Select Case TipoTransaccion
                    Case 1
                        ' Orders and intercompany orders are received into the branch
                        ' warehouse of this CEDI row.
                        pInterfazMasiva.ColsOrden.Emp_Id = pDrSucursal.Item("Emp_Id")
                        pInterfazMasiva.ColsOrden.Suc_Id = pDrSucursal.Item("Suc_Id")
                        pInterfazMasiva.ColsOrden.Bodega_Id = pDrSucursal.Item("Bodega_Id")
                        If Proceso_Recepcion_Orden_SQL(pInterfazMasiva, _Interfaz, _FilaControl) = False Then
                            MsgError = _MsgError
                        End If
                    Case 2
                        pInterfazMasiva.ColsPedido.Emp_Id = pDrSucursal.Item("Emp_Id")
                        pInterfazMasiva.ColsPedido.CEDI_Id = pDrSucursal.Item("Suc_Id")
                        pInterfazMasiva.ColsPedido.Bodega_Cedi = pDrSucursal.Item("Bodega_Id")
                        If Proceso_Recepcion_Pedido_SQL(pInterfazMasiva, _Interfaz, _FilaControl) = False Then
                            MsgError = _MsgError
                        End If
                        'Interfaz de Recepción de Pedidos
                    Case 3
                        pInterfazMasiva.ColsAjuste.Emp_Id = pDrSucursal.Item("Emp_Id")
                        pInterfazMasiva.ColsAjuste.Suc_Id = pDrSucursal.Item("Suc_Id")
                        pInterfazMasiva.ColsAjuste.Bodega_Id = pDrSucursal.Item("Bodega_Id")
                        If Proceso_Recepcion_Ajuste_SQL(pInterfazMasiva, _Interfaz, _FilaControl) = False Then
                            MsgError = _MsgError
                        End If
                        'Interfaz de Ajuste de Inventario
                    Case 4
                        pInterfazMasiva.ColsAjuste.Emp_Id = pDrSucursal.Item("Emp_Id")
                        pInterfazMasiva.ColsAjuste.Suc_Id = pDrSucursal.Item("Suc_Id")
                        pInterfazMasiva.ColsAjuste.Bodega_Id = pDrSucursal.Item("Bodega_Id")
                        If Proceso_Recepcion_TomaFisica_SQL(pInterfazMasiva, _Interfaz, _FilaControl) = False Then
                            MsgError = _MsgError
                        End If
                        'Interfaz de Toma Física de Inventario
                    Case 5
                        pInterfazMasiva.ColsOrden.Emp_Id = pDrSucursal.Item("Emp_Id")
                        pInterfazMasiva.ColsOrden.Suc_Id = pDrSucursal.Item("Suc_Id")
                        pInterfazMasiva.ColsOrden.Bodega_Id = pDrSucursal.Item("Bodega_Id")
                        If Proceso_Recepcion_Orden_InterCompany_SQL(pInterfazMasiva, _Interfaz, _FilaControl) = False Then
                            MsgError = _MsgError
                        End If
                        'Interfaz de Recepción de Ordenes InterCompany
                End Select
            Next

        Catch ex As Exception
            MsgError = ex.Message
        Finally
            ' The connection is closed once, after every control row has been handled, and
            ' also when the loop ends with an exception.
            _Transaccion.Conexion.Close()
        End Try
        Return MsgError
    End Function

    ''' <summary>
    ''' Receives one order delivery. It returns False to skip the row, usually after writing the
    ''' reason on the control row. It returns True only after the count (and the slip, when one
    ''' applies) exists, the control row is removed and the log entry is written.
    ''' </summary>
    Private Function Proceso_Recepcion_Orden_SQL(ByVal pInterfazMasiva As TCediInterfazMasiva, pInterfaz As TCediInterfaz, pDrControl As DataRow) As Boolean
        Try
            Dim Orden_Local_Control = New TBitacoraInterfaz(_Transaccion.Conexion)
            Dim _Filtro As ParamFilter = New ParamFilter()
            _Filtro.Empresa = pInterfazMasiva.ColsOrden.Emp_Id
            _Filtro.Sucursal = pInterfazMasiva.ColsOrden.Suc_Id
            _Filtro.Bodega = pInterfazMasiva.ColsOrden.Bodega_Id
            _Filtro.TipoFiltro = TParam.FiltroDocumento
            _Filtro.Estado = 1
            _Filtro.Filtrar_x_Tipo = True
            _Filtro.Nombre = "LOC"
            _Filtro.Filtro = "Documento_Referencia"
            ' A LOC log entry with this delivery reference means the delivery was already
            ' received, so the control row is only removed.
            _Filtro.Referencia = pDrControl.Item("Referencia2")
            If Orden_Local_Control.List(_Filtro) Then
                _MsgError = "La entrega ya fue recibida anteriormente, se removió el registro de control."
                pInterfaz.Remove_Control_Entrega_SQL(pDrControl)
                Return False
            End If
            ' Referencia3 carries the order number. A non-numeric value throws here and ends
            ' in the Catch, which returns False.
            pInterfazMasiva.ColsOrden.Orden_Id = CInt(pDrControl.Item("Referencia3"))
            'Obteniendo la solicitud de la orden desde el Cedi para verificar que sea de nuestra propiedad.
            If Not pInterfazMasiva.Obtener_Orden_Local_Encabezado() Then
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                _MsgError = pInterfazMasiva.MSG_Error
                Return False
            End If
            If IsNothing(pInterfazMasiva.ColsOrden) Then
                'No se creo la orden por ende no tenemos que recibir la mercaderia en el CEDI
                _MsgError = pInterfazMasiva.MSG_Error
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If

            If Not pInterfazMasiva.Obtener_Orden_Local_Detalle(pInterfazMasiva.ColsOrden.Emp_Id, pInterfazMasiva.ColsOrden.Suc_Id, pInterfazMasiva.ColsOrden.Orden_Id) Then
                'No se obtuvo el detalle, en vez de remover el control se marca el registro con error y se omite
                _MsgError = pInterfazMasiva.MSG_Error
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If
            If pInterfazMasiva.Data.Tables("Detalle").Rows.Count <= 0 Then
                'El detalle de la orden salió vacio y no continua el proceso
                _MsgError = "El detalle de la orden no tiene líneas, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfazMasiva.MSG_Error, pDrControl)
                Return False
            End If
            'Buscando la entrega en la tabla de interfaz
            Dim _TablaEntrega As DataTable = pInterfaz.GenerarTablaEntrega
            ' The delivery is looked up by delivery number (Referencia2) and request number
            ' (Referencia3), with pharmacy id 0.
            Dim _FilaEntrega As DataRow = _TablaEntrega.NewRow
            _FilaEntrega.Item("Numero_Entrega") = pDrControl.Item("Referencia2")
            _FilaEntrega.Item("ID_Farmacia") = 0
            _FilaEntrega.Item("Numero_Solicitud") = pDrControl.Item("Referencia3")
            If Not pInterfaz.List_Entrega_SQL(_FilaEntrega, False) Then
                'No existe esta entrega en la tabla de interfaz, por tanto se marca el control con error
                _MsgError = pInterfaz.MSG_Error
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                Return False
            End If
            ' The table is copied before pInterfaz.Data is reused, and only its first row is
            ' used in the checks below.
            _TablaEntrega = pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Copy
            'Validando la orden y pedido con la data de control
            If Not _TablaEntrega.Rows(0).Item("Cantidad_Lineas") = pDrControl.Item("Cantidad_Lineas") Then
                'No cuadra la cantidad de lineas en el detalle, por tanto pasa a error
                _MsgError = "La cantidad de líneas del detalle no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Return False
            End If
            If Not _TablaEntrega.Rows(0).Item("Cantidad_Items") = pDrControl.Item("Cantidad_Items") Then
                'No cuadra la cantidad de items en el detalle, por tanto pasa a error
                _MsgError = "La cantidad de items del detalle no concuerda con la interfaz, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Return False
            End If
            ' The ordered quantity in the first detail row must be at least the delivered
            ' quantity. For example, ordered 10 with delivered 10 passes, while ordered 10
            ' with delivered 12 is rejected.
            If Not pInterfazMasiva.Data.Tables("Detalle").Rows(0).Item("Cantidad_Items") >= pInterfaz.Data.Tables("CEFA_SELTAVEX_ENV_ENTREGA").Rows(0).Item("Cantidad_Items") Then
                'La cantidad de la entrega no puede ser mayor a la cantidad solicitada, no continua el proceso
                _MsgError = "La cantidad de items de la entrega no puede ser mayor a la cantidad solicitada de la orden, no se puede procesar."
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Return False
            End If
            'Creando el Conteo de Entrada a partir del detalle recibido de la Orden Confirmada
            If Not Creacion_Conteo_SQL(pInterfazMasiva, pInterfaz, pDrControl, False) Then
                'Marcando el control con error ya que no se guardo el conteo
                pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If
            'Creacion de la boleta general

            If Not IsDBNull(_TablaEntrega.Rows(0).Item("Factura")) And Not IsDBNull(_TablaEntrega.Rows(0).Item("Costo")) Then
                If Not String.IsNullOrEmpty(_TablaEntrega.Rows(0).Item("Factura")) And _TablaEntrega.Rows(0).Item("Costo") <> 0 Then
                    If Not Creacion_Boleta_Local_X_Interfaz(pInterfazMasiva, pInterfaz, pDrControl) Then
                        'Marcando el control con error y removiendo el conteo ya que no se guardo la boleta
                        pInterfaz.Modify_Mensaja_Error_Control_SQL(_MsgError, pDrControl)
                        ' Removes the count created above, so a row marked with an error does
                        ' not leave a count behind without its slip.
                        Dim conteoentrada As New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)
                        conteoentrada.Col = pInterfazMasiva.ColsConteo
                        conteoentrada.Remove()
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If

            'Procedimiento que Remueve el registro del control de sincronización.
            If Not pInterfaz.Remove_Control_Entrega_SQL(pDrControl) Then
                'Marcando el control con error ya que no se pudo remover
                pInterfaz.Modify_Mensaja_Error_Control_SQL(pInterfaz.MSG_Error, pDrControl)
                Throw New Exception(pInterfaz.MSG_Error)
            End If
            ' Reuses the filter from the duplicate check and adds the order id for the success
            ' log entry.
            _Filtro.Id = pInterfazMasiva.ColsOrden.Orden_Id
            Insertar_CEDI_Bitacora_Interfaz("Se ha recibido la orden desde interfaz tercero de manera exitosa.", "EX", _Filtro)
            Return True
        Catch ex As Exception
            ' Failures thrown above end here. The message is kept in _MsgError, which the
            ' caller copies into its result.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
