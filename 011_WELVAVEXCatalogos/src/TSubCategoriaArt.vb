' Reads and writes subcategory rows of the SubCategoria_Articulo table, and reads the deeper
' SubCategoria2/3/4_Articulo levels, by building statements with the data-access helper classes
' (TInsert, TUpdate, TDelete, TQuery, TUnion) on the connection of the inherited _Transaccion. The
' shared record _Cols serves as both input and output: callers fill its Emp_Id, Categoria_Id and
' SubCategoria_Id keys before Insert, Modify, Remove or the ListKey methods, and single-row reads
' write their result back into it through Record_Load. The List-style methods instead replace the
' inherited _Data set with a result table and clear _Cols, while the Lista-style methods return a
' new list and leave _Data untouched. Every method reports failure the same way: it logs through
' MENSAJES.Metodos.Save_Msg, copies the message into _MsgError and returns False or Nothing rather
' than throwing.
Imports WELVAVEX.AccesoDatos
''' <summary>
''' Table manager for subcategories; the keys Emp_Id, Categoria_Id and SubCategoria_Id together
''' identify one row, so every filter below repeats all three levels.
''' </summary>
Public Class TSubCategoriaArt
  Inherits ld.AccesoTablas.TManagerTable


    ''' <summary>
    ''' Current record; it is created eagerly so Record_Load, Initialize and the key reads work
    ''' before any caller assigns Col.
    ''' </summary>
    Private _Cols As ld.AccesoTablas.TRegSubCategoriaArt = New ld.AccesoTablas.TRegSubCategoriaArt

    ''' <summary>
    ''' The connection goes to the base class, which exposes it through _Transaccion.Conexion; each
    ''' query object below is built on that connection.
    ''' </summary>
    Public Sub New(pConexion As ld.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the same object the methods read and write, so a caller sets keys through Col before
    ''' a call and reads loaded values from it afterwards; assigning a new record replaces what
    ''' every later call uses.
    ''' </summary>
    Public Property Col As ld.AccesoTablas.TRegSubCategoriaArt
        Get
            Return (_Cols)
        End Get
        Set(ByVal Value As ld.AccesoTablas.TRegSubCategoriaArt)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds one subcategory under the company and category already set in _Cols, numbering it
    ''' itself; on success _Cols.SubCategoria_Id holds the new number for the caller to read.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The insert runs on the same connection as the numbering query below, so both see the
            ' same transaction state.
            Dim _Insert As ld.AccesoDatos.TInsert = New ld.AccesoDatos.TInsert(_Transaccion.Conexion)
            _Insert.Table = "SubCategoria_Articulo"
            ' Emp_Id and Categoria_Id must be set first, because GetNext_Identity takes its
            ' maximum within that pair; if it throws, the Catch below logs the message and Insert
            ' returns False.
            _Cols.SubCategoria_Id = GetNext_Identity()
            _Insert.Into("Emp_Id", New ld.AccesoDatos.TValue(_Cols.Emp_Id))
            _Insert.Into("Categoria_Id", New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
            _Insert.Into("SubCategoria_Id", New ld.AccesoDatos.TValue(_Cols.SubCategoria_Id))
            _Insert.Into("SubCategoria_Nombre", New ld.AccesoDatos.TValue(_Cols.Nombre))
            ' The update date is taken from Now on the machine running this code, not from the
            ' record, so any date the caller put in _Cols is ignored.
            _Insert.Into("SubCategoria_Fec_Actualizacion", New ld.AccesoDatos.TValue(Now))
            ' The image columns are not written here; they stay empty until Modify_Imagenes sets
            ' them one at a time.
            _Insert.Into("SubCategoria_Etiqueta_Titulo", New ld.AccesoDatos.TValue(_Cols.Etiqueta_Titulo))
            _Insert.Into("SubCategoria_Meta_Descripcion", New ld.AccesoDatos.TValue(_Cols.Meta_Descripcion))
            ' A False result from Execute is logged under the name "Insert" and its message kept
            ' in _MsgError; exceptions are logged with ex.Source instead.
            If _Insert.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the name, title label and meta description of the row matching all three keys in
    ''' _Cols and stamps the update date again; the keys and image paths are left unchanged.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Update As ld.AccesoDatos.TUpdate = New ld.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Update.Table = "SubCategoria_Articulo"
            Update.SetValue("SubCategoria_Nombre", New ld.AccesoDatos.TValue(_Cols.Nombre))
            Update.SetValue("SubCategoria_Fec_Actualizacion", New ld.AccesoDatos.TValue(Now))
            Update.SetValue("SubCategoria_Etiqueta_Titulo", New ld.AccesoDatos.TValue(_Cols.Etiqueta_Titulo))
            Update.SetValue("SubCategoria_Meta_Descripcion", New ld.AccesoDatos.TValue(_Cols.Meta_Descripcion))
            ' The three Where calls narrow to a single row, since each key level repeats under the
            ' level above it; with fewer conditions, same-numbered subcategories of other
            ' categories would change too.
            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Emp_Id))
            Update.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
            Update.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.SubCategoria_Id))

            If Update.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Modify")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching the three keys in _Cols; the shown code clears nothing else, so
    ''' _Cols keeps the values of the removed row after the call.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete As ld.AccesoDatos.TDelete = New ld.AccesoDatos.TDelete(_Transaccion.Conexion)
            Delete.Table = "SubCategoria_Articulo"
            ' The same three-key filter as Modify, so exactly one company, category and
            ' subcategory is addressed.
            Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Emp_Id))
            Delete.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
            Delete.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.SubCategoria_Id))
            If Delete.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Remove")
                _MsgError = Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one subcategory by its full key into _Cols and returns True only when a row was found;
    ''' an empty result returns False with the message "No hay datos" and resets _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "Emp_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "Categoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Etiqueta_Titulo"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Meta_Descripcion"))
            ' Both image columns are selected because Record_Load reads each of them by name and
            ' would fail if either column were missing.
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Imagen_Menu"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Imagen_Header"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Emp_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.SubCategoria_Id))
            ' Open returning False means the query failed, which is a different case from a query
            ' that ran and found nothing.
            If _Sql.Open Then
                ' Only a non-empty result replaces _Data, so when nothing matches, the previously
                ' loaded table remains in _Data while _Eof reports the end.
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before Tables.Add so that Record_Load, which reads
                    ' Tables(0).Rows(0), sees this result rather than an older table.
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    ' On no rows, _Eof is set and _Cols is reset, so the keys the caller passed in
                    ' are gone after a miss; set them again before retrying.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListKey")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a second-level subcategory into _Cols through Record_Load, shaping the result so its
    ''' column names match those of SubCategoria_Articulo; the parent keys come from _Cols and the
    ''' level-2 number from pParam.Subcategoria2.
    ''' </summary>
    Public Function ListKeySubCategoria2(ByVal pParam As ld.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            ' With Subcategoria2 equal to 0, no level-2 filter is added below, and the Top 1
            ' prefix on the first selected expression keeps only one row of the parent's children,
            ' so 0 means load the first child found.
            If pParam.Subcategoria2 = 0 Then
                _Sql.Selected(New ld.AccesoDatos.TField("Top 1 A.Emp_Id"))
            Else
                _Sql.Selected(New ld.AccesoDatos.TField("A", "Emp_Id"))
            End If

            _Sql.Selected(New ld.AccesoDatos.TField("A", "Categoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"))
            ' The level-2 name is aliased as SubCategoria_Nombre because Record_Load reads that
            ' name; Record_Load never reads SubCategoria2_Id, so _Cols.SubCategoria_Id keeps the
            ' parent's number.
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria2_Nombre", "SubCategoria_Nombre"))
            ' These four constant-0 columns exist only so that Record_Load finds every column it
            ' reads; since 0 is not DBNull, Record_Load copies 0 into the title, description and
            ' both image paths instead of an empty string.
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Etiqueta_Titulo"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Meta_Descripcion"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Imagen_Header"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Imagen_Menu"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria2_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Emp_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.SubCategoria_Id))
            ' With a non-zero number, the filter pins one row; for example keys 1/4/2 with
            ' Subcategoria2 = 7 load only level-2 row 7 under subcategory 2.
            If pParam.Subcategoria2 <> 0 Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pParam.Subcategoria2))
            End If
            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListKey SubCategoria 2")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same shape as ListKeySubCategoria2 one level down: parent keys from _Cols, the level-2
    ''' number from pParam.Subcategoria2 and the level-3 number from pParam.Subcategoria3.
    ''' </summary>
    Public Function ListKeySubCategoria3(ByVal pParam As ld.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            If pParam.Subcategoria3 = 0 Then
                _Sql.Selected(New ld.AccesoDatos.TField("Top 1 A.Emp_Id"))
            Else
                _Sql.Selected(New ld.AccesoDatos.TField("A", "Emp_Id"))
            End If

            _Sql.Selected(New ld.AccesoDatos.TField("A", "Categoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria3_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria3_Nombre", "SubCategoria_Nombre"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Etiqueta_Titulo"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Meta_Descripcion"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Imagen_Header"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Imagen_Menu"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria3_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Emp_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.SubCategoria_Id))
            ' The level-2 number is always filtered here, so pParam.Subcategoria2 must be set even
            ' when asking for the first level-3 child.
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pParam.Subcategoria2))

            ' Subcategoria3 = 0 leaves this filter out, and together with the Top 1 selection
            ' above it returns the first level-3 row under the given level-2 row.
            If pParam.Subcategoria3 <> 0 Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pParam.Subcategoria3))
            End If
            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListKey SubCategoria 3")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Level-4 variant of the same pattern, with levels 2 and 3 taken from pParam and level 4
    ''' chosen by pParam.Subcategoria4, or the first row found when that value is 0.
    ''' </summary>
    Public Function ListKeySubCategoria4(ByVal pParam As ld.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            If pParam.Subcategoria4 = 0 Then
                _Sql.Selected(New ld.AccesoDatos.TField("Top 1 A.Emp_Id"))
            Else
                _Sql.Selected(New ld.AccesoDatos.TField("A", "Emp_Id"))
            End If

            _Sql.Selected(New ld.AccesoDatos.TField("A", "Categoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria3_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria4_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria4_Nombre", "SubCategoria_Nombre"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Etiqueta_Titulo"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Meta_Descripcion"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Imagen_Header"))
            _Sql.Selected(New ld.AccesoDatos.TValue(0, "SubCategoria_Imagen_Menu"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria4_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Emp_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.SubCategoria_Id))
            ' Both intermediate levels are always filtered, so pParam must carry Subcategoria2 and
            ' Subcategoria3 for any level-4 lookup.
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pParam.Subcategoria2))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pParam.Subcategoria3))

            ' A zero Subcategoria4 adds no filter, leaving the Top 1 selection to return one
            ' level-4 row under the given path.
            If pParam.Subcategoria4 <> 0 Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pParam.Subcategoria4))
            End If
            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListKey SubCategoria 4")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with Id and Nombre pairs of one company's category, sorted by name, and returns
    ''' True even when nothing matches; callers check _Eof to tell an empty result apart.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ld.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id", "Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre", "Nombre"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Empresa))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Categoria))
            ' TipoFiltro chooses at most one extra condition: an exact id, a name match, or, for
            ' any other value, no extra filter so the whole category is listed.
            If Param.TipoFiltro = ld.AccesoTablas.TParam.Id Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = ld.AccesoTablas.TParam.Nombre Then
                ' The name filter uses the Parecido operator with a TConjunto built from the text,
                ' while an exact id uses Igual with a plain TValue.
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre"), OperadoresFiltros.Parecido, New ld.AccesoDatos.TConjunto(Param.Nombre))
            End If
            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre"), TipoOrden.Ascendente)
            If _Sql.Open Then
                ' _Eof is set from the row count before Clear, and the result table is always
                ' added, so an empty table is stored and the call still counts as success.
                _Eof = (_Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Sql.Data)
                _MsgError = ""
                ' Record_Load is not called here, so _Cols is reset rather than filled; the listed
                ' rows are read from _Data by the caller.
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "List")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the subcategories of one company's category as new records, with the same filters
    ''' and ordering as List, without touching _Data or _Cols; returns an empty list when nothing
    ''' matches and Nothing when the query fails.
    ''' </summary>
    Public Function Lista(ByVal Param As ld.AccesoTablas.ParamFilter) As List(Of ld.AccesoTablas.TRegSubCategoriaArt)
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            Dim iLista As New List(Of ld.AccesoTablas.TRegSubCategoriaArt)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id", "Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre", "Nombre"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Etiqueta_Titulo", "EtiquetaTitulo"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Meta_Descripcion", "MetaDescripcion"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Imagen_Header", "ImagenEncabezado"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Imagen_Menu", "ImagenMenu"))

            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Empresa))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Categoria))
            If Param.TipoFiltro = ld.AccesoTablas.TParam.Id Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = ld.AccesoTablas.TParam.Nombre Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre"), OperadoresFiltros.Parecido, New ld.AccesoDatos.TConjunto(Param.Nombre))
            End If
            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre"), TipoOrden.Ascendente)
            If _Sql.Open Then
                ' Each row becomes a new record; DBNull in the optional text columns turns into an
                ' empty string, while Id and Nombre are cast directly and so must be non-null.
                iLista = (From datos In _Sql.Data.Rows
                          Select New ld.AccesoTablas.TRegSubCategoriaArt With _
                              {.SubCategoria_Id = CType(datos("Id"), Integer),
                              .Nombre = CType(datos("Nombre"), String),
                               .Etiqueta_Titulo = IIf(Not IsDBNull(datos("EtiquetaTitulo")), datos("EtiquetaTitulo"), ""),
                                .Meta_Descripcion = IIf(Not IsDBNull(datos("MetaDescripcion")), datos("MetaDescripcion"), ""),
                               .Imagen_Path_Encabezado = IIf(Not IsDBNull(datos("ImagenEncabezado")), datos("ImagenEncabezado"), ""),
                                .Imagen_Path_Menu = IIf(Not IsDBNull(datos("ImagenMenu")), datos("ImagenMenu"), "")}).ToList
            Else
                ' A failed query is turned into an exception so the one Catch below logs it, sets
                ' _MsgError and returns Nothing.
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return iLista
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists every subcategory of a company across all categories, sorted by name, returning only
    ''' the id, name and owning category of each.
    ''' </summary>
    Public Function Lista_Todos(ByVal Param As ld.AccesoTablas.ParamFilter) As List(Of ld.AccesoTablas.TRegSubCategoriaArt)
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            Dim iLista As New List(Of ld.AccesoTablas.TRegSubCategoriaArt)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id", "Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre", "Nombre"))
            ' Categoria_Id is included because, without a category filter, the same
            ' SubCategoria_Id can appear under several categories and only this column tells them
            ' apart.
            _Sql.Selected(New ld.AccesoDatos.TField("A", "Categoria_Id", "Categoria"))

            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Empresa))

            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre"), TipoOrden.Ascendente)
            If _Sql.Open Then
                iLista = (From datos In _Sql.Data.Rows
                          Select New ld.AccesoTablas.TRegSubCategoriaArt With _
                              {.SubCategoria_Id = CType(datos("Id"), Integer),
                              .Nombre = CType(datos("Nombre"), String),
                              .Categoria_Id = CType(datos("Categoria"), Integer)}).ToList
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return iLista
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the level-2 rows under one subcategory as records shaped like subcategories, with the
    ''' level-2 number placed in SubCategoria_Id; the parent path comes from Param.Empresa,
    ''' Param.Categoria and Param.Subcategoria.
    ''' </summary>
    Public Function ListaSubCategoria2(ByVal Param As ld.AccesoTablas.ParamFilter) As List(Of ld.AccesoTablas.TRegSubCategoriaArt)
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            Dim iLista As New List(Of ld.AccesoTablas.TRegSubCategoriaArt)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria2_Id", "Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria2_Nombre", "Nombre"))
            ' The level-2 table is given constant columns under these four aliases so the shared
            ' mapping below works; since 0 is not DBNull, the records receive 0 rather than an
            ' empty string in those fields.
            _Sql.Selected(New TValue(0, "EtiquetaTitulo"))
            _Sql.Selected(New TValue(0, "MetaDescripcion"))
            _Sql.Selected(New TValue(0, "ImagenEncabezado"))
            _Sql.Selected(New TValue(0, "ImagenMenu"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria2_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Empresa))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Categoria))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Subcategoria))
            ' As in Lista, TipoFiltro either pins one level-2 number, matches by name, or adds
            ' nothing.
            If Param.TipoFiltro = ld.AccesoTablas.TParam.Id Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = ld.AccesoTablas.TParam.Nombre Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria2_Nombre"), OperadoresFiltros.Parecido, New ld.AccesoDatos.TConjunto(Param.Nombre))
            End If
            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "SubCategoria2_Nombre"), TipoOrden.Ascendente)
            If _Sql.Open Then
                iLista = (From datos In _Sql.Data.Rows
                          Select New ld.AccesoTablas.TRegSubCategoriaArt With _
                              {.SubCategoria_Id = CType(datos("Id"), Integer),
                              .Nombre = CType(datos("Nombre"), String),
                               .Etiqueta_Titulo = IIf(Not IsDBNull(datos("EtiquetaTitulo")), datos("EtiquetaTitulo"), ""),
                                .Meta_Descripcion = IIf(Not IsDBNull(datos("MetaDescripcion")), datos("MetaDescripcion"), ""),
                               .Imagen_Path_Encabezado = IIf(Not IsDBNull(datos("ImagenEncabezado")), datos("ImagenEncabezado"), ""),
                                .Imagen_Path_Menu = IIf(Not IsDBNull(datos("ImagenMenu")), datos("ImagenMenu"), "")}).ToList
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return iLista
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Level-3 listing under the path given by Param.Empresa, Param.Categoria, Param.Subcategoria
    ''' and Param.Subcategoria2, with the level-3 number mapped into SubCategoria_Id of each record.
    ''' </summary>
    Public Function ListaSubCategoria3(ByVal Param As ld.AccesoTablas.ParamFilter) As List(Of ld.AccesoTablas.TRegSubCategoriaArt)
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            Dim iLista As New List(Of ld.AccesoTablas.TRegSubCategoriaArt)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria3_Id", "Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria3_Nombre", "Nombre"))
            _Sql.Selected(New TValue(0, "EtiquetaTitulo"))
            _Sql.Selected(New TValue(0, "MetaDescripcion"))
            _Sql.Selected(New TValue(0, "ImagenEncabezado"))
            _Sql.Selected(New TValue(0, "ImagenMenu"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria3_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Empresa))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Categoria))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Subcategoria))
            ' The level-2 number is always part of the filter, so Param.Subcategoria2 must be
            ' filled for every level-3 listing.
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Subcategoria2))
            If Param.TipoFiltro = ld.AccesoTablas.TParam.Id Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = ld.AccesoTablas.TParam.Nombre Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria3_Nombre"), OperadoresFiltros.Parecido, New ld.AccesoDatos.TConjunto(Param.Nombre))
            End If
            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "SubCategoria3_Nombre"), TipoOrden.Ascendente)
            If _Sql.Open Then
                iLista = (From datos In _Sql.Data.Rows
                          Select New ld.AccesoTablas.TRegSubCategoriaArt With _
                              {.SubCategoria_Id = CType(datos("Id"), Integer),
                              .Nombre = CType(datos("Nombre"), String),
                                .Etiqueta_Titulo = IIf(Not IsDBNull(datos("EtiquetaTitulo")), datos("EtiquetaTitulo"), ""),
                                .Meta_Descripcion = IIf(Not IsDBNull(datos("MetaDescripcion")), datos("MetaDescripcion"), ""),
                                .Imagen_Path_Encabezado = IIf(Not IsDBNull(datos("ImagenEncabezado")), datos("ImagenEncabezado"), ""),
                                .Imagen_Path_Menu = IIf(Not IsDBNull(datos("ImagenMenu")), datos("ImagenMenu"), "")}).ToList
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return iLista
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Level-4 listing, filtered by the full path down to Param.Subcategoria3 and mapping the
    ''' level-4 number into SubCategoria_Id, with the same placeholder columns and null handling as
    ''' the other levels.
    ''' </summary>
    Public Function ListaSubCategoria4(ByVal Param As ld.AccesoTablas.ParamFilter) As List(Of ld.AccesoTablas.TRegSubCategoriaArt)
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            Dim iLista As New List(Of ld.AccesoTablas.TRegSubCategoriaArt)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria4_Id", "Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria4_Nombre", "Nombre"))
            _Sql.Selected(New TValue(0, "EtiquetaTitulo"))
            _Sql.Selected(New TValue(0, "MetaDescripcion"))
            _Sql.Selected(New TValue(0, "ImagenEncabezado"))
            _Sql.Selected(New TValue(0, "ImagenMenu"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria4_Articulo", "A", True))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Empresa))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Categoria))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Subcategoria))
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Subcategoria2))
            ' Every intermediate level is filtered, so a level-4 list always belongs to exactly
            ' one level-3 row.
            _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Subcategoria3))
            If Param.TipoFiltro = ld.AccesoTablas.TParam.Id Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = ld.AccesoTablas.TParam.Nombre Then
                _Sql.Where(New ld.AccesoDatos.TField("A", "SubCategoria4_Nombre"), OperadoresFiltros.Parecido, New ld.AccesoDatos.TConjunto(Param.Nombre))
            End If
            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "SubCategoria4_Nombre"), TipoOrden.Ascendente)
            If _Sql.Open Then
                iLista = (From datos In _Sql.Data.Rows
                          Select New ld.AccesoTablas.TRegSubCategoriaArt With _
                              {.SubCategoria_Id = CType(datos("Id"), Integer),
                              .Nombre = CType(datos("Nombre"), String),
                              .Etiqueta_Titulo = IIf(Not IsDBNull(datos("EtiquetaTitulo")), datos("EtiquetaTitulo"), ""),
                               .Meta_Descripcion = IIf(Not IsDBNull(datos("MetaDescripcion")), datos("MetaDescripcion"), ""),
                               .Imagen_Path_Encabezado = IIf(Not IsDBNull(datos("ImagenEncabezado")), datos("ImagenEncabezado"), ""),
                               .Imagen_Path_Menu = IIf(Not IsDBNull(datos("ImagenMenu")), datos("ImagenMenu"), "")}).ToList
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If
            Return iLista
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads every subcategory of a company together with its category's id and name into _Data,
    ''' without filling _Cols.
    ''' </summary>
    Public Function ListCategoriaSubCategoria(ByVal pEmpresa As Integer) As Boolean
        Try
            Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Id", "Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("A", "SubCategoria_Nombre", "Nombre"))
            _Sql.Selected(New ld.AccesoDatos.TField("B", "Categoria_Id", "Categoria_Id"))
            _Sql.Selected(New ld.AccesoDatos.TField("B", "Categoria_Nombre", "Categoria_Nombre"))
            _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria_Articulo", "A", True))
            ' Two From entries plus the field-to-field conditions below join the tables; a
            ' subcategory row pairs with a category row only when both Emp_Id and Categoria_Id
            ' agree.
            _Sql.From(New ld.AccesoDatos.TFrom("Categoria_Articulo", "B", True))
            ' Comparing against another TField rather than a TValue makes this a column
            ' comparison, which is what links the two tables.
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TField("B", "Emp_Id"))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TField("B", "Categoria_Id"))
            _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pEmpresa))
            ' Sorting by category id first, then by subcategory id, keeps each category's
            ' subcategories together; for example rows 1/1, 1/2, 2/1 come out in that order.
            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "Categoria_Id"), TipoOrden.Ascendente)
            _Sql.OrdenBy(New ld.AccesoDatos.TField("A", "SubCategoria_Id"), TipoOrden.Ascendente)
            If _Sql.Open Then
                _Eof = (_Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "ListCategoriaSubCategoria")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one flat parent-and-child list for a company by combining a category query and a
    ''' subcategory query, storing the combined table in _Data with the columns Padre, Id and
    ''' Nombre.
    ''' </summary>
    Public Function ListCategoriaSubCategoria_CA(ByVal pEmpresa As Integer) As Boolean
        Try
            Dim _SqlCat As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            Dim _SqlSubCat As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
            Dim _Union As ld.accesodatos.TUnion = New ld.accesodatos.TUnion(_Transaccion.Conexion)
            With _SqlCat
                ' Category rows carry the constant 0 as Padre, which marks them as top-level
                ' entries next to subcategory rows.
                .Selected(New ld.AccesoDatos.TValue(0, "Padre"))
                .Selected(New ld.AccesoDatos.TField("C", "Categoria_Id", "Id"))
                .Selected(New ld.AccesoDatos.TField("C", "Categoria_Nombre", "Nombre"))
                .From(New ld.AccesoDatos.TFrom("Categoria_Articulo", "C", True))
                .Where(New ld.AccesoDatos.TField("C", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pEmpresa))
            End With
            With _SqlSubCat
                ' Subcategory rows use their category's id as Padre, so category 3 appears as (0,
                ' 3, name) and its subcategory 2 as (3, 2, name).
                .Selected(New ld.AccesoDatos.TField("C", "Categoria_Id", "Padre"))
                .Selected(New ld.AccesoDatos.TField("S", "Subcategoria_Id", "Id"))
                .Selected(New ld.AccesoDatos.TField("S", "Subcategoria_Nombre", "Nombre"))
                .From(New ld.AccesoDatos.TFrom("Categoria_Articulo", "C", True))
                .From(New ld.AccesoDatos.TFrom("SubCategoria_Articulo", "S", True))
                .Where(New ld.AccesoDatos.TField("C", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(pEmpresa))
                .Where(New ld.AccesoDatos.TField("S", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TField("C", "Emp_Id"))
                .Where(New ld.AccesoDatos.TField("S", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TField("C", "Categoria_Id"))
                ' The empty table alias makes these sort terms refer to the output names Padre and
                ' Nombre rather than a table column.
                .OrdenBy(New ld.AccesoDatos.TField("", "Padre"), TipoOrden.Ascendente)
                .OrdenBy(New ld.AccesoDatos.TField("", "Nombre"), TipoOrden.Ascendente)
            End With
            ' The category query is added before the subcategory query, and both select the same
            ' three columns in the same order as the union requires.
            _Union.AddSql(_SqlCat)
            _Union.AddSql(_SqlSubCat)
            If _Union.Open Then
                _Eof = (_Union.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_Union.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Union.MSG_Error, "ListCategoriaSubCategoria_CA")
                _MsgError = _Union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores one image path of the row identified by the three keys in _Cols; Imagen_Tipo chooses
    ''' which column is written.
    ''' </summary>
    Public Function Modify_Imagenes() As Boolean
        Try
            Dim Update As ld.AccesoDatos.TUpdate = New ld.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Update.Table = "SubCategoria_Articulo"
            ' Type "1" writes the header path from Imagen_Path_Encabezado and type "2" writes the
            ' menu path from Imagen_Path_Menu; the other path column is left unchanged.
            If _Cols.Imagen_Tipo = "1" Then
                Update.SetValue("SubCategoria_Imagen_Header", New TValue(_Cols.Imagen_Path_Encabezado))
            ElseIf _Cols.Imagen_Tipo = "2" Then
                Update.SetValue("SubCategoria_Imagen_Menu", New TValue(_Cols.Imagen_Path_Menu))
            End If

            ' The same three-key filter as Modify, so only one subcategory's image changes.
            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            Update.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubCategoria_Id))
            If Update.Execute Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Modify_Imagenes")
                _MsgError = Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols; it runs only after a ListKey
    ''' method has checked that at least one row exists and has put that table first.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only row 0 is read, so when several rows match, the rest stay in _Data and _Cols shows
        ' the first.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.SubCategoria_Id = .Item("SubCategoria_Id")
            ' Null text columns become empty strings; the three key columns are assigned without a
            ' null check, so they must be non-null in the result.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("SubCategoria_Nombre")), .Item("SubCategoria_Nombre"), "")
            _Cols.Etiqueta_Titulo = IIf(Not IsDBNull(.Item("SubCategoria_Etiqueta_Titulo")), .Item("SubCategoria_Etiqueta_Titulo"), "")
            _Cols.Meta_Descripcion = IIf(Not IsDBNull(.Item("SubCategoria_Meta_Descripcion")), .Item("SubCategoria_Meta_Descripcion"), "")
            _Cols.Imagen_Path_Encabezado = IIf(Not IsDBNull(.Item("SubCategoria_Imagen_Header")), .Item("SubCategoria_Imagen_Header"), "")
            _Cols.Imagen_Path_Menu = IIf(Not IsDBNull(.Item("SubCategoria_Imagen_Menu")), .Item("SubCategoria_Imagen_Menu"), "")
        End With
    End Sub

    ''' <summary>
    ''' Returns the next subcategory number inside the company and category held in _Cols, numbering
    ''' each category separately from 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Sql As ld.accesodatos.TQuery = New ld.accesodatos.TQuery(_Transaccion.Conexion)
        ' MAX is aliased as Maximo so the result can be read by that name below.
        _Sql.Selected(New ld.AccesoDatos.TMax(New TField("A", "SubCategoria_Id"), "Maximo"))
        _Sql.From(New ld.AccesoDatos.TFrom("SubCategoria_Articulo", "A", True))
        ' Filtering by both Emp_Id and Categoria_Id means another category's numbers do not affect
        ' this result.
        _Sql.Where(New ld.AccesoDatos.TField("A", "Emp_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Emp_Id))
        _Sql.Where(New ld.AccesoDatos.TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New ld.AccesoDatos.TValue(_Cols.Categoria_Id))
        If _Sql.Open Then
            ' MAX over no rows yields DBNull, so an empty category starts at 1.
            If IsDBNull(_Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            End If
            ' Otherwise the result is one above the highest existing number; for example existing
            ' numbers 1, 2 and 5 give 6, so gaps are never filled.
            Return _Sql.Data.Rows(0).Item("Maximo") + 1
        Else
            Throw New Exception(_Sql.MSG_Error)
        End If
    End Function
End Class
