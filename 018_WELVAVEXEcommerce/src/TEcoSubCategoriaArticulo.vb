' Maps rows of the Eco_SubCategoria_Articulo table, keyed by Emp_Id, Categoria_Id and
' SubCategoria_Id, onto a TManagerTable subclass. The current record lives in _Cols, also exposed
' as Col: callers fill its key and text fields, then call Insert, Modify, Remove or ListKey. Each
' of these builds a TInsert, TUpdate, TDelete or TQuery on the inherited transaction's connection,
' and ListKey copies a match back into _Cols through Record_Load. Lista and
' Lista_Por_Departamento_Categoria build new record objects for their results instead of loading
' _Cols, and SubCategoria_InsertaLDCOM writes a whole list as update-or-insert. Failures are
' logged with Save_Msg, and the text is kept in _MsgError before False or Nothing is returned.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TEcoSubCategoriaArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' The single current record shared by every method: its Emp_Id, Categoria_Id and
    ''' SubCategoria_Id feed the Where clauses, and ListKey and Record_Load overwrite it. Lista
    ''' reads only Emp_Id and Categoria_Id from it, and Lista_Por_Departamento_Categoria reads
    ''' Emp_Id and Suc_Id.
    ''' </summary>
    Private _Cols As New TRegEcoSubCategoriaArticulo

    ''' <summary>
    ''' Only hands the connection to the base class; every statement below uses
    ''' Me._Transaccion.Conexion, which is inherited rather than declared here.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Get returns the live instance, not a copy, so callers edit _Cols directly. Set replaces it,
    ''' and later calls then read their keys from the new object.
    ''' </summary>
    Public Property Col() As TRegEcoSubCategoriaArticulo
        Get
            Return Me._Cols
        End Get
        Set(ByVal Value As TRegEcoSubCategoriaArticulo)
            Me._Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Emp_Id and Categoria_Id must already be set, because the new id is numbered within that
    ''' pair. A SubCategoria_Id set by the caller is overwritten.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim oT As New TInsert(Me._Transaccion.Conexion)

            ' Runs before the statement is built so the generated id is both stored back in _Cols,
            ' where the caller can read it after success, and inserted below. If GetNext_Identity
            ' throws, the Catch turns it into a False return.
            Me._Cols.SubCategoria_Id = Me.GetNext_Identity()

            oT.Table = "Eco_SubCategoria_Articulo"
            oT.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            oT.Into("Categoria_Id", New TValue(Me._Cols.Categoria_Id))
            oT.Into("SubCategoria_Id", New TValue(Me._Cols.SubCategoria_Id))
            oT.Into("SubCategoria_Nombre", New TValue(Me._Cols.Nombre))
            oT.Into("SubCategoria_Etiqueta_Titulo", New TValue(Me._Cols.Etiqueta_Titulo))
            oT.Into("SubCategoria_Meta_Descripcion", New TValue(Me._Cols.Meta_Descripcion))
            oT.Into("SubCategoria_Imagen_Menu", New TValue(Me._Cols.Imagen_Menu))
            oT.Into("SubCategoria_Imagen_Header", New TValue(Me._Cols.Imagen_Header))
            ' The update timestamp comes from the local clock at call time, not from the database.
            oT.Into("SubCategoria_Fec_Actualizacion", New TValue(Now()))

            ' On failure the statement's message is both logged and kept in _MsgError, so a caller
            ' that gets False can read the reason; every method here repeats this pattern.
            If oT.Execute() Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oT.MSG_Error, "Insert")
                Me._MsgError = oT.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only the descriptive columns and the timestamp; the three key columns are used
    ''' solely in the Where clause, so Modify cannot move a subcategory to another category.
    ''' SubCategoria_InsertaLDCOM shows that Execute can succeed with zero rows affected, so a True
    ''' here does not prove that a row matched the key.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim oT As New TUpdate(Me._Transaccion.Conexion)

            oT.Table = "Eco_SubCategoria_Articulo"
            oT.SetValue("SubCategoria_Nombre", New TValue(Me._Cols.Nombre))
            oT.SetValue("SubCategoria_Etiqueta_Titulo", New TValue(Me._Cols.Etiqueta_Titulo))
            oT.SetValue("SubCategoria_Meta_Descripcion", New TValue(Me._Cols.Meta_Descripcion))
            oT.SetValue("SubCategoria_Imagen_Menu", New TValue(Me._Cols.Imagen_Menu))
            oT.SetValue("SubCategoria_Imagen_Header", New TValue(Me._Cols.Imagen_Header))
            oT.SetValue("SubCategoria_Fec_Actualizacion", New TValue(Now()))
            oT.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oT.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Categoria_Id))
            oT.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.SubCategoria_Id))

            If oT.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oT.MSG_Error, "Modify")
                Me._MsgError = oT.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the full key taken from _Cols, so at most the one row with that Emp_Id,
    ''' Categoria_Id and SubCategoria_Id is targeted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim oT As New TDelete(Me._Transaccion.Conexion)

            oT.Table = "Eco_SubCategoria_Articulo"
            oT.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oT.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Categoria_Id))
            oT.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.SubCategoria_Id))

            If oT.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oT.MSG_Error, "Remove")
                Me._MsgError = oT.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by the full key in _Cols. It returns True only when a row is found and
    ''' loaded, and it returns False both when no row exists and when the query fails; _Eof and
    ''' _MsgError tell these cases apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oT As New TQuery(Me._Transaccion.Conexion)

            ' These column names must match the ones Record_Load reads, or loading fails inside
            ' this Try.
            oT.Selected(New TField("A", "Emp_Id"))
            oT.Selected(New TField("A", "Categoria_Id"))
            oT.Selected(New TField("A", "SubCategoria_Id"))
            oT.Selected(New TField("A", "SubCategoria_Nombre"))
            oT.Selected(New TField("A", "SubCategoria_Etiqueta_Titulo"))
            oT.Selected(New TField("A", "SubCategoria_Meta_Descripcion"))
            oT.Selected(New TField("A", "SubCategoria_Imagen_Menu"))
            oT.Selected(New TField("A", "SubCategoria_Imagen_Header"))
            oT.From(New TFrom("Eco_SubCategoria_Articulo", "A", True))
            oT.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oT.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Categoria_Id))
            oT.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.SubCategoria_Id))

            If oT.Open Then
                If oT.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear comes before the Add, presumably so that Record_Load's Tables(0) is
                    ' this result; that depends on what the base Clear empties.
                    Me.Clear()
                    Me._Data.Tables.Add(oT.Data)
                    Me.Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    ' On a miss _Cols is reinitialized, so the key the caller searched for is no
                    ' longer held in _Cols afterwards. On a query failure, in contrast, _Cols is
                    ' left as it was.
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oT.MSG_Error, "ListKey")
                Me._MsgError = oT.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns every subcategory of the category in _Cols, filled only with SubCategoria_Id and
    ''' Nombre. The result is an empty list when nothing matches and Nothing when the query fails or
    ''' throws. No ORDER BY is set, so the row order is whatever the database returns.
    ''' </summary>
    Public Function Lista() As List(Of TRegEcoSubCategoriaArticulo)
        Try
            Dim Lista_SubCats As New List(Of TRegEcoSubCategoriaArticulo)

            Dim oT As New TQuery(Me._Transaccion.Conexion)
            oT.Selected(New TField("A", "SubCategoria_Id", "Id"))
            oT.Selected(New TField("A", "SubCategoria_Nombre", "Nombre"))

            oT.From(New TFrom("Eco_SubCategoria_Articulo", "A", True))
            oT.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oT.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Categoria_Id))

            If oT.Open Then
                For Each oRow As DataRow In oT.Data.Rows
                    Dim col_sub As New TRegEcoSubCategoriaArticulo
                    col_sub.SubCategoria_Id = oRow.Item("Id")
                    ' A NULL name becomes an empty string, so callers never see DBNull in Nombre.
                    col_sub.Nombre = IIf(Not IsDBNull(oRow.Item("Nombre")), oRow.Item("Nombre"), "")
                    Lista_SubCats.Add(col_sub)
                Next
            Else
                Lista_SubCats = Nothing
            End If

            Return Lista_SubCats

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Upserts each item for company pEmp_Id. Each item is tried as an update on its full key
    ''' first, and is inserted only when that update touched no row.
    ''' </summary>
    Public Function SubCategoria_InsertaLDCOM(ByVal pEmp_Id As Integer, ByVal pListaSubCategoria As List(Of TRegSubCategoriaArt)) As Boolean
        Try
            ' One TUpdate is reused for the whole list; the Clear below drops the previous item's
            ' values and Where conditions so they don't pile up.
            Dim oT As New TUpdate(Me._Transaccion.Conexion)

            ' An empty list writes nothing and returns True. A Nothing list throws in For Each and
            ' ends as False through the Catch.
            For Each Col As TRegSubCategoriaArt In pListaSubCategoria

                oT.Clear()
                oT.Table = "Eco_SubCategoria_Articulo"
                oT.SetValue("SubCategoria_Nombre", New TValue(Col.Nombre))
                oT.SetValue("SubCategoria_Etiqueta_Titulo", New TValue(Col.Etiqueta_Titulo))
                oT.SetValue("SubCategoria_Meta_Descripcion", New TValue(Col.Meta_Descripcion))
                oT.SetValue("SubCategoria_Imagen_Menu", New TValue(Col.Imagen_Path_Menu))
                oT.SetValue("SubCategoria_Imagen_Header", New TValue(Col.Imagen_Path_Encabezado))
                oT.SetValue("SubCategoria_Fec_Actualizacion", New TValue(Now()))
                oT.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                oT.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Col.Categoria_Id))
                oT.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Col.SubCategoria_Id))

                If oT.Execute Then
                    ' Zero affected rows means no row has this key yet. Example: item with
                    ' Categoria_Id 3 and SubCategoria_Id 12 finds no row, so it is inserted with
                    ' id 12 as given, not with a value from GetNext_Identity.
                    If oT.RowAfected = 0 Then

                        Dim oIns As New TInsert(Me._Transaccion.Conexion)
                        oIns.Table = "Eco_SubCategoria_Articulo"
                        oIns.Into("Emp_Id", New TValue(pEmp_Id))
                        oIns.Into("Categoria_Id", New TValue(Col.Categoria_Id))
                        oIns.Into("SubCategoria_Id", New TValue(Col.SubCategoria_Id))
                        oIns.Into("SubCategoria_Nombre", New TValue(Col.Nombre))
                        oIns.Into("SubCategoria_Etiqueta_Titulo", New TValue(Col.Etiqueta_Titulo))
                        oIns.Into("SubCategoria_Meta_Descripcion", New TValue(Col.Meta_Descripcion))
                        oIns.Into("SubCategoria_Imagen_Menu", New TValue(Col.Imagen_Path_Menu))
                        oIns.Into("SubCategoria_Imagen_Header", New TValue(Col.Imagen_Path_Encabezado))
                        oIns.Into("SubCategoria_Fec_Actualizacion", New TValue(Now()))

                        If Not oIns.Execute Then
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oIns.MSG_Error, "Insert")
                            Me._MsgError = oIns.MSG_Error
                            ' Returns at the first failing item, so later items are not processed.
                            ' Items already written earlier in the loop are not undone by this
                            ' method.
                            Return False
                        End If

                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oT.MSG_Error, "Modify")
                    Me._MsgError = oT.MSG_Error
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the subcategories that have at least one visible, sellable article at branch
    ''' _Cols.Suc_Id for company _Cols.Emp_Id, one entry per subcategory. A department or category
    ''' id of zero or less disables that filter.
    ''' </summary>
    Function Lista_Por_Departamento_Categoria(ByVal pDepartamentoId As Integer, ByVal pCategoriaId As Integer) As List(Of TRegEcoSubCategoriaArticulo)
        Try

            Dim Lista_SubCats As New List(Of TRegEcoSubCategoriaArticulo)

            ' The inner join keeps only articles that have a row for the branch in
            ' Eco_Articulo_x_Sucursal with AxS_Activo_Venta = 1.
            Dim oJoinCan As New TJoin(TTipoJoin.Inner, "Eco_Articulo_x_Sucursal", "AxS", True)
            oJoinCan.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            oJoinCan.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))
            oJoinCan.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(1))

            ' The department and category joins are only defined here; they join the query only
            ' when their filter below is used, so when the id is not positive, inactive
            ' departments or categories are not excluded either.
            Dim oJoinDpto As New TJoin(TTipoJoin.Inner, "Eco_Departamento", "D", True)
            oJoinDpto.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            oJoinDpto.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("D", "Depto_Id"))

            Dim oJoinCat As New TJoin(TTipoJoin.Inner, "Eco_Categoria_Articulo", "C", True)
            oJoinCat.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            oJoinCat.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C", "Categoria_Id"))

            Dim oJoinSubCat As New TJoin(TTipoJoin.Inner, "Eco_SubCategoria_Articulo", "S", True)
            oJoinSubCat.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            oJoinSubCat.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("S", "Categoria_Id"))
            oJoinSubCat.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("S", "SubCategoria_Id"))

            Dim oT As New TQuery(Me._Transaccion.Conexion)
            oT.Selected(New TField("A", "SubCategoria_Id"))
            oT.Selected(New TField("A", "Categoria_Id"))
            ' Shows the title label when it is not empty, otherwise the plain name. A NULL label
            ' compares as unknown in SQL, so it also falls back to the name.
            oT.Selected(New TField("", "CASE WHEN S.SubCategoria_Etiqueta_Titulo <> '' THEN S.SubCategoria_Etiqueta_Titulo ELSE S.SubCategoria_Nombre END", "SubCategoria_Nombre"))

            oT.From(New TFrom("Eco_Articulo", "A", True))
            oT.From(oJoinCan)
            oT.From(oJoinSubCat)

            If pDepartamentoId > 0 Then 'Filtro "Departamento"
                oT.From(oJoinDpto)
                oT.Where(New TField("D", "Depto_Id"), OperadoresFiltros.Igual, New TValue(pDepartamentoId))
                oT.Where(New TField("D", "Depto_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            End If

            If pCategoriaId > 0 Then 'Filtro "Categoria"
                oT.From(oJoinCat)
                oT.Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pCategoriaId))
                oT.Where(New TField("C", "Categoria_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            End If

            oT.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            oT.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))
            oT.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.Igual, New TValue("A"))
            ' The IN list is passed to TConjunto as a literal string, so only articles whose
            ' visibility is CB or BU remain.
            oT.Where(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.En, New TConjunto("'CB', 'BU'"))
            oT.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            ' These two calls test Articulo_OcultoSinExistencia_Eco and Articulo_Existencia_Eco.
            ' The first pairs flag 1 with existence 1, and the second adds flag 0; how the pair
            ' and the True and False arguments are grouped into the OR is decided by TQuery.
            oT.WhereOR(New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing), New TWhere(New TField("A", "Articulo_Existencia_Eco"), OperadoresFiltros.Igual, New TValue(1), Nothing), True)
            oT.WhereOR(New TWhere(New TField("A", "Articulo_OcultoSinExistencia_Eco"), OperadoresFiltros.Igual, New TValue(0), Nothing), Nothing, False)

            ' Grouping collapses the many matching articles of one subcategory into a single row.
            ' Both S columns are grouped because the CASE expression reads them.
            oT.GroupBy("A", "SubCategoria_Id")
            oT.GroupBy("S", "SubCategoria_Nombre")
            oT.GroupBy("S", "SubCategoria_Etiqueta_Titulo")
            oT.GroupBy("A", "Categoria_Id")

            ' Sorting uses the plain name even when the label is shown. Example: a subcategory
            ' named Zapatos and labelled Calzado is listed among the Z entries.
            oT.OrdenBy("S", "SubCategoria_Nombre", TipoOrden.Ascendente)

            ' As in Lista, a failed query yields Nothing and no matches yield an empty list.
            If oT.Open Then
                For Each Datos As DataRow In oT.Data.Rows
                    Dim SubCat As New TRegEcoSubCategoriaArticulo
                    SubCat.SubCategoria_Id = Datos.Item("SubCategoria_Id")
                    SubCat.Nombre = Datos.Item("SubCategoria_Nombre")
                    SubCat.Categoria_Id = Datos.Item("Categoria_Id")
                    Lista_SubCats.Add(SubCat)
                Next
            Else
                Lista_SubCats = Nothing
            End If

            Return Lista_SubCats

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data, which ListKey has just loaded.
    ''' Nullable text columns become empty strings, while the key columns are assigned without a
    ''' DBNull check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first, so any _Cols field that is not assigned below is reset instead of
        ' keeping a value from an earlier record.
        Me._Cols.Initialize()

        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Categoria_Id = .Item("Categoria_Id")
            Me._Cols.SubCategoria_Id = .Item("SubCategoria_Id")
            Me._Cols.Nombre = IIf(Not IsDBNull(.Item("SubCategoria_Nombre")), .Item("SubCategoria_Nombre"), "")
            Me._Cols.Etiqueta_Titulo = IIf(Not IsDBNull(.Item("SubCategoria_Etiqueta_Titulo")), .Item("SubCategoria_Etiqueta_Titulo"), "")
            Me._Cols.Meta_Descripcion = IIf(Not IsDBNull(.Item("SubCategoria_Meta_Descripcion")), .Item("SubCategoria_Meta_Descripcion"), "")
            Me._Cols.Imagen_Menu = IIf(Not IsDBNull(.Item("SubCategoria_Imagen_Menu")), .Item("SubCategoria_Imagen_Menu"), "")
            Me._Cols.Imagen_Header = IIf(Not IsDBNull(.Item("SubCategoria_Imagen_Header")), .Item("SubCategoria_Imagen_Header"), "")
        End With

    End Sub

    ''' <summary>
    ''' The next id is the highest SubCategoria_Id within the same Emp_Id and Categoria_Id plus one,
    ''' so ids restart in each category. For example, a maximum of 7 gives 8. No rows (MAX is null)
    ''' give 1; a failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oTQ As New TQuery(Me._Transaccion.Conexion)

        oTQ.Selected(New TMax(New TField("A", "SubCategoria_Id"), "Maximo"))
        oTQ.From(New TFrom("Eco_SubCategoria_Articulo", "A", True))
        oTQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
        oTQ.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Categoria_Id))

        If oTQ.Open Then
            If IsDBNull(oTQ.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return oTQ.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' The exception carries the query's own error text; Insert's Catch logs it, stores it
            ' in _MsgError and returns False.
            Throw New Exception(oTQ.MSG_Error)
        End If
    End Function

End Class
