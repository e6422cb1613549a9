' Keeps the local-order operations of TOrdenLocal that sit on top of stored procedures and
' queries: voiding an order with or without prior checks, loading a supplier's article with its
' purchase settings and bonuses, running the branch purchase suggestion, preparing header and
' detail fields for the order email, and reading per-line taxes. Every method works over the
' shared _Transaccion.Conexion and reads the order key from _Cols, which the caller must fill
' first. Results accumulate as named tables in _Data. Each public method returns a Boolean,
' catches its own exceptions, logs them through Save_Msg and usually copies the text into
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Imports WELVAVEX.Parametros

Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos

Partial Public Class TOrdenLocal
    Inherits TManagerTable

#Region "Public"


    ''' <summary>
    ''' Runs a chain of guards before calling the void procedure. The order must still load through
    ''' ListOrden, its state must not be "AN", the branch interface rule must allow it, and no local
    ''' receipt may use it. Any failed guard throws, and the Catch turns that into False with the
    ''' message in _MsgError.
    ''' </summary>
    Public Function Anular() As Boolean
        Try
            ' Captured before ListOrden runs, so the deleted-order message shows the id the caller
            ' set.
            Dim OrdenId As Integer = CType(_Cols.Orden_Id, Integer)
            If ListOrden() Then
                If ValidaEstado_Orden() = "AN" Then
                    Throw New Exception("La orden de compra " & _Cols.Orden_Id & " fue anulada por otro usuario.")
                End If
            Else
                Throw New Exception("La Orden de Compra " & OrdenId & " fue eliminada por otro usuario.")
            End If
            ' Branch parameters are loaded for the order's own company and branch, not for the
            ' session's.
            Dim Parametros As TParametrosSucursal = New TParametrosSucursal(_Transaccion.Conexion)

            Parametros.Load(_Cols.Emp_Id, _Cols.Suc_Id)

            ' The interface state is only consulted when the branch has a third-party interface of
            ' the PROVEEDOR type. In that case any state other than "NA" blocks the void.
            If Parametros.Param.Interfaz_Tercero = True And Parametros.Param.Interfaz_Cedi_Tipo = ListaTipoInterfazCedi.PROVEEDOR.ToString Then
                If ValidaOrden_Estado_Interfaz() <> "NA" Then
                    Throw New Exception("La orden de compra " & _Cols.Orden_Id & " no puede ser anulada ya que el cedi posee interfaz con tercero.")
                End If
            End If

            'Validar que Orden No Este siendo Usada Por Otro Usuario
            Dim Boleta As New TBoletaLocal(_Transaccion.Conexion)
            ' An order referenced by a TBoletaLocal cannot be voided. This check runs last, after
            ' the cheaper state checks.
            If Boleta.Existe_OrdenLocal_En_BoletaLocal(_Cols.Emp_Id, _Cols.Suc_Id, _Cols.Orden_Id) Then
                Throw New Exception("La Orden de Compra " & OrdenId & " esta siendo utilizada en una Boleta Local, por tanto no se puede Anular.")
            End If
            'fin validar


            Dim sp As TStoreProcedure = New TStoreProcedure(_Transaccion.Conexion)

            ' Parameters are positional and must keep this order: company, branch, warehouse,
            ' order, voiding user. Usuario_Anula must be set in _Cols before the call.
            sp.SpName = "Inv_Orden_Local_Anular"

            sp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Bodega_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Orden_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Usuario_Anula), TTipoParamSP.Input)

            If Not sp.Execute() Then

                ' A procedure failure is logged under the fixed name "Anular" and its text is kept
                ' in _MsgError for the caller.
                Save_Msg(Me, sp.MSG_Error, "Anular")
                _MsgError = sp.MSG_Error

                Return False

            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls the same Inv_Orden_Local_Anular procedure with the same five parameters as Anular. It
    ''' skips every guard: existence, state, interface and receipt use. The procedure's own checks
    ''' are the only ones applied.
    ''' </summary>
    Public Function AnularOrdenInterCompany() As Boolean
        Try


            Dim sp As TStoreProcedure = New TStoreProcedure(_Transaccion.Conexion)

            sp.SpName = "Inv_Orden_Local_Anular"

            sp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Bodega_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Orden_Id), TTipoParamSP.Input)
            sp.Param(New TValue(_Cols.Usuario_Anula), TTipoParamSP.Input)

            If Not sp.Execute() Then

                Save_Msg(Me, sp.MSG_Error, "Anular")
                _MsgError = sp.MSG_Error

                Return False

            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces Param.Articulo with its equivalent before querying. The resolved id is then used
    ''' both in the query and in the purchase-settings lookup. On success _Data holds the query
    ''' table, an "AXS" table and, when bonuses exist, a "BONO" table.
    ''' </summary>
    Public Function ArticuloXProveedor(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Q As TQuery = New TQuery(_Transaccion.Conexion)
            Dim Articulo As TArticulo = New TArticulo(_Transaccion.Conexion)
            Dim AxC As TArticuloXCompra = New TArticuloXCompra(_Transaccion.Conexion)
            Param.Articulo = Articulo.Determina_Equivalente(Param.Empresa, Param.Articulo)
            ' Result columns are aliased Id, Nombre, Padre, Costo, DF and DC; consumers read them
            ' by these aliases.
            Q.Selected(New TField("A", "Articulo_Id", "Id"))
            Q.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Q.Selected(New TField("B", "Articulo_Codigo_Padre", "Padre"))
            Q.Selected(New TField("A", "Prov_costo", "Costo"))
            Q.Selected(New TField("A", "Prov_Desc_Financiero", "DF"))
            Q.Selected(New TField("A", "Prov_Desc_Comercial", "DC"))
            ' The three tables are joined through the Where conditions below, not by explicit
            ' joins. Table C limits the result to articles registered in the requested branch and
            ' warehouse.
            Q.From(New TFrom("Articulo_x_Proveedor", "A", True))
            Q.From(New TFrom("Articulo_Info", "B", True))
            Q.From(New TFrom("Articulo_x_Bodega", "C", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Q.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Q.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Q.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Q.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Q.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            If Q.Open() Then
                ' An empty result sets _Eof and resets _Cols below. A non-empty one clears the
                ' object before loading the new tables.
                If Q.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Q.Data)
                    AxC.Col.Emp_Id = Param.Empresa
                    AxC.Col.Suc_Id = Param.Sucursal
                    AxC.Col.Articulo_Id = Param.Articulo
                    AxC.Col.Bodega_Id = Param.Bodega
                    ' If ListKey fails, the error is logged but _MsgError is left untouched. If it
                    ' succeeds without rows, the method returns False even though the query table
                    ' is already in _Data.
                    If AxC.ListKey Then
                        If AxC.Data.Tables(0).Rows.Count > 0 Then
                            AxC.Data.Tables(0).TableName = "AXS"
                            ' A copy is added because the original table belongs to AxC's DataSet,
                            ' and a DataTable can belong to only one DataSet.
                            _Data.Tables.Add(AxC.Data.Tables("AXS").Copy)
                            Dim Bonos As WELVAVEX.Catalogos.TArticuloBonificacion = New WELVAVEX.Catalogos.TArticuloBonificacion(_Transaccion.Conexion)

                            ' Bonuses are optional. An empty bonus list adds no "BONO" table and
                            ' still returns True.
                            Bonos.List(Param)

                            If Bonos.Data.Tables(0).Rows.Count > 0 Then
                                Bonos.Data.Tables(0).TableName = "BONO"
                                _Data.Tables.Add(Bonos.Data.Tables(0).Copy)
                            End If
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Save_Msg(Me, AxC.MSG_Error, "ArticuloXProveedor")
                        Return False
                    End If
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Me._Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, Q.MSG_Error, "ArticuloXProveedor")
                _MsgError = Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the Com_Sugerido_Sucursal procedure and stores its result as table "Sugerido". It then
    ''' calls Cargar_Desc_Art_Sug and Cargar_Imp_Art_Sug in that order, and either one returning
    ''' False makes the whole call return False. In that case "Sugerido" is already in _Data.
    ''' </summary>
    Public Function SugerirArticulos(ByVal pParam As ParamFilter) As Boolean
        Try
            Dim sp As TStoreProcedure = New TStoreProcedure(_Transaccion.Conexion)
            sp.ResultData = True
            sp.SpName = "Com_Sugerido_Sucursal"
            ' Parameters are positional; their order must match the procedure's declaration
            ' exactly.
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Empresa), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(2), TTipoParamSP.Input)'tipo_orden: 0 compra directa  1 transferencia 2 orden local
            ' Casas and Departamentos are collections, passed through TConjuntoString rather than
            ' TValue.
            sp.Param(New WELVAVEX.AccesoDatos.TConjuntoString(pParam.Casas), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Sucursal), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Bodega), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(0), TTipoParamSP.Input)'todos los proveedores = 0
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Proveedor), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Agencia), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.DiasPromVta), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.TipoSugerido), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.IncluirPedEspecial), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.IncluirDemanda), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TValue(pParam.Bonificacion_Cubre_Sugerido), TTipoParamSP.Input)

            sp.Param(New TValue(pParam.TipoArticulo), TTipoParamSP.Input)
            sp.Param(New WELVAVEX.AccesoDatos.TConjuntoString(pParam.Departamentos), TTipoParamSP.Input)

            If Not sp.Execute() Then
                Save_Msg(Me, sp.MSG_Error, "SugerirArticulos")
                _MsgError = sp.MSG_Error
                Return False
            Else
                ' Called before the result table is added, the same order ArticuloXProveedor
                ' follows.
                Me.Clear()
                sp.Data.TableName = "Sugerido"
                Me._Data.Tables.Add(sp.Data)
                If Not Cargar_Desc_Art_Sug(pParam) Then Return False
                If Not Cargar_Imp_Art_Sug(pParam) Then Return False
                Return True
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' First resets every report field, then fills dispatch data. It expects _Data to already hold
    ''' "Encabezado" and "Detalle" tables for the order. Names and contacts come from the company,
    ''' branch, supplier and agency keys in pParam, while totals and lines come from the loaded
    ''' tables. It finishes by calling Construir_EMail.
    ''' </summary>
    Public Function EnviarOrden(ByVal pParam As ParamFilter, ByVal pRegInsDespacho As TRegInstruccionDespacho) As Boolean
        Try
            'Limpia variables
            _SucursalActual = ""
            _ProveedorActual = ""
            _AgenciaActual = ""
            _DocumentoActual = 0
            _SucDireccion = ""
            _SucTelefono = ""
            _SucEmail = ""
            _ProvAgenciaEmail = ""
            _EmpresaNombre = ""
            _CBTotal = 0
            _DescTotal = 0
            _ImpuestoTotal = 0
            _CNTotal = 0
            ' A fresh table is built on each call, so lines from an earlier send never carry over.
            _DtDetalle = ConstruirTablaDetalle()
            _TituloHtml = "Orden de Compra Local"
            _PO = ""
            _Contacto = ""
            _Dir_Envio = ""

            ' Runs after the resets, so whatever it sets is not overwritten by the blanks above.
            Llenar_Info_Despacho(pRegInsDespacho)

            If Not IsNothing(_Data) Then
                ' The guard tests the first table but then reads "Encabezado" by name, so that
                ' table must exist in _Data.
                If Not IsNothing(_Data.Tables(0)) AndAlso _Data.Tables("Encabezado").Rows.Count > 0 Then
                    Dim RowEnc As DataRow = _Data.Tables("Encabezado").Rows(0)

                    'Se Llena Informacion del Encabezado
                    Dim emp As TEmpresa = New TEmpresa(_Transaccion.Conexion)
                    emp.Col.Emp_Id = pParam.Empresa
                    ' The Boolean results of these ListKey lookups are not checked; the Col values
                    ' are read afterwards regardless.
                    emp.ListKey()

                    _Empresa_Direccion = emp.Col.Direccion
                    _Empresa_Email = emp.Col.Email
                    _Empresa_Slogan = emp.Col.Mision

                    Dim suc As TSucursal = New TSucursal(_Transaccion.Conexion)
                    suc.Col.Emp_Id = pParam.Empresa
                    suc.Col.Suc_Id = pParam.Sucursal
                    suc.ListKey()

                    Dim prov As TProveedor = New TProveedor(_Transaccion.Conexion)
                    prov.Col.Emp_Id = pParam.Empresa
                    prov.Col.Prov_Id = pParam.Proveedor
                    prov.ListKey()

                    Dim agen As TProveedorAgencia = New TProveedorAgencia(_Transaccion.Conexion)
                    agen.Col.Emp_Id = pParam.Empresa
                    agen.Col.Prov_Id = pParam.Proveedor
                    agen.Col.Agencia_Id = pParam.Agencia
                    agen.ListKey()

                    _SucursalActual = suc.Col.Nombre
                    _ProveedorActual = prov.Col.Nombre
                    ' The document number comes from pParam.Id, not from the header row.
                    _DocumentoActual = pParam.Id
                    _EmpresaNombre = emp.Col.Nombre
                    _SucDireccion = suc.Col.Direccion
                    _SucEmail = suc.Col.Email
                    _SucTelefono = suc.Col.Telefono
                    _AgenciaActual = agen.Col.Nombre
                    _ProvAgenciaEmail = agen.Col.Email
                    ' Header values are assigned straight from the row, so these columns must be
                    ' present in "Encabezado".
                    _Observacion = RowEnc("Orden_Observacion")
                    _CBTotal = RowEnc("Orden_Costo_Bruto")
                    _DescTotal = RowEnc("Orden_Descuento")
                    _ImpuestoTotal = RowEnc("Orden_Impuesto")
                    _CNTotal = RowEnc("Orden_Costo_Neto")

                    'Se Llena Informacion del Detalle
                    For Each rowDet As DataRow In _Data.Tables("Detalle").Rows
                        ' Each source line is mapped onto the email table's own column names. For
                        ' example, Detalle_Cantidad becomes Cantidad and Detalle_Bonifica becomes
                        ' Bonificacion.
                        Dim detalle As DataRow = _DtDetalle.NewRow

                        detalle("Articulo") = rowDet("Articulo_Id")

                        detalle("Codigo_Parte") = rowDet("Codigo_Parte")
                        detalle("Articulo_Nombre") = rowDet("Articulo_Nombre")
                        detalle("Cantidad") = rowDet("Detalle_Cantidad")
                        detalle("Bonificacion") = rowDet("Detalle_Bonifica")
                        detalle("CostoBruto") = rowDet("Detalle_Costo_Bruto")
                        detalle("Descuento") = rowDet("Detalle_Descuento")
                        detalle("Impuesto") = rowDet("Detalle_Impuesto")
                        detalle("CostoNeto") = rowDet("Detalle_Costo_Neto")
                        detalle("Pedido_Esp") = rowDet("Detalle_Pedido_Esp")


                        _DtDetalle.Rows.Add(detalle)
                    Next

                    ' An email failure is logged with fixed text only; _MsgError is not set on
                    ' this path.
                    If Not Construir_EMail() Then
                        Save_Msg(Me, "Enviar Email", "EnviarOrden")
                        Return False
                    End If
                End If
                Return True
            Else
                ' Reached only when _Data is Nothing; execution then falls through to return
                ' False.
                _MsgError = "No hay valores"


            End If


            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads every tax row of the order keyed by company, branch and order in _Cols, and adds it to
    ''' _Data as "Impuestos" without clearing first. A DataSet rejects two tables with the same
    ''' name, so no "Impuestos" table may already be present.
    ''' </summary>
    Public Function LlenarImpuestosOrdenLocal() As Boolean
        Try
            Dim Q As TQuery = New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Suc_Id"))
            Q.Selected(New TField("A", "Orden_Id"))
            Q.Selected(New TField("A", "Detalle_Id"))
            Q.Selected(New TField("A", "Articulo_Id"))
            Q.Selected(New TField("A", "Impuesto_id", "Id"))
            Q.Selected(New TField("A", "Detalle_CostoConDesc"))
            Q.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            Q.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            Q.Selected(New TField("A", "Detalle_Impuesto_Monto_Bonifica"))


            Q.From(New TFrom("Orden_Local_Detalle_Imp", "A", True))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If Q.Open Then


                Q.Data.TableName = "Impuestos"
                Me._Data.Tables.Add(Q.Data)

                Return True

            Else
                ' A failed query is logged here but _MsgError is left unchanged.
                Save_Msg(Me, Q.MSG_Error, "LlenarImpuestosOrdenLocal")
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The same query as the overload above, narrowed to one article. Its result is not added to
    ''' _Data; it goes to Retorna_Imp_Faltantes, and that call's Boolean becomes the method's
    ''' result.
    ''' </summary>
    Public Function LlenarImpuestosOrdenLocal(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim Q As TQuery = New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Suc_Id"))
            Q.Selected(New TField("A", "Orden_Id"))
            Q.Selected(New TField("A", "Detalle_Id"))
            Q.Selected(New TField("A", "Articulo_Id"))
            Q.Selected(New TField("A", "Impuesto_id", "Id"))
            Q.Selected(New TField("A", "Detalle_CostoConDesc"))
            Q.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            Q.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            Q.Selected(New TField("A", "Detalle_Impuesto_Monto_Bonifica"))


            Q.From(New TFrom("Orden_Local_Detalle_Imp", "A", True))

            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            ' This article filter is the only difference from the overload that loads every tax
            ' line.
            Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If Q.Open Then

                Q.Data.TableName = "Impuestos"
            Else
                Save_Msg(Me, Q.MSG_Error, "LlenarImpuestosOrdenLocal")
                Return False
            End If

            Return Retorna_Imp_Faltantes(Q.Data)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
