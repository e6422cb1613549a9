' Maintains a directed-purchase document on the shared transaction connection: it deletes one
' article's detail along with its discount and tax rows, adds article detail and refreshes header
' totals, loads the header record, reads rotation figures, generates document numbers and inserts
' supplier discounts. Every database step uses builder objects (TDelete, TQuery, TInsert, TUnion)
' bound to _Transaccion.Conexion. Results pass between methods through the _Cols header fields,
' the _Det detail fields and _MsgError. Failures return False after the error is written to
' _MsgError and Save_Msg. Of the methods here, only Agregar_Articulo_Detalle calls RollBack, and
' callers must set the _Cols or _Det key fields before calling methods that read them.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Partial Public Class TCompraDirigida
    Inherits TManagerTable

#Region "Update Row"

    ''' <summary>
    ''' Removes one article from a directed purchase, identified by Param's Empresa, Sucursal, Id
    ''' and Articulo. Discounts go first, then taxes, then the detail row, and the header totals are
    ''' recomputed last. No rollback happens here, so on a later failure the earlier deletes remain
    ''' pending in the caller's transaction.
    ''' </summary>
    Public Function Eliminar_Articulo_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean

        Try

            ' If either of these two child deletes fails, the detail delete does not run.
            If Not Eliminar_Descuento_Compra_Dirigida(Param) Then Return False 'Eliminar Descuentos
            If Not Eliminar_Impuesto_Compra_Dirigida(Param) Then Return False 'Eliminar Impuestos


            ' The detail delete matches the same four keys as the child deletes, so every detail
            ' row of this article within the document is removed, not just one line.
            Dim _Delete_D As New TDelete(Me._Transaccion.Conexion)
            _Delete_D.Table = "Inv_Compra_Dirigida_Detalle"
            _Delete_D.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Delete_D.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            _Delete_D.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            _Delete_D.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            If Not _Delete_D.Execute Then
                Call Save_Msg(Me, _Delete_D.MSG_Error, "Remove")
                Me._MsgError = _Delete_D.MSG_Error
                Return False
            Else

                'Actualiza Subtotal
                _Cols.Emp_Id = Param.Empresa
                ' Actualizar_Encabezado works from the _Cols keys, so they are pointed at Param's
                ' document before the totals are recalculated, and its result becomes this
                ' method's result.
                _Cols.Suc_Id = Param.Sucursal
                _Cols.CDirigida_Id = Param.Id
                Return Actualizar_Encabezado()

            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the article's tax rows in the document using the same four keys. The outcome is
    ''' whatever TDelete.Execute reports, and its error is tagged "Remove IV" in Save_Msg.
    ''' </summary>
    Public Function Eliminar_Impuesto_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean
        Try

            Dim _Delete_I As New TDelete(Me._Transaccion.Conexion)
            _Delete_I.Table = "Inv_Compra_Dirigida_Detalle_Imp"
            _Delete_I.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Delete_I.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            _Delete_I.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            _Delete_I.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            If Not _Delete_I.Execute Then
                Call Save_Msg(Me, _Delete_I.MSG_Error, "Remove IV")
                Me._MsgError = _Delete_I.MSG_Error
                Return False
            End If
            Return True


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove IV")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the tax delete, but against the discount table, with errors tagged "Remove
    ''' Desc".
    ''' </summary>
    Public Function Eliminar_Descuento_Compra_Dirigida(ByVal Param As ParamFilter) As Boolean
        Try

            Dim _Delete_I As New TDelete(Me._Transaccion.Conexion)
            _Delete_I.Table = "Inv_Compra_Dirigida_Detalle_Desc"
            _Delete_I.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Delete_I.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            _Delete_I.Where(New TField("CDirigida_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            _Delete_I.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))

            If Not _Delete_I.Execute Then
                Call Save_Msg(Me, _Delete_I.MSG_Error, "Remove Desc")
                Me._MsgError = _Delete_I.MSG_Error
                Return False
            End If
            Return True


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove Desc")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A CDirigida_Id of 0 means the document has no header yet, so Insert creates it; otherwise
    ''' Verificar_Detalle handles the existing document. In both cases the header totals are
    ''' refreshed afterwards.
    ''' </summary>
    Public Function Agregar_Articulo_Detalle() As Boolean

        Try

            If _Cols.CDirigida_Id = 0 Then
                If Not Insert() Then
                    ' Turning each False into an exception sends all three failure paths into the
                    ' single Catch, which rolls back the transaction and keeps the message taken
                    ' from _MsgError.
                    Throw New Exception(_MsgError)
                End If
            Else
                If Not Verificar_Detalle() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            If Not Actualizar_Encabezado() Then
                Throw New Exception(_MsgError)
            Else
                Return True
            End If

        Catch ex As Exception
            _Transaccion.RollBack()
            Call Save_Msg(Me, ex.Message, "Agregar_Articulo_Detalle")
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data, so a query must already have
    ''' loaded at least one row. Columns are converted with CInt, CLng, CDbl, CStr and CDate, and
    ''' the detail dataset is fetched last through Consultar_Detalle_Compra.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
            _Cols.CDirigida_Id = CLng(.Item("CDirigida_Id"))
            _Cols.Bodega_Id = CInt(.Item("Bodega_Id"))
            _Cols.Prov_Id = CLng(.Item("Prov_Id"))
            _Cols.Agencia_Id = CInt(.Item("Agencia_Id"))
            _Cols.Descuento_Global = CDbl(.Item("CDirigida_Descuento_Global"))
            _Cols.Observacion = CStr(.Item("CDirigida_Observacion"))
            _Cols.Costo_Bruto = CDbl(.Item("CDirigida_Costo_Bruto"))
            _Cols.Descuento = CDbl(.Item("CDirigida_Descuento"))
            _Cols.Impuesto = CDbl(.Item("CDirigida_Impuesto"))
            _Cols.Gasto = CDbl(.Item("CDirigida_Gasto"))
            _Cols.Bonificacion_Monto = CDbl(.Item("CDirigida_Bonificacion_Monto"))
            _Cols.Estado = CStr(.Item("CDirigida_Estado"))
            _Cols.Fecha_Crea = CDate(.Item("CDirigida_Fecha_Crea"))
            _Cols.Usuario_Crea = CInt(.Item("CDirigida_Usuario_Crea"))
            _Cols.Fecha_Aplica = CDate(.Item("CDirigida_Fecha_Aplica"))
            _Cols.Usuario_Aplica = CInt(.Item("CDirigida_Usuario_Aplica"))
            _Cols.Fecha_Anula = CDate(.Item("CDirigida_Fecha_Anula"))
            _Cols.Usuario_Anula = CInt(.Item("CDirigida_Usuario_Anula"))
            _Cols.Fecha_Entrada_Estimada = CDate(.Item("CDirigida_Fecha_Entrada_Estimada"))
            _Cols.Detalle = Consultar_Detalle_Compra()
        End With

    End Sub

    ''' <summary>
    ''' Looks up rotation figures in Articulo_X_Compra for the empresa, sucursal, bodega and article
    ''' held in _Det, and copies them into _Det. It returns True only when a row exists. With no row
    ''' it returns False and leaves _MsgError empty, while a query error sets the message, so
    ''' callers can tell the two apart.
    ''' </summary>
    Public Function ArticuloRotacion() As Boolean

        Me._MsgError = ""

        Try

            Dim _Query As New TQuery(Me._Transaccion.Conexion)

            _Query.Selected(New TField("A", "AxC_Promedio_Diario"))
            _Query.Selected(New TField("A", "AxC_Rotacion_Dias"))
            _Query.Selected(New TField("A", "AxC_Rotacion_Maximo"))
            _Query.Selected(New TField("A", "AxC_Rotacion_Minimo"))
            _Query.From(New TFrom("Articulo_X_Compra", "A", True))
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Det.Emp_id))
            _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Det.Suc_id))
            _Query.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Det.Bod_id))
            _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Det.Art_id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    With _Query.Data.Rows(0)
                        Me._Det.Dias_Inventario = CBool(.Item("AxC_Rotacion_Dias"))
                        Me._Det.Promedio_Diario = CDbl(.Item("AxC_Promedio_Diario"))
                        ' The maximum rotation figure is the value that becomes the suggested
                        ' inventory quantity.
                        Me._Det.Sugerido_Inventario = CDbl(.Item("AxC_Rotacion_Maximo"))
                    End With
                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region

#Region "Identity"

    ''' <summary>
    ''' The next document number is the highest CDirigida_Id for the _Cols empresa and sucursal plus
    ''' one, so numbering is kept separately per branch. For example, a maximum of 41 gives 42, and
    ''' no rows (MAX returns NULL) gives 1. A failed query also yields 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Query As New TQuery(Me._Transaccion.Conexion)

        _Query.Selected(New TMax(New TField("A", "CDirigida_Id"), "Maximo"))
        _Query.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
        _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        _Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))

        If _Query.Open Then
            If IsDBNull(_Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return CLng(_Query.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            Return 1
        End If

    End Function

#End Region

#Region "Adicional"

    ''' <summary>
    ''' Maps an equivalent code to its base Articulo_Id for the company. When no mapping row exists
    ''' or the query fails, the code passed in is returned unchanged.
    ''' </summary>
    Protected Function Obtener_Equivalente(ByVal articulo As String, ByVal empresa As Integer) As String

        Dim _Detalle As New TQuery(_Transaccion.Conexion)

        _Detalle.Selected(New TField("A", "Articulo_Id"))
        _Detalle.From(New TFrom("Articulo_Equivalente", "A", True))
        _Detalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(empresa))
        _Detalle.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(articulo))

        If _Detalle.Open AndAlso _Detalle.Data.Rows.Count > 0 Then
            Return CStr(_Detalle.Data.Rows(0)("Articulo_Id"))
        Else
            Return articulo
        End If

    End Function

    ''' <summary>
    ''' For each article line in _Cols.Detalle, collects the supplier and agency discounts that
    ''' apply and inserts one discount row for each positive percentage. It needs the _Cols Emp_Id,
    ''' Suc_Id, CDirigida_Id, Prov_Id and Agencia_Id fields. It stops at the first failed insert,
    ''' and rows already inserted stay in the transaction.
    ''' </summary>
    Private Function Insertar_Descuentos() As Boolean

        Try

            Dim _Monto As Double = 0
            Dim _Detalle_Id As Integer = 0

            For Each _Row As DataRow In _Cols.Detalle.Tables(0).Rows

                ' Two queries are combined. One returns discounts that are not date-bound
                ' (DefDesc_Aplica_Fecha 0), and the other returns date-bound ones (1) only when
                ' their start date is not later than now.
                Dim _Union As New TUnion(Me._Transaccion.Conexion)
                Dim _Query_Sin_Fecha As New TQuery(Me._Transaccion.Conexion)
                Dim _Query_Con_Fecha As New TQuery(Me._Transaccion.Conexion)

                _Query_Sin_Fecha.Selected(New TField("A", "DefDesc_Id"))
                _Query_Sin_Fecha.Selected(New TField("A", "Detalle_Porcentaje"))
                _Query_Sin_Fecha.From(New TFrom("Articulo_Prov_Agencia_Descuento", "A", True))
                _Query_Sin_Fecha.From(New TFrom("Prov_Def_Descuentos", "B", True))
                _Query_Sin_Fecha.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                _Query_Sin_Fecha.Where(New TField("A", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("B", "DefDesc_Id"))
                _Query_Sin_Fecha.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                _Query_Sin_Fecha.Where(New TField("B", "DefDesc_Aplica_Fecha"), OperadoresFiltros.Igual, New TValue(0))
                _Query_Sin_Fecha.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Query_Sin_Fecha.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                _Query_Sin_Fecha.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))
                _Query_Sin_Fecha.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row("Articulo_Id")))

                _Query_Con_Fecha.Selected(New TField("A", "DefDesc_Id"))
                _Query_Con_Fecha.Selected(New TField("A", "Detalle_Porcentaje"))
                _Query_Con_Fecha.From(New TFrom("Articulo_Prov_Agencia_Descuento", "A", True))
                _Query_Con_Fecha.From(New TFrom("Prov_Def_Descuentos", "B", True))
                _Query_Con_Fecha.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                _Query_Con_Fecha.Where(New TField("A", "DefDesc_Id"), OperadoresFiltros.Igual, New TField("B", "DefDesc_Id"))
                _Query_Con_Fecha.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                _Query_Con_Fecha.Where(New TField("B", "DefDesc_Aplica_Fecha"), OperadoresFiltros.Igual, New TValue(1))
                _Query_Con_Fecha.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Query_Con_Fecha.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                _Query_Con_Fecha.Where(New TField("A", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Agencia_Id))
                _Query_Con_Fecha.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row("Articulo_Id")))
                _Query_Con_Fecha.Where(New TField("A", "Detalle_Fecha_Inicial"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                _Query_Con_Fecha.Where(New TField("A", "Detalle_Fecha_Inicial"), OperadoresFiltros.Menor, New TValue(DateAdd(DateInterval.Day, 1, Now)))

                _Union.AddSql(_Query_Sin_Fecha)
                _Union.AddSql(_Query_Con_Fecha)

                If _Union.Open AndAlso _Union.Data.Rows.Count > 0 Then
                    For Each _Desc As DataRow In _Union.Data.Rows
                        ' Discounts with a zero or negative percentage produce no row.
                        If _Desc("Detalle_Porcentaje") > 0 Then
                            Dim _Insert As New TInsert(Me._Transaccion.Conexion)

                            ' The amount is one percent of the line's gross cost times the
                            ' percentage: a cost of 250 at 10 gives 2.5 × 10 = 25.
                            _Monto = CDbl(_Row("Detalle_Costo_Bruto") / 100)

                            _Insert.Table = "Inv_Compra_Dirigida_Detalle_Desc"
                            _Insert.Into("Emp_id", New TValue(_Cols.Emp_Id))
                            _Insert.Into("Suc_id", New TValue(_Cols.Suc_Id))
                            _Insert.Into("CDirigida_Id", New TValue(_Cols.CDirigida_Id))
                            ' A fresh Detalle_Id is requested from Determinar_Detalle_Id_Desc for
                            ' each discount row inserted.
                            _Detalle_Id = Determinar_Detalle_Id_Desc()
                            _Insert.Into("Detalle_id", New TValue(_Detalle_Id))
                            _Insert.Into("Articulo_id", New TValue(_Row("Articulo_Id")))
                            _Insert.Into("DefDesc_Id", New TValue(_Desc("DefDesc_Id")))
                            _Insert.Into("Detalle_Porcentaje", New TValue(_Desc("Detalle_Porcentaje")))
                            _Insert.Into("Detalle_Monto", New TValue(_Monto * _Desc("Detalle_Porcentaje")))

                            If Not _Insert.Execute Then
                                Call Save_Msg(Me, _Insert.MSG_Error, "Insertar_Descuento")
                                Me._MsgError = _Insert.MSG_Error
                                Return False
                            End If
                        End If
                    Next
                End If

            Next

            Return True

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region


End Class
