' Adds the workflow actions for an external purchase order: applying, annulling, reversing
' transits, scanning one article, suggesting articles, mailing the order, and reading its
' special-order and tax rows. Most actions take the order key from the shared _Cols, run a stored
' procedure or query on the connection of _Transaccion, and report problems through Save_Msg and
' _MsgError, returning False rather than letting exceptions escape. Aplicar copies the key from
' the first "Encabezado" row of _Data into _Cols first, while Anular, Finalizar_Orden and
' LlenarImpuestosOrdenExterior use whatever key _Cols already holds. Scaneo and SugerirArticulos
' replace the tables in _Data, so callers that need the loaded order must reload it after calling
' them.
#Region "Imports"

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.SDKCorreo.Comunicacion


#End Region

Partial Public Class TOrdenExterior
    Inherits TManagerTable

#Region "Declaraciones"


#End Region

#Region "Acciones"

    ''' <summary>
    ''' Returns True only when the order still exists, is not yet in state "AP", and the apply
    ''' procedure succeeds. Passing pSoloAplicar as True skips Modify, so unsaved edits in _Data are
    ''' not written before the order is applied.
    ''' </summary>
    Public Function Aplicar(Optional pSoloAplicar As Boolean = False) As Boolean
        Try


            'Cargando las Variables
            With _Data.Tables("Encabezado").Rows(0)
                ' The key is read from the first header row and stored in _Cols, so the state
                ' checks and the procedure below see the order that is on screen. An empty
                ' "Encabezado" table makes Rows(0) throw, which the Catch turns into False.
                _Cols.Emp_Id = CInt(.Item("Emp_Id"))
                _Cols.Suc_Id = CInt(.Item("Suc_Id"))
                _Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
                _Cols.Orden_Id = CInt(.Item("Orden_Id"))

                Dim pOrden As Integer = _Cols.Orden_Id

                ' ListOrden and ValidaEstado_Orden re-read the stored order right before the
                ' change. A missing order is reported as deleted by another user, and a stored
                ' state of "AP" is reported as already applied by another user. Both exceptions
                ' fall into the Catch below, which logs the text and copies it into _MsgError.
                If Me.ListOrden Then
                    If Me.ValidaEstado_Orden = "AP" Then
                        Throw New Exception($"La orden de compra exterior {_Cols.Orden_Id} fue aplicada por otro usuario.")
                    End If
                Else
                    Throw New Exception($"La Orden de Compra Exterior {pOrden} fue eliminada por otro usuario.")
                End If

                If Not pSoloAplicar Then

                    ' When Modify fails, the method returns False here without writing to
                    ' _MsgError, so any message comes from Modify itself.
                    If Me.Modify = False Then
                        Return False
                    End If

                End If

                ' The values are added without names, only in sequence: company, branch,
                ' warehouse, order and applying user. Usuario_Aplica is not set in this method, so
                ' the caller must fill it in _Cols beforehand.
                Dim IOrden As New WELVAVEX.AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
                IOrden.SpName = "Inv_Orden_Exterior_Aplicar"
                IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
                IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
                IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))
                IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Aplica))

                ' On failure the procedure's own error text is both logged under "Aplicar" and
                ' kept in _MsgError for the caller to show.
                If Not IOrden.Execute Then
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, IOrden.MSG_Error, "Aplicar")
                    Me._MsgError = IOrden.MSG_Error
                    Return False
                End If

                Return True
            End With

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Aplicar, the key and Usuario_Anula are not reloaded from _Data, so _Cols must already
    ''' describe the order to annul. The same re-read guard applies, with "AN" as the state that
    ''' means another user already annulled it.
    ''' </summary>
    Public Function Anular() As Boolean
        Try
            Dim pOrden As Integer = _Cols.Orden_Id

            If Me.ListOrden Then
                If Me.ValidaEstado_Orden = "AN" Then
                    Throw New Exception("La Orden de Compra Exterior " & _Cols.Orden_Id & " fue anulada por otro usuario.")
                End If
            Else
                Throw New Exception("La Orden de Compra Exterior " & pOrden & " fue eliminada por otro usuario.")
            End If

            ' Same five-value sequence as Aplicar, except that the last value is the annulling
            ' user instead of the applying user.
            Dim IOrden As New WELVAVEX.AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
            IOrden.SpName = "Inv_Orden_Exterior_Anular"
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Anula))

            If Not IOrden.Execute Then
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, IOrden.MSG_Error, "Anular")
                Me._MsgError = IOrden.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transit-reversal procedure for the order in _Cols without the existence or state
    ''' checks used by Aplicar and Anular. It passes only the four key values and no user.
    ''' </summary>
    Public Function Finalizar_Orden() As Boolean

        Try

            Dim IOrden As New WELVAVEX.AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
            IOrden.SpName = "Inv_Orden_Exterior_Reversa_Transitos"
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            IOrden.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))

            If Not IOrden.Execute Then
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, IOrden.MSG_Error, "Finalizar_Orden")
                Me._MsgError = IOrden.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Validates one article against four catalogs in a fixed chain: article, article by branch and
    ''' warehouse, article by supplier, and article by purchase. The article id found at each step
    ''' is fed into the next. The first lookup that fails logs that object's MSG_Error and returns
    ''' False; on that path _MsgError is left unchanged.
    ''' </summary>
    Public Function Scaneo(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Dim _IArt As WELVAVEX.Catalogos.TArticulo
        Dim _IAxBXS As WELVAVEX.Inventario.TAXBXS
        Dim _IAxP As WELVAVEX.Catalogos.TArticuloXProveedor
        Dim _IAxC As WELVAVEX.Catalogos.TArticuloXCompra
        Dim _IAxBno As WELVAVEX.Catalogos.TArticuloBonificacion

        Try

            _IArt = New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
            _IAxBXS = New WELVAVEX.Inventario.TAXBXS(_Transaccion.Conexion)
            _IAxP = New WELVAVEX.Catalogos.TArticuloXProveedor(_Transaccion.Conexion)
            _IAxC = New WELVAVEX.Catalogos.TArticuloXCompra(_Transaccion.Conexion)
            _IAxBno = New WELVAVEX.Catalogos.TArticuloBonificacion(_Transaccion.Conexion)

            _IArt.Col.Articulo_Id = Param.Articulo
            _IArt.Col.Emp_Id = Param.Empresa

            If _IArt.ListKey Then

                _IAxBXS.Col.Emp_Id = Param.Empresa
                _IAxBXS.Col.Suc_Id = Param.Sucursal
                _IAxBXS.Col.Bodega_Id = Param.Bodega
                _IAxBXS.Col.Articulo_Id = _IArt.Col.Articulo_Id
                If _IAxBXS.ListKey Then

                    _IAxP.Col.Emp_Id = Param.Empresa
                    _IAxP.Col.Prov_Id = Param.Proveedor
                    _IAxP.Col.Articulo_Id = _IAxBXS.Col.Articulo_Id
                    If _IAxP.ListKey Then

                        _IAxC.Col.Emp_Id = Param.Empresa
                        _IAxC.Col.Suc_Id = Param.Sucursal
                        _IAxC.Col.Bodega_Id = Param.Bodega
                        _IAxC.Col.Articulo_Id = _IAxP.Col.Articulo_Id
                        If _IAxC.ListKey Then

                            ' The tables in _Data are cleared only after all four lookups have
                            ' succeeded, so a failed scan leaves the previous contents of _Data in
                            ' place.
                            Me._Data.Tables.Clear()

                            ' The result of the bonus list is not checked; its first table, if
                            ' any, is renamed "ARTBONO" and copied in like the others.
                            _IAxBno.List(Param)
                            If _IAxBno.Data.Tables.Count > 0 Then
                                _IAxBno.Data.Tables(0).TableName = "ARTBONO"
                                _Data.Tables.Add(_IAxBno.Data.Tables("ARTBONO").Copy)
                            End If

                            'Copiando las Tablas de Impuesto
                            If _IArt.Data.Tables.Count > 0 Then
                                ' Each source table is renamed before being copied, so the caller
                                ' finds the results in _Data as "ARTBONO", "ART", "AXP" and "AXC".
                                ' A source with no tables is skipped, and its name is then absent
                                ' from _Data.
                                _IArt.Data.Tables(0).TableName = "ART"
                                _Data.Tables.Add(_IArt.Data.Tables("ART").Copy)
                            End If

                            'Copiando la tabla de Articulos Por Proveedor
                            If _IAxP.Data.Tables.Count > 0 Then
                                _IAxP.Data.Tables(0).TableName = "AXP"
                                _Data.Tables.Add(_IAxP.Data.Tables("AXP").Copy)
                            End If

                            'Copiando la tabla de Articulos por Compras
                            If _IAxC.Data.Tables.Count > 0 Then
                                _IAxC.Data.Tables(0).TableName = "AXC"
                                _Data.Tables.Add(_IAxC.Data.Tables("AXC").Copy)
                            End If

                            Return True

                        Else
                            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _IAxC.MSG_Error, "Scaneo")
                            Return False
                        End If

                    Else
                        Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _IAxP.MSG_Error, "Scaneo")
                        Return False
                    End If
                Else
                    Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _IAxBXS.MSG_Error, "Scaneo")
                    Return False
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _IArt.MSG_Error, "Scaneo")
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the suggested-article list for a branch and then adds discounts and taxes to it. The
    ''' method returns True only when the procedure and both follow-up loads succeed.
    ''' </summary>
    Public Function SugerirArticulos(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Dim IDt As New WELVAVEX.AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
            ' ResultData makes Execute keep the procedure's result in IDt.Data, which is added
            ' below as the "Sugerido" table.
            IDt.ResultData = True

            'Logica para traer la sugerido por sucursal

            IDt.SpName = "Com_Sugerido_Sucursal_OrdenExterior"

            ' Thirteen unnamed values are passed in sequence, including the fixed literals 3 and 0
            ' in the second and sixth places. Casas goes in as a string set rather than a single
            ' value.
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Empresa))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(3))
            IDt.Param(New WELVAVEX.AccesoDatos.TConjuntoString(pParam.Casas))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Sucursal))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Bodega))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(0))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Proveedor))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Agencia))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.DiasPromVta))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.TipoSugerido))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.IncluirDemanda))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.IncluirPedEspecial))
            IDt.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Bonificacion_Cubre_Sugerido))

            If IDt.Execute Then

                ' Clear runs only after the procedure has succeeded, so a failed call keeps the
                ' current data. If a later discount or tax load fails, the "Sugerido" table stays
                ' in _Data while the method still returns False.
                Me.Clear()
                IDt.Data.TableName = "Sugerido"
                _Data.Tables.Add(IDt.Data)

                ' Cargar_Desc_Art_Sug and Cargar_Imp_Art_Sug run in that order, and the second
                ' runs only if the first returns True.
                If Cargar_Desc_Art_Sug(pParam) Then
                    If Cargar_Imp_Art_Sug(pParam) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, IDt.MSG_Error, "SugerirArticulos")
                Me._MsgError = IDt.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Gathers header, company, branch, supplier and delivery-address data into fields, copies the
    ''' detail rows into a mail table, and builds the mail. If that succeeds, it marks the order
    ''' with state "EN" and saves that state.
    ''' </summary>
    Public Function EnviarOrden(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            'Inicializa Variables
            _SucursalActual = ""
            ' All mail fields are reset first, so values from an earlier send cannot leak into
            ' this message when a lookup below returns nothing.
            _ProveedorActual = ""
            _DocumentoActual = 0
            _SucDireccion = ""
            _SucTelefono = ""
            _SucEmail = ""
            _ProvEmail = ""
            _EmpresaNombre = ""
            _CBTotal = 0.0
            _DescTotal = 0.0
            _ImpuestoTotal = 0.0
            _CNTotal = 0.0
            _DtDetalle = Me.ConstruirTablaDetalle
            _TituloHtml = "Orden de Compra Exterior"
            ' The header can arrive with either "Orden_"-prefixed column names or plain ones. The
            ' existence of the prefixed column decides which one is read, both here and for the
            ' totals below.
            If Me.Data.Tables("Encabezado").Columns.Contains("Orden_Comentario") Then
                _Observacion = Me.Data.Tables("Encabezado").Rows(0)("Orden_Comentario")
            Else
                _Observacion = Me.Data.Tables("Encabezado").Rows(0)("Comentario")
            End If

            If Not IsNothing(_Data) Then
                If Not IsNothing(_Data.Tables(0)) Then

                    If _Data.Tables("Encabezado").Rows.Count > 0 Then
                        Dim Ienc As DataRow = _Data.Tables("Encabezado").Rows(0)
                        Dim Idet As DataRow
                        Dim NewDetRow As DataRow

                        ' The ListKey results of the company, branch, supplier and address lookups
                        ' are not checked. A lookup that finds nothing leaves whatever its Col
                        ' already holds, and those values go into the mail as they are.
                        Dim IEmp As New WELVAVEX.Catalogos.TEmpresa(Me._Transaccion.Conexion)
                        IEmp.Col.Emp_Id = pParam.Empresa
                        IEmp.ListKey()

                        Dim ISuc As New WELVAVEX.Catalogos.TSucursal(Me._Transaccion.Conexion)
                        ISuc.Col.Emp_Id = pParam.Empresa
                        ISuc.Col.Suc_Id = pParam.Sucursal
                        _Empresa_Slogan = IEmp.Col.Mision
                        ISuc.ListKey()

                        Dim IProv As New WELVAVEX.Catalogos.TProveedor(Me._Transaccion.Conexion)
                        IProv.Col.Emp_Id = pParam.Empresa
                        IProv.Col.Prov_Id = pParam.Proveedor
                        IProv.ListKey()


                        Dim IDirEntrega As New WELVAVEX.Catalogos.TDirecciones(Me._Transaccion.Conexion)
                        IDirEntrega.Col.Emp_id = pParam.Empresa
                        IDirEntrega.Col.Entrega_id = pParam.Dir_Entrega
                        IDirEntrega.ListKey()

                        ' Only a trimmed, non-blank delivery address is kept. A blank one becomes
                        ' an empty string.
                        If IDirEntrega.Col.Direccion.Trim <> "" Then
                            _Dir_Entrega = IDirEntrega.Col.Direccion.Trim
                        Else
                            _Dir_Entrega = ""
                        End If

                        _SucursalActual = ISuc.Col.Nombre
                        _ProveedorActual = IProv.Col.Nombre
                        _DocumentoActual = pParam.Id
                        _EmpresaNombre = IEmp.Col.Nombre
                        _EmpresaDireccion = IEmp.Col.Direccion
                        _SucDireccion = ISuc.Col.Direccion
                        _SucEmail = ISuc.Col.Email
                        _SucTelefono = ISuc.Col.Telefono
                        _ProvEmail = IProv.Col.Email


                        ' Example: for a header loaded with an "Orden_Costo_Bruto" column, the
                        ' gross total is read from that column; otherwise it is read from
                        ' "Costo_Bruto". The same choice is made for discount and tax.
                        If _Data.Tables("Encabezado").Columns.Contains("Orden_Costo_Bruto") Then
                            _CBTotal = Ienc("Orden_Costo_Bruto")
                        Else
                            _CBTotal = Ienc("Costo_Bruto")
                        End If


                        If _Data.Tables("Encabezado").Columns.Contains("Orden_Descuento") Then
                            _DescTotal = Ienc("Orden_Descuento")
                        Else
                            _DescTotal = Ienc("Descuento")
                        End If

                        If _Data.Tables("Encabezado").Columns.Contains("Orden_Impuesto") Then
                            _ImpuestoTotal = Ienc("Orden_Impuesto")
                        Else
                            _ImpuestoTotal = Ienc("Impuesto")
                        End If

                        If _Data.Tables("Encabezado").Columns.Contains("Orden_Costo_Bruto") Then
                            _CNTotal = Ienc("Orden_Costo_Neto")
                        Else
                            _CNTotal = Ienc("Costo_Neto")
                        End If

                        ' Each detail row is copied into the table from ConstruirTablaDetalle
                        ' under the column names that Construir_EMail reads, such as
                        ' Detalle_Cantidad being copied into "Cantidad".
                        For Each Idet In _Data.Tables("Detalle").Rows
                            NewDetRow = _DtDetalle.NewRow

                            NewDetRow("Articulo") = Idet("Articulo_Id")
                            NewDetRow("Articulo_Nombre") = Idet("Articulo_Nombre")
                            NewDetRow("Cantidad") = Idet("Detalle_Cantidad")
                            NewDetRow("Bonificacion") = Idet("Detalle_Bonifica")
                            NewDetRow("CostoBruto") = Idet("Detalle_Costo_Bruto")
                            NewDetRow("Descuento") = Idet("Detalle_Descuento")
                            NewDetRow("Impuesto") = Idet("Detalle_Impuesto")
                            NewDetRow("CostoNeto") = Idet("Detalle_Costo_Neto")

                            _DtDetalle.Rows.Add(NewDetRow)
                        Next

                        ' A mail failure returns here, before the state is changed, so the order
                        ' does not get state "EN" unless the mail was built.
                        If Not Construir_EMail() Then
                            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, "Enviar Email", "EnviarOrden")
                            Return False
                        End If
                    End If
                End If

                ' The key written to _Cols comes from pParam, not from the header row, so
                ' pParam.Id must be the order that was just mailed. The result of ModificarEstado
                ' is not checked, and the method returns True either way.
                _Cols.Estado = "EN"
                _Cols.Emp_Id = pParam.Empresa
                _Cols.Suc_Id = pParam.Sucursal
                _Cols.Bodega_Id = pParam.Bodega
                _Cols.Orden_Id = pParam.Id


                ModificarEstado()

                Return True
            End If

            _MsgError = "No hay valores"
            Return False

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the special-order lines of the current order, each with client id and name, the
    ''' article as "id - name", and the summed PedidoEsp_Cantidad as "Cantidad". It returns Nothing
    ''' when the query fails, finds no rows, or throws, and no message is recorded in any of those
    ''' cases.
    ''' </summary>
    Public Function ListKey_PedidoEsp() As DataTable
        Try

            Dim IQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("C", "Cliente_Id"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("C", "Cliente_Nombre"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TConcat(New WELVAVEX.AccesoDatos.TField("Art", "Articulo_Id"), New TField("Art", "Articulo_Nombre"), "Articulo", " - "))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TSum(New WELVAVEX.AccesoDatos.TField("A", "PedidoEsp_Cantidad"), "Cantidad"))

            IQuery.From(New WELVAVEX.AccesoDatos.TFrom("orden_exterior_pedido_esp", "A"))
            IQuery.From(New WELVAVEX.AccesoDatos.TFrom("Cliente", "C"))
            IQuery.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Info", "Art"))

            ' The order key is taken from the first "Encabezado" row of _Data rather than from
            ' _Cols, so the header must be loaded before calling.
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), , New TValue(_Data.Tables("Encabezado").Rows(0)("Emp_Id")))
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), , New TValue(_Data.Tables("Encabezado").Rows(0)("Suc_Id")))
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id"), , New TValue(_Data.Tables("Encabezado").Rows(0)("Orden_Id")))
            ' These conditions compare columns of the three FROM tables with each other. Client
            ' and article rows match on company plus the client or article id stored in the
            ' special-order row.
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("C", "Cliente_Id"), , New TField("A", "PedidoEsp_Cliente"))
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("Art", "Emp_Id"), , New TField("A", "Emp_Id"))
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("Art", "Articulo_Id"), , New TField("A", "Articulo_Id"))

            If IQuery.Open Then
                If IQuery.RowCount > 0 Then
                    Return IQuery.Data
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the per-line tax rows of the order in _Cols into _Data under the name "Impuestos". If
    ''' the table is already present, Tables.Add raises a duplicate-name exception, which the Catch
    ''' turns into False.
    ''' </summary>
    Public Function LlenarImpuestosOrdenExterior() As Boolean
        Try

            Dim IQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Id"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            ' Impuesto_id is selected with the extra name "Id".
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impuesto_id", "Id"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_CostoConDesc"))

            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto_Porc"))
            IQuery.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Impuesto_Monto"))

            IQuery.From(New WELVAVEX.AccesoDatos.TFrom("Orden_Exterior_Detalle_Imp", "A"))

            IQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            IQuery.Where(New WELVAVEX.AccesoDatos.TField("A", "Orden_Id"), , New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))

            ' Unlike SugerirArticulos, the table is added without clearing _Data, so the order's
            ' other tables remain alongside the taxes.
            If IQuery.Open Then
                IQuery.Data.TableName = "Impuestos"
                _Data.Tables.Add(IQuery.Data)
                Return True
            Else
                ' On a query failure only Save_Msg is called, and _MsgError keeps its previous
                ' value.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, IQuery.MSG_Error, "LlenarImpuestosOrdenExterior")
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region

End Class
