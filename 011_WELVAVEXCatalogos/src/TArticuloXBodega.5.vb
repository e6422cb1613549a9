' Queries and processes that tie articles to a warehouse through Articulo_X_Bodega: counting stock
' rows that match catalogue filters, loading a searchable article list into the object's own data,
' fetching destination data in batches through a stored procedure, and queuing price rows in
' CU_Cola_Articulo for each branch. Every method runs on the connection of the object's
' _Transaccion and reports failure through _MsgError, and most of them also log through
' MENSAJES.Metodos.Save_Msg. The _Cols key fields are shared state: AXB_Conjunto_Articulos reads
' company, branch and warehouse from them, while Asociar_Articulo_Sucursales overwrites them as it
' runs, so later calls see the last values it set.
Imports WELVAVEX.AccesoDatos
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Partial Public Class TArticuloXBodega
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Consultas y Proceso"

    ''' <summary>
    ''' Counts the stock rows of one company, branch and warehouse that pass the optional filters,
    ''' and returns the count as a Double. A filter is applied only when its argument is positive,
    ''' or non-empty for the article code. A failed query returns 0, just as an empty result does.
    ''' </summary>
    Public Function Asignacion_Ejecuta_Cantidad(ByVal pEmp_id As Integer, ByVal pSuc_Id As Integer, ByVal pBod_id As Integer, ByVal pProv_id As Integer, _
                                                ByVal pDepto_Id As Integer, ByVal pCategoria_id As Integer, ByVal pSubcategoria_id As Integer, ByVal pMarca_Id As Integer, _
                                                ByVal pCasa_id As Integer, ByVal pArticulo_id As String, ByVal pExistencia_desde As Long, ByVal pExistencia_hasta As Long, _
                                                ByVal pX As Integer, ByVal pY As Integer, ByVal pZ As Integer, _
                                                ByVal pX_Nombre As String, ByVal pY_Nombre As String, ByVal pZ_Nombre As String, ByVal pOverFlow As Integer) As Double
        Dim Result As Double = 0
        Dim qProveedor As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
        Dim dr As DataRow = Nothing
        qProveedor.Clear()
        qProveedor.Selected(New TField("AB", "Articulo_id", "Art"))
        qProveedor.Selected(New TField("AB", "AxB_Existencia", "Existencia"))

        ' Articulo_Info (alias A) joins only when a category or a casa is given. The department
        ' filter lives inside this branch, so pDepto_Id has no effect without one of them.
        If pCategoria_id > 0 Or pCasa_id > 0 Then
            qProveedor.From(New TFrom("Articulo_Info", "A", True))
            qProveedor.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            If pArticulo_id <> "" Then qProveedor.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
            If pDepto_Id > 0 Then qProveedor.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TValue(pDepto_Id))
            If pCategoria_id > 0 Then
                qProveedor.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pCategoria_id))
                If pSubcategoria_id > 0 Then qProveedor.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(pSubcategoria_id))
            End If
            If pCasa_id > 0 Then qProveedor.Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TValue(pCasa_id))
        End If
        qProveedor.From(New TFrom("Articulo_X_Bodega", "AB", True))
        ' With A joined, AB is linked to it by company and article, so the article-code filter on
        ' A also narrows AB. Without A, the company and article code are compared on AB directly.
        If pCategoria_id > 0 Or pCasa_id > 0 Then
            qProveedor.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        Else
            qProveedor.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        End If
        qProveedor.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TField(CStr(pSuc_Id)))
        qProveedor.Where(New TField("AB", "Bodega_id"), OperadoresFiltros.Igual, New TValue(pBod_id))

        If pCategoria_id > 0 Or pCasa_id > 0 Then
            qProveedor.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
        ElseIf pArticulo_id <> "" Then
            qProveedor.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
        End If

        ' Both bounds apply together once either one is positive. For example, desde 10 and hasta
        ' 50 keeps existences from 10 to 50 inclusive.
        If pExistencia_desde > 0 Or pExistencia_hasta > 0 Then
            qProveedor.Where(New TField("AB", "AxB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(pExistencia_desde))
            qProveedor.Where(New TField("AB", "AxB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(pExistencia_hasta))
        End If

        ' A provider restricts the rows to articles that provider supplies, joining
        ' Articulo_X_Proveedor on company and article.
        If pProv_id > 0 Then
            qProveedor.From(New TFrom("Articulo_X_Proveedor", "AP", True))
            qProveedor.Where(New TField("AP", "Emp_Id"), OperadoresFiltros.Igual, New TField("AB", "Emp_Id"))
            qProveedor.Where(New TField("AP", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
            qProveedor.Where(New TField("AP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AB", "Articulo_Id"))
        End If
        If qProveedor.Open Then
            ' The result is the number of rows returned; the selected columns themselves are not
            ' read.
            If qProveedor.RowCount > 0 Then Result = qProveedor.RowCount
        Else
            MENSAJES.Metodos.Save_Msg(Me, qProveedor.MSG_Error, "Asigna_Posicion_Articulo")
            _MsgError = qProveedor.MSG_Error
            Result = 0
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Loads the articles of the branch and warehouse in Param, with their names, into this
    ''' object's data and returns True on success. An empty result still returns True with _Eof set,
    ''' so callers must check _Eof rather than the return value to know whether rows exist.
    ''' </summary>
    Public Function Consulta_Articulo_Ubicar_Bodega(ByVal Param As ParamFilter) As Boolean
        Try
            Dim pQuery As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            pQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            pQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            pQuery.From(New TFrom("Articulo_x_Bodega", "A", True))
            pQuery.From(New TFrom("Articulo_Info", "B", True))
            pQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            pQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            pQuery.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            If Param.Proveedor > 0 Then
                pQuery.From(New TFrom("Articulo_x_Proveedor", "P", True))
                pQuery.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                pQuery.Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                pQuery.Where(New TField("P", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End If
            pQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            pQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' By key, the article code is first passed through Determina_Equivalente with the
            ' company, and the result is matched exactly. By name, a Parecido match is used
            ' instead. Any other TipoFiltro applies neither filter.
            If Param.TipoFiltro = TParam.Clave Then
                pQuery.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                pQuery.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Param.Categoria > 0 Then pQuery.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
            ' The subcategory is filtered independently of the category here, unlike in
            ' Asignacion_Ejecuta_Cantidad.
            If Param.Subcategoria > 0 Then pQuery.Where(New TField("B", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
            If Param.Casa > 0 Then pQuery.Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TValue(Param.Casa))
            If pQuery.Open Then
                _Eof = IIf(pQuery.RowCount <= 0, True, False)
                ' Clear runs before the query table is added, so _Data holds only this result.
                ' _Cols.Initialize then resets the current column values.
                Clear()
                _Data.Tables.Add(pQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, pQuery.MSG_Error, "Consulta_Articulo_Ubicar_Bodega")
                _MsgError = pQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a comma-separated list of article codes to the AXB_Conjunto_Articulos procedure, in
    ''' pieces of at most 2000 characters, and gathers every piece's rows into one table named
    ''' "Tabla". An empty list, or any failure, returns Nothing instead of a DataSet.
    ''' </summary>
    Public Function AXB_Conjunto_Articulos(ByVal pArticulos As String, ByVal pSuc_Destino As Integer, ByVal pBod_Destino As Integer) As DataSet
        Dim ds As DataSet = New DataSet()
        Try
            Dim sp As TStoreProcedure = New TStoreProcedure(Me._Transaccion.Conexion)
            ' Single quotes are stripped before the list is split, so codes cannot contain them.
            pArticulos = pArticulos.Replace("'", "")
            Dim conjunto As String = pArticulos
            conjunto = conjunto.Replace("'", "")
            If conjunto = "" Then Return Nothing
            Dim Conjunto_Articulos = ""
            While True
                ' A piece longer than 2000 characters is cut at its last comma, and the partial
                ' code after that comma is put back in front of the remainder. For example, with
                ' 2500 characters and a last comma at index 1990, characters 0 to 1989 are sent
                ' now and the next pass starts with characters 1991 onward. A 2000-character
                ' stretch with no comma makes Substring throw, which ends in Nothing.
                If (conjunto.Length > 2000) Then
                    Conjunto_Articulos = conjunto.Substring(0, 2000)
                    conjunto = conjunto.Substring(2000, conjunto.Length - 2000)
                    conjunto = Conjunto_Articulos.Substring(Conjunto_Articulos.LastIndexOf(",") + 1, Conjunto_Articulos.Length - Conjunto_Articulos.LastIndexOf(",") - 1) & conjunto
                    Conjunto_Articulos = Conjunto_Articulos.Substring(0, Conjunto_Articulos.LastIndexOf(","))
                Else
                    Conjunto_Articulos = conjunto
                    conjunto = ""
                End If
                sp.Clear()
                sp.ResultData = True
                sp.SpName = "AXB_Conjunto_Articulos"
                ' Company, branch and warehouse come from _Cols rather than from parameters, so
                ' they must be set before the call.
                sp.Param(New TValue(_Cols.Emp_Id))
                sp.Param(New TConjuntoString(CStr(_Cols.Suc_Id)))
                sp.Param(New TConjuntoString(CStr(_Cols.Bodega_Id)))
                sp.Param(New TConjuntoString(Conjunto_Articulos))
                sp.Param(New TConjuntoString(CStr(pSuc_Destino)))
                sp.Param(New TConjuntoString(CStr(pBod_Destino)))
                If sp.Execute() Then
                    If Not IsNothing(sp.Data) Then
                        ' The first non-null result becomes the table; later pieces are merged
                        ' into it as copies.
                        If ds.Tables.Count = 0 Then
                            sp.Data.TableName = "Tabla"
                            ds.Tables.Add(sp.Data)
                        Else
                            ds.Tables(0).Merge(sp.Data.Copy)
                        End If
                    End If
                Else
                    ' A failed piece throws, so the rows of pieces already fetched are discarded
                    ' and Nothing is returned.
                    Throw New Exception(sp.MSG_Error)
                End If

                If conjunto = "" Then Exit While
            End While
            Return ds
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For each branch and warehouse row in pDtSucursales, queues the article's margins and prices
    ''' in CU_Cola_Articulo unless a queue row already exists, and does the same for the child
    ''' article when Codigo_Hijo is set. The table must supply the Emp_Id, Suc_Id, Bodega_Id,
    ''' Insertar and Activo columns. The first error stops the loop and returns False with _MsgError
    ''' set.
    ''' </summary>
    Private Function Asociar_Articulo_Sucursales(ByVal pRegArticulo As TRegArticulo, ByVal pDtSucursales As DataTable) As Boolean
        Try
            Dim drSuc As DataRow = Nothing
            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim qCola As New TQuery(_Transaccion.Conexion)
            Dim ArticuloHijo As New TArticulo(_Transaccion.Conexion)
            ' The child article is loaded once, before the loop; if it cannot be listed, nothing
            ' is queued.
            If pRegArticulo.Codigo_Hijo <> "" Then

                ArticuloHijo.Col.Emp_Id = pRegArticulo.Emp_Id
                ArticuloHijo.Col.Articulo_Id = pRegArticulo.Codigo_Hijo

                If Not ArticuloHijo.ListKey() Then
                    _MsgError = ArticuloHijo.MSG_Error
                    Return False
                End If
            End If
            For Each drSuc In pDtSucursales.Rows
                qCola.Selected(New TField("Articulo_Id"))
                qCola.From(New TFrom("CU_Cola_Articulo", True))
                qCola.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pRegArticulo.Emp_Id))
                qCola.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(drSuc("Suc_Id")))
                qCola.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(drSuc("Bodega_Id")))
                qCola.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pRegArticulo.Articulo_Id))
                If qCola.Open Then
                    ' When a queue row already exists for the parent, this branch is skipped
                    ' entirely, including the child.
                    If qCola.RowCount = 0 Then
                        Insert.Table = "CU_Cola_Articulo"
                        Insert.Into("Emp_Id", New TValue(pRegArticulo.Emp_Id))
                        Insert.Into("Suc_Id", New TValue(drSuc("Suc_Id")))
                        Insert.Into("Bodega_Id", New TValue(drSuc("Bodega_Id")))
                        Insert.Into("Articulo_Id", New TValue(pRegArticulo.Articulo_Id))
                        Insert.Into("Cola_Margen1", New TValue(pRegArticulo.Margen1))
                        Insert.Into("Cola_Margen2", New TValue(pRegArticulo.Margen2))
                        Insert.Into("Cola_Margen3", New TValue(pRegArticulo.Margen3))
                        Insert.Into("Cola_Margen4", New TValue(pRegArticulo.Margen4))
                        Insert.Into("Cola_Margen5", New TValue(pRegArticulo.Margen5))
                        Insert.Into("Cola_Margen6", New TValue(pRegArticulo.Margen6))
                        Insert.Into("Cola_Precio1", New TValue(pRegArticulo.Precio1))
                        Insert.Into("Cola_Precio2", New TValue(pRegArticulo.Precio2))
                        Insert.Into("Cola_Precio3", New TValue(pRegArticulo.Precio3))
                        Insert.Into("Cola_Precio4", New TValue(pRegArticulo.Precio4))
                        Insert.Into("Cola_Precio5", New TValue(pRegArticulo.Precio5))
                        Insert.Into("Cola_Precio6", New TValue(pRegArticulo.Precio6))
                        ' The Insertar and Activo flags for the parent come from the branch row
                        ' itself.
                        Insert.Into("Cola_Insertar", New TValue(drSuc("Insertar")))
                        Insert.Into("Cola_Activo", New TValue(drSuc("Activo")))
                        If Insert.Execute() Then
                            If pRegArticulo.Codigo_Hijo <> "" Then
                                Insert.Clear()
                                ' The _Cols keys are overwritten with the branch and the child
                                ' code, so that this object's ListKey looks up the child in that
                                ' branch.
                                _Cols.Emp_Id = drSuc("Emp_Id")
                                _Cols.Suc_Id = drSuc("Suc_Id")
                                _Cols.Bodega_Id = drSuc("Bodega_Id")
                                _Cols.Articulo_Id = ArticuloHijo.Col.Articulo_Id

                                ' Insertar is True when ListKey returns False, and False when it
                                ' succeeds.
                                Dim Insertar = IIf(ListKey(), False, True)

                                Insert.Table = "CU_Cola_Articulo"
                                Insert.Into("Emp_Id", New TValue(ArticuloHijo.Col.Emp_Id))
                                Insert.Into("Suc_Id", New TValue(drSuc("Suc_Id")))
                                Insert.Into("Bodega_Id", New TValue(drSuc("Bodega_Id")))
                                Insert.Into("Articulo_Id", New TValue(ArticuloHijo.Col.Articulo_Id))
                                Insert.Into("Cola_Margen1", New TValue(ArticuloHijo.Col.Margen1))
                                Insert.Into("Cola_Margen2", New TValue(ArticuloHijo.Col.Margen2))
                                Insert.Into("Cola_Margen3", New TValue(ArticuloHijo.Col.Margen3))
                                Insert.Into("Cola_Margen4", New TValue(ArticuloHijo.Col.Margen4))
                                Insert.Into("Cola_Margen5", New TValue(ArticuloHijo.Col.Margen5))
                                Insert.Into("Cola_Margen6", New TValue(ArticuloHijo.Col.Margen6))
                                Insert.Into("Cola_Precio1", New TValue(ArticuloHijo.Col.Precio1))
                                Insert.Into("Cola_Precio2", New TValue(ArticuloHijo.Col.Precio2))
                                Insert.Into("Cola_Precio3", New TValue(ArticuloHijo.Col.Precio3))
                                Insert.Into("Cola_Precio4", New TValue(ArticuloHijo.Col.Precio4))
                                Insert.Into("Cola_Precio5", New TValue(ArticuloHijo.Col.Precio5))
                                Insert.Into("Cola_Precio6", New TValue(ArticuloHijo.Col.Precio6))
                                Insert.Into("Cola_Insertar", New TValue(Insertar))
                                ' The child row is always queued as active, with the child's own
                                ' margins and prices. Unlike the parent, it is not checked for an
                                ' existing queue row first.
                                Insert.Into("Cola_Activo", New TValue(True))
                                If Not Insert.Execute() Then
                                    _MsgError = Insert.MSG_Error
                                    Return False
                                End If
                            End If
                            ' Insert is cleared after each use so the next branch starts with an
                            ' empty column list.
                            Insert.Clear()
                        Else
                            _MsgError = Insert.MSG_Error
                            Return False
                        End If
                    End If
                Else
                    _MsgError = qCola.MSG_Error
                    Return False
                End If
                ' The query is cleared at the end of each pass, so the next branch's conditions do
                ' not pile onto the previous ones.
                qCola.Clear()
            Next
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
