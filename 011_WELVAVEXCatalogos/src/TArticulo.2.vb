' Maintains company item (Articulo) records: linking a child item to its parent, unlinking the
' pair, deleting an item with its tax rows, resolving imported codes against Articulo_Info, and
' listing items by category for a branch. The methods share the _Cols fields, the _Transaccion
' connection and the _Data dataset inherited through TManagerTable. The write methods open a
' transaction and turn each failed step into an exception. Their catch logs it with Save_Msg,
' stores it in _MsgError, rolls back and returns False. Each write touches Articulo and
' Articulo_Info together so the two tables stay in step.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES.Metodos
Partial Public Class TArticulo
    Inherits TManagerTable


    ' Col is declared once, in TArticulo.vb.
    Public Function ModificarHijo() As Boolean
        ' Makes the current item the child of _Cols.Codigo_Padre. It saves the item through
        ' ModificarEstado and ModificarArticulo, writes the child code onto the parent row, then
        ' runs ActualizarFactor and copies branch/warehouse links, taxes and suppliers to the
        ' child. All steps run inside one transaction, so any failed step rolls the whole set
        ' back.
        Try
            _Transaccion.BeginTransaction()
            If Not ModificarEstado() Then
                Throw New Exception(_MsgError)
            End If
            ' ModificarArticulo runs with Factor_Unitario forced to 1, and the Finally restores
            ' the caller's factor even if it throws. A factor of 12 is seen as 1 during the save
            ' and is back to 12 before ActualizarFactor and the later steps run.
            Dim Factor As Integer = _Cols.Factor_Unitario
            _Cols.Factor_Unitario = 1
            Dim Modificado As Boolean
            Try
                Modificado = ModificarArticulo()
            Finally
                _Cols.Factor_Unitario = Factor
            End Try

            If Modificado Then
                _Cols.Factor_Unitario = Factor
                ' The parent is the row whose Articulo_Id equals Codigo_Padre. Its
                ' Articulo_Codigo_Hijo is set to this item's Articulo_Id in both Articulo and
                ' Articulo_Info.
                Dim Update As New TUpdate(_Transaccion.Conexion)
                Update.Table = "Articulo"
                Update.SetValue("Articulo_Codigo_Hijo", New TValue(_Cols.Articulo_Id))
                Update.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                Update.Where(New TField("Articulo_Id"), , New TValue(_Cols.Codigo_Padre))
                Dim Update_Info As New TUpdate(_Transaccion.Conexion)
                Update_Info.Table = "Articulo_Info"
                Update_Info.SetValue("Articulo_Codigo_Hijo", New TValue(_Cols.Articulo_Id))
                Update_Info.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                Update_Info.Where(New TField("Articulo_Id"), , New TValue(_Cols.Codigo_Padre))
                ' Articulo_Info is updated only after the Articulo update succeeds. Each failure
                ' raises that builder's own MSG_Error, so the text reaches _MsgError in the catch.
                If Update.Execute() Then
                    If Update_Info.Execute() Then
                        If Not ActualizarFactor() Then
                            Throw New Exception(_MsgError)
                        End If
                        If Not AsociarArticuloHijoASucursalesBodegas() Then Throw New Exception(_MsgError)
                        If Not AsociarImpuestoAlHijo(_Cols.Codigo_Padre, _Cols.Articulo_Id) Then
                            Throw New Exception(_MsgError)
                        End If
                        If Not AsociarProveedoresAlHijo() Then
                            Throw New Exception(_MsgError)
                        End If

                    Else
                        Throw New Exception(Update_Info.MSG_Error)
                    End If
                Else
                    Throw New Exception(Update.MSG_Error)
                End If
            Else
                ' A False from ModificarArticulo ends here, reusing whatever is currently in
                ' _MsgError.
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(de:=Me, ErrorDescription:=ex.Message, ErrorSource:=ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Breaks the parent–child link from both sides. The current item and its Codigo_Hijo both get
    ''' the same value in both link columns, in Articulo and Articulo_Info, within one transaction.
    ''' </summary>
    Public Function DesligarHijo() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Codigos As String = ""
            ' Builds the quoted list for the IN filter, doubling embedded single quotes. For
            ' Articulo_Id A'1 and Codigo_Hijo H2 the result is 'A''1','H2'.
            Codigos = String.Format("'{0}','{1}'", Replace(_Cols.Articulo_Id, "'", "''"), Replace(_Cols.Codigo_Hijo, "'", "''"))

            Dim Update As New TUpdate(_Transaccion.Conexion)
            Update.Table = "Articulo"
            Update.SetValue("Articulo_Codigo_Hijo", New TValue("''"))
            Update.SetValue("Articulo_Codigo_Padre", New TValue("''"))
            Update.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Update.Where(New TField("Articulo_Id"), OperadoresFiltros.En, New TConjunto(Codigos))
            Dim Update_Info As New TUpdate(_Transaccion.Conexion)
            Update_Info.Table = "Articulo_Info"
            Update_Info.SetValue("Articulo_Codigo_Hijo", New TValue("''"))
            Update_Info.SetValue("Articulo_Codigo_Padre", New TValue("''"))
            Update_Info.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Update_Info.Where(New TField("Articulo_Id"), OperadoresFiltros.En, New TConjunto(Codigos))

            ' Articulo_Info is touched only when the Articulo update succeeds, and a failure in
            ' either rolls both back.
            If Update.Execute() Then
                If Not Update_Info.Execute() Then
                    Throw New Exception(Update_Info.MSG_Error)
                End If
            Else
                Throw New Exception(Update.MSG_Error)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(de:=Me, ErrorDescription:=ex.Message, ErrorSource:=ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the item for _Cols.Emp_Id in this order: its Impuesto_Articulo rows, then Articulo,
    ''' then Articulo_Info. Each removed tax row and the Articulo row are recorded through
    ''' TBitTablaBorrar by table name and Consecutivo. The SQL of each DELETE is queued in
    ''' _Bitacora.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            _Transaccion.BeginTransaction()
            _Bitacora.Concepto = Me.GetType.Name
            ' Reads the Consecutivo of every tax row for this item so each can be recorded in
            ' TBitTablaBorrar before the rows are deleted. An item with no tax rows simply skips
            ' the loop.
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("Consecutivo"))
            Query.From(New TFrom("Impuesto_Articulo", "A", True))
            Query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))

            If Query.Open Then
                For Each row As Data.DataRow In Query.Data.Rows
                    Dim Bit As New TBitTablaBorrar(_Transaccion.Conexion)
                    Bit.Col.Tabla_Nombre = "Impuesto_Articulo"
                    Bit.Col.Consecutivo = CLng(row("Consecutivo"))
                    If Not Bit.Insert Then
                        Throw New Exception(Bit.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(Query.MSG_Error)
            End If

            Dim qDeleteD As New TDelete(_Transaccion.Conexion)
            _Bitacora.Concepto = Me.GetType.Name
            qDeleteD.Table = "Impuesto_Articulo"
            qDeleteD.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            qDeleteD.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            If Not qDeleteD.Execute Then
                Throw New Exception(qDeleteD.MSG_Error)
            End If
            _Bitacora.Add("Impuesto_Articulo", qDeleteD.SQL, _Cols.Emp_Id)

            ' ListKey runs between the tax delete and the Articulo delete. Bit3 below reads
            ' _Cols.Consecutivo after this call.
            ListKey()

            Dim qDelete As New TDelete(_Transaccion.Conexion)
            qDelete.Table = "Articulo"
            qDelete.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            qDelete.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            ' Any failure of this DELETE is reported with a fixed message about related records or
            ' linked transactions, not the database error text.
            If Not qDelete.Execute Then
                Throw New Exception("El artículo no puede ser eliminado debido a que está relacionado o cuenta con transacciones enlazadas")
            End If

            Dim Bit3 As New TBitTablaBorrar(_Transaccion.Conexion)
            Bit3.Col.Tabla_Nombre = "Articulo"
            Bit3.Col.Consecutivo = _Cols.Consecutivo
            If Not Bit3.Insert Then
                Throw New Exception(Bit3.MSG_Error)
            End If
            _Bitacora.Add("Articulo", qDelete.SQL, _Cols.Emp_Id)

            Dim qdelete1 As New TDelete(_Transaccion.Conexion)
            qdelete1.Table = "Articulo_Info"
            qdelete1.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            qdelete1.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            If Not qdelete1.Execute Then
                Throw New Exception(qdelete1.MSG_Error)
            End If
            _Bitacora.Add("Articulo_Info", qdelete1.SQL, _Cols.Emp_Id)

            ' The deletes are committed first, and _Bitacora is saved in a second transaction. If
            ' Guardar fails, only that second transaction is rolled back: the item stays deleted
            ' and the method still returns False.
            _Transaccion.Commit()
            _Transaccion.BeginTransaction()

            If Not _Bitacora.Guardar() Then
                Throw New Exception(_Bitacora.MSG_Error)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(de:=Me, ErrorDescription:=ex.Message, ErrorSource:=ex.Source)
            _MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves each row of _Data.Tables(0) against Articulo_Info and returns a copy of the updated
    ''' table in a new DataSet, or Nothing on error. Rows are changed in place, so _Data holds the
    ''' same values afterwards. _Cols.Articulo_Id is left at the value used for the last row.
    ''' </summary>
    Public Function Articulo_Indica_Existencia() As DataSet
        Dim table As Data.DataTable = Nothing
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim Articulo_No As Integer = 1
            For Each Row As Data.DataRow In Me._Data.Tables(0).Rows
                ' The same TQuery is reused, so it is cleared before each row's fields and filters
                ' are added again.
                Query.Clear()

                Query.Selected(New TField("A", "Articulo_Id"))
                Query.Selected(New TField("A", "Articulo_Nombre"))
                Query.Selected(New TField("A", "Articulo_Decimales"))
                Query.From(New TFrom("Articulo_Info", "A", True))
                Query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                ' A non-null Codigo is translated by Determina_Equivalente before the lookup. A
                ' null Codigo is searched as an empty Articulo_Id.
                If Not Row.IsNull("Codigo") Then
                    _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, CStr(Row("Codigo")))
                Else
                    _Cols.Articulo_Id = ""
                End If
                Query.Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))
                If Not Query.Open Then
                    Throw New Exception(Query.MSG_Error)
                End If
                ' Found rows take the stored code, name and decimals and are marked DE. Rows not
                ' found are marked IN.
                If Query.RowCount > 0 Then
                    Row("Codigo") = Query.Data.Rows(0)("Articulo_Id")
                    Row("Nombre") = Query.Data.Rows(0)("Articulo_Nombre")
                    Row("Tipo") = "DE"
                    Row("Articulo_Decimales") = Query.Data.Rows(0)("Articulo_Decimales")
                Else
                    ' Only null codes get a generated NoDef-n code, with n counting those rows
                    ' from 1. Codes null, X and null, none of them found, become NoDef-1, X and
                    ' NoDef-2.
                    If Row.IsNull("Codigo") Then
                        Row("Codigo") = "NoDef-" & CStr(Articulo_No)
                        Articulo_No = Articulo_No + 1
                    End If
                    Row("Tipo") = "IN"
                    Row("Articulo_Decimales") = False 'Se pone falso para que no de error cuando los articulos nuevos se guarden. No le da el ajuste.
                End If
            Next
            Dim dsJSon As New DataSet
            dsJSon.Tables.Add(_Data.Tables(0).Copy)
            Return dsJSon
        Catch ex As Exception
            Save_Msg(de:=Me, ErrorDescription:=ex.Message, ErrorSource:=ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


    'Function que lista los articulos que tienen existencia B 
    Function ListKeyCategoria(ByVal pSuc_Id As Integer) As Boolean
        ' Lists the company's items for branch pSuc_Id, ordered by name, with branch price, branch
        ' tax and stock in the branch's billing warehouse. On success it replaces _Data with the
        ' result.
        Try


            Dim Param As New TParametrosSucursal(_Transaccion.Conexion)

            Dim Query As New TQuery(_Transaccion.Conexion)

            ' Param is loaded here because its Bodega_Facturacion is used later as the warehouse
            ' filter.
            Param.Load(_Cols.Emp_Id, pSuc_Id)
            'Se agrego Precio1 para que mostrara la tarifa del articulo.
            Query.Selected(New TField("A", "Articulo_Id"))
            Query.Selected(New TField("A", "Articulo_Nombre"))
            Query.Selected(New TField("A", "Articulo_Factor_Unidades"))
            Query.Selected(New TField("S", "AxS_Precio1"))
            Query.Selected(New TField("S", "AxS_Impuesto"))
            Query.Selected(New TField("B", "AxB_Existencia"))


            Query.From(New TFrom("Articulo", "A", True))
            Query.From(New TFrom("Articulo_x_Sucursal", "S", True))
            Query.From(New TFrom("Articulo_x_Bodega", "B", True))
            Query.From(New TFrom("Categoria_Articulo", "C", True))

            ' These join conditions tie the branch and warehouse rows to the item, and the
            ' warehouse row to the same branch.
            Query.Where(New TField("A", "Emp_Id"), , New TField("S", "Emp_Id"))
            Query.Where(New TField("A", "Articulo_Id"), , New TField("B", "Articulo_Id"))
            Query.Where(New TField("A", "Articulo_Id"), , New TField("S", "Articulo_Id"))
            Query.Where(New TField("S", "Suc_Id"), , New TField("B", "Suc_Id"))

            ' The join to Categoria_Articulo keeps only items whose Categoria_Id exists for the
            ' company.
            Query.Where(New TField("A", "Emp_Id"), , New TField("C", "Emp_Id"))
            Query.Where(New TField("A", "Categoria_Id"), , New TField("C", "Categoria_Id"))

            ' A Categoria_Id of 0 means no category filter; the category join above still applies.
            If _Cols.Categoria_Id <> 0 Then Query.Where(New TField("A", "Categoria_Id"), , New TValue(_Cols.Categoria_Id))




            Query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Query.Where(New TField("S", "Suc_Id"), , New TValue(pSuc_Id))

            Query.Where(New TField("B", "Bodega_Id"), , New TValue(Param.Param.Bodega_Facturacion))

            ' The two WhereOR filters compare _Cols.Nombre, using Parecido, against either the
            ' item code or the item name.
            Query.WhereOR(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(_Cols.Nombre))
            Query.WhereOR(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(_Cols.Nombre))

            Query.OrdenBy(New TField("A", "Articulo_Nombre"))

            ' On success the result becomes table 0 of _Data after Clear, and _Eof is reset. An
            ' open failure is logged under the source ListKeyCategoria but, unlike the catch path,
            ' leaves _MsgError as it was.
            If Query.Open Then
                _Eof = False
                Clear()
                _Data.Tables.Add(Query.Data)
                If _Data.Tables(0).Rows.Count > 0 Then
                End If
                Return True
            Else
                Save_Msg(de:=Me, ErrorDescription:=Query.MSG_Error, ErrorSource:="ListKeyCategoria")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(de:=Me, ErrorDescription:=ex.Message, ErrorSource:=ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
