' Updates an article's descriptive, price, margin and rotation fields, and copies a parent
' article's taxes and suppliers onto a child article, using statement builders bound to the shared
' transaction's connection. The two public Modify methods begin the transaction, run one worker,
' and commit only when it returns True; otherwise they log through Save_Msg, keep the message in
' _MsgError and roll back. Most worker methods signal failure by returning False with _MsgError
' set instead of throwing, so they rely on a caller that owns the transaction. _Cols carries the
' company and article keys and the values that most statements read, and some methods also write
' into it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Writes the article's current _Cols values to three tables in sequence. It neither begins nor
    ''' commits a transaction, so it is meant to run inside ModifyCaracteristicasArticulo or a
    ''' similar caller that does.
    ''' </summary>
    Public Function ModificarCaracteristicarArticulo() As Boolean
        Try
            Dim _U As New TUpdate(Me._Transaccion.Conexion)
            Dim Mon As New TMonedaCambio(_Transaccion.Conexion)

            ' The main table receives the full set of flags, dimensions, six prices with their six
            ' margins, limits and rotation values.
            _U.Table = "Articulo"

            _U.SetValue("Articulo_ABC", New TValue(_Cols.ABC))
            _U.SetValue("Articulo_ABC_Auto", New TValue(_Cols.ABC_Auto))
            _U.SetValue("Articulo_Activo", New TValue(_Cols.Activo))
            _U.SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
            _U.SetValue("Articulo_Costo_Actual", New TValue(_Cols.Costo_Actual))
            _U.SetValue("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
            _U.SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
            _U.SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))

            _U.SetValue("Articulo_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
            _U.SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
            _U.SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
            _U.SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))


            _U.SetValue("Articulo_Precio1", New TValue(_Cols.Precio1))
            _U.SetValue("Articulo_Precio2", New TValue(_Cols.Precio2))
            _U.SetValue("Articulo_Precio3", New TValue(_Cols.Precio3))
            _U.SetValue("Articulo_Precio4", New TValue(_Cols.Precio4))
            _U.SetValue("Articulo_Precio5", New TValue(_Cols.Precio5))
            _U.SetValue("Articulo_Precio6", New TValue(_Cols.Precio6))

            _U.SetValue("Articulo_Margen1", New TValue(_Cols.Margen1))
            _U.SetValue("Articulo_Margen2", New TValue(_Cols.Margen2))
            _U.SetValue("Articulo_Margen3", New TValue(_Cols.Margen3))
            _U.SetValue("Articulo_Margen4", New TValue(_Cols.Margen4))
            _U.SetValue("Articulo_Margen5", New TValue(_Cols.Margen5))
            _U.SetValue("Articulo_Margen6", New TValue(_Cols.Margen6))


            _U.SetValue("Articulo_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
            _U.SetValue("Articulo_Precio_Maximo_Publico", New TValue(_Cols.Precio_Maximo_Publico))
            _U.SetValue("Articulo_Cantidad_Minima", New TValue(_Cols.Cantidad_Minima))

            _U.SetValue("Articulo_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
            _U.SetValue("Articulo_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
            _U.SetValue("Articulo_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
            _U.SetValue("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))

            _U.SetValue("Articulo_Venta_Ecommerce ", New TValue(_Cols.Venta_Ecommerce))
            _U.SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
            _U.SetValue("Articulo_Express", New TValue(_Cols.Express))


            ' Both keys are required: Articulo_Id alone could match the same code under another
            ' company.
            _U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _U.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            ' The companion table receives only a subset of the same values, so its activity,
            ' visibility and weight fields match the main row after the update.
            Dim _U_Hijo As New TUpdate(Me._Transaccion.Conexion)
            _U_Hijo.Table = "Articulo_Info"


            _U_Hijo.SetValue("Articulo_Activo", New TValue(_Cols.Activo))
            _U_Hijo.SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
            _U_Hijo.SetValue("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
            _U_Hijo.SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
            _U_Hijo.SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))


            _U_Hijo.SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
            _U_Hijo.SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
            _U_Hijo.SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
            _U_Hijo.SetValue("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
            _U_Hijo.SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
            _U_Hijo.SetValue("Articulo_Express", New TValue(_Cols.Express))
            _U_Hijo.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _U_Hijo.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))


            ' The equivalence row for the same article gets the code held in
            ' _Cols.Codigo_Equivalente.
            Dim _Eqv As New TUpdate(_Transaccion.Conexion)
            _Eqv.Table = "Articulo_Equivalente"
            _Eqv.SetValue("Equivalente_Id", New TValue(_Cols.Codigo_Equivalente))
            _Eqv.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Eqv.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            ' Each update runs only if the previous one succeeded, and the first failure's message
            ' is kept. Nothing is undone here: if the equivalence update fails, the two earlier
            ' updates remain pending in the transaction until the caller rolls back.
            If _U.Execute Then
                If _U_Hijo.Execute Then
                    If _Eqv.Execute Then
                        Return True
                    Else
                        Me._MsgError = _Eqv.MSG_Error
                        Return False
                    End If
                Else
                    Me._MsgError = _U_Hijo.MSG_Error
                    Return False
                End If
            Else
                Me._MsgError = _U.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from building or running the statements are turned into a False result
            ' with the message, matching the non-throwing contract of the update paths.
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transaction wrapper around ModificarEdicionMasivaArticulo, passing opcion through unchanged;
    ''' it commits on True and rolls back on False or on any exception.
    ''' </summary>
    Public Function ModifyCaracteristicasMasivasArticulo(opcion As Integer) As Boolean
        Try
            Me._Transaccion.BeginTransaction()
            If Not ModificarEdicionMasivaArticulo(opcion) Then

                ' Throwing here sends the worker's failure through the same catch block as
                ' unexpected errors, so there is a single logging and rollback path.
                Throw New Exception(Me._MsgError)
            Else
                Me._Transaccion.Commit()
                Return True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' The rollback comes after the message is saved, so _MsgError still holds the cause
            ' when the caller reads it.
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same begin, commit and rollback pattern as the bulk wrapper, applied to
    ''' ModificarCaracteristicarArticulo.
    ''' </summary>
    Public Function ModifyCaracteristicasArticulo() As Boolean
        Try
            Me._Transaccion.BeginTransaction()
            If Not ModificarCaracteristicarArticulo() Then

                Throw New Exception(Me._MsgError)
            Else
                Me._Transaccion.Commit()
                Return True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Tells whether the child article already has a row for the given tax in Impuesto_Articulo. It
    ''' returns False only when the query opens and finds no rows; a query that fails to open, or an
    ''' exception, returns True.
    ''' </summary>
    Private Function ImpuestoAsociadoAHijo(ByVal pImpuesto_Id As Integer, ByVal pCodigoHijo As String) As Boolean
        Try
            Dim _My_Query As New TQuery(Me._Transaccion.Conexion)
            _My_Query.Selected(New TField("Impuesto_Id"))
            _My_Query.Selected(New TField("Impuesto_Monto"))
            _My_Query.From(New TFrom("Impuesto_Articulo", True))
            _My_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _My_Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pCodigoHijo))
            _My_Query.Where(New TField("Impuesto_Id"), OperadoresFiltros.Igual, New TValue(pImpuesto_Id))

            If _My_Query.Open Then

                ' When the query opens but RowCount is 0, execution falls through to the end of
                ' the function, which returns the Boolean default, False.
                If _My_Query.RowCount > 0 Then
                    Return True
                End If
            Else
                ' Because a failed lookup reports True, the caller takes its update branch instead
                ' of inserting a row.
                Return True
            End If
        Catch ex As Exception

            Return True

        End Try
    End Function
    ''' <summary>
    ''' Copies every tax of the parent article to the child: a tax the child already has gets its
    ''' amount overwritten, and a missing one is inserted. It returns False on the first failed
    ''' statement, leaving the earlier writes to the caller's transaction.
    ''' </summary>
    Private Function AsociarImpuestoAlHijo(ByVal pCodigo_Padre As String, ByVal pCodigo_Hijo As String) As Boolean
        Dim Fila As DataRow
        Try

            Dim _My_Query As New TQuery(Me._Transaccion.Conexion)
            _My_Query.Selected(New TField("Impuesto_Id"))
            _My_Query.Selected(New TField("Impuesto_Monto"))
            _My_Query.From(New TFrom("Impuesto_Articulo", True))
            _My_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            _My_Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pCodigo_Padre))

            If _My_Query.Open Then
                If _My_Query.RowCount > 0 Then
                    ' A single update builder and a single insert builder are reused for every row
                    ' of the loop.
                    Dim _U As New TUpdate(Me._Transaccion.Conexion)
                    Dim _I As New TInsert(Me._Transaccion.Conexion)
                    For Each Fila In _My_Query.Data.Rows

                        ' Example: the parent has taxes 1 and 2, and the child already has tax 1.
                        ' Tax 1 is updated with the parent's amount, and tax 2 is inserted for the
                        ' child.
                        If ImpuestoAsociadoAHijo(Fila("Impuesto_Id"), pCodigo_Hijo) Then
                            _U.Table = "Impuesto_Articulo"
                            _U.SetValue("Impuesto_Monto", New TValue(Fila("Impuesto_Monto")))

                            _U.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                            _U.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pCodigo_Hijo))
                            _U.Where(New TField("Impuesto_Id"), OperadoresFiltros.Igual, New TValue(Fila("Impuesto_Id")))

                            If _U.Execute Then
                                ' Clearing after each success keeps the values and Where
                                ' conditions of this row from building up on the next row's
                                ' statement.
                                _U.Clear()
                            Else
                                Me._MsgError = _U.MSG_Error
                                Return False
                            End If

                        Else


                            _I.Table = "Impuesto_Articulo"
                            _I.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                            _I.Into("Articulo_Id", New TValue(pCodigo_Hijo))
                            _I.Into("Impuesto_Id", New TValue(Fila("Impuesto_Id")))
                            _I.Into("Impuesto_Monto", New TValue(Fila("Impuesto_Monto")))
                            ' Only inserted rows get Now as the update date; the update branch
                            ' changes Impuesto_Monto alone.
                            _I.Into("Impuesto_Fec_Actualizacion", New TValue(Now))

                            If _I.Execute Then
                                _I.Clear()
                            Else
                                Me._MsgError = _I.MSG_Error
                                Return False
                            End If

                        End If

                    Next

                    Return True
                Else
                    ' A parent with no taxes is a success with nothing written.
                    Return True
                End If
            Else
                Me._MsgError = _My_Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each supplier linked to the parent article in Articulo_x_Proveedor, calls the three
    ''' supplier association routines for the child, in a fixed order.
    ''' </summary>
    Private Function AsociarProveedoresAlHijo() As Boolean
        Dim Fila As DataRow
        Try
            Dim _My_Query As New TQuery(_Transaccion.Conexion)
            _My_Query.Selected(New TField("Prov_Id"))
            _My_Query.From(New TFrom("Articulo_x_Proveedor", True))
            _My_Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            _My_Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Codigo_Padre))
            If _My_Query.Open Then
                If _My_Query.RowCount > 0 Then
                    Dim _I As New TInsert(Me._Transaccion.Conexion)
                    ' These values are cleared in _Cols before the loop and stay cleared
                    ' afterwards, so the article's Costo_Actual in _Cols is 0 once this method has
                    ' run.
                    Me._Cols.Prov_Parte = ""
                    Me._Cols.Costo_Actual = 0
                    For Each Fila In _My_Query.Data.Rows
                        ' The association routines take the supplier from _Cols.Prov_Id, so it has
                        ' to be set before the calls; after the loop it holds the last supplier
                        ' read.
                        Me._Cols.Prov_Id = Fila("Prov_Id")
                        If Not Asociar_Articulo_Proveedor() Then
                            ' A failure in any of the three routines is rethrown with its message,
                            ' which ends the loop and reaches the catch as a False result.
                            Throw New Exception(Me._MsgError)
                        End If
                        If Not Asociar_Articulo_Proveedor_Agencia() Then
                            Throw New Exception(Me._MsgError)
                        End If
                        If Not Asociar_Articulo_Proveedor_CEDI() Then
                            Throw New Exception(Me._MsgError)
                        End If

                    Next
                    Return True
                Else
                    Return True
                End If
            Else
                Me._MsgError = _My_Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Gets a counter value for a company, branch and key from the stored procedure
    ''' PV_Contador_Sucursal_Control. Failure is reported as -1, not False, and the method rolls
    ''' back the shared transaction itself before returning.
    ''' </summary>
    Private Function ContadorSucursal_Sig(ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pLlave As String) As Integer
        Try

            Dim Restart As Boolean = False
            Dim SP As New TStoreProcedure(Me._Transaccion.Conexion)
            SP.ResultData = True
            SP.SpName = "PV_Contador_Sucursal_Control"
            SP.Param(New TValue(pEmpresa))
            SP.Param(New TValue(pSucursal))
            SP.Param(New TValue(pLlave))

            If Not SP.Execute Then
                Throw New Exception(SP.MSG_Error)
            Else
                SP.Data.TableName = "Cosecutivo"
                ' The result is also kept in _Data as "Cosecutivo", replacing the one of an earlier
                ' call. An empty result set throws at Rows(0).
                If _Data.Tables.Contains("Cosecutivo") Then _Data.Tables.Remove("Cosecutivo")
                _Data.Tables.Add(SP.Data)
                ' Valor from the first row of the result is returned as the function's Integer
                ' result.
                Return SP.Data.Rows(0)("Valor")
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            ' Callers that receive -1 must not commit, because the transaction they share has
            ' already been rolled back here.
            Me._Transaccion.RollBack()
            Return -1
        End Try
    End Function

End Class
