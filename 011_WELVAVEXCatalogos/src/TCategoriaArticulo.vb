' Reads and writes rows of the Categoria_Articulo table for one company, using a single
' TRegCategoriaArticulo buffer (Col) as both input and output. Callers fill Col with Emp_Id and
' Categoria_Id (plus the texts for writes), then call Insert, Modify, Remove, Modify_Imagenes or
' ListKey. ListKey stores its result table in the inherited _Data, and Record_Load copies the
' first row of that table back into Col. List fills _Data with an Id/Nombre table, while Lista,
' ListaSubNiveles, List_Categoria_Existencias and CategoriaArticulo_ListaEcommerce return typed
' lists projected with LINQ from the query rows. Public methods catch exceptions, log them through
' Save_Msg, copy the text to _MsgError and return False or Nothing, whereas GetNext_Identity
' throws and leaves the catching to its caller.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros


''' <summary>
''' Specializes TManagerTable for Categoria_Articulo, whose row key is the pair Emp_Id plus
''' Categoria_Id, as every single-row WHERE in this class shows.
''' </summary>
Public Class TCategoriaArticulo
    Inherits TManagerTable

#Region "Propiedades"

    ''' <summary>
    ''' Shared record buffer: it is the input for writes and key lookups and the output of
    ''' Record_Load, and List, plus ListKey when no row is found, reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegCategoriaArticulo
    ''' <summary>
    ''' The setter swaps the whole buffer, so a record object handed in is the one later methods
    ''' read and overwrite; for example, Insert writes the new Categoria_Id into it.
    ''' </summary>
    Public Property Col() As TRegCategoriaArticulo
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegCategoriaArticulo)
            _Cols = Value
        End Set
    End Property


#End Region

#Region " Manejo de la Tabla "

    ''' <summary>
    ''' The connection goes to the base class, and every query here is built on
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Inserta una nueva categoria de articulo en la tabla
    ''' </summary>
    ''' <returns>True/False</returns>
    Public Overrides Function Insert() As Boolean

        Try
            '++
            Dim sql As New TInsert(_Transaccion.Conexion)

            ' The key is computed before the insert and kept in _Cols, so after success the caller
            ' reads the new id from Col.Categoria_Id; if GetNext_Identity throws, the Catch below
            ' returns False, and _Cols keeps the computed id even when the insert itself fails.
            _Cols.Categoria_Id = Me.GetNext_Identity

            sql.Table = "Categoria_Articulo"

            ' Only company, key, name, title label, meta description and the timestamp are
            ' written; the image columns are filled later through Modify_Imagenes.
            sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            sql.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            sql.Into("Categoria_Nombre", New TValue(_Cols.Nombre))
            ' Now is the clock of the machine running this code, not the database server's clock.
            sql.Into("Categoria_Fec_Actualizacion", New TValue(Now))
            sql.Into("Categoria_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
            sql.Into("Categoria_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))



            ' Execute reports failure by returning False with the text in MSG_Error, which is
            ' logged and copied to _MsgError so callers can read it after a False result.
            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Insert")
                _MsgError = sql.MSG_Error
                Return False
            End If
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            ' The exception path mirrors the Execute failure path, but it logs ex.Source where the
            ' other path logs the method name.
            _MsgError = ex.Message
            Return False
            '++
        End Try

    End Function

    ''' <summary>
    ''' Actualiza los campos de la categoria de articulo
    ''' </summary>
    ''' <returns>True/False</returns>
    Public Overrides Function Modify() As Boolean
        Try
            '++
            Dim sql As New TUpdate(_Transaccion.Conexion)

            sql.Table = "Categoria_Articulo"

            ' Key columns are not in the SET list, so an update cannot move a row to another
            ' company or id, and the image paths are left as they are.
            sql.SetValue("Categoria_Nombre", New TValue(_Cols.Nombre))
            sql.SetValue("Categoria_Fec_Actualizacion", New TValue(Now))
            sql.SetValue("Categoria_Etiqueta_Titulo", New TValue(_Cols.Etiqueta_Titulo))
            sql.SetValue("Categoria_Meta_Descripcion", New TValue(_Cols.Meta_Descripcion))

            ' Both key parts are needed; with only Emp_Id, every category of the company would
            ' receive the same name and texts.
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Categoria_Id"), OperadoresFiltros.igual, New TValue(_Cols.Categoria_Id))

            If sql.Execute Then
                Return True
            Else
                ' The operation name passed to Save_Msg tells in the log which of the table
                ' methods failed.
                Save_Msg(Me, sql.MSG_Error, "Modify")
                _MsgError = sql.MSG_Error
                Return False
            End If
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
            '++
        End Try

    End Function

    ''' <summary>
    ''' Borra la categoria establecida en la clave primaria
    ''' </summary>
    ''' <returns>True/False</returns>
    Public Overrides Function Remove() As Boolean
        Try
            '++
            Dim sql As New TDelete(_Transaccion.Conexion)

            sql.Table = "Categoria_Articulo"

            ' Filtering on the full key limits the delete to the one category identified by Col.
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Categoria_Id"), OperadoresFiltros.igual, New TValue(_Cols.Categoria_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Remove")
                _MsgError = sql.MSG_Error
                Return False
            End If
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
            '++
        End Try

    End Function

    ''' <summary>
    ''' Carga la categoria especifica en la colección de acuerdo a los criterios
    ''' </summary>
    ''' <returns>True/False</returns>
    Public Overrides Function ListKey() As Boolean
        Try
            '++
            Dim sql As New TQuery(_Transaccion.Conexion)

            ' These are exactly the columns Record_Load reads by name, so a field added to
            ' Record_Load needs a matching Selected here.
            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Categoria_Id"))
            sql.Selected(New TField("A", "Categoria_Nombre"))
            sql.Selected(New TField("A", "Categoria_Etiqueta_Titulo"))
            sql.Selected(New TField("A", "Categoria_Meta_Descripcion"))
            sql.Selected(New TField("A", "Categoria_Imagen_Menu"))
            sql.Selected(New TField("A", "Categoria_Imagen_Header"))

            sql.From(New TFrom("Categoria_Articulo", "A", True))

            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Categoria_Id"), OperadoresFiltros.igual, New TValue(_Cols.Categoria_Id))

            ' There are three outcomes. Rows found loads _Data and Col and returns True. No rows
            ' sets _Eof, resets Col and returns False with "No hay datos". A failed query leaves
            ' _Data and Col as they were.
            If sql.Open Then
                If sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before Tables.Add so that _Data holds only this result and
                    ' Record_Load's Tables(0) refers to it.
                    Call Me.Clear()
                    Me._Data.Tables.Add(sql.Data)

                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()

                    Return False
                End If
            Else
                ' The failure is logged under "ListKey" and its text is kept in _MsgError for the
                ' caller.
                Save_Msg(Me, sql.MSG_Error, "ListKey")
                _MsgError = sql.MSG_Error
                Return False
            End If
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
            '++
        End Try

    End Function


    ''' <summary>
    ''' Carga las categorias creadas en la colección
    ''' </summary>
    ''' <returns>True/False</returns>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            '++
            Dim sql As New TQuery(_Transaccion.Conexion)


            ' Only Id and Nombre are placed in _Data, under those aliases; Record_Load cannot be
            ' applied to this table because it reads the unaliased column names.
            sql.Selected(New TField("A", "Categoria_Id", "Id"))
            sql.Selected(New TField("A", "Categoria_Nombre", "Nombre"))


            sql.From(New TFrom("Categoria_Articulo", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))

            ' TipoFiltro picks the extra filter: Id matches one category, Nombre applies Parecido
            ' to the text wrapped in TConjunto, and any other value lists every category of
            ' Param.Empresa.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                sql.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If


            ' Sorting is by name, so callers get the categories alphabetically rather than in id
            ' order.
            sql.OrdenBy(New TField("A", "Categoria_Nombre"), TipoOrden.Ascendente)


            If sql.Open Then

                ' Unlike ListKey, an empty result still returns True, so callers check Eof to tell
                ' the cases apart; 0 rows set _Eof to True and 3 rows set it to False.
                _Eof = IIf(sql.RowCount > 0, False, True)

                Call Me.Clear()
                Me._Data.Tables.Add(sql.Data)

                _MsgError = ""
                ' Col is reset because it no longer matches any row now held in _Data.
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return False
            End If
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
            '++
        End Try

    End Function


    ''' <summary>
    ''' Retorna la lista de Categorias de articulo que obedecen al criterio del filtro
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCategoriaArticulo)

        ' Builds the list straight from sql.Data and leaves _Data, _Eof and Col untouched.
        Try
            '++
            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim Temp As New List(Of TRegCategoriaArticulo)

            ' These aliases are the names the LINQ projection reads below, so renaming one needs
            ' the matching A(...) change.
            sql.Selected(New TField("A", "Categoria_Id", "Id"))
            sql.Selected(New TField("A", "Categoria_Nombre", "Nombre"))
            sql.Selected(New TField("A", "Categoria_Etiqueta_Titulo", "EtiquetaTitulo"))
            sql.Selected(New TField("A", "Categoria_Meta_Descripcion", "MetaDescripcion"))
            sql.Selected(New TField("A", "Categoria_Imagen_Header", "ImagenEncabezado"))
            sql.Selected(New TField("A", "Categoria_Imagen_Menu", "ImagenMenu"))


            sql.From(New TFrom("Categoria_Articulo", "A", True))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                ' Same filter rules as List: by exact id, by Parecido on the name, or none beyond
                ' the company.
                sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                sql.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If


            sql.OrdenBy(New TField("A", "Categoria_Nombre"), TipoOrden.Ascendente)

            If sql.Open() Then

                ' Nullable text columns become empty strings, so a category with no meta
                ' description yields Meta_Descripcion = "", while Id and Nombre are taken as they
                ' come. An empty result gives an empty list, and a failed Open throws into the
                ' Catch so the caller gets Nothing.
                Temp = (From A In sql.Data.Rows.Cast(Of Object)()
                        Select New TRegCategoriaArticulo With {
                            .Categoria_Id = A("Id"),
                            .Nombre = A("Nombre"),
                            .Etiqueta_Titulo = IIf(IsDBNull(A("EtiquetaTitulo")) = False, A("EtiquetaTitulo"), ""),
                            .Meta_Descripcion = IIf(IsDBNull(A("MetaDescripcion")) = False, A("MetaDescripcion"), ""),
                            .Imagen_Path_Encabezado = IIf(IsDBNull(A("ImagenEncabezado")) = False, A("ImagenEncabezado"), ""),
                            .Imagen_Path_Menu = IIf(IsDBNull(A("ImagenMenu")) = False, A("ImagenMenu"), "")
                        }).ToList()

            Else
                Throw New Exception(sql.MSG_Error)
            End If

            Return Temp
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
            '++
        End Try

    End Function

    ''' <summary>
    ''' Retorna la lista de Categorias y subniveles de categorias de articulo
    ''' </summary>
    Public Function ListaSubNiveles(ByVal Param As ParamFilter) As List(Of TRegCategoriaArticulo)
        Try

            '++
            Dim Temp As New List(Of TRegCategoriaArticulo)


            Dim Pars As TRegParamGenerales = Nothing

            ' The general parameters supply SubNivelesCategoria, the depth of the category tree to
            ' return, which decides which joins and columns go into the query and which mapping
            ' runs below.
            Dim ParGen As New TParametrosGeneral(Me._Transaccion.Conexion)

            If ParGen.Load Then
                Pars = ParGen.Param

            End If

            Dim sql As New TQuery(_Transaccion.Conexion)

            ' Each TJoin is chained on the previous level's key columns: B matches on category, C
            ' adds SubCategoria_Id, D adds SubCategoria2_Id, and E adds SubCategoria3_Id.
            Dim Jn1 As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "B", True)

            ' The company filter for B sits on the join condition rather than the main WHERE, so
            ' with the left join a category without subcategories still produces a row.
            Jn1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            Jn1.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.igual, New TField("A", "Categoria_Id"))

            Dim Jn2 As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "C", True)

            Jn2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
            Jn2.Where(New TField("C", "Categoria_Id"), OperadoresFiltros.igual, New TField("B", "Categoria_Id"))
            Jn2.Where(New TField("C", "SubCategoria_Id"), OperadoresFiltros.igual, New TField("B", "SubCategoria_Id"))

            Dim Jn3 As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "D", True)

            Jn3.Where(New TField("D", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
            Jn3.Where(New TField("D", "Categoria_Id"), OperadoresFiltros.igual, New TField("C", "Categoria_Id"))
            Jn3.Where(New TField("D", "SubCategoria_Id"), OperadoresFiltros.igual, New TField("C", "SubCategoria_Id"))
            Jn3.Where(New TField("D", "SubCategoria2_Id"), OperadoresFiltros.igual, New TField("C", "SubCategoria2_Id"))


            Dim Jn4 As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "E", True)

            Jn4.Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
            Jn4.Where(New TField("E", "Categoria_Id"), OperadoresFiltros.igual, New TField("D", "Categoria_Id"))
            Jn4.Where(New TField("E", "SubCategoria_Id"), OperadoresFiltros.igual, New TField("D", "SubCategoria_Id"))
            Jn4.Where(New TField("E", "SubCategoria2_Id"), OperadoresFiltros.igual, New TField("D", "SubCategoria2_Id"))
            Jn4.Where(New TField("E", "SubCategoria3_Id"), OperadoresFiltros.igual, New TField("D", "SubCategoria3_Id"))


            ' Category and first subcategory columns are always selected, which is why the lowest
            ' level the mapping below handles is 2.
            sql.Selected(New TField("A", "Categoria_Id", "CategoriaId"))
            sql.Selected(New TField("A", "Categoria_Nombre", "CategoriaNombre"))

            sql.Selected(New TField("B", "SubCategoria_Id", "SubCategoria"))
            sql.Selected(New TField("B", "SubCategoria_Nombre", "SubNombre"))
            sql.Selected(New TField("B", "Consecutivo", "ConsecutivoSubCategoria"))

            ' Column sets grow with the level: for SubNivelesCategoria = 4, the A, B, C and D
            ' columns are selected and the E columns are skipped.
            If Pars.SubNivelesCategoria >= 3 Then
                sql.Selected(New TField("C", "SubCategoria2_Id", "SubCategoria2"))
                sql.Selected(New TField("C", "SubCategoria2_Nombre", "SubNombre2"))
                sql.Selected(New TField("C", "Consecutivo", "ConsecutivoSub2"))
            End If

            If Pars.SubNivelesCategoria >= 4 Then
                sql.Selected(New TField("D", "SubCategoria3_Id", "SubCategoria3"))
                sql.Selected(New TField("D", "SubCategoria3_Nombre", "SubNombre3"))
                sql.Selected(New TField("D", "Consecutivo", "ConsecutivoSub3"))
            End If

            If Pars.SubNivelesCategoria >= 5 Then
                sql.Selected(New TField("E", "SubCategoria4_Id", "SubCategoria4"))
                sql.Selected(New TField("E", "SubCategoria4_Nombre", "SubNombre4"))
                sql.Selected(New TField("E", "Consecutivo", "ConsecutivoSub4"))
            End If

            sql.From(New TFrom("Categoria_Articulo", "A", True))

            '-- FROM 
            sql.From(Jn1)
            ' Each join is added under the same threshold as its columns, so every selected alias
            ' has its table in FROM.
            If Pars.SubNivelesCategoria >= 3 Then sql.From(Jn2)
            If Pars.SubNivelesCategoria >= 4 Then sql.From(Jn3)
            If Pars.SubNivelesCategoria >= 5 Then sql.From(Jn4)

            '-- WHERE
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))


            ' Same filter rules as List, applied to the top category only; subcategory rows come
            ' along through the joins.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                sql.Where(New TField("A", "Categoria_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            sql.OrdenBy(New TField("A", "Categoria_Nombre"), TipoOrden.Ascendente)

            If sql.Open() Then

                ' Each case reads only the aliases selected for that level; for example, Case 3
                ' reads SubCategoria2 columns, which exist only because the level is at least 3. A
                ' level outside 2 to 5 matches no case, and the empty Temp is returned.
                Select Case Pars.SubNivelesCategoria
                    Case 2

                        ' One item is produced per result row, so a category with three
                        ' subcategories appears three times. DBNull ids and consecutives become
                        ' Nothing, and DBNull names become empty strings.
                        Temp = (From A In sql.Data.Rows.Cast(Of Object)()
                                Select New TRegCategoriaArticulo With {
                                    .Categoria_Id = A("CategoriaId"),
                                    .Nombre = A("CategoriaNombre"),
                                    .SubCategoria_Id = IIf(IsDBNull(A("SubCategoria")) = False, A("SubCategoria"), Nothing),
                                    .SubCategoriaNombre = IIf(IsDBNull(A("SubNombre")) = False, A("SubNombre"), ""),
                                    .ConsecutivoSubCategoria = IIf(IsDBNull(A("ConsecutivoSubCategoria")) = False, A("ConsecutivoSubCategoria"), Nothing)
                                }).ToList()

                    Case 3
                        Temp = (From A In sql.Data.Rows.Cast(Of Object)()
                                Select New TRegCategoriaArticulo With {
                                    .Categoria_Id = A("CategoriaId"),
                                    .Nombre = A("CategoriaNombre"),
                                    .SubCategoria_Id = IIf(IsDBNull(A("SubCategoria")) = False, A("SubCategoria"), Nothing),
                                    .SubCategoriaNombre = IIf(IsDBNull(A("SubNombre")) = False, A("SubNombre"), ""),
                                    .ConsecutivoSubCategoria = IIf(IsDBNull(A("ConsecutivoSubCategoria")) = False, A("ConsecutivoSubCategoria"), Nothing),
                                    .SubCategoria2_Id = IIf(IsDBNull(A("SubCategoria2")) = False, A("SubCategoria2"), Nothing),
                                    .SubCategoria2Nombre = IIf(IsDBNull(A("SubNombre2")) = False, A("SubNombre2"), ""),
                                    .ConsecutivoSubCategoria2 = IIf(IsDBNull(A("ConsecutivoSub2")) = False, A("ConsecutivoSub2"), Nothing)
                                }).ToList()

                    Case 4

                        Temp = (From A In sql.Data.Rows.Cast(Of Object)()
                                Select New TRegCategoriaArticulo With {
                                    .Categoria_Id = A("CategoriaId"),
                                    .Nombre = A("CategoriaNombre"),
                                    .SubCategoria_Id = IIf(IsDBNull(A("SubCategoria")) = False, A("SubCategoria"), Nothing),
                                    .SubCategoriaNombre = IIf(IsDBNull(A("SubNombre")) = False, A("SubNombre"), ""),
                                    .ConsecutivoSubCategoria = IIf(IsDBNull(A("ConsecutivoSubCategoria")) = False, A("ConsecutivoSubCategoria"), Nothing),
                                    .SubCategoria2_Id = IIf(IsDBNull(A("SubCategoria2")) = False, A("SubCategoria2"), Nothing),
                                    .SubCategoria2Nombre = IIf(IsDBNull(A("SubNombre2")) = False, A("SubNombre2"), ""),
                                    .ConsecutivoSubCategoria2 = IIf(IsDBNull(A("ConsecutivoSub2")) = False, A("ConsecutivoSub2"), Nothing),
                                    .SubCategoria3_Id = IIf(IsDBNull(A("SubCategoria3")) = False, A("SubCategoria3"), Nothing),
                                    .SubCategoria3Nombre = IIf(IsDBNull(A("SubNombre3")) = False, A("SubNombre3"), ""),
                                    .ConsecutivoSubCategoria3 = IIf(IsDBNull(A("ConsecutivoSub3")) = False, A("ConsecutivoSub3"), Nothing)
                                }).ToList()

                    Case 5

                        ' The deepest mapping fills all four subcategory levels, each with its id,
                        ' name and Consecutivo, taking the last level from the E aliases selected
                        ' only when the level is 5.
                        Temp = (From A In sql.Data.Rows.Cast(Of Object)()
                                Select New TRegCategoriaArticulo With {
                                    .Categoria_Id = A("CategoriaId"),
                                    .Nombre = A("CategoriaNombre"),
                                    .SubCategoria_Id = IIf(IsDBNull(A("SubCategoria")) = False, A("SubCategoria"), Nothing),
                                    .SubCategoriaNombre = IIf(IsDBNull(A("SubNombre")) = False, A("SubNombre"), ""),
                                    .ConsecutivoSubCategoria = IIf(IsDBNull(A("ConsecutivoSubCategoria")) = False, A("ConsecutivoSubCategoria"), Nothing),
                                    .SubCategoria2_Id = IIf(IsDBNull(A("SubCategoria2")) = False, A("SubCategoria2"), Nothing),
                                    .SubCategoria2Nombre = IIf(IsDBNull(A("SubNombre2")) = False, A("SubNombre2"), ""),
                                    .ConsecutivoSubCategoria2 = IIf(IsDBNull(A("ConsecutivoSub2")) = False, A("ConsecutivoSub2"), Nothing),
                                    .SubCategoria3_Id = IIf(IsDBNull(A("SubCategoria3")) = False, A("SubCategoria3"), Nothing),
                                    .SubCategoria3Nombre = IIf(IsDBNull(A("SubNombre3")) = False, A("SubNombre3"), ""),
                                    .ConsecutivoSubCategoria3 = IIf(IsDBNull(A("ConsecutivoSub3")) = False, A("ConsecutivoSub3"), Nothing),
                                    .SubCategoria4_Id = IIf(IsDBNull(A("SubCategoria4")) = False, A("SubCategoria4"), Nothing),
                                    .SubCategoria4Nombre = IIf(IsDBNull(A("SubNombre4")) = False, A("SubNombre4"), ""),
                                    .ConsecutivoSubCategoria4 = IIf(IsDBNull(A("ConsecutivoSub4")) = False, A("ConsecutivoSub4"), Nothing)
                                }).ToList()


                End Select


                Return Temp

            Else
                ' Throwing sends query failures to the same Catch as runtime errors, so both give
                ' Nothing.
                Throw New Exception(sql.MSG_Error)
            End If
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
            '++
        End Try

    End Function


    ''' <summary>
    ''' Retorna una lista con las existencias de las categorias de un deposito en particular
    ''' </summary>
    Public Function List_Categoria_Existencias(ByVal Param As ParamFilter) As List(Of TRegCategoriaArticulo)

        Try
            '++
            Dim Existencia As New TSum(New TField("AxB", "AxB_Existencia"), "Categoria_Existencia")
            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim lista As New List(Of TRegCategoriaArticulo)


            '++
            '-- SELECT ---------------------------------------------------------------------------------------------
            '++
            sql.Selected(New TField("A", "Categoria_Id", "Categoria_Id"))
            sql.Selected(New TField("A", "Categoria_Nombre", "Categoria_Nombre"))
            sql.Selected(Existencia)

            '++
            '-- FROM 
            '++
            sql.From(New TFrom("Categoria_Articulo", "A", True))
            ' The four tables are listed in FROM and linked only through WHERE equalities:
            ' category to Articulo_Info by Emp_Id and Categoria_Id, and article to
            ' Articulo_x_Bodega and Articulo_x_Sucursal by Emp_Id and Articulo_Id.
            sql.From(New TFrom("Articulo_Info", "B", True))
            sql.From(New TFrom("Articulo_x_Bodega", "AxB", True))
            sql.From(New TFrom("Articulo_x_Sucursal", "AxS", True))

            '++
            '-- WHERE
            '++
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            ' Categoria_Id > 0 leaves out any category whose id is zero or below.
            sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Mayor, New TValue(0))

            ' Stock is restricted to the company, branch and warehouse in Param, so a category
            ' none of whose articles has a row in that warehouse is absent from the result.
            sql.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
            sql.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.igual, New TValue(Param.Sucursal))
            sql.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.igual, New TValue(Param.Bodega))

            ' Tying AxB to AxS on company, branch and article keeps only stock rows for articles
            ' that are also registered for that branch.
            sql.Where(New TField("AXB", "Emp_ID"), OperadoresFiltros.igual, New TField("AXS", "Emp_ID"))
            sql.Where(New TField("AXB", "Suc_ID"), OperadoresFiltros.igual, New TField("AXS", "Suc_ID"))

            sql.Where(New TField("AXB", "Articulo_Id"), OperadoresFiltros.igual, New TField("AXS", "Articulo_Id"))

            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
            sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.igual, New TField("B", "Categoria_Id"))

            sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("AxB", "Emp_Id"))
            sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.igual, New TField("AxB", "Articulo_Id"))

            sql.Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TField("AXS", "Emp_id"))
            sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.igual, New TField("AXS", "Articulo_Id"))

            '++
            '-- Orden
            '++
            sql.OrdenBy("A", "Categoria_Nombre", TipoOrden.Ascendente)

            If sql.Open() Then
                ' One item is produced per result row, holding id, name and summed stock; the
                ' other record fields stay at their initial values.
                lista = (From A In sql.Data.Rows.Cast(Of Object)()
                         Select New TRegCategoriaArticulo With {
                             .Categoria_Id = A("Categoria_Id"),
                             .Nombre = A("Categoria_Nombre"),
                             .Existencia = A("Categoria_Existencia")
                         }).ToList()
            Else
                Throw New Exception(sql.MSG_Error)
            End If

            Return lista

            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
            '++
        End Try

    End Function

    ''' <summary>
    ''' Actualiza los campos de la Imagen
    ''' </summary>
    ''' <returns>True/False</returns>
    Public Function Modify_Imagenes() As Boolean
        Try
            '++
            Dim sql As New TUpdate(_Transaccion.Conexion)

            sql.Table = "Categoria_Articulo"

            ' Imagen_Tipo selects the column: "1" writes the header path from
            ' Imagen_Path_Encabezado, "2" writes the menu path from Imagen_Path_Menu, and each
            ' call changes at most one image column.
            If _Cols.Imagen_Tipo = "1" Then
                sql.SetValue("Categoria_Imagen_Header", New TValue(_Cols.Imagen_Path_Encabezado))
            ElseIf _Cols.Imagen_Tipo = "2" Then
                sql.SetValue("Categoria_Imagen_Menu", New TValue(_Cols.Imagen_Path_Menu))
            End If

            ' The full key limits the image change to the single category held in Col.
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Categoria_Id"), OperadoresFiltros.igual, New TValue(_Cols.Categoria_Id))

            If sql.Execute Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Modify_Imagenes")
                _MsgError = sql.MSG_Error
                Return False
            End If
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
            '++
        End Try

    End Function

    ''' <summary>
    ''' Precondition: _Data.Tables(0) holds at least one row with the columns ListKey selects.
    ''' Initialize first clears fields this method does not set. Emp_Id and Categoria_Id are read
    ''' directly as the key, while every text column maps DBNull to an empty string.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        '++
        Me._Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Categoria_Id = .Item("Categoria_Id")
            Me._Cols.Nombre = IIf(IsDBNull(.Item("Categoria_Nombre")) = False, .Item("Categoria_Nombre"), "")
            Me._Cols.Etiqueta_Titulo = IIf(IsDBNull(.Item("Categoria_Etiqueta_Titulo")) = False, .Item("Categoria_Etiqueta_Titulo"), "")
            Me._Cols.Meta_Descripcion = IIf(IsDBNull(.Item("Categoria_Meta_Descripcion")) = False, .Item("Categoria_Meta_Descripcion"), "")
            Me._Cols.Imagen_Path_Encabezado = IIf(IsDBNull(.Item("Categoria_Imagen_Header")) = False, .Item("Categoria_Imagen_Header"), "")
            Me._Cols.Imagen_Path_Menu = IIf(IsDBNull(.Item("Categoria_Imagen_Menu")) = False, .Item("Categoria_Imagen_Menu"), "")
        End With
        '++
    End Sub

    ''' <summary>
    ''' The next id is MAX(Categoria_Id) + 1 within the company: with ids 1, 2 and 7 the result is
    ''' 8, and for a company with no categories MAX yields NULL and the result is 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        '++
        Dim sql As New TQuery(_Transaccion.Conexion)

        sql.Selected(New TMax(New TField("A", "Categoria_Id"), "Maximo"))
        sql.From(New TFrom("Categoria_Articulo", "A", True))

        sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))

        If sql.Open Then
            If IsDBNull(sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' Unlike the public methods, this one throws instead of logging; Insert's Catch turns
            ' the exception into a False result.
            Throw New Exception(sql.MSG_Error)
        End If
    End Function


#End Region


    ''' <summary>
    ''' Retorna la lista de Categorias (Que se usan en el ECOMMERCE) de acuerdo a una empresa
    ''' </summary>
    Public Function CategoriaArticulo_ListaEcommerce(pEmp_Id As Integer) As List(Of TRegCategoriaArticulo)

        ' Returns the company, id and name of every category of pEmp_Id, with no ordering or
        ' further filter. The outcomes differ: rows give a filled list, zero rows give an empty
        ' list, a failed Open gives Nothing without logging, and an exception gives Nothing after
        ' Save_Msg.
        Try
            '++
            Dim sql As New TQuery(_Transaccion.Conexion)
            Dim Temp As New List(Of TRegCategoriaArticulo)

            sql.Selected(New TField("A", "Emp_Id", "EmpId"))
            sql.Selected(New TField("A", "Categoria_Id", "Id"))
            sql.Selected(New TField("A", "Categoria_Nombre", "Nombre"))


            sql.From(New TFrom("Categoria_Articulo", "A", True))
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))

            If sql.Open() Then
                If sql.RowCount > 0 Then
                    Temp = (From A In sql.Data.Rows.Cast(Of Object)()
                            Select New TRegCategoriaArticulo With {
                                .Emp_Id = A("EmpId"),
                                .Categoria_Id = A("Id"),
                                .Nombre = A("Nombre")
                            }).ToList()
                End If


            Else
                ' This path does not call Save_Msg or set _MsgError, so a Nothing result here
                ' carries no message.
                Temp = Nothing
            End If

            Return Temp
            '++
        Catch ex As Exception
            '++
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
            '++
        End Try
    End Function

End Class
