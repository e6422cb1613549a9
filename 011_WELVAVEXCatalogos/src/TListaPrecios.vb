' Keeps price lists across three tables: one header row per list in PV_Lista_Precios_Encabezado,
' its items in PV_Lista_Precios_Detalle and its customers in PV_Lista_Precios_Clientes. Each
' method builds its SQL with the TInsert, TUpdate, TQuery and TDelete builders on the inherited
' _Transaccion connection. The company and list keys come from the _Cols record, which callers set
' or Record_Load fills. Query results go into _Data, and later calls read _Data.Tables(0), so the
' order of calls matters. Items and customers are mostly retired through a state flag rather than
' deleted. Failures are logged with Save_Msg, copied to _MsgError, and reported as False, 0 or
' Nothing rather than thrown.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TListaPrecios
    Inherits TManagerTable
    ''' <summary>
    ''' The current list header. Its Emp_Id and ListaP_Id are the key for Modify, Remove, ListKey
    ''' and every detail and customer method, so they must be set before those calls.
    ''' </summary>
    Dim _Cols As New TRegListaPrecios

    ''' <summary>
    ''' _Transaccion is not declared here, so it comes from TManagerTable; every statement in this
    ''' class runs on its Conexion.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Callers write the header fields here before Insert or Modify, and read them back after
    ''' ListKey.
    ''' </summary>
    Public Property Col() As TRegListaPrecios
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegListaPrecios)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the new key from GetNext_Identity and then inserts one header row built from _Cols.
    ''' Returns False on any failure, with the message in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The new id is stored in _Cols before the insert, so after a successful call the
            ' caller's record already carries the key that later detail and customer calls need.
            ' If GetNext_Identity throws, the catch below returns False and ListaP_Id keeps its
            ' old value.
            _Cols.ListaP_Id = GetNext_Identity()

            Dim TInsert As New TInsert(_Transaccion.Conexion)
            TInsert.Table = "PV_Lista_Precios_Encabezado"

            TInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            TInsert.Into("ListaP_Id", New TValue(_Cols.ListaP_Id))
            TInsert.Into("ListaP_Nombre", New TValue(_Cols.Nombre))
            TInsert.Into("ListaP_Desde", New TValue(_Cols.Desde))
            TInsert.Into("ListaP_Hasta", New TValue(_Cols.Hasta))
            TInsert.Into("ListaP_Activa", New TValue(_Cols.Activa))
            ' The update timestamp is taken from the client clock with Now, not supplied by the
            ' caller.
            TInsert.Into("ListaP_Fec_Actualizacion", New TValue(Now))

            If TInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, TInsert.MSG_Error)
                _MsgError = TInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the name, the validity range and the active flag of the header whose Emp_Id and
    ''' ListaP_Id match _Cols. The key columns themselves are never changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Update As New TUpdate(_Transaccion.Conexion)
            Update.Table = "PV_Lista_Precios_Encabezado"

            Update.SetValue("ListaP_Nombre", New TValue(_Cols.Nombre))
            Update.SetValue("ListaP_Desde", New TValue(_Cols.Desde))
            Update.SetValue("ListaP_Hasta", New TValue(_Cols.Hasta))
            Update.SetValue("ListaP_Activa", New TValue(_Cols.Activa))
            ' Both key columns are in the filter, so only one list of one company is touched.
            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))

            If Update.Execute() Then
                Return True
            Else
                Save_Msg(Me, Update.MSG_Error, "Modify")
                _MsgError = Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Retires a list by setting ListaP_Activa to False instead of deleting the row. Its detail and
    ''' customer rows are left as they are; Remove_Lista_Detalle is the separate step that marks the
    ''' items.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)
            ' Consultar_Precio_Articulo_En_Detalle only reads lists with ListaP_Activa True, so
            ' after this call the list no longer prices anything there.
            Update.SetValue("ListaP_Activa", New TValue(False))
            Update.SetValue("ListaP_Fec_Actualizacion", New TValue(Now))
            Update.Table = "PV_Lista_Precios_Encabezado"

            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))

            If Update.Execute Then
                Return True
            End If

            Save_Msg(Me, Update.MSG_Error, "Remove")
            _MsgError = Update.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single header named by _Cols.Emp_Id and _Cols.ListaP_Id into _Data and into _Cols.
    ''' It returns True only when a row was found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "ListaP_Id"))
            Query.Selected(New TField("A", "ListaP_Nombre"))
            Query.Selected(New TField("A", "ListaP_Desde"))
            Query.Selected(New TField("A", "ListaP_Hasta"))
            Query.Selected(New TField("A", "ListaP_Activa"))

            Query.From(New TFrom("PV_Lista_Precios_Encabezado", "A"))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))

            ' A query that opens but returns nothing is not a failure of the query. It still
            ' returns False, sets _Eof and leaves the message "No hay datos".
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so this relies on Clear() leaving no
                    ' earlier table ahead of the one added next.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' On no match, _Cols is reset, and the keys the caller put in it are lost as
                    ' well.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with a display grid of the company's lists (Id, Nombre, Desde, Hasta, Activa),
    ''' sorted by name. Unlike ListKey, it returns True even when no row matches; only _Eof shows
    ''' that the result is empty.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' The CASE outputs "NO" when ListaP_Activa is False and "SI" in every other case, in a
            ' column named Activa.
            Dim Case1 As New TCase(New TField("A", "ListaP_Activa"), New TValue("SI"), "Activa")
            Case1.AddWhen(New TValue(False), New TValue("NO"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "ListaP_Id", "Id"))
            Query.Selected(New TField("A", "ListaP_Nombre", "Nombre"))
            Query.Selected(New TDateTOString(New TField("A", "ListaP_Desde"), FormatoFechas.ddmmyyyy, "Desde"))
            Query.Selected(New TDateTOString(New TField("A", "ListaP_Hasta"), FormatoFechas.ddmmyyyy, "Hasta"))
            Query.Selected(Case1)

            Query.From(New TFrom("PV_Lista_Precios_Encabezado", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' TipoFiltro picks the extra filter. param_Codigo matches one id exactly, and
            ' param_nombre runs a Parecido match on the name. Any other value leaves only the
            ' company filter, which lists every list of Param.Empresa.
            If Param.TipoFiltro = TParam.param_Codigo Then
                Query.Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.param_nombre Then
                Query.Where(New TField("A", "ListaP_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Query.OrdenBy("A", "ListaP_Nombre")

            If Query.Open Then
                ' _Eof is True for zero rows, but the method still succeeds.
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' _Cols is reset because the grid holds many lists and none of them is current.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same filters as List, but returns typed records with raw column values instead of a
    ''' formatted grid. The result is an empty list when nothing matches and Nothing on any error.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegListaPrecios)
        Try
            Dim listado As New List(Of TRegListaPrecios)
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "ListaP_Id", "Id"))
            Query.Selected(New TField("A", "ListaP_Nombre", "Nombre"))
            Query.Selected(New TField("A", "ListaP_Desde", "Desde"))
            Query.Selected(New TField("A", "ListaP_Hasta", "Hasta"))
            Query.Selected(New TField("A", "ListaP_Activa", "Activa"))
            Query.From(New TFrom("PV_Lista_Precios_Encabezado", "A", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.param_Codigo Then
                Query.Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.param_nombre Then
                Query.Where(New TField("A", "ListaP_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Query.OrdenBy("A", "ListaP_Nombre")

            If Query.Open Then
                ' Each row becomes a TRegListaPrecios by implicit conversion from the Object
                ' columns. Emp_Id is not set on these records, and a DBNull in any of the five
                ' columns throws, which makes the whole call return Nothing.
                listado = (From data As Object In CType(Query.Data, DataTable).Rows
                                Select New TRegListaPrecios With {.Activa = data("Activa"),
                                                                   .Desde = data("Desde"),
                                                                   .Hasta = data("Hasta"),
                                                                   .ListaP_Id = data("Id"),
                                                                   .Nombre = data("Nombre")}).ToList()
            Else
                ' A failed Open is turned into an exception so that it reaches the one error path
                ' below.
                Throw New Exception(Query.MSG_Error)
            End If
            Return listado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies every detail row of list pListaOrigen into the current list of the same company in a
    ''' single INSERT ... SELECT. Detalle_Fec_Actualizacion is not copied. Rows already present
    ''' under the target key are not checked here.
    ''' </summary>
    Public Function Copiar_Detalle(ByVal pListaOrigen As Integer) As Boolean
        Try
            Dim Insert As New TInsert(_Transaccion.Conexion)
            Insert.Table = "PV_Lista_Precios_Detalle"

            Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Insert.Into("ListaP_Id", New TValue(_Cols.ListaP_Id))
            ' A TField with no alias takes the value of that column from each source row of the
            ' SELECT; only Emp_Id and ListaP_Id are replaced by constants from _Cols.
            Insert.Into("Articulo_Id", New TField("Articulo_Id"))
            Insert.Into("Detalle_Codigo_EAN", New TField("Detalle_Codigo_EAN"))
            Insert.Into("Detalle_Desc_Alterna", New TField("Detalle_Desc_Alterna"))
            Insert.Into("Detalle_Precio", New TField("Detalle_Precio"))
            Insert.Into("Detalle_Estado", New TField("Detalle_Estado"))
            Insert.Into("Detalle_Precio_Final", New TField("Detalle_Precio_Final"))

            ' The source is the detail table itself, filtered to the source list, so inactive
            ' items with Detalle_Estado "I" are copied too.
            Insert.From(New TFrom("PV_Lista_Precios_Detalle", True))
            Insert.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Insert.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(pListaOrigen))

            If Insert.Execute Then
                Return True
            Else
                Save_Msg(Me, Insert.MSG_Error, "Copiar_Detalle")
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Adds the items held in _Data.Tables(0) to the current list inside one transaction. Each row
    ''' must have the columns Id and Precio. Items new to the list are inserted with a net and a
    ''' final price. Items already in the list, in any state, are set back to "A" without changing
    ''' their prices. The first failure rolls back the whole batch.
    ''' </summary>
    Public Function InsertarArticulosAsociados() As Boolean
        Dim Insert As TInsert, impuesto As TImpuesto

        Try
            ' Every insert, update and YaFueAgregado check below runs on this transaction, so
            ' Commit or RollBack covers all rows together.
            _Transaccion.BeginTransaction()
            Insert = New TInsert(_Transaccion.Conexion)
            impuesto = New TImpuesto(_Transaccion.Conexion)

            ' The source is whatever table sits first in _Data, so the caller must load the
            ' selected items there before this call.
            For Each row As DataRow In _Data.Tables(0).Rows
                ' A failed check in YaFueAgregado throws, so the batch is rolled back.
                If Not YaFueAgregado(_Cols.Emp_Id, _Cols.ListaP_Id, row("Id")) Then
                    ' One TInsert is reused for all rows, so it is cleared before each new row is
                    ' described.
                    Insert.Clear()
                    Insert.Table = "PV_Lista_Precios_Detalle"
                    Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    Insert.Into("ListaP_id", New TValue(_Cols.ListaP_Id))
                    Insert.Into("Articulo_Id", New TValue(row("Id")))
                    Insert.Into("Detalle_Codigo_EAN", New TValue(""))
                    Insert.Into("Detalle_Desc_Alterna", New TValue(""))
                    Try
                        impuesto.Clear()
                        ' Precio is taken as the final price that includes tax. The implicit
                        ' conversion needs a value that can be read as a number.
                        Dim precio As Double = row("Precio")
                        If impuesto.ObtenerPorcentajeImpuestoXArticulo(_Cols.Emp_Id, 0, row("Id")) Then
                            ' Takes the tax out of the final price. Example: Precio 113 with
                            ' PorcImpuesto 13 gives 113 / (0.13 + 1) = 100 as Detalle_Precio, and
                            ' Detalle_Precio_Final keeps 113. If no rate is found, both prices
                            ' stay 113.
                            precio = precio / ((CDbl(impuesto.Data.Tables(0).Rows(0)("PorcImpuesto")) / 100) + 1)
                        End If
                        Insert.Into("Detalle_Precio", New TValue(precio))
                        Insert.Into("Detalle_Precio_Final", New TValue(row("Precio")))
                    Catch ex As Exception
                        ' If the tax lookup or a conversion throws, the item is still inserted,
                        ' but with both prices at 0, and the batch goes on.
                        Insert.Into("Detalle_Precio", New TValue(0))
                        Insert.Into("Detalle_Precio_Final", New TValue(0))
                    End Try


                    If Not Insert.Execute Then
                        Throw New Exception(Insert.MSG_Error)
                    End If
                Else
                    ' Reactivation only: EAN, alternate description and prices keep their earlier
                    ' values.
                    Dim Update As New TUpdate(_Transaccion.Conexion)
                    Update.Table = "PV_Lista_Precios_Detalle"
                    Update.SetValue("Detalle_Estado", New TValue("A"))
                    Update.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
                    Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Update.Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                    Update.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(row("Id")))
                    If Not Update.Execute() Then
                        Throw New Exception(Update.MSG_Error)
                    End If
                End If
            Next

            ' Reached only when every row succeeded. The catch below rolls back anything done
            ' before a failure.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    Public Function Ejecutar_Articulos_Wizard(ByVal Param As ParamFilter) As Boolean

        Try
            Dim pNow As Date = Now
            _Transaccion.BeginTransaction()
            Dim Update As New TUpdate(_Transaccion.Conexion)
            'Obtenemos los parámetros 
            Dim Param_General As New TRegParamGenerales
            Dim TParamGeneral As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            ' If Load fails, Param_General stays a new TRegParamGenerales, and the depth cases
            ' below apply only if its SubNivelesCategoria is between 2 and 5.
            If TParamGeneral.Load Then
                Param_General = TParamGeneral.Param
            End If

            'Primero Ejecutamos el UPDATE de los Articulos Repetidos 

            Dim JoinSubCat1 As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "B1", True)
            ' These joins chain Categoria_Articulo (A1) down through SubCategoria (B1),
            ' SubCategoria2 (C1), SubCategoria3 (D1) and SubCategoria4 (E1). Each level matches on
            ' every key of the level above. The statements below add only as many levels as
            ' SubNivelesCategoria needs.
            JoinSubCat1.Where(New TField("A1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
            JoinSubCat1.Where(New TField("A1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))

            Dim JoinSubCat2 As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "C1", True)
            JoinSubCat2.Where(New TField("C1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
            JoinSubCat2.Where(New TField("C1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
            JoinSubCat2.Where(New TField("C1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))

            Dim JoinSubCat3 As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "D1", True)
            JoinSubCat3.Where(New TField("D1", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
            JoinSubCat3.Where(New TField("D1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
            JoinSubCat3.Where(New TField("D1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
            JoinSubCat3.Where(New TField("D1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))

            Dim JoinSubCat4 As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "E1", True)
            JoinSubCat4.Where(New TField("E1", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
            JoinSubCat4.Where(New TField("E1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
            JoinSubCat4.Where(New TField("E1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
            JoinSubCat4.Where(New TField("E1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
            JoinSubCat4.Where(New TField("E1", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))

            ' Articulo (A) is joined to the deepest category level in use. Example: with
            ' SubNivelesCategoria 3 it matches C1 on company, category, subcategory and
            ' subcategory 2. Any value outside 2 to 5 adds no condition to this join.
            Dim JoinArticulo As New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            Select Case Param_General.SubNivelesCategoria
                Case 5
                    JoinArticulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                    JoinArticulo.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))

                Case 4
                    JoinArticulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                    JoinArticulo.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))

                Case 3
                    JoinArticulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                    JoinArticulo.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))

                Case 2
                    JoinArticulo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                    JoinArticulo.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                    JoinArticulo.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
            End Select

            Dim JoinProveedor As New TJoin(TTipoJoin.Left, "Articulo_x_Proveedor", "B", True)
            JoinProveedor.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' The house, category and item filters are added to the ON conditions of this left
            ' join, not to the WHERE. They limit which A rows match, and they take effect through
            ' the B to A equalities added further down.
            If Not Param.Casas = "Todas" Then
                JoinArticulo.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
            End If
            ' Categories are chosen by the Consecutivo column of the deepest level, the same level
            ' that JoinArticulo links to.
            If Not Param.Categorias = "Todas" Then
                Select Case Param_General.SubNivelesCategoria
                    Case 5
                        JoinArticulo.Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 4
                        JoinArticulo.Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 3
                        JoinArticulo.Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    Case 2
                        JoinArticulo.Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                End Select

            End If
            ' Item ids are passed as a TConjuntoString, while houses, categories and suppliers use
            ' TConjunto.
            If Not Param.Articulos = "Todos" Then
                JoinArticulo.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
            End If

            ' Keeps only items that have a supplier from Param.Proveedores. It is joined only in
            ' the branch where a supplier filter is given.
            Dim JoinProveedorFiltro As New TJoin(TTipoJoin.Left, "Articulo_X_Proveedor", "C", True)
            JoinProveedorFiltro.Where(New TField("C", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))
            JoinProveedorFiltro.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JoinProveedorFiltro.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' The two branches build the same UPDATE, except that the second one also joins the
            ' supplier filter.
            If Param.Proveedores = "Todos" Then

                Update.Table = "PV_Lista_Precios_Detalle"
                Update.SetValue("Detalle_Estado", New TValue("A"))
                Update.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
                Update.From(New TFrom("PV_Lista_Precios_Detalle", "B", True))
                Update.From(New TFrom("Categoria_Articulo", "A1", True))
                Update.From(JoinSubCat1)

                ' Category joins are added in chain order. A deeper level refers to the alias of
                ' the level above it, so that alias must already be in the FROM.
                If Param_General.SubNivelesCategoria >= 3 Then
                    Update.From(JoinSubCat2)
                End If
                If Param_General.SubNivelesCategoria >= 4 Then
                    Update.From(JoinSubCat3)
                End If
                If Param_General.SubNivelesCategoria >= 5 Then
                    Update.From(JoinSubCat4)
                End If
                Update.From(JoinArticulo)

                ' Only detail rows of this company and this list are set to "A".
                Update.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                Update.Where(New TField("B", "ListaP_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                If Not Param.Articulos = "Todos" Then
                    Update.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                Else
                    ' All items: the detail row must be one of the items the filters in JoinArticulo keep.
                    Update.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    Update.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                End If
            Else
                Update.Table = "PV_Lista_Precios_Detalle"
                Update.SetValue("Detalle_Estado", New TValue("A"))
                Update.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))
                Update.From(New TFrom("PV_Lista_Precios_Detalle", "B", True))
                Update.From(New TFrom("Categoria_Articulo", "A1", True))
                Update.From(JoinSubCat1)

                If Param_General.SubNivelesCategoria >= 3 Then
                    Update.From(JoinSubCat2)
                End If
                If Param_General.SubNivelesCategoria >= 4 Then
                    Update.From(JoinSubCat3)
                End If
                If Param_General.SubNivelesCategoria >= 5 Then
                    Update.From(JoinSubCat4)
                End If
                Update.From(JoinArticulo)
                Update.From(JoinProveedorFiltro)

                Update.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                Update.Where(New TField("B", "ListaP_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                If Not Param.Articulos = "Todos" Then
                    Update.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                Else
                    ' All items: as above, and the item must have one of the chosen suppliers.
                    Update.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    Update.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                    Update.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                End If
            End If
            ' A failed update rolls back and returns at once; the insert step is never reached.
            If Update.Execute() Then
                Update.Clear()
            Else
                Save_Msg(Me, Update.MSG_Error, "Actualizar_Monedero_Plan_Articulos")
                _MsgError = Update.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If

            ' Left-joins the detail rows of list Param.Id to each item. The IS NULL conditions
            ' added below then keep only items that have no row in this list, whatever its
            ' Detalle_Estado, so the insert never adds an item the update step already handled.
            Dim JoinDetalleArticulo As New TJoin(TTipoJoin.Left, "PV_Lista_Precios_Detalle", "C", True)
            JoinDetalleArticulo.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JoinDetalleArticulo.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            JoinDetalleArticulo.Where(New TField("C", "ListaP_id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            Dim JoinDetalleProveedor As New TJoin(TTipoJoin.Left, "PV_Lista_Precios_Detalle", "C", True)
            JoinDetalleProveedor.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JoinDetalleProveedor.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            JoinDetalleProveedor.Where(New TField("C", "ListaP_id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            Dim JItem As New TQuery(_Transaccion.Conexion)

            ' Built like JoinArticulo but without the filters; here the house, category and item
            ' filters go into JItem's WHERE.
            Dim JoinArticuloItem As New TJoin(TTipoJoin.Left, "Articulo", "A", True)
            Select Case Param_General.SubNivelesCategoria
                Case 5
                    JoinArticuloItem.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                    JoinArticuloItem.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))

                Case 4
                    JoinArticuloItem.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                    JoinArticuloItem.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                Case 3
                    JoinArticuloItem.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                    JoinArticuloItem.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                Case 2
                    JoinArticuloItem.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                    JoinArticuloItem.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                    JoinArticuloItem.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
            End Select

            ' JItem is the SELECT that feeds the INSERT, and it returns Id, Nombre and
            ' Servicio_externo for each item to add.
            If Not Param.Proveedores = "Todos" Then
                ' Articulo_X_Proveedor is added as a plain table, so an item with several matching
                ' suppliers would appear once per supplier; DISTINCT folds those into one row per
                ' item.
                JItem.Distinct = True
                JItem.Selected(New TField("A", "Articulo_Id", "Id"))
                JItem.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                JItem.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))

                JItem.From(New TFrom("Categoria_Articulo", "A1", True))
                JItem.From(JoinSubCat1)

                If Param_General.SubNivelesCategoria >= 3 Then
                    JItem.From(JoinSubCat2)
                End If
                If Param_General.SubNivelesCategoria >= 4 Then
                    JItem.From(JoinSubCat3)
                End If
                If Param_General.SubNivelesCategoria >= 5 Then
                    JItem.From(JoinSubCat4)
                End If
                JItem.From(JoinArticuloItem)

                JItem.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Not Param.Casas = "Todas" Then
                    JItem.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
                End If
                If Not Param.Categorias = "Todas" Then
                    Select Case Param_General.SubNivelesCategoria
                        Case 5
                            JItem.Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 4
                            JItem.Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 3
                            JItem.Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 2
                            JItem.Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    End Select
                End If
                If Not Param.Articulos = "Todos" Then
                    JItem.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                End If
                ' Both detail columns being null means the left join found no row of this list for
                ' the item.
                JItem.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))
                JItem.Where(New TField("C", "ListaP_id"), OperadoresFiltros.Es_Nulo, New TValue(Param.Id))
                JItem.From(JoinDetalleArticulo)
                ' The supplier table is tied to A by company and item in the WHERE, and filtered
                ' to Param.Proveedores.
                JItem.From(New TFrom("Articulo_X_Proveedor", "B", True))
                JItem.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))
                JItem.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                JItem.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            Else

                JItem.Selected(New TField("A", "Articulo_Id", "Id"))
                JItem.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                JItem.Selected(New TField("A", "Articulo_Servicio_externo", "Servicio_externo"))

                JItem.From(New TFrom("Categoria_Articulo", "A1", True))
                JItem.From(JoinSubCat1)

                If Param_General.SubNivelesCategoria >= 3 Then
                    JItem.From(JoinSubCat2)
                End If
                If Param_General.SubNivelesCategoria >= 4 Then
                    JItem.From(JoinSubCat3)
                End If
                If Param_General.SubNivelesCategoria >= 5 Then
                    JItem.From(JoinSubCat4)
                End If
                JItem.From(JoinArticuloItem)

                JItem.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                If Not Param.Casas = "Todas" Then
                    JItem.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
                End If
                If Not Param.Categorias = "Todas" Then
                    Select Case Param_General.SubNivelesCategoria
                        Case 5
                            JItem.Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 4
                            JItem.Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 3
                            JItem.Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                        Case 2
                            JItem.Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
                    End Select
                End If
                If Not Param.Articulos = "Todos" Then
                    JItem.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjuntoString(Param.Articulos))
                End If
                ' Same anti-join as in the supplier branch; without a supplier table no DISTINCT
                ' is needed.
                JItem.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))
                JItem.Where(New TField("C", "ListaP_id"), OperadoresFiltros.Es_Nulo, New TValue(Param.Id))
                JItem.From(JoinDetalleArticulo)
            End If

            Dim Insert As New TInsert(_Transaccion.Conexion)
            ' The item list from JItem is wrapped as a derived table named tmp, and only its Id
            ' column is read.
            If Param.Proveedores = "Todos" Then
                Insert.Clear()
                Insert.Table = "PV_Lista_Precios_Detalle"
                Insert.From(New TFrom(JItem, "tmp"))
                Insert.Into("Emp_id", New TValue(Param.Empresa))
                Insert.Into("ListaP_id", New TValue(Param.Id))
                Insert.Into("Articulo_Id", New TField("tmp", "Id"))
                Insert.Into("Detalle_Codigo_EAN", New TValue(""))
                Insert.Into("Detalle_Desc_Alterna", New TValue(""))
                ' With all suppliers, the new rows get both prices set to 0.
                Insert.Into("Detalle_Precio", New TValue(0))
                Insert.Into("Detalle_Precio_Final", New TValue(0))
                Insert.Into("Detalle_Fec_Actualizacion", New TValue(Now))
                If Not Insert.Execute() Then
                    Throw New Exception(Insert.MSG_Error)
                End If
            Else
                ' With a supplier filter, the two price columns are not listed, so the database
                ' gives them their column default or null. Detalle_Estado is not set in either
                ' branch.
                Insert.Clear()
                Insert.Table = "PV_Lista_Precios_Detalle"
                Insert.From(New TFrom(JItem, "tmp"))
                Insert.Into("Emp_id", New TValue(Param.Empresa))
                Insert.Into("ListaP_id", New TValue(Param.Id))
                Insert.Into("Articulo_Id", New TField("tmp", "Id"))
                Insert.Into("Detalle_Codigo_EAN", New TValue(""))
                Insert.Into("Detalle_Desc_Alterna", New TValue(""))
                Insert.Into("Detalle_Fec_Actualizacion", New TValue(Now))
                If Not Insert.Execute() Then
                    Throw New Exception(Insert.MSG_Error)
                End If
            End If
            ' Both steps commit together. Any exception from the insert lands in the catch, which
            ' rolls back the reactivation too.
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Takes one item off the current list by setting its Detalle_Estado to "I". The row stays, so
    ''' YaFueAgregado still finds it and InsertarArticulosAsociados reactivates it instead of
    ''' inserting it again.
    ''' </summary>
    Public Function Remover_Articulo(ByVal pArticuloId As String) As Boolean
        Try

            Dim Update As New TUpdate(_Transaccion.Conexion)
            Update.Table = "PV_Lista_Precios_Detalle"

            Update.SetValue("Detalle_Estado", New TValue("I"))
            Update.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))

            Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
            Update.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

            If Update.Execute Then
                Return True
            Else
                Save_Msg(Me, Update.MSG_Error, "Remover_Articulo")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the active ("A") items of list Param.Id, with their names from Articulo_Info, into
    ''' _Data. The columns match what Actualizar_Articulo expects.
    ''' </summary>
    Public Function Consultar_Lista_Articulos_En_Detalle(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Articulo_Id", "Id"))
            Query.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Detalle_Codigo_EAN", "EAN"))
            Query.Selected(New TField("A", "Detalle_Desc_Alterna", "Desc_Alterna"))
            ' Precio here is the final price with tax, and it is the value Actualizar_Articulo
            ' reads back as its input.
            Query.Selected(New TField("A", "Detalle_Precio_Final", "Precio"))
            Query.From(New TFrom("PV_Lista_Precios_Detalle", "A", True))
            Query.From(New TFrom("Articulo_Info", "B", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "ListaP_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
            Query.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' param_nombre runs a Parecido match on the item name. param_Codigo also runs a
            ' Parecido match, on Articulo_Id with Param.Articulo, so a partial code can match
            ' several items.
            If Param.TipoFiltro = TParam.param_nombre Then
                Query.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.param_Codigo Then
                Query.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))

            End If

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "Consultar_Lista_Articulos_En_Detalle")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Each row of pData needs Id, EAN, Desc_Alterna and Precio, as returned by
    ''' Consultar_Lista_Articulos_En_Detalle. No transaction is used. A row whose update fails is
    ''' logged and ends the call with False; rows updated before it stay updated.
    ''' </summary>
    Public Function Actualizar_Articulo(ByVal pData As DataTable) As Boolean
        ' Each row is updated on its own with no transaction, so a failure part-way leaves the
        ' earlier rows changed.
        Try
            For Each Rows As DataRow In pData.Rows
                Dim Update As New TUpdate(_Transaccion.Conexion)
                Update.Table = "PV_Lista_Precios_Detalle"

                Update.SetValue("Detalle_Codigo_EAN", New TValue(Rows("EAN")))
                Update.SetValue("Detalle_Desc_Alterna", New TValue(Rows("Desc_Alterna")))
                Try
                    ' A new TImpuesto is created for every row, so no tax data carries over from
                    ' the previous item.
                    Dim impuesto As New TImpuesto(_Transaccion.Conexion)
                    Dim precio As Double = Rows("Precio")
                    If impuesto.ObtenerPorcentajeImpuestoXArticulo(_Cols.Emp_Id, 0, Rows("Id")) Then
                        ' The same net price calculation as in InsertarArticulosAsociados.
                        ' Example: Precio 226 with a rate of 13 gives 226 / 1.13 = 200.
                        precio = precio / ((CDbl(impuesto.Data.Tables(0).Rows(0)("PorcImpuesto")) / 100) + 1)
                    End If
                    Update.SetValue("Detalle_Precio", New TValue(precio))
                Catch ex As Exception
                    ' If the tax lookup or the conversion fails, the net price is stored as 0,
                    ' while the final price below is still written.
                    Update.SetValue("Detalle_Precio", New TValue(0))
                End Try

                ' The final price is always the value from the row, whatever happened in the tax
                ' step.
                Update.SetValue("Detalle_Precio_Final", New TValue(Rows("Precio")))

                Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Update.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                Update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Rows("Id")))
                If Not Update.Execute Then
                    Save_Msg(Me, Update.MSG_Error, "Actualizar_Articulo")
                    _MsgError = Update.MSG_Error
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the net price of item Param.Articulo for customer Param.Cliente, taken from the
    ''' active list that contains the date Param.FechaDesde. It returns 0 when nothing matches and
    ''' also on any error, so a stored price of 0 cannot be told apart from no price.
    ''' </summary>
    Public Function Consultar_Precio_Articulo_En_Detalle(ByVal Param As ParamFilter) As Double
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Detalle_Precio"))
            Query.From(New TFrom("PV_Lista_Precios_Detalle", "A", True))
            ' The customer table (B) and the header table (C) are tied to the detail table by
            ' company and list further down, so only lists assigned to this customer are searched.
            Query.From(New TFrom("PV_Lista_Precios_Clientes", "B", True))
            Query.From(New TFrom("PV_Lista_Precios_Encabezado", "C", True))
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Query.Where(New TField("B", "Cliente_id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            ' The same date is checked against both ends, so it must fall within ListaP_Desde to
            ' ListaP_Hasta with both ends included.
            Query.Where(New TField("C", "ListaP_Desde"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaDesde))
            Query.Where(New TField("C", "ListaP_Hasta"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Query.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' The list must be active, the item row must be "A" and the customer's assignment must
            ' be "A"; an inactive row at any of the three levels excludes the price.
            Query.Where(New TField("C", "ListaP_Activa"), OperadoresFiltros.Igual, New TValue(True))
            Query.Where(New TField("B", "Cliente_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("B", "ListaP_id"), OperadoresFiltros.Igual, New TField("A", "ListaP_id"))

            Query.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Query.Where(New TField("C", "ListaP_id"), OperadoresFiltros.Igual, New TField("A", "ListaP_id"))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' If several lists match, the first row returned is used; the query sets no
                    ' order.
                    Return CDbl(Query.Data.Rows(0)("Detalle_Precio"))
                Else
                    Return 0
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "Consultar_Precio_Articulo_En_Detalle")
                _MsgError = Query.MSG_Error
                Return 0.0
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Marks the customer with id pDatos as "I" in the current list without deleting the row, so
    ''' ExisteCliente still reports 2 for it.
    ''' </summary>
    Public Function Remover_Clientes(ByVal pDatos As Integer) As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Update.Table = "PV_Lista_Precios_Clientes"

            Update.SetValue("Cliente_Estado", New TValue("I"))
            Update.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
            Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
            Update.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(pDatos))

            If Update.Execute Then
                Return True
            Else
                Save_Msg(Me, Update.MSG_Error, "Remover_Cliente")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Syncs the list's customers to the Id column of pDatos.Tables(0). Each id is inserted,
    ''' reactivated or rejected according to ExisteCliente, and then Eliminar_Clientes_Excluidos
    ''' deletes the customers no longer selected. No transaction is used, so rows written before a
    ''' failure stay written.
    ''' </summary>
    Public Function Agregar_Clientes(ByVal pDatos As DataSet) As Boolean
        Try
            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim join As DataRow = Nothing
            Dim row As DataRow = Nothing
            For Each row In pDatos.Tables(0).Rows
                ' ExisteCliente returns 0 also when its own query failed, and in that case the
                ' customer is inserted.
                Dim existe As Integer = ExisteCliente(row("Id"))

                If existe = 0 Then
                    ' Cliente_Estado is not given on insert, so the database supplies its value.
                    Insert.Table = "PV_Lista_Precios_Clientes"
                    Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    Insert.Into("ListaP_Id", New TValue(_Cols.ListaP_Id))
                    Insert.Into("Cliente_Id", New TValue(row("Id")))
                    If Insert.Execute Then
                        Insert.Clear()
                    Else
                        Save_Msg(Me, Insert.MSG_Error, "Actualizar_Clientes")
                        _MsgError = Insert.MSG_Error
                        Return False
                    End If
                ElseIf existe = 1 Then
                    ' A customer active on another list of the same company stops the whole call.
                    ' The caught exception makes it return False, after the customers before it
                    ' were already written.
                    Throw New Exception("El cliente " & row("Id") & " ya existe en otra lista de precios")
                ElseIf existe = 2 Then
                    ' The customer is already on this list (active, or inactive and not active
                    ' anywhere else), so it is set back to "A" instead of being inserted again.
                    Dim Update As New TUpdate(_Transaccion.Conexion)
                    Update.Table = "PV_Lista_Precios_Clientes"
                    Update.SetValue("Cliente_Estado", New TValue("A"))
                    Update.SetValue("Cliente_Fec_Actualizacion", New TValue(Now))
                    Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Update.Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                    Update.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(row("Id")))
                    If Not Update.Execute Then
                        Throw New Exception(Update.MSG_Error)
                    End If
                End If


            Next

            ' The result of the whole call depends on this step. Eliminar_Clientes_Excluidos
            ' compares pDatos with the customers already held in _Data.Tables(0).
            Return Eliminar_Clientes_Excluidos(pDatos)

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the active customers of the current list, with their names, to _Data. Clear() is not
    ''' called first, so the result is Tables(0) only when _Data held no table before.
    ''' </summary>
    Public Function Consultar_Clientes() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Cliente_Id", "Id"))
            Query.Selected(New TField("B", "Cliente_Nombre", "Nombre"))
            Query.From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
            Query.From(New TFrom("Cliente", "B", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
            Query.Where(New TField("A", "Cliente_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Query.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

            If Query.Open Then
                ' Agregar_Clientes later reads _Data.Tables(0) as the list's current customers, so
                ' this call is meant to run before it on the same instance.
                _Data.Tables.Add(Query.Data)
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "Consultar_Clientes")
                _MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Marks every item of the current list as "I" in one update, keeping the rows so they can be
    ''' reactivated later.
    ''' </summary>
    Public Function Remove_Lista_Detalle() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)

            Update.Table = "PV_Lista_Precios_Detalle"
            Update.SetValue("Detalle_Estado", New TValue("I"))
            Update.SetValue("Detalle_Fec_Actualizacion", New TValue(Now))

            Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("ListaP_id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))

            If Update.Execute Then
                Return True
            Else
                Save_Msg(Me, Update.MSG_Error, "Remove_Lista_Detalle")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#Region "Métodos Privados"

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols. The caller must make sure that row
    ''' exists and uses the header column names, as ListKey does after checking RowCount.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' The Item values are assigned by implicit conversion, so a DBNull in any of these columns
        ' throws.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.ListaP_Id = .Item("ListaP_Id")
            _Cols.Nombre = .Item("ListaP_Nombre")
            _Cols.Desde = .Item("ListaP_Desde")
            _Cols.Hasta = .Item("ListaP_Hasta")
            _Cols.Activa = .Item("ListaP_Activa")
        End With
    End Sub

    ''' <summary>
    ''' Code 1 is checked first against every list of the company, including this one. A customer
    ''' active only on this same list yields 2, so it is just reactivated.
    ''' </summary>
    Private Function ExisteCliente(ByVal id As Integer) As Integer
        '0: No está en ninguna lista.
        '1: Está activo en alguna lista.
        '2: Está en esta lista y no activo en otra.
        Dim resultado As Integer = 0
        ' Any error leaves the result at 0, the same code as a customer found on no list.
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "ListaP_Id"))
            Query.From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(id))
            Query.Where(New TField("A", "Cliente_Estado"), OperadoresFiltros.Igual, New TValue("A"))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' Start from 2 (active on this list). Any active row on another list changes
                    ' it to 1. Example: active rows on lists 5 and 7 with the current list 5 give
                    ' 1; a single active row on list 5 gives 2.
                    resultado = 2
                    For Each fila As DataRow In Query.Data.Rows
                        ' Both sides are converted to Long before comparing, so the check does not
                        ' depend on the column's numeric type.
                        If CLng(fila("ListaP_Id")) <> CLng(_Cols.ListaP_Id) Then
                            resultado = 1
                        End If
                    Next
                Else
                    ' With no active row anywhere, check for a row on this list in any state;
                    ' finding one gives 2, so Agregar_Clientes reactivates it instead of inserting
                    ' a duplicate.
                    Query.Clear()
                    Query.Selected(New TField("A", "Emp_Id"))
                    Query.From(New TFrom("PV_Lista_Precios_Clientes", "A", True))
                    Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    Query.Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                    Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(id))
                    If Query.Open Then
                        If Query.RowCount > 0 Then
                            resultado = 2
                        End If
                    End If
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "Existe Cliente")
                _MsgError = Query.MSG_Error
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return resultado
    End Function
    ''' <summary>
    ''' The next ListaP_Id is MAX + 1 within the company. Example: the largest Id for Emp_Id 3 is 7,
    ''' so 8 is returned. With no lists for the company it returns 1; a failed query throws.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)

        ' MAX of ListaP_Id within the company only, so each company numbers its own lists.
        Query.Selected(New TMax(New TField("A", "ListaP_Id"), "Maximo"))
        Query.From(New TFrom("PV_Lista_Precios_Encabezado", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Item returns Object, so the + 1 is resolved at run time by late binding.
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If

    End Function

    ''' <summary>
    ''' Physically deletes the customers listed in _Data.Tables(0) whose Id is missing from
    ''' pDatos.Tables(0). Example: _Data has 10, 11 and 12 and pDatos has 11, 12 and 13, so only 10
    ''' is deleted. When _Data has no table it returns False; when _Data is Nothing it reaches the
    ''' end without a Return and yields False, the default Boolean value.
    ''' </summary>
    Private Function Eliminar_Clientes_Excluidos(ByVal pDatos As DataSet) As Boolean
        Try

            Dim Delete As New TDelete(_Transaccion.Conexion)
            ' True here means the customer was not found in pDatos and will be deleted; the inner
            ' loop sets it to False on a match.
            Dim EncontroCliente As Boolean = True

            If Not IsNothing(_Data) Then
                If _Data.Tables.Count > 0 Then

                    Dim ValoresBase As DataRow = Nothing
                    Dim ValoresSelect As DataRow = Nothing

                    For Each ValoresBase In _Data.Tables(0).Rows
                        If _Data.Tables(0).Rows.Count > 0 Then
                            For Each ValoresSelect In pDatos.Tables(0).Rows
                                ' The Id values are compared as Objects, so the comparison is
                                ' resolved at run time.
                                If ValoresSelect.Item("Id") = ValoresBase.Item("Id") Then
                                    EncontroCliente = False
                                    Exit For
                                End If
                            Next
                        End If

                        ' Unlike Remover_Clientes, this deletes the row, so ExisteCliente will
                        ' later report 0 for that customer.
                        If EncontroCliente Then
                            Delete.Table = "PV_Lista_Precios_Clientes"
                            Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            Delete.Where(New TField("ListaP_Id"), OperadoresFiltros.Igual, New TValue(_Cols.ListaP_Id))
                            Delete.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(ValoresBase.Item("Id")))

                            If Delete.Execute Then
                                ' One TDelete is reused, so it is cleared after each customer to
                                ' drop the previous filters.
                                Delete.Clear()
                            Else
                                Save_Msg(Me, Delete.MSG_Error, "Eliminar_Clientes_Excluidos")
                                _MsgError = Delete.MSG_Error
                                Return False
                            End If
                        Else
                            ' Reset for the next customer, since a match earlier in the loop left
                            ' the flag False.
                            EncontroCliente = True
                        End If
                    Next

                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when a detail row exists for the item in this list, whatever its Detalle_Estado.
    ''' A failed query throws.
    ''' </summary>
    Private Function YaFueAgregado(ByVal pEmpId As Integer, ByVal pListaId As Integer, ByVal pArticuloId As String) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Articulo_id"))
            Query.From(New TFrom("PV_Lista_Precios_Detalle", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            Query.Where(New TField("A", "ListaP_Id"), OperadoresFiltros.Igual, New TValue(pListaId))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))

            If Query.Open Then
                ' Any row counts, whatever its Detalle_Estado.
                Return If(Query.RowCount > 0, True, False)
            End If
            Throw New Exception(Query.MSG_Error)
        Catch ex As Exception
            ' The exception is passed on unchanged, so the caller's transaction sees the failure.
            Throw
        End Try
    End Function
#End Region
End Class
