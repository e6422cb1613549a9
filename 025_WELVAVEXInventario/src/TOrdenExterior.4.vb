' Handles external purchase orders: it loads an order's discounts, moves the order to the fiscal
' warehouse, fills the record fields from loaded data, numbers new orders, gathers per-article
' taxes and discounts for suggested orders, updates the order status, and emails the order to the
' supplier. The order keys (company, branch, order) are read from `_Cols`, so they must be set
' before the queries run. Query results are added to `_Data` as named tables such as "Descuentos"
' and "Impuestos". Failures are logged through `Save_Msg` and kept in `_MsgError`, and the methods
' return False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES.Metodos


Partial Public Class TOrdenExterior
    Inherits TManagerTable

#Region "Propiedades"

#End Region

#Region "Cargar_Catalogos"
    ''' <summary>
    ''' Loads the saved discounts of the current order. An empty `pArticulo_Id` returns every
    ''' article; otherwise only that article. The rows then go to `Retorna_Desc_Faltantes`, which
    ''' adds catalog discounts not yet on the order and appends the result to `_Data`. Returns False
    ''' if the query fails or any step throws.
    ''' </summary>
    Public Function LlenarDescuentosOrdenExterior(pArticulo_Id As String) As Boolean
        Try
            Dim cQuery As New TQuery(_Transaccion.Conexion)

            cQuery.Selected(New TField("A", "Emp_Id"))
            cQuery.Selected(New TField("A", "Suc_Id"))
            cQuery.Selected(New TField("A", "Orden_Id"))
            cQuery.Selected(New TField("A", "Detalle_Id"))
            cQuery.Selected(New TField("A", "Articulo_Id"))
            ' The alias "Id" is required: `Retorna_Desc_Faltantes` uses that column as the merge
            ' key and as the sort order.
            cQuery.Selected(New TField("A", "DefDesc_Id", "Id"))
            cQuery.Selected(New TField("B", "DefDesc_Nombre", "Nombre"))
            cQuery.Selected(New TField("A", "Detalle_Porcentaje"))
            cQuery.Selected(New TField("A", "Detalle_Monto"))

            cQuery.From(New TFrom("Orden_Exterior_Detalle_Desc", "A", True))

            cQuery.From(New TFrom("prov_def_Descuentos", "B", True))

            cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            cQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            cQuery.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If pArticulo_Id <> "" Then
                cQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            End If

            ' These two conditions join B to A by company and discount id. A detail discount with
            ' no matching definition row is therefore left out of the result.
            cQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cQuery.Where(New TField("B", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("A", "DefDesc_Id"))

            If cQuery.Open Then
                cQuery.Data.TableName = "Descuentos"
            Else
                Save_Msg(Me, cQuery.MSG_Error, "LlenarDescuentosOrdenExterior")
                Return False
            End If

            Return Retorna_Desc_Faltantes(cQuery.Data)
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates the header and then the detail inside one transaction. The transaction is committed
    ''' only after both updates succeed.
    ''' </summary>
    Public Function Enviar_AlmacenFiscal() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Modificar_Encabezado() Then
                ' Throwing here, instead of returning, sends the failure into the single Catch.
                ' That way the header update is rolled back too.
                Throw New Exception(_MsgError)
            End If

            If Not Modificar_Detalle(True) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            ' Rolling back here undoes a header change whose detail update failed, or any earlier
            ' work that threw.
            _Transaccion.RollBack()

            Return False
        End Try
    End Function


#End Region


#Region "Metodos Overrable"
    ''' <summary>
    ''' Llena la estructura de Campos con los datos de la tabla que esta en la posicion 0
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Requires `_Data` to hold a first table with at least one row. `CInt`, `CDate` and the
        ' other conversions throw on DBNull, so every listed column, including the apply and
        ' cancel dates and users, must be non-null.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
            _Cols.Orden_Id = CInt(.Item("Orden_Id"))
            _Cols.Aduana_Id = CInt(.Item("Aduana_Id"))
            _Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
            _Cols.Incoterm_Id = CInt(.Item("Incoterm_Id"))
            _Cols.Moneda_Id = CInt(.Item("Moneda_Id"))
            _Cols.Pais_Id = CInt(.Item("Pais_Id"))
            _Cols.Prov_Id = CInt(.Item("Prov_Id"))
            _Cols.Transporte_Id = CInt(.Item("Transporte_Id"))
            ' The stored columns carry an "Orden_" prefix that the `_Cols` fields drop.
            _Cols.Fecha_Entrega = CDate(.Item("Orden_Fecha_Entrega"))
            _Cols.Fecha_Confirmacion = CDate(.Item("Orden_Fecha_Confirmacion"))
            _Cols.Fecha_Embarque = CDate(.Item("Orden_Fecha_Embarque"))
            _Cols.Fecha_Arribo = CDate(.Item("Orden_Fecha_Arribo"))
            _Cols.Tipo_Transito = CStr(.Item("Orden_Tipo_Transito"))
            _Cols.Comentario = CStr(.Item("Orden_Comentario"))
            _Cols.Costo_Bruto = CDbl(.Item("Orden_Costo_Bruto"))
            _Cols.Costo_Neto = CDbl(.Item("Orden_Costo_Neto"))
            _Cols.Descuento = CDbl(.Item("Orden_Descuento"))
            _Cols.ProntoPago = CDbl(.Item("Orden_ProntoPago"))
            _Cols.Descuento_Global = CDbl(.Item("Orden_Descuento_Global"))
            _Cols.Impuesto = CDbl(.Item("Orden_Impuesto"))
            _Cols.Estado = CStr(.Item("Orden_Estado"))
            _Cols.Fecha_Crea = CDate(.Item("Orden_Fecha_Crea"))
            _Cols.Usuario_Crea = CInt(.Item("Orden_Usuario_Crea"))
            _Cols.Fecha_Aplica = CDate(.Item("Orden_Fecha_Aplica"))
            _Cols.Usuario_Aplica = CInt(.Item("Orden_Usuario_Aplica"))
            _Cols.Fecha_Anula = CDate(.Item("Orden_Fecha_Anula"))
            _Cols.Usuario_Anula = CInt(.Item("Orden_Usuario_Anula"))
            ' `CBool` turns any nonzero numeric value into True.
            _Cols.Consignacion = CBool(.Item("Orden_Consignacion"))
            _Cols.Costo_Neto_Dolar = CDbl(.Item("Orden_Costo_Neto_Dolar"))
        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim cQuery As New TQuery(_Transaccion.Conexion)

        ' MAX over no matching rows still returns one row, holding NULL. That is why the DBNull
        ' check below is needed.
        cQuery.Selected(New TMax(New TField("A", "Orden_Id"), "Maximo"))

        cQuery.From(New TFrom("Orden_Exterior_Encabezado", "A", True))

        cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        cQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

        If cQuery.Open Then
            If (IsDBNull(cQuery.Data.Rows(0).Item("Maximo"))) Then
                Return 1
            Else
                ' Numbering is per company and branch: a highest Orden_Id of 41 yields 42. An
                ' empty table yields 1, and a failed query raises an exception.
                Return cQuery.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(cQuery.MSG_Error)
        End If
    End Function

#End Region

#Region "TRAIDOS GESTION DE SUGERIDOS EN FERRETERIAS"
    ''' <summary>
    ''' For each row of the first table, loads the purchase taxes of its article, using
    ''' `Detalle_Costo_Bruto` as the unit amount. The results are gathered into one "Impuestos"
    ''' table and added to `_Data`. The first failed lookup returns False before anything is added.
    ''' With no rows, nothing is added and the result is True.
    ''' </summary>
    Private Function Cargar_Imp_Art_Sug(ByVal pParam As ParamFilter) As Boolean
        Dim cTabla As DataTable = Nothing
        Dim cDtImpuestos As DataSet = Nothing
        For Each drow As DataRow In _Data.Tables(0).Rows
            cTabla = Cargar_Impuestos(pParam.Empresa, pParam.Sucursal, drow.Item("Articulo_ID"), drow.Item("Detalle_Costo_Bruto"))
            If IsNothing(cTabla) Then Return False
            If IsNothing(cDtImpuestos) Then
                cTabla.TableName = "Impuestos"
                cDtImpuestos = New DataSet("Impuestos")
                cDtImpuestos.Tables.Add(cTabla)
            Else
                ' `Merge` is used and no primary key is set, so each article's tax rows are
                ' appended.
                cDtImpuestos.Tables(0).Merge(cTabla.Copy)
            End If

        Next

        If Not IsNothing(cDtImpuestos) Then
            ' A `DataTable` can belong to only one `DataSet`. `cDtImpuestos` owns the accumulated
            ' table, so a copy is added instead.
            _Data.Tables.Add(cDtImpuestos.Tables(0).Copy)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the company's shipping instructions ordered by `Inst_Id`. On a failed query it
    ''' returns Nothing and sets `_MsgError`.
    ''' </summary>
    Private Function Cargar_Instrucciones(pEmp_Id As Integer) As DataTable
        Dim cQuery As New TQuery(_Transaccion.Conexion)

        cQuery.Selected(New TField("A", "Inst_Id"))
        cQuery.Selected(New TField("A", "Inst_Idioma"))
        cQuery.Selected(New TField("A", "Inst_Texto"))

        cQuery.From(New TFrom("Instrucciones_Envio", "A", True))

        cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

        cQuery.OrdenBy("A", "Inst_Id", TipoOrden.Ascendente)

        If Not cQuery.Open Then
            Save_Msg(Me, cQuery.MSG_Error, "Cargar_Instrucciones")
            _MsgError = cQuery.MSG_Error
            Return Nothing
        Else
            Return cQuery.Data
        End If
    End Function

    Private Function Cargar_Impuestos(ByVal pEmp_Id As Integer, pSucursal_Id As Integer, ByVal pArticulo_Id As String, ByVal pMonto_Unidad As Double) As DataTable
        Dim cQuery As New TQuery(_Transaccion.Conexion)

        ' The tax amount is computed in the query as (`pMonto_Unidad` / 100) × percentage. For
        ' example, 250 at 13 gives 2.5 × 13 = 32.5.
        Dim cExp As New TExpOperation(New TValue(pMonto_Unidad / 100), OperacionExp.Mult, New TField("B", "Impuesto_Porcentaje"), "Detalle_Monto")

        ' Order keys, detail id and discounted cost come back as literal zeros with fixed types.
        ' Only the article id and tax id come from the tables.
        cQuery.Selected(New TCast(New TValue(0, "Emp_Id"), TypeField.Int, "Emp_Id"))
        cQuery.Selected(New TCast(New TValue(0, "Suc_Id"), TypeField.Int, "Suc_Id"))
        cQuery.Selected(New TCast(New TValue(0, "Orden_Id"), TypeField.Int, "Orden_Id"))
        cQuery.Selected(New TField("A", "Articulo_Id"))
        cQuery.Selected(New TCast(New TValue(0, "Detalle_Id"), TypeField.Int, "Detalle_Id"))
        cQuery.Selected(New TField("B", "Impuesto_Id", "Id"))
        cQuery.Selected(New TCast(New TValue(0, "Detalle_CostoConDesc"), TypeField.Float, "Detalle_CostoConDesc"))
        ' `IsNull` reports a missing percentage as 0 in this column.
        cQuery.Selected(New TIsNull(New TField("B", "Impuesto_Porcentaje", "Detalle_Impuesto_Porc"), New TValue(0), "Detalle_Impuesto_Porc"))
        cQuery.Selected(New TCast(cExp, TypeField.Float, "Detalle_Impuesto_Monto"))

        cQuery.From(New TFrom("Impuesto_Articulo", "A", True))

        cQuery.From(New TFrom("Impuesto_Sucursal", "B", True))

        cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        ' Tax id 0 is excluded. B is limited to the given branch and to taxes flagged to apply to
        ' purchases. An article without such taxes yields an empty table, not Nothing, so callers
        ' keep going.
        cQuery.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))
        cQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

        cQuery.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        cQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal_Id))
        cQuery.Where(New TField("B", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))

        cQuery.Where(New TField("B", "Impuesto_Aplica_Compra"), OperadoresFiltros.Igual, New TValue(1))

        If Not cQuery.Open Then
            Save_Msg(Me, cQuery.MSG_Error, "Cargar_Impuestos")
            _MsgError = cQuery.MSG_Error
            Return Nothing
        Else
            Return cQuery.Data
        End If
    End Function

    ''' <summary>
    ''' Same pattern as the tax loader, but for supplier discounts. It uses company, supplier and
    ''' agency from `pParam`, plus each row's article and gross cost. The first failure returns
    ''' False with nothing added to `_Data`.
    ''' </summary>
    Private Function Cargar_Desc_Art_Sug(ByVal pParam As ParamFilter) As Boolean
        Dim cDsDescuentos As DataSet = Nothing
        For Each drow As DataRow In _Data.Tables(0).Rows
            Dim cDtDesc As New Catalogos.TProvDefDescuento(_Transaccion.Conexion)
            If Not cDtDesc.Lista_AXP_X_Fechas(pParam.Empresa, pParam.Proveedor, pParam.Agencia, drow.Item("Articulo_ID"), drow.Item("Detalle_Costo_Bruto")) Then
                Return False
            Else
                If IsNothing(cDsDescuentos) Then
                    cDtDesc.Data.Tables(0).TableName = "Descuentos"
                    ' The first catalog object's own `DataSet` becomes the accumulator. This is
                    ' why a copy of its table is added to `_Data` below.
                    cDsDescuentos = cDtDesc.Data
                Else
                    cDsDescuentos.Tables(0).Merge(cDtDesc.Data.Tables(0).Copy)
                End If
            End If
        Next

        If Not IsNothing(cDsDescuentos) Then
            _Data.Tables.Add(cDsDescuentos.Tables(0).Copy)
        End If

        Return True
    End Function

    ''' <summary>
    ''' For each distinct article in the "Detalle" table, fetches that article's catalog discounts
    ''' (agency 1, amount 0). They are merged under the saved discounts so any missing ones are
    ''' filled in. The combined table is sorted by Id and added to `_Data` as "Descuentos".
    ''' </summary>
    Private Function Retorna_Desc_Faltantes(pQueryData As DataTable) As Boolean
        Dim cTbDescuentos As DataTable = Nothing
        ' The view works on a copy, so `pQueryData` stays untouched and can later be cloned for an
        ' empty schema.
        Dim cDvDescuentos As New DataView(pQueryData.Copy)
        Dim cAInfo(0) As DataColumn

        Dim cDvDetalle As New DataView(_Data.Tables("Detalle"))
        ' Distinct `Articulo_Id` values, so an article on several detail lines is processed only
        ' once.
        Dim cDtDetalle As DataTable = cDvDetalle.ToTable(True, "Articulo_Id")

        For Each lrow As DataRow In cDtDetalle.Rows
            Dim cQuery As New Catalogos.TProvDefDescuento(_Transaccion.Conexion)
            If cQuery.Lista_AXP_X_Fechas(_Cols.Emp_Id, _Cols.Prov_Id, 1, lrow.Item("Articulo_ID"), 0) Then

                cDvDescuentos.RowFilter = "Articulo_Id = '" & lrow.Item("Articulo_ID") & "'"

                Dim cTabTmp As DataTable = cDvDescuentos.ToTable

                cAInfo(0) = cTabTmp.Columns("Id")

                ' With Id as the key, `Merge` with `preserveChanges` True keeps the saved row's
                ' current values when the catalog returns the same Id. For example, if the order
                ' has Id 3 and the catalog returns 3 and 5, the result holds the saved 3 plus the
                ' catalog's 5.
                cTabTmp.PrimaryKey = cAInfo

                cTabTmp.Merge(cQuery.Data.Tables(0), True)

                ' The key is dropped before accumulating, because different articles can share the
                ' same discount Id. Without a key, later merges simply append.
                cTabTmp.PrimaryKey = Nothing

                If IsNothing(cTbDescuentos) Then
                    cTbDescuentos = cTabTmp.Copy
                    cTbDescuentos.TableName = "Descuentos"
                Else
                    cTbDescuentos.Merge(cTabTmp.Copy)
                End If
            Else
                ' Any failed catalog lookup stops the whole load with this fixed message, and
                ' nothing is added to `_Data`.
                _MsgError = "Error cuando se cargaban los descuentos del artículo"
                Return False
            End If
        Next

        ' When "Detalle" has no articles, an empty table with the query's columns is still added,
        ' so callers always find "Descuentos".
        If IsNothing(cTbDescuentos) Then
            cTbDescuentos = pQueryData.Clone
            cTbDescuentos.TableName = "Descuentos"
        End If
        Dim cView As New DataView(cTbDescuentos)
        cView.Sort = "Id"

        ' `Tables.Add` throws if `_Data` already holds a "Descuentos" table. The caller's Catch
        ' turns that into False.
        _Data.Tables.Add(cView.ToTable)

        Return True
    End Function


    ''' <summary>
    ''' Writes `_Cols.Estado` to the header row matched on company, branch, warehouse and order.
    ''' `_Cols.Bodega_Id` must therefore agree with the stored header.
    ''' </summary>
    Private Function ModificarEstado() As Boolean
        Try
            Dim MUpdate As New TUpdate(_Transaccion.Conexion)

            MUpdate.Table = "Orden_Exterior_Encabezado"

            MUpdate.SetValue("Orden_Estado", New TValue(_Cols.Estado))

            MUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            MUpdate.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            MUpdate.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If MUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, MUpdate.MSG_Error, "ModificarEstado")
                _MsgError = MUpdate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Envio_Email"

    ''' <summary>
    ''' `Columns.Add` with only a name creates String columns, so every value in this table is text.
    ''' </summary>
    Private Function ConstruirTablaDetalle() As DataTable
        Dim cRet = New DataTable("Detalle")
        With cRet.Columns
            .Add("Articulo")
            .Add("Articulo_Nombre")
            .Add("Cantidad")
            .Add("Bonificacion")
            .Add("CostoBruto")
            .Add("Descuento")
            .Add("Impuesto")
            .Add("CostoNeto")
        End With
        Return cRet
    End Function

    ''' <summary>
    ''' Loads the company's instructions first, renders them with `_DtDetalle` into HTML, and then
    ''' sends that body.
    ''' </summary>
    Private Function Construir_EMail() As Boolean
        Dim cBody As String
        Dim cDt_Intrucciones As DataTable = Cargar_Instrucciones(_Cols.Emp_Id)
        cBody = ConstruirHTML2(_DtDetalle, cDt_Intrucciones)
        Return EnviarEmail(cBody)
    End Function

    ''' <summary>
    ''' The mail parameters come from the general parameter load. The sender is the branch address
    ''' and the recipient is the supplier address. A failed `Send` returns False without setting
    ''' `_MsgError`.
    ''' </summary>
    Private Function EnviarEmail(ByVal pBody As String) As Boolean
        Dim cParam As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

        cParam.Load()

        Dim cEmail As New WELVAVEX.Comunicacion.TEmail(cParam.Param)
        With cEmail.Col
            .From = _SucEmail
            ._To = _ProvEmail
            .Format = EmailFormat.Html
            .Body = pBody
            .Subject = _TituloHtml
            If Not cEmail.Send() Then Return False
        End With

        Return True
    End Function

#End Region
End Class
