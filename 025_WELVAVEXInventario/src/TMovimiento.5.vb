' Lists the available stock of one article for each branch and warehouse, and copies a loaded
' record row into the class's typed column set. The search reads the branch's chain and level ids
' and then reads two chain parameters. One parameter sets how wide the branch scope is, and the
' other sets how many level ids must match. It then resolves the article to its equivalent and
' runs one joined query. Both members share _Data: the search adds its result table there, and
' Record_Load reads the first row of its first table.
Option Explicit On

Imports WELVAVEX.AccesoDatos

Partial Public Class TMovimiento
    Inherits AccesoTablas.TManagerTable


#Region "Busqueda de Articulos por Relacion Ubicacion "

    ''' <summary>
    ''' Returns True and leaves the result in _Data when every query opens. Each failure stores its
    ''' message through Save_Msg and in _MsgError and returns False rather than throwing, so callers
    ''' must check the Boolean and read _MsgError.
    ''' </summary>
    Public Function BuscarArticulo_X_Relacion_Ubicacion(pEmp_id As Integer, pSuc_Id As Integer, pArt_ID As String) As Boolean

        Try

            Dim Relacion_Ubicacion As String = Nothing

            Dim Tipo_Inventario_Suc As String = Nothing


            ' Reads the branch row first, because its Cadena_Id and Nivel1_Id to Nivel3_Id drive
            ' both the parameter lookups and the later level filters.
            Dim selectSuc As New AccesoDatos.TQuery(_Transaccion.Conexion)

            selectSuc.Selected(New TField("Cadena_Id"))
            selectSuc.Selected(New TField("Nivel1_Id"))
            selectSuc.Selected(New TField("Nivel2_Id"))
            selectSuc.Selected(New TField("Nivel3_Id"))

            selectSuc.From(New TFrom("Sucursal", True))

            selectSuc.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            selectSuc.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

            ' This query is only built here. It is opened after the scope filters are added, and
            ' its rows are then used by position to pick the level depth.
            Dim SelectParVar As New TQuery(_Transaccion.Conexion)

            SelectParVar.Selected(New TField("Parametro_Valor"))
            SelectParVar.From(New TFrom("Parametro_Generales", True))
            SelectParVar.Where(New TField("Parametro_Nombre"), OperadoresFiltros.Parecido, New TField("Nivel"))

            If selectSuc.Open Then

                ' A branch that is not found gives a fixed "No Existe la Sucursal" message instead
                ' of an empty result.
                If selectSuc.RowCount > 0 Then

                    '''Obtenemos el Parametro de Inventario por  de Relacion y Ubicacion 
                    Dim ParametroCadena As New Welvavex.Parametros.TParametrosCadena(_Transaccion.Conexion)

                    ' Both parameters are read per company and chain. The first sets the branch
                    ' scope below, and the second is matched against the Parametro_Generales rows.
                    Tipo_Inventario_Suc = ParametroCadena.ParametroValor(pEmp_id, selectSuc.Data.Rows(0)("Cadena_Id"), "Consulta_Existencia_Relacion")

                    Relacion_Ubicacion = ParametroCadena.ParametroValor(pEmp_id, selectSuc.Data.Rows(0)("Cadena_Id"), "Consulta_Existencia_Ubicacion")

                    Dim selectInv As New TQuery(_Transaccion.Conexion)

                    Dim Clase_Articulo As New Catalogos.TArticulo(_Transaccion.Conexion)
                    ' The article id is replaced by its equivalent before any filter uses it, so
                    ' stock is reported under the resolved id.
                    pArt_ID = Clase_Articulo.Determina_Equivalente(pEmp_id, pArt_ID)


                    selectInv.Selected(New TField("S", "Suc_Id", "ID"))
                    selectInv.Selected(New TField("S", "Suc_Nombre", "Nombre"))
                    ' Existencia is computed in the query as stock minus committed quantity, e.g.
                    ' 10 on hand with 3 committed gives 7.
                    selectInv.Selected(New TExpOperation(New TField("AB", "AXB_Existencia"), OperacionExp.Resta, New TField("AB", "AxB_Comprometido"), "Existencia"))
                    selectInv.Selected(New TField("B", "Bodega_Nombre", "Bodega"))

                    ' All six tables are listed as plain sources. They are tied together only by
                    ' the Where conditions further down, so each one acts as an inner join.
                    selectInv.From(New TFrom("Sucursal", "S", True))
                    selectInv.From(New TFrom("Bodega", "B", True))
                    selectInv.From(New TFrom("Articulo_Info", "A", True))
                    selectInv.From(New TFrom("Articulo_x_Sucursal", "AXS", True))
                    selectInv.From(New TFrom("Articulo_x_Bodega", "AB", True))
                    selectInv.From(New TFrom("Articulo_x_Compra", "AC", True))


                    ' EMP covers every branch of the company, CAD covers the branches of the same
                    ' chain, and SUC covers only the requested branch. Any other value adds no
                    ' scope filter, leaving only the joins and level filters to limit branches.
                    Select Case Tipo_Inventario_Suc

                        ' Suc_Id 0 is left out in the wider scopes.
                        Case "EMP"

                            selectInv.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                            selectInv.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

                        Case "CAD"

                            selectInv.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                            selectInv.Where(New TField("S", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(selectSuc.Data.Rows(0)("Cadena_Id")))
                            selectInv.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))

                        Case "SUC"

                            selectInv.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                            selectInv.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

                    End Select


                    If SelectParVar.Open Then

                        ' When the parameter query returns no rows, no level filter is added and
                        ' the search continues with the scope filter alone.
                        If SelectParVar.RowCount > 0 Then

                            ' Cases are tested in order, so the first Parametro_Generales row
                            ' whose value equals the parameter wins. Later rows are read only when
                            ' earlier ones do not match.
                            Select Case Relacion_Ubicacion

                                ' Matching the first row narrows the search to branches with the
                                ' same Nivel1_Id.
                                Case SelectParVar.Data.Rows(0).Item(0).ToString  ''''Relacion
                                    selectInv.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(selectSuc.Data.Rows(0)("Nivel1_Id")))


                                ' Matching the second row also requires the same Nivel2_Id.
                                Case SelectParVar.Data.Rows(1).Item(0).ToString  ''''Ubicacion
                                    selectInv.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(selectSuc.Data.Rows(0)("Nivel1_Id")))
                                    selectInv.Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(selectSuc.Data.Rows(0)("Nivel2_Id")))


                                ' Matching the third row requires all three level ids to equal the
                                ' requested branch's.
                                Case SelectParVar.Data.Rows(2).Item(0).ToString  ''''Bodega
                                    selectInv.Where(New TField("S", "Nivel1_Id"), OperadoresFiltros.Igual, New TValue(selectSuc.Data.Rows(0)("Nivel1_Id")))
                                    selectInv.Where(New TField("S", "Nivel2_Id"), OperadoresFiltros.Igual, New TValue(selectSuc.Data.Rows(0)("Nivel2_Id")))
                                    selectInv.Where(New TField("S", "Nivel3_Id"), OperadoresFiltros.Igual, New TValue(selectSuc.Data.Rows(0)("Nivel3_Id")))


                            End Select

                        End If

                    Else

                        ' A failed parameter query stops the search, so no stock is returned
                        ' without the level decision.
                        MENSAJES.Metodos.Save_Msg(Me, SelectParVar.MSG_Error, "List")
                        _MsgError = SelectParVar.MSG_Error

                        Return False
                    End If

                    ' Warehouses belong to the listed branches. A warehouse row appears only if
                    ' the article has rows in Articulo_Info, Articulo_x_Sucursal,
                    ' Articulo_x_Bodega and Articulo_x_Compra for that company, branch and
                    ' warehouse.
                    selectInv.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
                    selectInv.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

                    selectInv.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
                    selectInv.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_ID))

                    selectInv.Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
                    selectInv.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArt_ID))
                    selectInv.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))

                    selectInv.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                    selectInv.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
                    selectInv.Where(New TField("AB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_id"))
                    selectInv.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

                    selectInv.Where(New TField("AC", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                    selectInv.Where(New TField("AC", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
                    selectInv.Where(New TField("AC", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_id"))
                    selectInv.Where(New TField("AC", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))


                    ' Rows are sorted by branch name, then by warehouse id within each branch.
                    selectInv.OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
                    selectInv.OrdenBy("B", "Bodega_Id", TipoOrden.Ascendente)

                    ' On success the end-of-data flag is reset, Clear runs, and the query's table
                    ' is added to _Data for callers to read.
                    If selectInv.Open Then

                        _Eof = False
                        Me.Clear()
                        _Data.Tables.Add(selectInv.Data)

                        Return True

                    Else

                        MENSAJES.Metodos.Save_Msg(Me, selectInv.MSG_Error, "List")
                        _MsgError = selectInv.MSG_Error

                        Return False

                    End If

                Else
                    MENSAJES.Metodos.Save_Msg(Me, "No Existe la Sucursal", "List")
                    _MsgError = "No Existe la Sucursal"
                    Return False

                End If

            Else

                MENSAJES.Metodos.Save_Msg(Me, selectSuc.MSG_Error, "List")
                _MsgError = selectSuc.MSG_Error

                Return False

            End If


        Catch ex As Exception
            ' Exceptions are recorded with ex.Source as the context, where the other paths use
            ' "List".
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

#End Region '''''' Fin Busqueda de Articulos por Relacion Ubicacion


    ''' <summary>
    ''' Requires _Data to hold at least one table with at least one row. Rows(0) is read without a
    ''' check, so an empty result throws here.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim rRow As DataRow

        ' Resets _Cols before filling it, so a column left out below does not keep a value from a
        ' previous record.
        _Cols.Initialize()

        rRow = _Data.Tables(0).Rows(0)

        ' The six key columns are copied without a DBNull check and are expected to always have a
        ' value.
        _Cols.Emp_Id = rRow("Emp_Id")
        _Cols.Suc_Id = rRow("Suc_Id")
        _Cols.Bodega_Id = rRow("Bodega_Id")
        _Cols.Mov_Id = rRow("Mov_Id")
        _Cols.Tipo_Id = rRow("Tipo_Id")
        _Cols.Usuario_Id = rRow("Usuario_Id")

        ' Nullable columns become Nothing when the database value is DBNull. Column names with the
        ' Mov_ prefix map to properties without it.
        _Cols.Suc_Destino = IIf(Not IsDBNull(rRow("Suc_Destino")), rRow("Suc_Destino"), Nothing)
        _Cols.Bodega_Destino = IIf(Not IsDBNull(rRow("Bodega_Destino")), rRow("Bodega_Destino"), Nothing)

        _Cols.Tipo_Ajuste = IIf(Not IsDBNull(rRow("Mov_Tipo_Ajuste")), rRow("Mov_Tipo_Ajuste"), Nothing)

        _Cols.Fecha = IIf(Not IsDBNull(rRow("Mov_Fecha")), rRow("Mov_Fecha"), Nothing)
        _Cols.Fecha_Aplicado = IIf(Not IsDBNull(rRow("Mov_Fecha_Aplicado")), rRow("Mov_Fecha_Aplicado"), Nothing)
        _Cols.Fecha_Anulado = IIf(Not IsDBNull(rRow("Mov_Fecha_Anulado")), rRow("Mov_Fecha_Anulado"), Nothing)
        _Cols.Fecha_Despachado = IIf(Not IsDBNull(rRow("Mov_Fecha_Despachado")), rRow("Mov_Fecha_Despachado"), Nothing)
        _Cols.Fecha_Impreso = IIf(Not IsDBNull(rRow("Mov_Fecha_Impreso")), rRow("Mov_Fecha_Impreso"), Nothing)
        _Cols.Fecha_Ingreso = IIf(Not IsDBNull(rRow("Mov_Fecha_Ingreso")), rRow("Mov_Fecha_Ingreso"), Nothing)
        _Cols.Fecha_Recibido = IIf(Not IsDBNull(rRow("Mov_Fecha_Recibido")), rRow("Mov_Fecha_Recibido"), Nothing)

        _Cols.Subtotal = IIf(Not IsDBNull(rRow("Mov_Subtotal")), rRow("Mov_Subtotal"), Nothing)
        _Cols.Total = IIf(Not IsDBNull(rRow("Mov_Total")), rRow("Mov_Total"), Nothing)
        _Cols.Precio_Total = IIf(Not IsDBNull(rRow("Mov_Precio_Total")), rRow("Mov_Precio_Total"), Nothing)

        ' Text fields Comentario, Estado and Estado_Interfaz fall back to an empty string rather
        ' than Nothing.
        _Cols.Comentario = IIf(Not IsDBNull(rRow("Mov_Comentario")), rRow("Mov_Comentario"), "")
        _Cols.Estado = IIf(Not IsDBNull(rRow("Mov_Estado")), rRow("Mov_Estado"), "")

        _Cols.Utilizado = IIf(Not IsDBNull(rRow("Mov_Utilizado")), rRow("Mov_Utilizado"), Nothing)
        _Cols.Interbodega = IIf(Not IsDBNull(rRow("Mov_Interbodega")), rRow("Mov_Interbodega"), Nothing)
        _Cols.Aplicar_Consignacion = IIf(Not IsDBNull(rRow("Mov_Aplicar_Consignacion")), rRow("Mov_Aplicar_Consignacion"), Nothing)

        _Cols.Usuario_Aplica = IIf(Not IsDBNull(rRow("Mov_Usuario_Aplica")), rRow("Mov_Usuario_Aplica"), Nothing)
        _Cols.Usuario_Anula = IIf(Not IsDBNull(rRow("Mov_Usuario_Anula")), rRow("Mov_Usuario_Anula"), Nothing)
        _Cols.Usuario_Recibe = IIf(Not IsDBNull(rRow("Mov_Usuario_Recibe")), rRow("Mov_Usuario_Recibe"), Nothing)

        _Cols.Estado_Interfaz = IIf(Not IsDBNull(rRow("Mov_Estado_Interfaz")), rRow("Mov_Estado_Interfaz"), "")

        rRow = Nothing

    End Sub

End Class
