' Query and update methods for articles, built with the TQuery, TJoin and TUpdate builders on the
' shared _Transaccion.Conexion. The three list methods build a select over the article tables and
' open it. On success they call Clear() and then add the result table to _Data. On failure they
' log the message through MENSAJES.Metodos.Save_Msg, store it in _MsgError and return False
' instead of throwing. ModificarArticuloCompuesto reads the current Articulo_Compuesto flag from
' Articulo_Info and writes a new value to both Articulo and Articulo_Info only when it differs.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Partial Public Class TArticulo
    Inherits TManagerTable
    ''' <summary>
    ''' Searches articles that are active in branch pSuc_Id, are linked to supplier pProv_Id and
    ''' agency pAgen_Id, and have an active row in warehouse pBodega. It returns id, principal code,
    ''' name, the value of specification 1 and GrupoEsp, ordered by name.
    ''' </summary>
    Public Function Lista_Con_Especificacion_Uno_Proveedor_Agencia(pEmp_Id As Int32, pSuc_Id As Int32, ByVal pValor_Busqueda As String, pProv_Id As Int32, pAgen_Id As Int32, pBodega As Int32) As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            ' This inner join keeps only articles with an Articulo_x_Sucursal row for this company
            ' and branch whose AxS_Activo equals True, and drops all others.
            Dim J0 As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "F", True)
            J0.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            J0.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            J0.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
            J0.Where(New TField("F", "AxS_Activo"), OperadoresFiltros.Igual, New TValue(True))

            ' A left join, so an article without equivalents is kept; it exists so the search can
            ' also match Equivalente_Id.
            Dim JEq As New TJoin(TTipoJoin.Left, "Articulo_Equivalente", "H", True)
            JEq.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            JEq.Where(New TField("H", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))

            ' Its keys are compared with F's, not E's; because F already equals E on Emp_Id and
            ' Articulo_Id, this still ties the supplier and agency row to the same article.
            Dim J3 As New TJoin(TTipoJoin.Inner, "Articulo_x_Proveedor_Agencia", "G", True)
            J3.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            J3.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("G", "Articulo_Id"))
            J3.Where(New TField("G", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            J3.Where(New TField("G", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(pAgen_Id))

            ' Chained from G, this inner join removes any article that has no Articulo_x_Bodega
            ' row for the given branch and warehouse with AxB_Activo set.
            Dim J4 As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "I", True)
            J4.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            J4.Where(New TField("I", "Suc_Id"), OperadoresFiltros.Igual, New TField(pSuc_Id))
            J4.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.Igual, New TField("G", "Articulo_Id"))
            J4.Where(New TField("I", "Bodega_Id"), OperadoresFiltros.Igual, New TField(pBodega))
            J4.Where(New TField("I", "AxB_Activo"), OperadoresFiltros.Igual, New TField(1))

            ' A is matched only on the company and on the fixed values GrupoEsp_Id = 1 and
            ' Espec_Id = 1, not on the article, so the chain A, B, C, D can only ever reach
            ' specification 1.
            Dim J1 As New TJoin(TTipoJoin.Left, "Articulo_Especif_x_Grupo", "A", True)
            J1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            J1.Where(New TField("A", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(1))
            J1.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TValue(1))

            Dim J2 As New TJoin(TTipoJoin.Left, "Articulo_Especif_Definicion", "B", True)
            J2.Where(New TField("B", "Espec_Id"), OperadoresFiltros.Igual, New TField("A", "Espec_Id"))

            ' C is the per-article value row: it is matched to E's article and to B's Espec_Id.
            ' When the article has no value for that specification, the left join still keeps the
            ' article row.
            Dim J5 As New TJoin(TTipoJoin.Left, "Articulo_Especificacion", "C", True)
            J5.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            J5.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
            J5.Where(New TField("C", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))

            ' D is matched on C's Espec_Id and Espec_Custom_Id; as a left join it never removes
            ' rows.
            Dim J6 As New TJoin(TTipoJoin.Left, "Articulo_Espec_Custom", "D", True)
            J6.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            J6.Where(New TField("D", "Espec_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Id"))
            J6.Where(New TField("D", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Custom_Id"))

            With _Qry
                .Selected(New TField("E", "Articulo_Id", "Id"))
                .Selected(New TField("E", "Articulo_Codigo_Principal", "Principal"))
                .Selected(New TField("E", "Articulo_Nombre", "Nombre"))
                ' ArtEsp_Valor is wrapped in TIsNull with an empty TValue, so an article lacking
                ' specification 1 still yields a Valor column.
                .Selected(New TIsNull(New TField("C", "ArtEsp_Valor"), New TValue(""), "Valor"))
                .Selected(New TField("E", "Grupo_Esp_ID", "GrupoEsp"))

                .From(New TFrom("Articulo_Info", "E", True))
                .From(J0)
                .From(J1)
                .From(J2)
                .From(J5)
                .From(J6)
                .From(J3)
                .From(JEq)
                .From(J4)
                ' Company and Articulo_Servicio_Externo <> 1 are plain conditions. The three
                ' WhereOR calls give the alternatives for pValor_Busqueda: article id, article
                ' name, or an equivalent id, each compared with Parecido.
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("E", "Articulo_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(1))
                .WhereOR(New TField("E", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(pValor_Busqueda))
                .WhereOR(New TField("E", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pValor_Busqueda))
                .WhereOR(New TField("H", "Equivalente_Id"), OperadoresFiltros.Parecido, New TConjunto(pValor_Busqueda))
                ' Grouping on every selected column collapses the duplicate rows produced by H. An
                ' article matched through two equivalents therefore appears once, provided its
                ' Valor is the same in both rows.
                .GroupBy("E", "Articulo_Id")
                .GroupBy("E", "Articulo_Codigo_Principal")
                .GroupBy("E", "Articulo_Nombre")
                .GroupBy("C", "ArtEsp_Valor")
                .GroupBy("E", "Grupo_Esp_ID")
                _Qry.OrdenBy("E", "Articulo_Nombre", TipoOrden.Ascendente)
            End With
            ' Clear() runs only after a successful Open; on failure the method throws before
            ' touching _Data, and the catch returns False.
            If (_Qry.Open) Then
                Clear()
                _Data.Tables.Add(_Qry.Data)
            Else
                Throw New Exception(_Qry.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            ' Builder errors and the rethrown MSG_Error both land here; the text is logged and
            ' kept in _MsgError for the caller.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Con_Especificacion_Uno")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A narrower form of the search above. It keeps the branch and specification joins but has no
    ''' supplier, warehouse or equivalent joins, no Articulo_Servicio_Externo filter, no principal
    ''' code, no grouping and no ordering.
    ''' </summary>
    Public Function Articulo_Con_Especificacion_Uno(pEmp_Id As Int32, pSuc_Id As Int32, ByVal pValor_Busqueda As String) As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)
            Dim J0 As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "F", True)
            J0.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            J0.Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            J0.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
            J0.Where(New TField("F", "AxS_Activo"), OperadoresFiltros.Igual, New TValue(True))

            Dim J1 As New TJoin(TTipoJoin.Left, "Articulo_Especif_x_Grupo", "A", True)
            J1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            J1.Where(New TField("A", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(1))
            J1.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TValue(1))

            Dim J2 As New TJoin(TTipoJoin.Left, "Articulo_Especif_Definicion", "B", True)
            J2.Where(New TField("B", "Espec_Id"), OperadoresFiltros.Igual, New TField("A", "Espec_Id"))

            Dim J5 As New TJoin(TTipoJoin.Left, "Articulo_Especificacion", "C", True)
            J5.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            J5.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
            J5.Where(New TField("C", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))

            Dim J6 As New TJoin(TTipoJoin.Left, "Articulo_Espec_Custom", "D", True)
            J6.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            J6.Where(New TField("D", "Espec_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Id"))
            J6.Where(New TField("D", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Custom_Id"))

            With _Qry
                .Selected(New TField("E", "Articulo_Id", "Id"))
                .Selected(New TField("E", "Articulo_Nombre", "Nombre"))
                .Selected(New TIsNull(New TField("C", "ArtEsp_Valor"), New TValue(""), "Valor"))
                .Selected(New TField("E", "Grupo_Esp_ID", "GrupoEsp"))

                .From(New TFrom("Articulo_Info", "E", True))
                .From(J0)
                .From(J1)
                .From(J2)
                .From(J5)
                .From(J6)
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                ' The search text is compared with Igual against Articulo_Id only, so a partial id
                ' or a name finds nothing here. It is the single WhereOR condition, so there is no
                ' alternative match.
                .WhereOR(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pValor_Busqueda))

            End With
            If (_Qry.Open) Then
                Clear()
                _Data.Tables.Add(_Qry.Data)
            Else
                Throw New Exception(_Qry.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Articulo_Con_Especificacion_Uno")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the id and name of the company's articles in category pParam.Categoria, ordered by
    ''' name. When pParam.TipoFiltro equals TParam.Nombre, the name must also match pParam.Nombre
    ''' with Parecido; for any other filter type the name is ignored.
    ''' </summary>
    Public Function List_Categoria(pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                .From(New TFrom("Articulo", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))

                If (pParam.TipoFiltro = TParam.Nombre) Then
                    .Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pParam.Nombre))
                End If

                .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pParam.Categoria))

                .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
                If (.Open) Then
                    ' _Eof is taken from RowCount before Clear() runs; for example, a RowCount of
                    ' 0 gives _Eof = True.
                    _Eof = (.RowCount <= 0)

                    Clear()


                    _Data.Tables.Add(.Data)

                    ' Unlike the two search methods, a success here also resets _MsgError and
                    ' calls _Cols.Initialize() after the new table is added.
                    _MsgError = ""

                    _Cols.Initialize()

                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets Articulo_Compuesto for article Param.Articulo of company Param.Empresa to pEsCompuesto.
    ''' It returns True when the flag already has that value, when no Articulo_Info row exists, or
    ''' when both updates succeed.
    ''' </summary>
    Public Function ModificarArticuloCompuesto(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter, pEsCompuesto As Boolean) As Boolean
        Try
            Dim _Qr As New TQuery(_Transaccion.Conexion)

            With _Qr
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Compuesto"))
                .From(New TFrom("Articulo_Info", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            End With
            If (_Qr.Open) Then
                If (_Qr.RowCount > 0) Then
                    ' The stored flag goes through CBool and is compared with pEsCompuesto. A
                    ' stored 0 with pEsCompuesto False returns True at once and writes nothing; a
                    ' stored 0 with True runs both updates. Articulo_Fec_Actualizacion therefore
                    ' changes only on a real change.
                    If (CBool(_Qr.Data.Rows(0)("Articulo_Compuesto")) = pEsCompuesto) Then
                        Return True
                    Else
                        ' The same flag and timestamp go to both Articulo and Articulo_Info. Now
                        ' is evaluated separately for each update, so the two timestamps can
                        ' differ slightly.
                        Dim _Up As New TUpdate(_Transaccion.Conexion)
                        With _Up
                            .Table = "Articulo"
                            .SetValue("Articulo_Compuesto", New TValue(pEsCompuesto))
                            .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
                        End With
                        Dim _Up2 As New TUpdate(_Transaccion.Conexion)
                        With _Up2
                            .Table = "Articulo_Info"
                            .SetValue("Articulo_Compuesto", New TValue(pEsCompuesto))
                            .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))
                            .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                            .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
                        End With
                        ' _Up2 runs only if _Up succeeded. If _Up2 then fails, Articulo has
                        ' already been changed, and this method issues no statement to revert it;
                        ' it only returns False with _Up2's message.
                        If (_Up.Execute) Then
                            If (_Up2.Execute) Then
                                Return True
                            Else
                                _MsgError = _Up2.MSG_Error
                                Return False
                            End If
                        Else
                            _MsgError = _Up.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    ' When Articulo_Info has no row for the article, nothing is updated and the
                    ' call still reports success.
                    Return True
                End If
            Else
                ' A failed read is logged under the method's name and reported to the caller only
                ' as False.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Qr.MSG_Error, "ModificarArticuloCompuesto")
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

End Class
