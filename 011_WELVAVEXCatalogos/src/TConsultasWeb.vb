' Adds lookups, lists and existence checks to the catalog classes, each built as a TQuery on the
' connection of the object's _Transaccion. The module ConsultaCatalogo holds the two shared
' helpers. Cargar runs a query and swaps its table into the object's _Data, logging and copying
' the error when the query fails. Valor reads one scalar for name-to-id lookups and existence
' checks. Most Boolean members leave their rows in _Data.Tables(0) for the caller to read, while
' list members turn rows into records or filter what the class's own Lista returns. Many members
' read their keys from _Cols, so the caller fills those fields first, and several overwrite _Cols,
' _Data or public properties as they go.
Imports System.Data
Imports WELVAVEX.MENSAJES.Metodos
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

' Members the façade (015 TCatalogo) calls on the catalog classes and that no file of the
' repository holds: lookups by name, lists for the web and inventory screens, checks before a delete.

Friend Module ConsultaCatalogo
    ' Opens the query and, when it answers, leaves its table as the only one of pData.
    Friend Function Cargar(ByVal pOwner As Object, ByVal pQuery As TQuery, ByVal pData As DataSet, ByRef pMsgError As String, ByVal pFuente As String) As Boolean
        ' Open both runs the query and reports success; pQuery.Data is only read after a True
        ' answer.
        If pQuery.Open Then
            ' Clearing first means callers can always read the result as Tables(0), whatever
            ' earlier calls left in the same DataSet.
            pData.Tables.Clear()
            pData.Tables.Add(pQuery.Data)
            ' The error text is reset on success, so a message from an earlier failed call does
            ' not survive into a later successful one.
            pMsgError = ""
            Return True
        End If
        ' On failure the tables of pData are left untouched, so they may still hold the rows of a
        ' previous call; callers must check the Boolean before reading Tables(0).
        Save_Msg(pOwner, pQuery.MSG_Error, pFuente)
        pMsgError = pQuery.MSG_Error
        Return False
    End Function

    ' The first column of the first row, or Nothing when the query returns no rows.
    Friend Function Valor(ByVal pQuery As TQuery) As Object
        ' AndAlso keeps RowCount from being read when Open fails. A failed query and an empty
        ' result both end as Nothing, so callers of Valor cannot tell an error from a missing row.
        If pQuery.Open AndAlso pQuery.RowCount > 0 Then Return pQuery.Data.Rows(0)(0)
        Return Nothing
    End Function
End Module

Partial Public Class TCategoriaArticulo
    ''' <summary>
    ''' _Cols.Emp_Id and _Cols.Nombre must be set first. The first matching Categoria_Id is written
    ''' into _Cols, and the full record is then reloaded by that key through ListKey, whose result
    ''' is returned; when no category has that name, _Cols.Categoria_Id is left as it was.
    ''' </summary>
    Public Function ListKeyByNombre() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Categoria_Id"))
        q.From(New TFrom("Categoria_Articulo", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
        Dim id = Valor(q)
        If id Is Nothing Then Return False
        _Cols.Categoria_Id = id
        Return ListKey()
    End Function
End Class

Partial Public Class TSubCategoriaArt
    ''' <summary>
    ''' Same name-to-id pattern as the category lookup, one level down: the name only matches within
    ''' the company and category already in _Cols, so the same subcategory name under two categories
    ''' resolves separately.
    ''' </summary>
    Public Function ListKeyByNombre() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "SubCategoria_Id"))
        q.From(New TFrom("SubCategoria_Articulo", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
        q.Where(New TField("A", "SubCategoria_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
        Dim id = Valor(q)
        If id Is Nothing Then Return False
        _Cols.SubCategoria_Id = id
        Return ListKey()
    End Function

    ' The subcategories whose names are in Param.Lista_String (one name an entry).
    Public Function Lista_X_Nombres(ByVal Param As ParamFilter) As List(Of TRegSubCategoriaArt)
        ' The names come from Param.Subcategorias split on commas, and each piece is used exactly
        ' as split, with no trimming; for "A,B" the lookups use "A" and then "B".
        Dim r As New List(Of TRegSubCategoriaArt)
        For Each nombre In Split(Param.Subcategorias, ",")
            _Cols.Emp_Id = Param.Empresa
            _Cols.Categoria_Id = Param.Categoria
            _Cols.Nombre = nombre
            ' r.Add stores a reference to _Cols itself, not a copy.
            If ListKeyByNombre() Then r.Add(_Cols)
            ' A fresh record is required here because the one just added is the same object;
            ' without it the next pass would overwrite the record already in r. After the loop
            ' _Cols is therefore always an empty record.
            _Cols = New TRegSubCategoriaArt
        Next
        Return r
    End Function
End Class

Partial Public Class TSubCategoriaArtNivel2
    ''' <summary>
    ''' Second-level lookup: the name must match under the company, category and first-level
    ''' subcategory already held in _Cols, and the found id is stored before ListKey reloads the
    ''' record.
    ''' </summary>
    Public Function ListKeyByNombre() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "SubCategoria2_Id"))
        q.From(New TFrom("SubCategoria2_Articulo", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
        q.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
        q.Where(New TField("A", "SubCategoria2_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
        Dim id = Valor(q)
        If id Is Nothing Then Return False
        _Cols.SubCategoria2_Id = id
        Return ListKey()
    End Function
End Class

Partial Public Class TSubCategoriaArtNivel3
    ''' <summary>
    ''' Third-level lookup: every parent key down to SubCategoria2_Id must already be in _Cols,
    ''' because each one is an equality filter and a missing parent matches no row.
    ''' </summary>
    Public Function ListKeyByNombre() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "SubCategoria3_Id"))
        q.From(New TFrom("SubCategoria3_Articulo", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
        q.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
        q.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))
        q.Where(New TField("A", "SubCategoria3_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
        Dim id = Valor(q)
        If id Is Nothing Then Return False
        _Cols.SubCategoria3_Id = id
        Return ListKey()
    End Function
End Class

Partial Public Class TSubCategoriaArtNivel4
    ''' <summary>
    ''' Fourth-level lookup, filtered by the whole chain of parent ids plus the name; as in the
    ''' other levels, False from the name search skips ListKey and leaves _Cols.SubCategoria4_Id
    ''' unchanged.
    ''' </summary>
    Public Function ListKeyByNombre() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "SubCategoria4_Id"))
        q.From(New TFrom("SubCategoria4_Articulo", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
        q.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
        q.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria2_Id))
        q.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria3_Id))
        q.Where(New TField("A", "SubCategoria4_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
        Dim id = Valor(q)
        If id Is Nothing Then Return False
        _Cols.SubCategoria4_Id = id
        Return ListKey()
    End Function
End Class

Partial Public Class TSucursal
    ''' <summary>
    ''' The company and chain come from _Cols, not from a parameter, so both must be set before the
    ''' call. The filtering is done in memory over the company's full Lista.
    ''' </summary>
    Public Function Lista_Todas_Activas_x_Cadena() As List(Of TRegSucursal)
        Return Lista(New ParamFilter With {.Empresa = _Cols.Emp_Id}).FindAll(Function(s) s.Activo AndAlso s.Cadena_Id = _Cols.Cadena_Id)
    End Function

    ' The user's branches as List_ALL gives them, CEDIs and the others together.
    Public Function List_ALL_Con_Cedis(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        ' Param is changed in place and ends with EsCedi = True, which the caller sees after
        ' return. The two calls split the branches into non-CEDI and CEDI lists.
        Param.EsCedi = False : Dim r = List_ALL(Param)
        Param.EsCedi = True : Dim c = List_ALL(Param)
        ' If either half fails the whole answer is Nothing, rather than a partial list.
        If r Is Nothing OrElse c Is Nothing Then Return Nothing
        ' Both halves are merged and sorted by name; for example "Norte" from the first list and
        ' "Central" from the second come back as Central, Norte.
        Return r.Concat(c).OrderBy(Function(s) s.Nombre).ToList
    End Function

    Public Function Lista_Sucursales_Cedis(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        ' Unlike List_ALL_Con_Cedis, this filters the rows of Lista in memory and keeps only those
        ' whose Cedi flag is set.
        Return Lista(Param).FindAll(Function(s) s.Cedi)
    End Function

    Public Function ListKey_Web(ByVal Param As ParamFilter) As TRegSucursal
        ' The key is copied from Param into _Cols because ListKey reads its key from there; on
        ' success the same _Cols object is returned, not a copy.
        _Cols.Emp_Id = Param.Empresa
        _Cols.Suc_Id = Param.Sucursal
        If ListKey() Then Return _Cols
        Return Nothing
    End Function

    Public Function Lista_Web(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        Return Lista(Param)
    End Function

    ' The branches of Lista assigned to user Param.Id in Seg_Sucursal_x_Usuario.
    Public Function ListaXUsuario_Entrada_Inv(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Suc_Id"))
        q.From(New TFrom("Seg_Sucursal_x_Usuario", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        q.Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
        ' This first query replaces _Data with the user's Suc_Id rows; on failure the method
        ' returns Nothing without calling Lista.
        If Not Cargar(Me, q, _Data, _MsgError, "ListaXUsuario_Entrada_Inv") Then Return Nothing
        ' Each Suc_Id is converted with CInt so it can be compared with the Integer-typed Suc_Id
        ' of the records.
        Dim ids = (From f As DataRow In _Data.Tables(0).Rows Select CInt(f("Suc_Id"))).ToList
        ' Only the company from Param is passed on to Lista, so every branch of the company is
        ' loaded and then cut down to the assigned ids; for ids {2, 5} only branches 2 and 5
        ' remain.
        Return Lista(New ParamFilter With {.Empresa = Param.Empresa}).FindAll(Function(s) ids.Contains(s.Suc_Id))
    End Function

    ' The company's branches with the levels 1 to 4 of their location.
    Public Function ObtenerSucursalesLocalizacion(ByVal pEmp_Id As Integer) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Suc_Id"))
        q.Selected(New TField("A", "Suc_Nombre"))
        q.Selected(New TField("A", "Nivel1_Id"))
        q.Selected(New TField("A", "Nivel2_Id"))
        q.Selected(New TField("A", "Nivel3_Id"))
        q.Selected(New TField("A", "Nivel4_Id"))
        q.From(New TFrom("Sucursal", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        q.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)
        ' The rows stay in _Data.Tables(0), ordered by Suc_Nombre, for the caller to read.
        Return Cargar(Me, q, _Data, _MsgError, "ObtenerSucursalesLocalizacion")
    End Function
End Class

Partial Public Class TEmpresa
    ' The companies with the location levels the role may see.
    Public Function Empresa_List_Localizacion_x_Rol(ByVal pRol_Id As Integer) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Emp_Id"))
        q.Selected(New TField("A", "Emp_Nombre"))
        q.From(New TFrom("Empresa", "A", True))
        q.OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
        ' The rows are left in _Data sorted by Emp_Nombre; only the id and name columns are
        ' loaded.
        Return Cargar(Me, q, _Data, _MsgError, "Empresa_List_Localizacion_x_Rol")
    End Function
End Class

Partial Public Class TCadena
    ''' <summary>
    ''' Emp_Id is selected next to each chain so the caller can tell which company a row belongs to;
    ''' rows come back in _Data sorted by Cadena_Nombre.
    ''' </summary>
    Public Function ObtenerCadenasLocalizacion_x_Rol(ByVal pRol_Id As Integer) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Emp_Id"))
        q.Selected(New TField("A", "Cadena_Id"))
        q.Selected(New TField("A", "Cadena_Nombre"))
        q.From(New TFrom("Cadena", "A", True))
        q.OrdenBy(New TField("A", "Cadena_Nombre"), TipoOrden.Ascendente)
        Return Cargar(Me, q, _Data, _MsgError, "ObtenerCadenasLocalizacion_x_Rol")
    End Function

    ' The chains whose cost centre is pCC_Id.
    Public Function Cadena_x_CC_Id(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Cadena_Id"))
        q.Selected(New TField("A", "Cadena_Nombre"))
        q.From(New TFrom("Cadena", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        q.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
        ' Both the company and the cost centre are equality filters, so the same pCC_Id in another
        ' company is not matched.
        Return Cargar(Me, q, _Data, _MsgError, "Cadena_x_CC_Id")
    End Function
End Class

Partial Public Class TArticuloXSucursal
    Public Function ListKey_AxS_Precios_Etiquetas() As Boolean
        ' Forwards to ListKey unchanged; the result is whatever ListKey leaves in _Cols.
        Return ListKey()
    End Function
End Class

Partial Public Class TArticuloXBodega
    ''' <summary>
    ''' Filled only by a successful Detalle_x_Lote; on failure it keeps whatever an earlier call
    ''' left.
    ''' </summary>
    Public Property ColxLote As TRegArticuloXBodegaXLote

    ''' <summary>
    ''' Emp_Id, Suc_Id, Bodega_Id and Articulo_Id must already be in _Cols; pLote_Numero narrows the
    ''' query to a single lot of that warehouse.
    ''' </summary>
    Public Function Detalle_x_Lote(ByVal pLote_Numero As String) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Lote_Numero"))
        q.Selected(New TField("A", "Lote_Fecha_Vencimiento"))
        q.Selected(New TField("A", "Lote_Existencia"))
        q.From(New TFrom("Articulo_x_Bodega_x_Lote", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
        q.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLote_Numero))
        ' A failed query and a lot with no row both give False; Rows.Count is only read after
        ' Cargar succeeds, thanks to OrElse.
        If Not Cargar(Me, q, _Data, _MsgError, "Detalle_x_Lote") OrElse _Data.Tables(0).Rows.Count = 0 Then Return False
        Dim fila = _Data.Tables(0).Rows(0)
        ' The keys are copied from _Cols and the parameter, and only the expiry date and stock are
        ' read from the first row returned.
        ColxLote = New TRegArticuloXBodegaXLote With {.Emp_Id = _Cols.Emp_Id, .Suc_Id = _Cols.Suc_Id, .Bodega_Id = _Cols.Bodega_Id,
            .Articulo_Id = _Cols.Articulo_Id, .Lote_Numero = pLote_Numero, .Fecha_Vencimiento = fila("Lote_Fecha_Vencimiento"), .Existencia = fila("Lote_Existencia")}
        Return True
    End Function

    ' The lots of pLotes that the article already has in some warehouse of the company.
    Public Function Filtrar_Lotes_Existentes(ByVal pLotes As String()) As List(Of String)
        Dim r As New List(Of String)
        ' One query runs per lot, filtered only by company, article and lot number, so a lot
        ' counts as existing in any branch or warehouse. With {"L1", "L2"} and only L1 stored, the
        ' result is {"L1"}. A lot given twice is checked and added twice.
        For Each lote In pLotes
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Selected(New TField("A", "Lote_Numero"))
            q.From(New TFrom("Articulo_x_Bodega_x_Lote", "A", True))
            q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            q.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(lote))
            If Valor(q) IsNot Nothing Then r.Add(lote)
        Next
        Return r
    End Function

    ' The articles placed in a position (Param.Id = Posicion_X_Id) of the warehouse.
    Public Function Lista_Articulo_En_Posicion(ByVal Param As ParamFilter) As Boolean
        ' Param.Id is matched against Posicion_X_Id; the two sibling methods differ only in the
        ' column passed on.
        Return ListaPosicion(Param, "Posicion_X_Id", "Lista_Articulo_En_Posicion")
    End Function

    Public Function Lista_Articulo_En_Posicion_OverFlow(ByVal Param As ParamFilter) As Boolean
        ' Same query, but Param.Id is matched against Posicion_OverFlow_Id instead of the X
        ' position.
        Return ListaPosicion(Param, "Posicion_OverFlow_Id", "Lista_Articulo_En_Posicion_OverFlow")
    End Function

    Public Function List_Posicion_Articulo_Filtro(ByVal Param As ParamFilter) As Boolean
        ' An empty column name drops the position filter, so this lists every article of the
        ' warehouse, optionally narrowed to Param.Articulo.
        Return ListaPosicion(Param, "", "List_Posicion_Articulo_Filtro")
    End Function

    ''' <summary>
    ''' Company, branch and warehouse are always filtered; pColumna, when not empty, is used as a
    ''' column name compared with Param.Id, and pFuente is the source name that Cargar logs on
    ''' failure.
    ''' </summary>
    Private Function ListaPosicion(ByVal Param As ParamFilter, ByVal pColumna As String, ByVal pFuente As String) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Articulo_Id"))
        q.Selected(New TField("A", "Posicion_X_Id"))
        q.Selected(New TField("A", "Posicion_Y_Id"))
        q.Selected(New TField("A", "Posicion_Z_Id"))
        q.From(New TFrom("Articulo_x_Bodega", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
        q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
        If pColumna <> "" Then q.Where(New TField("A", pColumna), OperadoresFiltros.Igual, New TValue(Param.Id))
        ' The article filter is added only when Param.Articulo holds text, so an empty or Nothing
        ' article means all articles.
        If Not String.IsNullOrEmpty(Param.Articulo) Then q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
        Return Cargar(Me, q, _Data, _MsgError, pFuente)
    End Function
End Class

Partial Public Class TArticuloXProveedor
    Public Function AsociarProveedorArticulo(ByVal pAsociar_Agencias As Boolean) As Boolean
        ' Convenience overload that passes an empty agency list to the two-argument overload.
        Return AsociarProveedorArticulo(pAsociar_Agencias, New List(Of TRegProveedorAgencia))
    End Function

    ' The supplier price of the article for the client's branch.
    Public Function Obtener_Precio_Construred(ByVal pCliente_Id As Integer, ByVal pSucBase_Id As Integer, ByVal pSucCliente_Id As Integer) As Boolean
        ' The query filters only by the company and article in _Cols, so _Data receives one row
        ' per supplier of the article, with AXP_Costo exposed under the column name Precio.
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Prov_Id"))
        q.Selected(New TField("A", "Articulo_Id"))
        q.Selected(New TField("A", "AXP_Costo", "Precio"))
        q.From(New TFrom("Articulo_x_Proveedor", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
        Return Cargar(Me, q, _Data, _MsgError, "Obtener_Precio_Construred")
    End Function

    ''' <summary>
    ''' True when any article of the supplier in _Cols.Prov_Id already uses the part code
    ''' _Cols.Parte, including the current article itself if it is already stored.
    ''' </summary>
    Public Function Existe_Cod_Parte_Proveedor() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Articulo_Id"))
        q.From(New TFrom("Articulo_x_Proveedor", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
        q.Where(New TField("A", "AXP_Parte"), OperadoresFiltros.Igual, New TValue(_Cols.Parte))
        Return Valor(q) IsNot Nothing
    End Function
End Class

Partial Public Class TArticuloSugerido
    Public Function ActualizarSugerencia(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pMensaje As String) As Boolean
        ' Packs the three values into a ParamFilter for the overload that takes one.
        Return ActualizarSugerencia(New ParamFilter With {.Empresa = pEmp_Id, .Articulo = pArticulo_Id, .Mensaje = pMensaje})
    End Function
End Class

Partial Public Class TCampoCustom
    Public Function ActualizarCamposCustom(ByVal pModulo_Id As Integer, ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As Boolean
        ' Forwards the role and user to the two-argument overload.
        Return ActualizarCamposCustom(pRolId, pUsuarioId)
    End Function

    Public Function LimpiarCampoCustom(ByVal pModulo_Id As Integer) As Boolean
        ' Forwards to the parameterless overload.
        Return LimpiarCampoCustom()
    End Function
End Class

Partial Public Class TListaPrecios
    Public Function InsertarArticulosAsociados(ByVal pTipoCarga As Integer) As Boolean
        ' Forwards to the parameterless overload.
        Return InsertarArticulosAsociados()
    End Function
End Class

Partial Public Class TInvPosicionX
    ''' <summary>
    ''' True means at least one Y position still hangs from the X position in _Cols under the same
    ''' company, branch and warehouse. Valor also gives False when the query itself fails.
    ''' </summary>
    Public Function Hay_Posiciones_Y_Relacionadas() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Posicion_Y_Id"))
        q.From(New TFrom("Inv_Posicion_Y", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        q.Where(New TField("A", "Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Posicion_X_Id))
        Return Valor(q) IsNot Nothing
    End Function
End Class

Partial Public Class TInvPosicionY
    ''' <summary>
    ''' Same check one level down: True when any Z position still refers to the X and Y positions in
    ''' _Cols.
    ''' </summary>
    Public Function Hay_Posiciones_Z_Relacionadas() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Posicion_Z_Id"))
        q.From(New TFrom("Inv_Posicion_Z", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        q.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        q.Where(New TField("A", "Posicion_X_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Posicion_X_Id))
        q.Where(New TField("A", "Posicion_Y_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Posicion_Y_Id))
        Return Valor(q) IsNot Nothing
    End Function
End Class

Partial Public Class TBodega
    ''' <summary>
    ''' Returns an empty list, never Nothing, when List fails, so callers cannot tell a failure from
    ''' a warehouse-less branch; the reason is left in _MsgError only if List sets it.
    ''' </summary>
    Public Function ListarBodegas_Web(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As List(Of TRegBodega)
        Dim r As New List(Of TRegBodega)
        If List(New ParamFilter With {.Empresa = pEmp_Id, .Sucursal = pSuc_Id}) Then
            For Each fila As DataRow In _Data.Tables(0).Rows
                ' The company and branch are copied from the parameters, and only Bodega_Id and
                ' Nombre are read from each row of the table List leaves in _Data.
                r.Add(New TRegBodega With {.Emp_Id = pEmp_Id, .Suc_Id = pSuc_Id, .Bodega_Id = fila("Bodega_Id"), .Nombre = fila("Nombre").ToString})
            Next
        End If
        Return r
    End Function
End Class

Partial Public Class TTarjeta
    ' ListaTarjetaActivaxAutorizador's cards as records.
    Public Function ListaTarjetaActivaxAutorizadorLista(ByVal Param As ParamFilter) As List(Of TRegTarjeta)
        ' Nothing marks a failed query, while an empty list means no cards.
        If Not ListaTarjetaActivaxAutorizador(Param) Then Return Nothing
        ' Activa is copied from Param.Activo for every card, not read from the row; Tarjeta_Id
        ' comes from the column Id.
        Return (From f As DataRow In _Data.Tables(0).Rows
                Select New TRegTarjeta With {.Emp_Id = Param.Empresa, .Tarjeta_Id = f("Id"), .Nombre = f("Nombre").ToString, .Activa = Param.Activo}).ToList
    End Function
End Class

Partial Public Class TLDControlDBLocal
    ' The local databases with their server, as the offline check reads them.
    Public Function Obtener_Server_Online() As DataSet
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "*"))
        q.From(New TFrom("LDControlDBLocal", "A", True))
        ' The returned DataSet is _Data itself, so a later query on this object clears and refills
        ' the same instance the caller holds.
        If Cargar(Me, q, _Data, _MsgError, "Obtener_Server_Online") Then Return _Data
        Return Nothing
    End Function
End Class

Partial Public Class TEmpleado
    ''' <summary>
    ''' Deletes every fingerprint row of _Cols.Empleado_Id in a single statement; on failure the
    ''' delete's error text is copied to _MsgError.
    ''' </summary>
    Public Function Elimina_Empleado_Huellas() As Boolean
        Dim d As New TDelete(_Transaccion.Conexion)
        d.Table = "Empleado_Huella"
        d.Where(New TField("Empleado_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Empleado_Id))
        If d.Execute Then Return True
        _MsgError = d.MSG_Error
        Return False
    End Function
End Class

Partial Public Class TArticulo
    ''' <summary>
    ''' Filled by Existencias_x_Bodega, one entry per warehouse row.
    ''' </summary>
    Public Property Existencia_Bodegas As List(Of TRegArtxBodegaExistencia)

    ' The stock of the article (or of its child code) in each warehouse of the company.
    Public Function Existencias_x_Bodega() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Suc_Id"))
        q.Selected(New TField("A", "Bodega_Id"))
        q.Selected(New TField("A", "Articulo_Id"))
        q.Selected(New TField("A", "AXB_Existencia", "Existencia"))
        q.From(New TFrom("Articulo_x_Bodega", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ' When _Cols.Codigo_Hijo is Nothing or empty the parent Articulo_Id is used; for example
        ' Codigo_Hijo "" with Articulo_Id "100" queries article "100".
        q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(If(String.IsNullOrEmpty(_Cols.Codigo_Hijo), _Cols.Articulo_Id, _Cols.Codigo_Hijo)))
        ' On failure the method returns before Existencia_Bodegas is replaced, so the property
        ' keeps the list of any earlier call.
        If Not Cargar(Me, q, _Data, _MsgError, "Existencias_x_Bodega") Then Return False
        Existencia_Bodegas = New List(Of TRegArtxBodegaExistencia)
        For Each fila As DataRow In _Data.Tables(0).Rows
            ' Branch, warehouse and article ids are stored as strings, and Existencia is taken
            ' from the AXB_Existencia column under its alias.
            Existencia_Bodegas.Add(New TRegArtxBodegaExistencia With {.Sucursal = fila("Suc_Id").ToString, .Bodega = fila("Bodega_Id").ToString,
                .Articulo_Id = fila("Articulo_Id").ToString, .Existencia = fila("Existencia")})
        Next
        Return True
    End Function

    Public Function Lista_Inventario(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        ' Overwrites the company and article in _Cols, so the record loaded before the call loses
        ' those keys.
        _Cols.Emp_Id = pEmp_Id
        _Cols.Articulo_Id = pArticulo_Id
        Return Existencias_x_Bodega()
    End Function

    Public Function Lista_Articulo_Lote_Activo() As Boolean
        ' False covers both a missing article and an article that does not use lots; ListKey runs
        ' first so the flag is read from the freshly loaded record.
        Return ListKey() AndAlso _Cols.Articulo_Aplica_Lote
    End Function

    Public Function EsSuelto() As Boolean
        ' Only the exact value "S" counts; ListKey must succeed first, so a missing article also
        ' gives False.
        Return ListKey() AndAlso _Cols.Es_Suelto = "S"
    End Function

    ' The ids of pArticulos_Ids (comma separated) that the company has no article for.
    Public Function Validar_Articulo_NoExiste(ByVal pArticulos_Ids As String) As List(Of TRegArticulo)
        Dim r As New List(Of TRegArticulo)
        ' The company is saved first and set again on every pass, so each lookup uses the company
        ' that was in _Cols before the call, whatever ListKey leaves behind.
        Dim emp = _Cols.Emp_Id
        For Each id In Split(pArticulos_Ids, ",")
            _Cols.Emp_Id = emp
            ' Each id is trimmed, so "1, 2" looks up "1" and "2"; after the loop _Cols holds the
            ' last id tried.
            _Cols.Articulo_Id = id.Trim
            ' Only ids that ListKey cannot load are returned; with "1, 2" and only article 1
            ' stored, the result is one record with Articulo_Id "2".
            If Not ListKey() Then r.Add(New TRegArticulo With {.Emp_Id = emp, .Articulo_Id = id.Trim})
        Next
        Return r
    End Function

    Public Function Obtener_Serie_Datamatrix(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String, ByVal pLote As String) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        ' All columns are loaded, and no branch or warehouse filter is applied, so _Data gets one
        ' row for each warehouse that holds the lot.
        q.Selected(New TField("A", "*"))
        q.From(New TFrom("Articulo_x_Bodega_x_Lote", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
        q.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLote))
        Return Cargar(Me, q, _Data, _MsgError, "Obtener_Serie_Datamatrix")
    End Function

    ' The articles sold in e-commerce, to be taken out of it.
    Public Function Articulo_ListaEcommerceDesasociar(ByVal pEmp_Id As Integer) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Articulo_Id"))
        q.Selected(New TField("A", "Articulo_Nombre"))
        q.From(New TFrom("Articulo", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        q.Where(New TField("A", "Articulo_Venta_Ecommerce"), OperadoresFiltros.Igual, New TValue(1))
        ' Only articles whose e-commerce flag equals 1 are listed, as candidates for
        ' Articulo_EcommerceDesasociar.
        Return Cargar(Me, q, _Data, _MsgError, "Articulo_ListaEcommerceDesasociar")
    End Function

    Public Function Articulo_EcommerceDesasociar(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As Boolean
        Dim u As New TUpdate(_Transaccion.Conexion)
        u.Table = "Articulo"
        ' Setting the flag to 0 takes the article out of the list that
        ' Articulo_ListaEcommerceDesasociar returns.
        u.SetValue("Articulo_Venta_Ecommerce", New TValue(0))
        u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        u.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))
        If u.Execute Then Return True
        _MsgError = u.MSG_Error
        Return False
    End Function

    Public Function Lista_Articulo_Web(ByVal Param As ParamFilter) As List(Of TRegBitacoraImpresionMovil)
        Dim r As New List(Of TRegBitacoraImpresionMovil)
        ' Each record of Lista is reduced to company, id and name; the target type is
        ' TRegBitacoraImpresionMovil.
        For Each a In Lista(Param)
            r.Add(New TRegBitacoraImpresionMovil With {.Emp_Id = a.Emp_Id, .Articulo_Id = a.Articulo_Id, .Articulo_Nombre = a.Nombre})
        Next
        Return r
    End Function
End Class

Partial Public Class TCliente
    ''' <summary>
    ''' Set by Asignar to the first member found by a search.
    ''' </summary>
    Public Property RegSocio As New TRegSocioLealtad
    ''' <summary>
    ''' Rebuilt by every BuscarSocios call, empty after a failed query.
    ''' </summary>
    Public Property LstSocios As New List(Of TRegSocioLealtad)

    Public Function Consulta_Socio_Lealtad_Id(ByVal pSocio_Id As Long) As Boolean
        ' AndAlso runs these in order: Asignar is only reached when the list holds at least one
        ' member, which keeps LstSocios(0) from failing on an empty result.
        Return BuscarSocios(pSocio_Id, "", "", "", "") AndAlso LstSocios.Count > 0 AndAlso Asignar()
    End Function

    Public Function Consulta_Socio_Lealtad(ByVal pTelefono As String, ByVal pCorreo As String, ByVal pTarjeta As String, ByVal pIdentificacion As String) As Boolean
        ' An id of 0 drops the id filter, and each empty string drops its own filter; with every
        ' criterion empty no Where is added and RegSocio becomes the first row returned.
        Return BuscarSocios(0, pTelefono, pCorreo, pTarjeta, pIdentificacion) AndAlso LstSocios.Count > 0 AndAlso Asignar()
    End Function

    Public Function Listar_Socios_Lealtad(ByVal pTelefono As String, ByVal pCorreo As String, ByVal pIdentificacion As String) As Boolean
        ' Fills LstSocios only; RegSocio is left unchanged, and the card is never a criterion
        ' here.
        Return BuscarSocios(0, pTelefono, pCorreo, "", pIdentificacion)
    End Function

    ' Links the customer to the loyalty member pSocio_Id.
    Public Function Actualiza_Socio_Lealtad(ByVal pSocio_Id As Long) As Boolean
        Dim u As New TUpdate(_Transaccion.Conexion)
        u.Table = "Cliente"
        ' Only Socio_Id changes; the row is found by the Emp_Id and Cliente_Id already in _Cols.
        u.SetValue("Socio_Id", New TValue(pSocio_Id))
        u.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        u.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
        If u.Execute Then Return True
        _MsgError = u.MSG_Error
        Return False
    End Function

    Private Function Asignar() As Boolean
        ' Always returns True; it is a function so it can sit at the end of an AndAlso chain.
        RegSocio = LstSocios(0)
        Return True
    End Function

    Private Function BuscarSocios(ByVal pId As Long, ByVal pTelefono As String, ByVal pCorreo As String, ByVal pTarjeta As String, ByVal pIdentificacion As String) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Socio_Id"))
        q.Selected(New TField("A", "Socio_Nombre"))
        q.Selected(New TField("A", "Socio_Telefono"))
        q.Selected(New TField("A", "Socio_Correo"))
        q.From(New TFrom("Socio", "A", True))
        ' Each criterion adds one Where only when given: a nonzero id or a non-empty string.
        If pId <> 0 Then q.Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pId))
        If Not String.IsNullOrEmpty(pTelefono) Then q.Where(New TField("A", "Socio_Telefono"), OperadoresFiltros.Igual, New TValue(pTelefono))
        If Not String.IsNullOrEmpty(pCorreo) Then q.Where(New TField("A", "Socio_Correo"), OperadoresFiltros.Igual, New TValue(pCorreo))
        If Not String.IsNullOrEmpty(pTarjeta) Then q.Where(New TField("A", "Socio_Tarjeta"), OperadoresFiltros.Igual, New TValue(pTarjeta))
        If Not String.IsNullOrEmpty(pIdentificacion) Then q.Where(New TField("A", "Socio_Identificacion"), OperadoresFiltros.Igual, New TValue(pIdentificacion))
        ' Reset before the query runs, so a failed search leaves an empty list rather than the
        ' previous results.
        LstSocios = New List(Of TRegSocioLealtad)
        If Not Cargar(Me, q, _Data, _MsgError, "BuscarSocios") Then Return False
        For Each fila As DataRow In _Data.Tables(0).Rows
            ' Socio_Id is assigned as it comes from the row, and the text columns go through
            ' ToString.
            LstSocios.Add(New TRegSocioLealtad With {.Id = fila("Socio_Id"), .Nombre = fila("Socio_Nombre").ToString,
                .Telefono = fila("Socio_Telefono").ToString, .Correo = fila("Socio_Correo").ToString})
        Next
        Return True
    End Function
End Class

Partial Public Class TImpuesto
    Public Function Lista_SoloVenta(ByVal Param As ParamFilter) As List(Of TRegImpuesto)
        ' In-memory filter over Lista that keeps only taxes with Aplica_Venta set; ListSoloVenta
        ' does the same in the query and leaves rows in _Data.
        Return Lista(Param).FindAll(Function(i) i.Aplica_Venta)
    End Function

    Public Function ListSoloVenta(ByVal Param As ParamFilter) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Impuesto_Id"))
        q.Selected(New TField("A", "Impuesto_Nombre"))
        q.From(New TFrom("Impuesto", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        ' The sales-only filter is applied in the query, comparing Impuesto_Aplica_Venta with 1.
        q.Where(New TField("A", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))
        Return Cargar(Me, q, _Data, _MsgError, "ListSoloVenta")
    End Function

    Public Function ObtenerListaImpuestosXServicio(ByVal Param As ParamFilter) As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Impuesto_Id"))
        q.Selected(New TField("A", "Servicio_Id"))
        q.From(New TFrom("PV_Servicio_Impuesto", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
        ' Rows pair the service in Param.Servicio with each of its taxes and stay in _Data.
        q.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(Param.Servicio))
        Return Cargar(Me, q, _Data, _MsgError, "ObtenerListaImpuestosXServicio")
    End Function

    ' True when another tax of the company has the same name; Col.Impuesto_Id is then that tax.
    Public Function VerificaExiste() As Boolean
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Impuesto_Id"))
        q.From(New TFrom("Impuesto", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Impuesto_Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))
        ' The Diferente filter skips the tax's own row, so renaming a tax to its current name does
        ' not report a clash.
        q.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Impuesto_Id))
        Dim id = Valor(q)
        If id Is Nothing Then Return False
        ' The caller's own id is overwritten; for example tax 5 named "IVA" with another tax 7
        ' also named "IVA" returns True and leaves Impuesto_Id as 7.
        _Cols.Impuesto_Id = id
        Return True
    End Function
End Class

Partial Public Class TServicio
    Public Function Lista_Express(ByVal Param As ParamFilter) As Boolean
        ' Forwards to List unchanged; the rows land wherever List puts them.
        Return List(Param)
    End Function

    Public Function Lista_Servicio_Impuesto() As List(Of TRegServicioImpuesto)
        Dim r As New List(Of TRegServicioImpuesto)
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "Impuesto_Id"))
        q.From(New TFrom("PV_Servicio_Impuesto", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
        ' On failure the list comes back empty, the same as for a service without taxes; _MsgError
        ' tells the two cases apart.
        If Cargar(Me, q, _Data, _MsgError, "Lista_Servicio_Impuesto") Then
            For Each fila As DataRow In _Data.Tables(0).Rows
                r.Add(New TRegServicioImpuesto With {.Emp_Id = _Cols.Emp_Id, .Servicio_Id = _Cols.Servicio_Id, .Impuesto_Id = fila("Impuesto_Id")})
            Next
        End If
        Return r
    End Function
End Class

Partial Public Class TPromocionCupon
    ' The articles of the coupon as they stand after the association.
    Public Function Articulos_Ya_Asociados() As DataSet
        Dim q As New TQuery(_Transaccion.Conexion)
        q.Selected(New TField("A", "*"))
        q.From(New TFrom("Promocion_Cupon_Articulo", "A", True))
        q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        q.Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Promocion_Cupon_Id))
        ' The result of Cargar is not checked: on failure the returned DataSet keeps whatever
        ' tables it held before, and _MsgError holds the reason.
        Cargar(Me, q, _Data, _MsgError, "Articulos_Ya_Asociados")
        Return _Data
    End Function
End Class

Partial Public Class TPVAlertaArticulo
    Public Function ListaArticulos(ByVal Param As ParamFilter) As List(Of TRegPVAlertaArticulo)
        ' Returns Lista() as it stands; Param plays no part in the result.
        Return Lista()
    End Function
End Class

Partial Public Class TProveedor
    ' Inserts the supplier; with pAsociarAgencia also its agency (the supplier's own data), and with
    ' pAsociarAgenciaSucursal that agency for every branch of the company.
    Public Function Insert_Con_Agencia_Prov_Suc(ByVal pAsociarAgencia As Boolean, ByVal pAsociarAgenciaSucursal As Boolean) As Boolean
        ' The supplier is inserted first because the agency and branch rows read _Cols.Prov_Id
        ' after that insert.
        If Not Insert() Then Return False
        If Not pAsociarAgencia Then Return True
        Dim ag As New TProveedorAgencia(_Transaccion.Conexion)
        ' The agency copies the supplier's own name, id number, address and contact data.
        ag.Col = New TRegProveedorAgencia With {.Emp_Id = _Cols.Emp_Id, .Prov_Id = _Cols.Prov_Id, .Nombre = _Cols.Nombre, .Cedula = _Cols.Cedula,
            .Direccion = _Cols.Direccion, .Email = _Cols.Email, .Fax = _Cols.Fax, .Telefono = _Cols.Telefono}
        ' On a single-line If both statements after Then run only when the insert fails, so the
        ' agency error is kept and the method stops.
        If Not ag.Insert() Then _MsgError = ag.MSG_Error : Return False
        If Not pAsociarAgenciaSucursal Then Return True
        ' Every branch returned by Lista for the company gets a link, with no active or CEDI
        ' filter; three branches mean three inserts. Agencia_Id is read from ag.Col after the
        ' agency insert.
        For Each suc In New TSucursal(_Transaccion.Conexion).Lista(New ParamFilter With {.Empresa = _Cols.Emp_Id})
            Dim axs As New TProveedorAgenciaXSucursal(_Transaccion.Conexion)
            axs.Col = New TRegProveedorAgenciaXSucursal With {.Emp_Id = _Cols.Emp_Id, .Suc_Id = suc.Suc_Id, .Prov_Id = _Cols.Prov_Id, .Agencia_Id = ag.Col.Agencia_Id}
            ' The first failed link stops the loop; rows already inserted before it are not
            ' removed here.
            If Not axs.Insert() Then _MsgError = axs.MSG_Error : Return False
        Next
        Return True
    End Function
End Class

Partial Public Class TFichaArticulo
    Public Function Insert_Inv_Web() As Boolean
        ' Forwards to Insert unchanged.
        Return Insert()
    End Function
End Class
