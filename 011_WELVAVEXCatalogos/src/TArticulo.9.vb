' Adds three article queries to TArticulo, each built from TQuery, TFrom, TJoin and TField objects
' on the connection of _Transaccion and then run with Open. On success each appends its result
' table to _Data. Only the CEDI lookup first calls Clear, sets _Eof and calls _Cols.Initialize. On
' failure each logs through Metodos.Save_Msg, stores the text in _MsgError and returns False
' instead of letting the exception reach the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Torverix
Imports WELVAVEX.BitacoraSQL
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits TManagerTable

#Region "Campos"
#End Region

#Region "Metodos"
    Public Function Obtener_Lista_Articulos_Lista_Precios(ByVal pEmp_Id As Integer,
              ByVal pCasas As String, ByVal pCategoria_Id As Integer, ByVal pSubcategorias As String,
              ByVal pProveedores As String, ByVal pNombre As String) As Boolean
        Try
            ' MyQuery refers to alias A, which it never declares, so it only works when nested
            ' inside query through the Where on Articulo_Id below.
            Dim MyQuery As New TQuery(_Transaccion.Conexion)
            MyQuery.Selected(New TField("B", "Articulo_Id"))
            MyQuery.From(New TFrom("Articulo_x_Proveedor", "B", True))
            MyQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            MyQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            If pProveedores <> "Todos" Then
                MyQuery.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(pProveedores))
            End If

            Dim query As New TQuery(_Transaccion.Conexion)
            With query
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                .From(New TFrom("Articulo_Info", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                If pNombre <> "" Then
                    .Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pNombre))
                End If
                If pCasas <> "Todas" Then
                    .Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pCasas))
                End If
                If pCategoria_Id > 0 Then
                    .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pCategoria_Id))
                End If
                If pSubcategorias <> "Todas" Then
                    .Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.En, New TConjunto(pSubcategorias))
                End If
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, Nothing, MyQuery)
                .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            End With
            ' The new table is added next to any tables already in _Data, so repeated calls leave
            ' several tables there.
            If query.Open() Then
                _Data.Tables.Add(query.Data)
            Else
                ' Here the method name is logged as the source, while the Catch branch logs
                ' ex.Source.
                Metodos.Save_Msg(Me, query.MSG_Error, "Obtener_Lista_Articulos_Lista_Precios")
                _MsgError = query.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ' Este metodo consultar un articulo para los CEDI. Se duplico el existente por que en CEDI no se necesita ingresar inventarios.
    ' Revisamos si el articulo esta mapeado, si lo esta lo cambiamos por su articulo equivalente
    Public Function Consultar_Articulo_Venta_CEDI(ByVal Param As ParamFilter) As Boolean
        Try
            ' Stays empty unless the filter is by code.
            Dim ArtEquivalente As String = ""

            'Se cargan los articulos que tiene habilitado.
            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                .From(New TFrom("Articulo", "A", True))
                .From(New TFrom("Articulo_x_Sucursal", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' For a code search the result of Determina_Equivalente is compared with
                ' Param.Articulo. If Param.Articulo is "X" and the call returns "Y", the query
                ' looks for exactly "Y". If the same code comes back, the original code is matched
                ' with Parecido instead. A TipoFiltro that is neither Codigo nor Nombre adds no
                ' article filter at all.
                If Param.TipoFiltro = TParam.Codigo Then 'Si es por codigo
                    'Revisamos si el articulo esta mapeado por algun equivalente
                    ArtEquivalente = Determina_Equivalente(Param.Empresa, Param.Articulo)
                    If ArtEquivalente <> Param.Articulo Then 'Se cambio por otro articulo equivalente
                        .Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(ArtEquivalente))
                    Else 'No hay articulo equivalente o la consulta no viene por articulo mapeado
                        .Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                    End If
                ElseIf Param.TipoFiltro = TParam.Nombre Then 'Si es por nombre
                    .Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If
                ' B is tied to A through these Where conditions, so only articles with a row for
                ' Param.Sucursal whose AxS_Activo_Venta is True are returned.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                .Where(New TField("B", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(True))
                .OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            End With
            If Query.Open() Then
                ' Zero rows still counts as success: _Eof becomes True and the method returns
                ' True.
                _Eof = Query.RowCount <= 0
                ' Clear runs before the new table is added. The other two methods in this class
                ' only add their table.
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' Errors are logged under the source "List" and not under this method's name.
                Metodos.Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches the company's articles by id or name and returns each article with the value it
    ''' stores for specification 1 of group 1.
    ''' </summary>
    Public Function Lista_Con_Especificacion_Uno(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pValor_Busqueda As String) As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            ' The branch is joined with Left and none of its columns are selected. Its conditions
            ' belong to the join, so an article with no active row for pSuc_Id is still returned.
            Dim JArticulo_Sucursal As New TJoin(TTipoJoin.Left, "Articulo_x_Sucursal", "F", True)
            With JArticulo_Sucursal
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("F", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
                .Where(New TField("F", "AxS_Activo"), OperadoresFiltros.Igual, New TValue(True))
            End With

            Dim JGrupo_Especifica As New TJoin(TTipoJoin.Inner, "Articulo_Especif_x_Grupo", "A", True)
            With JGrupo_Especifica
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                ' Group and specification are both fixed to 1, so only that pair is looked up.
                .Where(New TField("A", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(1))
                .Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TValue(1))
            End With

            Dim JEspecificaciones As New TJoin(TTipoJoin.Inner, "Articulo_Especif_Definicion", "B", True)
            With JEspecificaciones
                .Where(New TField("B", "Espec_Id"), OperadoresFiltros.Igual, New TField("A", "Espec_Id"))
            End With

            ' This inner join matches C by the article of E. An article without a row for this
            ' specification is dropped, and a missing value never reaches the IsNull below.
            Dim JArticulo_Espec As New TJoin(TTipoJoin.Inner, "Articulo_Especificacion", "C", True)
            With JArticulo_Espec
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
                .Where(New TField("C", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))
            End With

            ' D must also match the Espec_Custom_Id stored in C. Otherwise the article is excluded
            ' by this inner join.
            Dim JEspecificaciones_Custom As New TJoin(TTipoJoin.Inner, "Articulo_Espec_Custom", "D", True)
            With JEspecificaciones_Custom
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
                .Where(New TField("D", "Espec_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Id"))
                .Where(New TField("D", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("C", "Espec_Custom_Id"))
            End With

            With Query
                .Selected(New TField("E", "Articulo_Id", "Id"))
                .Selected(New TField("E", "Articulo_Codigo_Principal", "Principal"))
                .Selected(New TField("E", "Articulo_Nombre", "Nombre"))
                ' A null ArtEsp_Valor comes back as an empty string in column Valor.
                .Selected(New TIsNull(New TField("C", "ArtEsp_Valor"), New TValue(""), "Valor"))
                .Selected(New TField("E", "Grupo_Esp_ID", "GrupoEsp"))
                .From(New TFrom("Articulo_Info", "E", True))
                .From(JArticulo_Sucursal)
                .From(JGrupo_Especifica)
                .From(JEspecificaciones)
                .From(JArticulo_Espec)
                .From(JEspecificaciones_Custom)
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                ' The same search text is tested against the id and against the name through
                ' WhereOR, so a match on either one can return the article.
                .WhereOR(New TField("E", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(pValor_Busqueda))
                .WhereOR(New TField("E", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pValor_Busqueda))
                .OrdenBy("E", "Articulo_Nombre", TipoOrden.Ascendente)
            End With

            If Query.Open Then
                _Data.Tables.Add(Query.Data)
            Else
                ' A failed Open is turned into an exception, so logging and the False result come
                ' only from the Catch branch, which names this method as the source.
                Throw New Exception(Query.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Lista_Con_Especificacion_Uno")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region


End Class


#Region "Estructuras"
#End Region
