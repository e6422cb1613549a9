' Maintains the link between articles and their suppliers: bulk edits of part number, packing
' factor and cost fields, full supplier updates, new article-supplier associations, a cost and
' price lookup for a client's branch, and a listing by supplier, agency and branch. The write
' methods share the _Transaccion connection and the current row held in _Cols.
' Modificar_Proveedor_Completo and EjecutarAsocia_Articulo each open a transaction, update
' Articulo_x_Proveedor, then call the discount, agency and bonus helpers in a fixed order. Any
' failed step throws, and the transaction is rolled back. Errors are reported through the Boolean
' result and _MsgError.
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXProveedor
    Inherits TManagerTable

    'Metodo oficial para hacer modificaciones al proveedor de articulos -NO MODIFICAR SI NO ES ABSOLUTAMENTE NECESARIO-
    '**** ACTUALIZAR PARTE FACTOR **** UNICAMENTE LOS CAMPOS PARTE Y FACTOR EMPAQUE
    Public Function ActualizarCamposEditables(ByVal pData As DataTable) As Boolean
        ' Each input row is copied into _Cols and then written by ActualizarParteFactor, one row
        ' at a time. The row must carry the columns ArticuloId, Id, EmpId, Parte, Factor,
        ' ImpuestoEspecifico, MontoEstiba and MontoBonificacion. No transaction is opened here. If
        ' the third row throws, the first two have already gone through ActualizarParteFactor, and
        ' the method returns False.
        Try
            For Each R As DataRow In pData.Rows
                With _Cols
                    .Articulo_Id = R.Item("ArticuloId")
                    ' Prov_id and Prov_Id are the same member, because Visual Basic names are not
                    ' case-sensitive.
                    .Prov_id = R.Item("Id")
                    .Emp_Id = R.Item("EmpId")
                    .Parte = R.Item("Parte")
                    .Factor_Empaque = R.Item("Factor")
                    .Impuesto_Especifico = R.Item("ImpuestoEspecifico")
                    .Monto_Estiba = R.Item("MontoEstiba")
                    .Monto_Bonificacion = R.Item("MontoBonificacion")
                    ActualizarParteFactor()
                End With
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '**** MODIFICAR ****
    '**** Proveedor Completo = MODIFICAR_PROVEEDOR_COMPLETO ****
    Public Function Modificar_Proveedor_Completo(ByVal pModificar_Agencias As Boolean) As Boolean
        Try
            Me._Transaccion.BeginTransaction()

            Dim Q As New TUpdate(_Transaccion.Conexion)
            Dim Q1 As New TUpdate(_Transaccion.Conexion)
            ' The packing factor is read before any update is made. This lets the check near the
            ' end compare it with the new _Cols.Factor_Empaque. Reading it after Q1 would return
            ' the value just written.
            Dim vFact_Empaque_Ini As Double = ListKey_Factor()

            ' Q clears the principal flag on every supplier of this article in the company. Q1
            ' then sets the flag back to True for this supplier alone. The order matters: running
            ' Q after Q1 would leave no principal supplier.
            If _Cols.Principal = True Then 'Verifica si es principal, entonces cambia todos los demas a false
                Q.Table = "Articulo_x_Proveedor"
                Q.SetValue("Prov_Principal", New TValue(False))
                Q.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
                Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Q.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                'Editar Proveedores
                If Not Q.Execute Then
                    Throw New Exception(Q.MSG_Error)
                End If
            End If

            ' The WHERE clause on company, article and supplier limits this update to the single
            ' row for the current supplier.
            Q1.Table = "Articulo_x_Proveedor"
            Q1.SetValue("Prov_Parte", New TValue(_Cols.Parte))
            Q1.SetValue("Prov_Principal", New TValue(_Cols.Principal))
            Q1.SetValue("Prov_costo", New TValue(_Cols.costo))
            Q1.SetValue("Prov_Desc_Financiero", New TValue(_Cols.Desc_Financiero))
            Q1.SetValue("Prov_Desc_Comercial", New TValue(_Cols.Desc_Comercial))
            Q1.SetValue("Prov_Disponible", New TValue(_Cols.Disponible))
            Q1.SetValue("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            Q1.SetValue("Prov_Impuesto_Especifico", New TValue(_Cols.Impuesto_Especifico))
            Q1.SetValue("Prov_Monto_Estiba", New TValue(_Cols.Monto_Estiba))
            Q1.SetValue("Prov_Bonificacion_Monto", New TValue(_Cols.Monto_Bonificacion))
            Q1.SetValue("Prov_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
            Q1.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Q1.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            'Editar Proveedores
            If Not Q1.Execute Then
                Throw New Exception(Q1.MSG_Error)
            End If

            'Salvar Descuentos
            If Not Salvar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            'Si se desea actualizar los precios en las agencias
            If pModificar_Agencias = True Then
                'Actualizando las agencias y las bonificaciones
                If Not Actualizar_Agencias() Then
                    Throw New Exception(_MsgError)
                End If

                'Salvar Descuentos de Agencia
                If Not Salvar_Descuentos_Agencia() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            'Si cambiaron factor de empaque
            If Not vFact_Empaque_Ini = _Cols.Factor_Empaque Then
                If Not Borra_Articulo_Bonificacion() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            ' The commit is reached only if every step above succeeded. A throw at any point goes
            ' to the RollBack in the Catch block.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes each bonus row for the current company, article and supplier whose
    ''' Bonificacion_Cantidad is not a whole multiple of the current packing factor. For example,
    ''' with a factor of 6, a quantity of 12 gives remainder 0 and is kept, while 10 gives remainder
    ''' 4 and is deleted. It uses the caller's transaction and opens none itself. Failures only set
    ''' _MsgError and return False, so the caller decides whether to roll back.
    ''' </summary>
    Public Function Borra_Articulo_Bonificacion() As Boolean
        Try
            Dim vResiduo As Double = 0

            Dim vQms As New TQuery(_Transaccion.Conexion)
            Dim vQmsDelete As New TDelete(_Transaccion.Conexion)

            vQms.Selected(New TField("A", "emp_id"))
            vQms.Selected(New TField("A", "Articulo_id"))
            vQms.Selected(New TField("A", "Prov_Id"))
            vQms.Selected(New TField("A", "Bonificacion_Cantidad"))
            vQms.From(New TFrom("Articulo_Bonificacion", "A", True))
            vQms.Where(New TField("A", "emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            vQms.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))
            vQms.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Prov_id))

            If vQms.Open() Then
                If vQms.RowCount > 0 Then

                    For Each vRow As DataRow In vQms.Data.Rows

                        vResiduo = 0
                        vResiduo = vRow("Bonificacion_Cantidad") Mod Me._Cols.Factor_Empaque

                        If Not vResiduo = 0 Then
                            ' Clear resets the reused delete command. Without it, each row's WHERE
                            ' conditions would pile onto those of earlier rows.
                            vQmsDelete.Clear()
                            vQmsDelete.Table = "Articulo_Bonificacion"
                            vQmsDelete.Where(New TField("emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                            vQmsDelete.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))
                            vQmsDelete.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Prov_id))
                            ' Matching on the quantity removes every bonus row with that same
                            ' quantity for this article and supplier.
                            vQmsDelete.Where(New TField("Bonificacion_Cantidad"), OperadoresFiltros.Igual, New TValue(vRow("Bonificacion_Cantidad")))
                            If Not vQmsDelete.Execute Then
                                Throw New Exception(vQmsDelete.MSG_Error)
                            End If
                        End If
                    Next
                End If
            Else
                ' The method name is added to the message so this failure can be told apart in the
                ' caller's rethrown error.
                Throw New Exception(vQms.MSG_Error & " - Borra_Articulo_Bonificacion")
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '**** ANALIZAR ****
    '**** Analiza Precios = ANALIZAR_PRECIOS ****
    'Revisando por el cambio de precio entre los proveedores y la configuarion de Pritarix
    Public Function Obtener_Precio_Pritarix(ByVal pCliente_Id As Integer, ByVal pSucBase_Id As Integer,
                                              ByVal pSucCliente_Id As Integer) As Boolean
        ' The SQL expressions below build two output columns per row. Costo is Costo +
        ' Costo*ImpEsp/100 + Estiba - Bonificacion. Precio is Costo*(1 + Precio_Maximo/100).
        ' Worked example: Costo 100, ImpEsp 5, Estiba 2, Bonificacion 7 gives 100+5+2-7 = 100.
        ' With Precio_Maximo 20, Precio is 100 + 100*0.2 = 120.
        Try
            'Precio de costo total
            Dim vPC As New TExpOperation(New TExpOperation(New TField("A", "AxPA_Costo"), OperacionExp.Mult, New TField("A", "AxPA_Impuesto_Especifico")), OperacionExp.Div, New TValue(100))
            'Precio de costo mas total
            Dim vCmT As New TExpOperation(New TExpOperation(New TField("A", "AxPA_Costo"), OperacionExp.Suma, vPC), OperacionExp.Suma, New TField("A", "AxPA_Monto_Estiba"))
            Dim vCtTB As New TExpOperation(vCmT, OperacionExp.Resta, New TField("A", "AxPA_Bonificacion_Monto"), "Costo")
            'Precio de venta minimo
            Dim vPvm As New TExpOperation(New TField("A", "AxPa_Precio_Maximo"), OperacionExp.Div, New TValue(100))
            Dim vCtTBpPvm As New TExpOperation(vCtTB, OperacionExp.Suma, New TExpOperation(vCtTB, OperacionExp.Mult, vPvm), "Precio")
            Dim vQms As New TQuery(_Transaccion.Conexion)

            vQms.Selected(vCtTB)
            vQms.Selected(vCtTBpPvm)

            ' D is filtered by company and the client's branch, not by supplier. The result
            ' therefore has one row for each supplier and agency that serves that branch and
            ' carries the article.
            vQms.From(New TFrom("Proveedor_Agencia_x_Sucursal", "D", True))
            vQms.From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
            vQms.From(New TFrom("Cliente", "B", True))
            'Proveedor_Agencia_Sucursal
            vQms.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            vQms.Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucCliente_Id))
            vQms.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            vQms.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("D", "Prov_Id"))
            vQms.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TField("D", "Agencia_Id"))
            'Articulo_X_Proveedor_Agencia
            vQms.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))
            'B Info del Cliente
            vQms.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The Cliente table adds no columns. It only requires that the client exists in the
            ' same company; an unknown client id yields no rows.
            vQms.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_Id))


            If vQms.Open() Then
                If vQms.RowCount > 0 Then
                    ' The result table is appended to _Data without clearing it first. True is
                    ' returned only when at least one row was found.
                    Me._Data.Tables.Add(vQms.Data)
                    Return True
                Else
                    _MsgError = "El artículo no pudo ser localizado."
                    Return False
                End If
            Else
                _MsgError = vQms.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '**** ASOCIAR ****
    '**** Articulo_Proveedor = ASM_ASOCIADOR_GRID ****
    Public Function EjecutarAsocia_Articulo(ByVal pAsociar_Agencias As Boolean) As Boolean
        Dim vOk As Boolean = True
        Try
            Me._Transaccion.BeginTransaction()
            ' The article id is replaced by its equivalent before anything is written. The insert,
            ' the discounts, the agencies and the bonuses all therefore use the equivalent id held
            ' in _Cols.
            _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)

            Dim Q1 As New TInsert(Me._Transaccion.Conexion)
            Q1.Table = "Articulo_x_Proveedor"
            Q1.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Q1.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Q1.Into("Prov_Id", New TValue(_Cols.Prov_Id))
            Q1.Into("Prov_Parte", New TValue(_Cols.Parte))
            ' A new association always starts as non-principal, with both discounts at zero. Those
            ' values can later be changed through Modificar_Proveedor_Completo.
            Q1.Into("Prov_Principal", New TValue(False))
            Q1.Into("Prov_costo", New TValue(_Cols.costo))
            Q1.Into("Prov_Desc_Financiero", New TValue(0))
            Q1.Into("Prov_Desc_Comercial", New TValue(0))
            Q1.Into("Prov_Disponible", New TValue(_Cols.Disponible))
            Q1.Into("Prov_Factor_Empaque", New TValue(_Cols.Factor_Empaque))
            Q1.Into("Prov_Fec_Actualizacion", New TValue(Now))

            If Not Q1.Execute Then
                Save_Msg(Me, Q1.MSG_Error, "EjecutarAsocia_Articulo")
                Throw New Exception(Q1.MSG_Error)
            End If
            'Salvar Descuentos
            If Not Salvar_Descuentos() Then
                Throw New Exception(_MsgError)
            End If

            If pAsociar_Agencias = True Then
                'Actualizando las agencias y las bonificaciones
                If Not Actualizar_Agencias() Then
                    Throw New Exception(_MsgError)
                End If

                'Salvar Descuentos de Agencia
                If Not Salvar_Descuentos_Agencia() Then
                    Throw New Exception(_MsgError)
                End If
            End If
            'Salvar Bonificaciones del proveedor

            Dim vBonificaciones As New TArticuloBonificacion(Me._Transaccion.Conexion)
            vBonificaciones.Col.Emp_Id = Me._Cols.Emp_Id
            vBonificaciones.Col.Prov_Id = Me._Cols.Prov_Id
            vBonificaciones.Col.Articulo_id = Me._Cols.Articulo_Id
            If Not vBonificaciones.GuardarBonificaciones(Me._Data.Tables("Bonificacion")) Then
                Throw New Exception(vBonificaciones.MSG_Error)
            End If

            ' vOk is set in both the success and failure paths. The result therefore reflects
            ' whether the commit was reached.
            Me._Transaccion.Commit()
            vOk = True
        Catch ex As Exception
            Me._Transaccion.RollBack()
            _MsgError = ex.Message
            vOk = False
        End Try

        Return vOk
    End Function

    '**** LISTAR ****
    '**** Buscar_X_Prov_X_Agencia_x_Sucursal = LIST_ARTICULO = INFORMES ****
    Public Function ListArtXPXAXS(ByVal Param As ParamFilter) As Boolean
        ' Lists the article id, name, part number and packing factor for one company, supplier and
        ' agency. The articles must also be registered in the given branch.
        Try
            Dim mQms As New TQuery(Me._Transaccion.Conexion)

            mQms.Selected(New TField("A", "Articulo_Id", "Id"))
            mQms.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            mQms.Selected(New TField("A", "AxPA_Parte", "Parte"))
            mQms.Selected(New TField("A", "AxPA_Factor_Empaque", "Factor"))
            mQms.From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
            mQms.From(New TFrom("Articulo_Info", "B", True))
            ' The Articulo_X_Sucursal table adds no columns. It only restricts the list to
            ' articles that exist in Param.Sucursal.
            mQms.From(New TFrom("Articulo_X_Sucursal", "S", True))

            mQms.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            mQms.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            mQms.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(Param.Agencia))
            mQms.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mQms.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            mQms.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            mQms.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mQms.Where(New TField("S", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' Filtering by code searches for the equivalent of the given article. Filtering by
            ' name uses a similarity match. Any other TipoFiltro adds no article filter, so the
            ' whole list for that supplier, agency and branch is returned.
            If Param.TipoFiltro = TParam.Codigo Then
                mQms.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                mQms.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If mQms.Open Then
                ' _Eof is set True when the query succeeded but found no rows. The method still
                ' returns True in that case, so callers should check _Eof to detect an empty
                ' result.
                _Eof = mQms.RowCount <= 0
                ' Clear runs before the new table is added. After that, the previous error is
                ' reset and _Cols is reinitialized, so no stale row values remain after a listing.
                Me.Clear()
                Me._Data.Tables.Add(mQms.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, mQms.MSG_Error, "List")
                _MsgError = mQms.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
