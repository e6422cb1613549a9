' Part of TArticuloXProveedor: private helpers that read and delete the rows tying an article to a
' supplier, plus one public lookup that resolves an article code to its base article. Every query
' and delete runs on the shared _Transaccion.Conexion and is keyed by the current record's
' _Cols.Emp_Id, _Cols.Prov_Id and _Cols.Articulo_Id. The two deletion routines walk
' _Data.Tables(1) and clear the bonus, discount and agency rows before the Articulo_x_Proveedor
' row itself. A failure stops the work at once, returns False and leaves text in _MsgError, so
' deletes already run stay on the transaction. Most helpers also log through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXProveedor
    Inherits TManagerTable

#Region "   Atributos"

#End Region

#Region "  Metodos"

    ''' <summary>
    ''' Looks up the percentage of discount definition pDefDesc_Id for the current company, supplier
    ''' and article. On a hit it returns True and writes the first row's Detalle_Porcentaje into
    ''' pPorcentaje. A missing row and a failed query both return False and leave pPorcentaje
    ''' unchanged. Only the failure paths write _MsgError, so a caller can tell "no discount" from
    ''' an error only through that field.
    ''' </summary>
    Private Function Existe_Descuento(ByVal pDefDesc_Id As Integer, ByRef pPorcentaje As Double) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Detalle_Porcentaje"))

            _Query.From(New TFrom("Articulo_Prov_Descuento", True))

            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            _Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            _Query.Where(New TField("DefDesc_Id"), OperadoresFiltros.Igual, New TValue(pDefDesc_Id))
            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    ' CDbl of a DBNull raises an exception here, so a row with a null percentage
                    ' ends in the Catch and returns False with the exception text.
                    pPorcentaje = CDbl(_Query.Data.Rows(0).Item("Detalle_Porcentaje"))
                    Return True
                Else
                    Return False
                End If
            Else
                _MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Treats each row of _Data.Tables(1) as an excluded supplier, reading its "Id" column as a
    ''' Prov_Id. For each one it removes the bonus rows, then the discount rows (through
    ''' Eliminar_Descuentos_Proveedor), then the agency rows, and last the Articulo_x_Proveedor row.
    ''' The first step that fails ends the loop with False. An empty table skips the loop and
    ''' returns True.
    ''' </summary>
    Private Function Eliminar_Proveedores_Excluidos() As Boolean
        Try
            Dim _Sql As New TDelete(_Transaccion.Conexion)
            Dim _Row As DataRow = Nothing

            ' The loop reuses one TDelete. Clear is called before each table so the table name and
            ' Where conditions of the previous delete do not carry into the next one.
            For Each _Row In _Data.Tables(1).Rows
                '-----------------------------------------------------------------------------
                'ELIMINANDO LA ASOCIACION ARTICULO - BONIFICACION
                '-----------------------------------------------------------------------------
                _Sql.Clear()
                _Sql.Table = "Articulo_Bonificacion"
                _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))
                ' With a child code set, the article filter becomes an IN set over both codes. For
                ' example, Articulo_Id A100 and _Codigo_Hijo B200 give the text 'A100','B200', so
                ' the parent row and the child row go together. With an empty _Codigo_Hijo, only
                ' the parent article is matched.
                If _Codigo_Hijo <> "" Then
                    'TODOS LOS HIJOS
                    Dim _IN As String = ""

                    _IN = "'" & _Cols.Articulo_Id & "','" & _Codigo_Hijo & "'"
                    _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.En, New TConjunto(_IN))
                Else
                    'SOLO EL PADRE
                    _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                End If

                If _Sql.Execute Then
                    ' Discount rows are cleared before the agency and association rows.
                    ' Eliminar_Descuentos_Proveedor filters on _Cols.Articulo_Id alone, so this
                    ' step does not touch child-code discounts.
                    If Eliminar_Descuentos_Proveedor(CInt(_Row("Id"))) Then

                        _Sql.Clear()
                        _Sql.Table = "Articulo_x_Proveedor_Agencia"

                        _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))
                        If _Codigo_Hijo <> "" Then
                            'TODOS LOS HIJOS
                            Dim _IN As String = ""

                            ' This builds the same two-code set as the bonus step, so the agency
                            ' rows match exactly the articles whose bonuses were just deleted.
                            _IN = "'" & _Cols.Articulo_Id & "','" & _Codigo_Hijo & "'"
                            _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.En, New TConjunto(_IN))
                        Else
                            'SOLO EL PADRE
                            _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                        End If

                        If _Sql.Execute Then
                            _Sql.Clear()
                            _Sql.Table = "Articulo_x_Proveedor"

                            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))
                            If _Codigo_Hijo <> "" Then
                                'TODOS LOS HIJOS
                                Dim _IN As String = ""

                                ' The association row is deleted last, after all of its dependent
                                ' rows for this supplier are gone.
                                _IN = "'" & _Cols.Articulo_Id & "','" & _Codigo_Hijo & "'"
                                _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.En, New TConjunto(_IN))
                            Else
                                'SOLO EL PADRE
                                _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                            End If

                            If _Sql.Execute Then
                                _Sql.Clear()
                            Else
                                Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Proveedores_Excluidos")
                                _MsgError = _Sql.MSG_Error
                                Return False
                            End If
                        Else
                            Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Proveedores_Excluidos")
                            _MsgError = _Sql.MSG_Error
                            Return False
                        End If
                    Else
                        ' The log uses _MsgError instead of _Sql.MSG_Error, because the failure
                        ' happened inside Eliminar_Descuentos_Proveedor, which already stored its
                        ' own message there.
                        Save_Msg(Me, _MsgError, "Eliminar_Proveedores_Excluidos")
                        Return False
                    End If
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Proveedores_Excluidos")
                    _MsgError = _Sql.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            ' Any exception, including a missing Tables(1) or a conversion error on the "Id"
            ' column, is logged under the exception's Source and returned as False.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the discount rows for supplier pProv_Id and the current article, in two steps. The
    ''' agency-level discounts in Articulo_Prov_Agencia_Descuento go first, then the supplier-level
    ''' ones in Articulo_Prov_Descuento. It returns True only when both deletes run. It depends on
    ''' _Cols already holding the company and article.
    ''' </summary>
    Private Function Eliminar_Descuentos_Proveedor(ByVal pProv_Id As Integer) As Boolean
        Try
            Dim _Sql As New TDelete(_Transaccion.Conexion)

            '-----------------------------------------------------------------------------
            'ELIMINANDO LA ASOCIACION ARTICULO - PROVEEDOR - AGENCIA - DESCUENTO
            '-----------------------------------------------------------------------------
            _Sql.Clear()
            _Sql.Table = "Articulo_Prov_Agencia_Descuento"
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            'SOLO EL PADRE
            _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            ' The second delete runs only if the first succeeds, so a failure never leaves the
            ' supplier-level discounts removed while the agency ones remain.
            If _Sql.Execute Then
                '-----------------------------------------------------------------------------
                'ELIMINANDO LA ASOCIACION ARTICULO - PROVEEDOR - DESCUENTO
                '-----------------------------------------------------------------------------
                _Sql.Clear()
                _Sql.Table = "Articulo_Prov_Descuento"
                _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
                'SOLO EL PADRE
                _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If _Sql.Execute Then
                    _Sql.Clear()
                    Return True
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Proveedores_Excluidos")
                    _MsgError = _Sql.MSG_Error
                    Return False
                End If
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Proveedores_Excluidos")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirror of Eliminar_Proveedores_Excluidos with the roles swapped. Here the supplier is fixed
    ''' to _Cols.Prov_Id and each row's "Id" in _Data.Tables(1) is read as an Articulo_Id. The
    ''' caller must fill Tables(1) with article codes before calling this, and with supplier ids
    ''' before calling the other routine. Tables are cleared in this order: bonus, agency discount,
    ''' supplier discount, agency, association.
    ''' </summary>
    Private Function Eliminar_Articulos_Excluidos() As Boolean
        Try
            Dim _Sql As New TDelete(_Transaccion.Conexion)
            Dim _Row As DataRow = Nothing

            For Each _Row In _Data.Tables(1).Rows
                '-----------------------------------------------------------------------------
                'ELIMINANDO LA ASOCIACION ARTICULO - BONIFICACION
                '-----------------------------------------------------------------------------
                _Sql.Clear()
                _Sql.Table = "Articulo_Bonificacion"
                _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))
                If _Sql.Execute Then
                    '-----------------------------------------------------------------------------
                    'ELIMINANDO LA ASOCIACION ARTICULO - PROVEEDOR - AGENCIA - DESCUENTO
                    '-----------------------------------------------------------------------------
                    _Sql.Clear()
                    _Sql.Clear()

                    ' The discount tables are deleted inline rather than through
                    ' Eliminar_Descuentos_Proveedor. That helper filters on _Cols.Articulo_Id,
                    ' while here the article comes from the current row.
                    _Sql.Table = "Articulo_Prov_Agencia_Descuento"

                    _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                    _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))

                    If _Sql.Execute Then
                        '-----------------------------------------------------------------------------
                        'ELIMINANDO LA ASOCIACION ARTICULO - PROVEEDOR - DESCUENTO
                        '-----------------------------------------------------------------------------
                        _Sql.Clear()
                        _Sql.Table = "Articulo_Prov_Descuento"
                        _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                        _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))
                        ' The check is inverted so the loop can carry on to the agency and
                        ' association deletes without one more nesting level. The outcome is the
                        ' same: any failure returns False at once.
                        If Not _Sql.Execute Then
                            Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Articulos_Excluidos")
                            _MsgError = _Sql.MSG_Error
                            Return False
                        End If

                        '-----------------------------------------------------------------------------
                        'ELIMINANDO LA ASOCIACION ARTICULO - NIVEL - PROVEEDOR - AGENCIA
                        '-----------------------------------------------------------------------------
                        _Sql.Clear()
                        _Sql.Clear()
                        _Sql.Table = "Articulo_x_Proveedor_Agencia"

                        _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                        _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))

                        If _Sql.Execute Then
                            '-----------------------------------------------------------------------------
                            'ELIMINANDO LA ASOCIACION ARTICULO - PROVEEDOR - JERARQUIA INGRESADA
                            '-----------------------------------------------------------------------------
                            _Sql.Clear()
                            ' Only after every dependent table is cleared for this article and
                            ' supplier is the Articulo_x_Proveedor row itself removed.
                            _Sql.Table = "Articulo_x_Proveedor"

                            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            _Sql.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
                            _Sql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Row("Id")))

                            If _Sql.Execute Then
                                _Sql.Clear()
                            Else
                                Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Articulos_Excluidos")
                                _MsgError = _Sql.MSG_Error
                                Return False
                            End If
                        Else
                            Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Articulos_Excluidos")
                            _MsgError = _Sql.MSG_Error
                            Return False
                        End If
                    Else
                        Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Articulos_Excluidos")
                        _MsgError = _Sql.MSG_Error
                        Return False
                    End If
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "Eliminar_Articulos_Excluidos")
                    _MsgError = _Sql.MSG_Error
                    Return False
                End If
            Next

            ' True means every row of Tables(1) went through all five deletes. An empty table also
            ' gives True.
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves an article code to the article it stands for. It first searches
    ''' Articulo_Equivalente by Equivalente_Id, then Dum14 by Dum_Id, and returns the first row's
    ''' Articulo_Id from whichever hits first. For example, if pArt_id is X and Articulo_Equivalente
    ''' holds a row with Equivalente_Id X and Articulo_Id Y, the result is Y. When neither table
    ''' matches, the input is returned as is.
    ''' </summary>
    Public Function Determina_Equivalente(ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Articulo_Id"))
            _Query.From(New TFrom("Articulo_Equivalente", "A", True))

            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _Query.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    Determina_Equivalente = CStr(_Query.Data.Rows(0).Item("Articulo_Id"))
                Else
                    ' The same TQuery is cleared and rebuilt for the second table, so the Dum14
                    ' lookup runs only when the equivalence table had no row.
                    _Query.Clear()
                    _Query.Selected(New TField("A", "Articulo_Id"))
                    _Query.From(New TFrom("Dum14", "A", True))

                    _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    _Query.Where(New TField("A", "Dum_Id"), OperadoresFiltros.Igual, New TValue(pArt_id))

                    If _Query.Open Then
                        If _Query.RowCount > 0 Then
                            Determina_Equivalente = CStr(_Query.Data.Rows(0).Item("Articulo_Id"))
                        Else
                            Determina_Equivalente = pArt_id
                        End If
                    Else
                        ' Query failures, like no match, fall back to returning pArt_id unchanged.
                        ' Only _MsgError shows that an error happened, and this method does not
                        ' log through Save_Msg.
                        _MsgError = _Query.MSG_Error
                        Determina_Equivalente = pArt_id
                    End If
                End If
            Else
                _MsgError = _Query.MSG_Error
                Determina_Equivalente = pArt_id
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            ' An exception also yields the original code, so a caller always gets a usable article
            ' id.
            Determina_Equivalente = pArt_id
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the current company and supplier already have an Articulo_x_Proveedor row
    ''' for pArticulo_Id. A False result can mean either that there is no row or that the query
    ''' failed. The failure case is recorded in _MsgError and logged.
    ''' </summary>
    Private Function EstaArticuloAsociadoProveedor(ByVal pArticulo_Id As String) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Articulo_Id"))

            _Query.From(New TFrom("Articulo_x_Proveedor", True))

            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            _Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
            ' Any number of matching rows above zero counts as associated. The selected column is
            ' never read.
            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "EstaArticuloAsociadoProveedor")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same existence check one level down: whether pArticulo_Id is linked to agency pAgencia_Id
    ''' for the current company and supplier in Articulo_x_Proveedor_Agencia. As above, False covers
    ''' both a missing row and a failed query, and only the latter sets _MsgError.
    ''' </summary>
    Private Function EstaArticuloEnAgencia(ByVal pAgencia_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("Articulo_Id"))

            _Query.From(New TFrom("Articulo_x_Proveedor_Agencia", True))

            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            _Query.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(pAgencia_Id))
            _Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            ' A failed Open is logged with this method's name before returning False, so callers
            ' that only test the Boolean still leave a trace of the error.
            If _Query.Open() Then
                If _Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "EstaArticuloEnAgencia")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
