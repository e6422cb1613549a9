' Exposes inventory operations (supplier credit notes, receiving counts, article stock per branch
' and warehouse, and movements) as calls that each take a connection string and return plain
' results. Each public function runs the same sequence: ValidarConexion(pConexion), build a
' data-access object on the inherited _Transaccion.Conexion, fill its Col record or pass
' arguments, call one operation, then translate the outcome. Each Catch turns an exception into
' Nothing, 0.0, True, an error string or a DataSet from GenereDSError. Each Finally closes
' _Transaccion.Conexion, so no open connection carries over from one call to the next. Write
' operations report success as an empty string or "ID:" plus the new key, and failure as the
' object's MSG_Error text.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Precio

Partial Public Class TInventario        
    Inherits TControlBusiness

#Region " Inicio Variables "

    Private _Errores As New DataTable

#End Region

#Region " Inicio de Constructores "

    Public Sub New()
        ' Hands the GalvoVel.LD value to TControlBusiness. The methods below rely on that base for
        ' ValidarConexion, GenereDSError and the _Transaccion connection.
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.LD)
    End Sub

#End Region
                           
#Region " Recepcion - Notas de crédito por proveedor "

    ''' <summary>
    ''' Looks up one credit note header by company, supplier and note id. Any failure returns
    ''' Nothing: a failed connection check, a key with no match, or an exception. Callers cannot
    ''' tell these cases apart from the result alone.
    ''' </summary>
    Public Function NotaCredito_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pProv_Id As Int32, ByVal pNota_Id As Int64) As TRegNotaCreditoEncabezado

        Dim reg As TRegNotaCreditoEncabezado = Nothing
        Try

            If ValidarConexion(pConexion) Then
                Dim nota As New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)
                nota.Col.Emp_Id = pEmp_Id
                ' pNota_Id arrives as Int64 but the column takes Int32. CInt throws
                ' OverflowException for values outside the Int32 range, such as 3000000000. The
                ' Catch then returns Nothing, the same result as "not found".
                nota.Col.Nota_Id = CInt(pNota_Id)
                nota.Col.Prov_Id = pProv_Id

                ' Col is returned only when ListKey reports success. The record handed back is the
                ' object's Col after ListKey has run, not a new instance built here.
                If nota.ListKey() Then
                    reg = nota.Col
                End If
            End If

        Catch ex As Exception

            reg = Nothing
        Finally
            ' Close runs on every path, including after a failed ValidarConexion check. This
            ' matches the pattern used by every method in this class.
            _Transaccion.Conexion.Close()
        End Try

        Return reg
    End Function

    ''' <summary>
    ''' Uses TBoletaLocal rather than the credit note object to list the local invoices tied to
    ''' supplier credit notes for the given filter. Returns Nothing on a failed check or an
    ''' exception.
    ''' </summary>
    Public Function ObtenerFacturasBoletaLocal_Notas_Proveedor(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegBoletaLocalFact)
        Dim _Datos As List(Of WELVAVEX.AccesoTablas.TRegBoletaLocalFact) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Inventario.TBoletaLocal(_Transaccion.Conexion)
                _Datos = Obj.ObtenerFacturasBoletaLocal_Notas_Proveedor(pParam)
            End If
        Catch ex As Exception
            _Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Datos
    End Function

    ''' <summary>
    ''' Returns the credit note headers that match pParam. A failed connection check and an
    ''' exception both give Nothing, never an empty list, so callers must test for Nothing before
    ''' iterating.
    ''' </summary>
    Public Function NotaCredito_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegNotaCreditoEncabezado)

        Dim regs As List(Of TRegNotaCreditoEncabezado) = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim obj As New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)

                regs = obj.Lista(pParam)

            End If
        Catch ex As Exception
            regs = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return regs
    End Function

    ''' <summary>
    ''' Feeds the credit note wizard. It calls the detail query on TNotaCreditoEncabezado, not on
    ''' TBoletaLocal, even though the query name refers to invoices.
    ''' </summary>
    Public Function NotaCredito_Detalle_Wizard(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegNotaCreditoDetalle)

        Dim regs As List(Of TRegNotaCreditoDetalle) = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim obj As New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)

                regs = obj.ObtenerFacturasBoletaLocal_Notas_Proveedor_Detalle(pParam)

            End If
        Catch ex As Exception
            regs = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return regs
    End Function

    ''' <summary>
    ''' Uses the same query that ValidarNotasProveedor_Antes_Aplicar runs before validating. This
    ''' lets a caller inspect the detail rows that the validation will compare.
    ''' </summary>
    Public Function ObtenerFacturasBoletaLocal_Notas_Proveedor_Detalle_Notas(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegNotaCreditoDetalle)
        Dim _Datos As List(Of WELVAVEX.AccesoTablas.TRegNotaCreditoDetalle) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)
                _Datos = Obj.ObtenerFacturasBoletaLocal_Notas_Proveedor_Detalle_Notas(pParam)
            End If
        Catch ex As Exception
            _Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Datos
    End Function
    ''' <summary>
    ''' Returns the text from ValidarDiferenciasBoletas_DetalleNotas, or "Conexion invalid!" on a
    ''' failed connection check. Any exception returns its message.
    ''' </summary>
    Public Function ValidarNotasProveedor_Antes_Aplicar(ByVal pConexion As String, ByVal pParam As ParamFilter) As String
        Dim Result As String = ""
        Dim _Datos As List(Of WELVAVEX.AccesoTablas.TRegNotaCreditoDetalle) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The detail rows are loaded before Col is keyed. Emp_Id and Nota_Id only need to
                ' be set before ValidarDiferenciasBoletas_DetalleNotas, which receives both the
                ' keyed object and the loaded rows.
                Dim Obj As New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)
                _Datos = Obj.ObtenerFacturasBoletaLocal_Notas_Proveedor_Detalle_Notas(pParam)
                Obj.Col.Emp_Id = pParam.Empresa
                ' CInt throws when pParam.Id does not convert to an Int32. The Catch then
                ' returns the exception message.
                Obj.Col.Nota_Id = CInt(pParam.Id)
                Result = Obj.ValidarDiferenciasBoletas_DetalleNotas(_Datos)
            Else
                Result = "Conexion invalid!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Inserts a supplier credit note header. On success it returns "ID:" plus the key, for example
    ''' "ID:57" when Col.Nota_Id is 57 afterwards. Callers have to test for the "ID:" prefix to tell
    ''' success from an error text.
    ''' </summary>
    Public Function NotaCredito_Proveedor_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegNotaCreditoEncabezado) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)
                ' The caller's record becomes Col, so Insert works on the values the caller
                ' supplied.
                Obj.Col = pDatos

                If Obj.Insert() Then
                    ' The id is read from Col after Insert returns, so it reports whatever Nota_Id
                    ' Insert leaves in the record.
                    msg_operacion = "ID:" & Obj.Col.Nota_Id.ToString()
                Else
                    msg_operacion = Obj.MSG_Error
                End If

            Else
                msg_operacion = "Conexion invalid!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion
    End Function

    ''' <summary>
    ''' An empty return string means Modify succeeded. Any non-empty text is an error: MSG_Error,
    ''' the connection text, or an exception message.
    ''' </summary>
    Public Function NotaCredito_Proveedor_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegNotaCreditoEncabezado) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)
                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    msg_operacion = Obj.MSG_Error
                End If
            Else
                msg_operacion = "Conexion invalid!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion
    End Function

    ''' <summary>
    ''' Deletes by company and note id only; Prov_Id is not set here, unlike NotaCredito_ListKey.
    ''' The connection failure text here is spelled "Conexión inválida!", not "Conexion invalid!",
    ''' so callers matching on text must accept both.
    ''' </summary>
    Public Function NotaCredito_Proveedor_Delete(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pNota_Id As Int32) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Nota_Id = pNota_Id

                If Not Obj.Remove() Then
                    msg_operacion = Obj.MSG_Error
                End If

            Else
                msg_operacion = "Conexión inválida!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion
    End Function
    ''' <summary>
    ''' Applies a credit note through Aplicar using the full record supplied. As with update, an
    ''' empty string means success. ValidarNotasProveedor_Antes_Aplicar is the separate check a
    ''' caller can run first.
    ''' </summary>
    Public Function NotaCredito_Proveedor_Aplicar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegNotaCreditoEncabezado) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TNotaCreditoEncabezado(_Transaccion.Conexion)
                Obj.Col = pDatos

                If Not Obj.Aplicar() Then
                    msg_operacion = Obj.MSG_Error
                End If
            Else
                msg_operacion = "Conexion invalid!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion
    End Function


#End Region

#Region "Compras Conteos"

    ''' <summary>
    ''' True only when the connection check passes and Existe_Sin_Aplicar reports a pending
    ''' count. A failed check or any exception gives True.
    ''' </summary>
    Public Function ConteoEntradaProductos_Existe_Sin_Aplicar(ByVal pConexion As String,
                                                              ByVal pEmp_id As Integer,
                                                              ByVal pSuc_id As Integer,
                                                              ByVal pTipo As Integer,
                                                              ByVal pConteo_id As Integer) As Boolean
        ' Stays False when ValidarConexion fails, so a bad connection string reports that no
        ' pending count exists.
        Dim cancontinuar As Boolean = False

        Try

            Dim ConteoTipoOrden As Integer = 0

            If ValidarConexion(pConexion) Then

                Dim Conteos As New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Conteos.Col.Emp_id = pEmp_id
                Conteos.Col.Suc_id = pSuc_id
                Conteos.Col.Conteo_Tipo = pTipo
                Conteos.Col.Conteo_Documento = pConteo_id

                ' Asks whether the document is a local purchase order. A positive result replaces
                ' the key. For example, a return of 12 sets Conteo_Tipo to
                ' OrigenDocumento.OrdenCompra and Conteo_Documento to 12. A return of 0 keeps
                ' pTipo and pConteo_id as given.
                ConteoTipoOrden = Me.Orden_Local_ObtenerTipo(pConexion, pEmp_id, pSuc_id, pConteo_id)

                If ConteoTipoOrden > 0 Then
                    Conteos.Col.Conteo_Tipo = OrigenDocumento.OrdenCompra
                    Conteos.Col.Conteo_Documento = ConteoTipoOrden
                End If

                ' OrElse reads MSG_Error only when Existe_Sin_Aplicar returns False. A non-empty
                ' error message therefore also yields True, which treats an error during the check
                ' the same as a pending count.
                cancontinuar = Conteos.Existe_Sin_Aplicar OrElse Conteos.MSG_Error <> ""
            End If

        Catch ex As Exception
            cancontinuar = True
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return cancontinuar
    End Function
    ''' <summary>
    ''' Inserts a count header from the caller's record. It returns "ID:" plus Col.Conteo_id as read
    ''' after Insert, or the error text, following the same convention as
    ''' NotaCredito_Proveedor_Insert.
    ''' </summary>
    Public Function ConteoEntrada_Insert(
        ByVal pConexion As String,
        ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)


                Obj.Col = pDatos

                If Obj.Insert() Then
                    msg_operacion = "ID:" & Obj.Col.Conteo_id.ToString()
                Else
                    msg_operacion = Obj.MSG_Error
                End If

            Else
                msg_operacion = "Conexion invalid!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion
    End Function

    ''' <summary>
    ''' Every path assigns either Obj.Data or a GenereDSError result. Callers therefore receive a
    ''' DataSet in all cases and must recognise the error form to detect failure.
    ''' </summary>
    Public Function ConteoEntrada_Lista(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Obj.Lista Then
                    ds = Obj.Data
                Else
                    ds = GenereDSError(Obj.MSG_Error)
                End If

            Else
                ds = GenereDSError("Conexion invalid!")

            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Fetches one count by the keys held in pDatos and returns Obj.Data. Failures become
    ''' GenereDSError DataSets, exactly as in ConteoEntrada_Lista.
    ''' </summary>
    Public Function ConteoEntrada_ListKey(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Obj.ListKey() Then
                    ds = Obj.Data
                Else
                    ds = GenereDSError(Obj.MSG_Error)
                End If

            Else
                ds = GenereDSError("Conexion invalid!")

            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' String.Empty is assigned explicitly on success so the meaning is visible. The empty string
    ''' is the only success value, and any other text is the reason Aplicar failed.
    ''' </summary>
    Public Function ConteoEntrada_Aplicar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Obj.Aplicar() Then
                    msg_operacion = String.Empty
                Else
                    msg_operacion = Obj.MSG_Error
                End If

            Else
                msg_operacion = "Conexion invalid!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion

    End Function

    ''' <summary>
    ''' Returns a Double from Detalle_Actualizar_Cantidad. A failed connection check and an
    ''' exception both return 0.0, which looks the same as a genuine zero result.
    ''' </summary>
    Public Function ConteoEntrada_Detalle_Actualizar_Cantidad(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada, ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pEfecto As String, ByVal pSumaAutomatica As Boolean, ByVal pDatosDM As DataSet, ByVal pUsuarioId As Integer) As Double

        Dim msg_operacion As Double = 0.0

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.Col = pDatos
                ' The caller's DataSet is handed to the object together with Col, so the update
                ' works against the detail data the caller already holds.
                Obj.Data = pDatosDM
                msg_operacion = Obj.Detalle_Actualizar_Cantidad(pArticulo_Id, pCantidad, pEfecto, pSumaAutomatica, pUsuarioId)

            End If

        Catch ex As Exception
            msg_operacion = 0.0

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion

    End Function

    ''' <summary>
    ''' This is the only count method that fills ColDetalle instead of Col. The detail row, the
    ''' caller's DataSet and the user id together drive Detalle_Insertar.
    ''' </summary>
    Public Function ConteoEntrada_Detalle_Insertar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntradaDetalle, ByVal pDatosDM As DataSet, ByVal pUsuarioId As Integer) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.ColDetalle = pDatos
                Obj.Data = pDatosDM
                If Obj.Detalle_Insertar(pUsuarioId) Then
                    msg_operacion = String.Empty
                Else
                    msg_operacion = Obj.MSG_Error
                End If

            Else
                msg_operacion = "Conexion invalid!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return msg_operacion

    End Function
    ''' <summary>
    ''' Removes one article from the count identified by pDatos. Data is not set here, so
    ''' Detalle_Borrar works only from Col and the article id.
    ''' </summary>
    Public Function ConteoEntrada_Detalle_Borrar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada, ByVal pArticulo_Id As String) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.Col = pDatos
                If Obj.Detalle_Borrar(pArticulo_Id) Then
                    msg_operacion = String.Empty
                Else
                    msg_operacion = Obj.MSG_Error
                End If

            Else
                msg_operacion = "Conexion invalid!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion

    End Function

    ''' <summary>
    ''' When Detalle_Escanear returns False, ds stays Nothing; MSG_Error is not wrapped as it is in
    ''' ConteoEntrada_Lista. Callers must handle Nothing as well as an error DataSet.
    ''' </summary>
    Public Function ConteoEntrada_Detalle_Escanear(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada, ByVal pArticulo_Id As String) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Obj.Detalle_Escanear(pArticulo_Id) Then
                    ds = Obj.Data
                End If


            Else
                ds = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function


    ''' <summary>
    ''' Lists the detail lines of the count in pDatos. It shares ConteoEntrada_Detalle_Escanear's
    ''' mix of outcomes: Nothing when Detalle_Lista returns False, an error DataSet for a bad
    ''' connection or an exception.
    ''' </summary>
    Public Function ConteoEntrada_Detalle_Lista(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoEntrada) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Obj.Detalle_Lista() Then
                    ds = Obj.Data
                End If


            Else
                ds = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' No Col is filled here; company, branch and article text go straight to Detalle_Busqueda, and
    ''' the result is whatever that search leaves in Data.
    ''' </summary>
    Public Function ConteoEntrada_Busqueda_Articulo(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucId As Integer, ByVal pArticulo As String) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New WELVAVEX.Inventario.TConteoEntrada(_Transaccion.Conexion)

                If Obj.Detalle_Busqueda(pEmpresa, pSucId, pArticulo) Then
                    ds = Obj.Data
                End If


            Else
                ds = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

#End Region

#Region " Articulo por sucursal y bodega "



    ''' <summary>
    ''' Reads one stock record keyed by all four of company, branch, warehouse and article. Any
    ''' failure returns Nothing.
    ''' </summary>
    Public Function Articulo_ListKey(ByVal pConexion As String, ByVal pEmpId As Int32, ByVal pSucId As Int32, ByVal pBodegaId As Int32, ByVal pArticulo_Id As String) As TRegAXBXS

        Dim reg As TRegAXBXS = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TAXBXS(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmpId
                Obj.Col.Suc_Id = pSucId
                Obj.Col.Bodega_Id = pBodegaId
                Obj.Col.Articulo_Id = pArticulo_Id

                If Obj.ListKey() Then
                    reg = Obj.Col
                End If
            End If

        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return reg
    End Function

    ''' <summary>
    ''' Same lookup without Bodega_Id; ListKeyXSucursal works from company, branch and article only.
    ''' </summary>
    Public Function Articulo_ListKeyXSucursal(ByVal pConexion As String, ByVal pEmpId As Int32, ByVal pSucId As Int32, ByVal pArticulo_Id As String) As TRegAXBXS

        Dim reg As TRegAXBXS = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TAXBXS(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmpId
                Obj.Col.Suc_Id = pSucId
                Obj.Col.Articulo_Id = pArticulo_Id

                If Obj.ListKeyXSucursal() Then
                    reg = Obj.Col
                End If
            End If

        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return reg
    End Function

    ''' <summary>
    ''' The return depends on the path. A failed connection check or a False result from
    ''' DemeArtxTipoSucursal returns Nothing, while an exception returns an error DataSet.
    ''' </summary>
    Public Function Aticulo_DemeArtxTipoSucursal(ByVal pConexion As String, ByVal pEmpId As Int32, ByVal pSucId As Int32, ByVal pArticulo_Id As String) As DataSet

        Dim result As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TAXBXS(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmpId
                Obj.Col.Suc_Id = pSucId
                Obj.Col.Articulo_Id = pArticulo_Id

                If Obj.DemeArtxTipoSucursal() Then
                    result = Obj.Data
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    Public Function Articulo_List(ByVal pConexion As String, ByVal pEmpId As Int32, ByVal pSucId As Int32, ByVal pArticulo_Id As String) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TAXBXS(_Transaccion.Conexion)
                ' Builds a ParamFilter from the three arguments instead of filling Col, because
                ' TAXBXS.List takes its criteria from a filter object.
                Dim pParam As New ParamFilter
                pParam.Empresa = pEmpId
                pParam.Sucursal = pSucId
                pParam.Articulo = pArticulo_Id

                If Obj.List(pParam) Then
                    ds = Obj.Data
                End If
            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    Public Function Articulo_Consulta_Compras(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                ' The stock key comes from pParam's single-value fields. The date range is passed
                ' as separate arguments to AXBXS_Consulta_Compras.
                Dim obj As New WELVAVEX.Inventario.TAXBXS(_Transaccion.Conexion)
                obj.Col.Emp_Id = pParam.Empresa
                obj.Col.Suc_Id = pParam.Sucursal
                obj.Col.Bodega_Id = pParam.Bodega
                obj.Col.Articulo_Id = pParam.Articulo

                If obj.AXBXS_Consulta_Compras(pParam.FechaDesde, pParam.FechaHasta) Then
                    ds = obj.Data
                End If
            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    Public Function BuscarArticulo_X_Relacion_Ubicacion(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSuc_Id As Int32, ByVal pArticulo_Id As String) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                ' Uses TMovimiento with the same constructor form as Movimiento_Insert, and passes
                ' the search keys as arguments rather than through Col.
                Dim Obj As New TMovimiento(_Transaccion.Conexion, True)

                If Obj.BuscarArticulo_X_Relacion_Ubicacion(pEmp_Id, pSuc_Id, pArticulo_Id) Then
                    ds = Obj.Data
                End If
            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    Public Function Consulta_Transitos_X_Articulos(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New WELVAVEX.Catalogos.TArticuloXCompra(_Transaccion.Conexion)
                With Obj
                    .Col.Emp_Id = pParam.Empresa
                    .Col.Suc_Id = pParam.Sucursal
                    .Col.Bodega_Id = pParam.Bodega
                    ' Articulo_Id is filled from pParam.Articulos, the plural field. The whole
                    ' pParam is also passed to Transitos_X_Articulos.
                    .Col.Articulo_Id = pParam.Articulos
                End With

                If Obj.Transitos_X_Articulos(pParam) Then
                    ds = Obj.Data
                End If
            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    Public Function Consulta_Articulos_Excesos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBodega_Id As Integer, ByVal pSuc_Destino As Integer, ByVal pBodega_Destino As Integer, ByVal pCantidadDias As Integer) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                ' The origin branch and warehouse go into Col. Destination branch, destination
                ' warehouse and day count are passed as arguments to Consulta_Articulos_Excesos.
                Dim Obj As New WELVAVEX.Inventario.TAXBXS(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Bodega_Id = pBodega_Id

                If Obj.Consulta_Articulos_Excesos(pSuc_Destino, pBodega_Destino, pCantidadDias) Then
                    ds = Obj.Data
                End If

                Obj = Nothing

            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

#End Region

#Region " Movimientos "

    ''' <summary>
    ''' The whole movement is supplied as a DataSet assigned to Data, not as a Col record. After a
    ''' successful Insert, the returned "ID:" value is read from Col.Mov_Id.
    ''' </summary>
    Public Function Movimiento_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String

        Dim msg_operacion As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj = New TMovimiento(_Transaccion.Conexion, True)
                Obj.Data = pDatos

                If Obj.Insert() Then
                    msg_operacion = "ID:" & Obj.Col.Mov_Id.ToString()
                Else
                    msg_operacion = Obj.MSG_Error
                End If

            Else
                msg_operacion = "Conexión inválida!"
            End If

        Catch ex As Exception
            msg_operacion = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg_operacion
    End Function

#End Region

End Class
