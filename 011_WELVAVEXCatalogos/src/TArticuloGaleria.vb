' Manages the gallery images of catalog articles: rows in Articulo_Galeria, and the per-article
' link rows in Articulo_Imagenes that record which images an article shows and which one is
' principal. Every operation reads its input from the shared _Cols record or from a ParamFilter
' and runs its SQL through builder objects on _Transaccion.Conexion. Articles in a variable set
' keep their gallery rows under the set's id, which Obtener_DatosArticulo resolves, while link
' rows stay per article. Because of that, Insert, Lista_ImagenActiva and
' Asociar_ImagenesyPrincipal branch on whether the article is a set member other than the set id.
' Failures end as a False or Nothing return, or for Determina_Equivalente as the unchanged id,
' with the text in _MsgError; most methods also log it through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.BITACORASQL
Imports Welvavex.Parametros

''' <summary>
''' Table manager for Articulo_Galeria that overrides the insert, modify, remove, list and
''' record-load hooks of TManagerTable and adds helpers for principal flags and variable-set copies.
''' </summary>
Public Class TArticuloGaleria
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Campos"

    ''' <summary>
    ''' Current record shared by most methods: callers fill it before Insert, Modify or Remove, and
    ''' ListKey, Record_Load, Lista_ImagenActiva and Asociar_ImagenesyPrincipal write into it.
    ''' </summary>
    Private _Cols As New TRegArticuloGaleria
    ''' <summary>
    ''' Hands the connection to the base class; every query below is built on _Transaccion.Conexion
    ''' rather than on pConexion directly.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Assigning a new instance replaces the record that every later call reads and writes.
    ''' </summary>
    Public Property Col As TRegArticuloGaleria
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegArticuloGaleria)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Metodos"
    ' ****************************************************************** INSERT
    Public Overrides Function Insert() As Boolean
        ' Inserts a gallery row for _Cols, renames its image from the new id, and keeps principal
        ' flags and link rows consistent. Example: for variation "A100-R" of set "A100", with
        ' Principal on and Auto_Asocia off, Obtener_DatosArticulo turns pArtId into "A100" and
        ' pArtPrinc into False. The gallery row is then filed under the set without the principal
        ' flag, while the variation's own link row written below carries it.
        Dim _Tabla_Bitacora As String = "Articulo_Imagenes"
        Try

            ' pArtVariable is always overwritten from the article row; pArtId and pArtPrinc keep
            ' these starting values unless the article is a set member other than the set id.
            Dim pArtVariable As Boolean = False
            Dim pArtId As String = _Cols.Articulo_Id
            Dim pArtPrinc As Boolean = _Cols.Principal

            'obtiene los datos necesarios
            If Not Obtener_DatosArticulo(pArtVariable, pArtId, pArtPrinc) Then
                Return False
            End If

            ' The empty Then covers a variation with Auto_Asocia on: its old principal flags are
            ' left for Modificar_Variaciones to clear across the set's members. Every other
            ' principal insert first clears this article's current principal in both tables.
            If _Cols.Principal Then

                If pArtVariable And (pArtId <> _Cols.Articulo_Id) And _Cols.Auto_Asocia Then
                Else
                    If Not Quita_Imagen_Principal() Then
                        Return False
                    End If
                End If
            End If

            ' The gallery row goes under pArtId, which is the set id for a variation, and stores
            ' pArtPrinc rather than _Cols.Principal.
            Dim ITable As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            ITable.Table = "Articulo_Galeria"
            ITable.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            ITable.Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(pArtId))
            ITable.Into("Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            ITable.Into("Principal", New WELVAVEX.AccesoDatos.TValue(pArtPrinc))
            ITable.Into("Auto_Asocia", New WELVAVEX.AccesoDatos.TValue(_Cols.Auto_Asocia))
            ITable.Into("Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            ' Later steps either throw into the Catch or return False from a helper; in both cases
            ' _MsgError holds the message.
            If ITable.Execute Then

                Dim Query As New TQuery(_Transaccion.Conexion)
                Dim _Modify As WELVAVEX.AccesoDatos.TUpdate
                Dim qts As String()

                ' Reads the last identity value this session generated as the new row's id. The
                ' renamed file name and the update below depend on it.
                Query.Selected(New WELVAVEX.AccesoDatos.TField("@@IDENTITY"))

                If Query.Open Then
                    _Cols.Id = CInt(Query.Data.Rows(0).Item(0))
                End If

                ' The new name is the stored article id, "--", the new gallery id, a dot and the
                ' text after the last dot. Example: "foto.jpg" for article "A100" with id 57
                ' becomes "A100--57.jpg". A name with no dot keeps its given form.
                qts = _Cols.Nombre.Split("."c)

                If qts.Length > 1 Then
                    _Cols.Nombre = pArtId & "--" & _Cols.Id.ToString & "." & qts(qts.Length - 1)
                End If

                ' Writes the renamed file name back to the row just inserted. The name also stays
                ' in _Cols.Nombre, where the link rows written below and by Modificar_Variaciones
                ' read it as their path.
                _Modify = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                _Modify.Table = "Articulo_Galeria"
                _Modify.SetValue("Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
                _Modify.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Galeria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Id))

                If Not _Modify.Execute Then
                    Throw New Exception(_Modify.MSG_Error)
                End If

                ' Same test as before the insert. The variation-with-Auto_Asocia case is skipped
                ' here because Modificar_Variaciones inserts a link row for every set member
                ' except the set id, and that includes this article.
                If _Cols.Principal Then

                    If pArtVariable And (pArtId <> _Cols.Articulo_Id) And _Cols.Auto_Asocia Then
                    Else
                        'registra la imagen principal
                        ITable.Clear()
                        ' The link row is keyed by _Cols.Articulo_Id, the article actually
                        ' requested, not by pArtId, so a variation gets its own link even though
                        ' its gallery row sits under the set.
                        ITable.Table = _Tabla_Bitacora
                        ITable.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                        ITable.Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                        ITable.Into("Imagen_Path", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
                        ITable.Into("Imagen_Principal", New WELVAVEX.AccesoDatos.TValue(_Cols.Principal))
                        ITable.Into("Imagen_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                        If Not ITable.Execute Then
                            Throw New Exception(ITable.MSG_Error)
                        End If
                    End If

                End If

                ' With Auto_Asocia on for any article of a variable set, the image is copied as
                ' link rows to the other members. pArtId is the set id here, or the article's own
                ' id when the article is the set head.
                If pArtVariable And _Cols.Auto_Asocia Then
                    If Not Modificar_Variaciones(pArtId) Then
                        Return False
                    End If
                End If

                Return True
            Else
                Save_Msg(Me, ITable.MSG_Error, "Insert")
                _MsgError = ITable.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ' ****************************************************************** Modify
    Public Overrides Function Modify() As Boolean

        ' Rewrites the name, principal flag and date of the gallery row with id _Cols.Id. Unlike
        ' Insert, it leaves Articulo_Imagenes and the principal flags of other rows as they are.
        Try

            Dim _Modify As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            _Modify.Table = "Articulo_Galeria"
            _Modify.SetValue("Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            _Modify.SetValue("Principal", New WELVAVEX.AccesoDatos.TValue(_Cols.Principal))
            _Modify.SetValue("Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            _Modify.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Galeria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Id))

            If _Modify.Execute Then
                Return True
            Else
                Save_Msg(Me, _Modify.MSG_Error, "Update")
                _MsgError = _Modify.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ' ****************************************************************** Remove
    Public Overrides Function Remove() As Boolean

        ' Deletes the image's link rows first, then the gallery row itself. Link rows are matched
        ' only by company and path, so every article holding that path loses it, including the
        ' copies Modificar_Variaciones made across a set. If the id is not found, the initial
        ' values above reach the first delete and the second delete matches nothing.
        Try

            Dim pImagen_Path As String = ""
            Dim pEmp_Id As Integer = 0
            Dim _query As New TQuery(_Transaccion.Conexion)

            _query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            _query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))
            _query.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Galeria", "A", True))
            _query.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Galeria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Id))
            If _query.Open Then
                If _query.RowCount > 0 Then
                    pEmp_Id = _query.Data.Rows(0).Item("Emp_Id")
                    pImagen_Path = _query.Data.Rows(0).Item("Nombre")
                End If
            End If
            Dim _delete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            _delete.Table = "Articulo_Imagenes"
            _delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            _delete.Where(New WELVAVEX.AccesoDatos.TField("Imagen_Path"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pImagen_Path))
            If Not _delete.Execute Then
                Throw New Exception(_delete.MSG_Error)
            End If

            _delete.Clear()
            _delete.Table = "Articulo_Galeria"
            _delete.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Galeria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Id))
            If _delete.Execute Then
            Else
                Throw New Exception(_delete.MSG_Error)
            End If


            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#Region "Consultas"

    ''' <summary>
    ''' Loads the one gallery row whose id is _Cols.Id into _Data and then, through Record_Load,
    ''' into _Cols. Record_Load reads the first row of the first table and needs this query's
    ''' unaliased column names. With no match it sets _Eof, resets _Cols and returns False with a
    ''' no-data message.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Galeria_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Principal"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Galeria", "A", True))

            _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Galeria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                _MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the gallery of Param.Empresa for the article that Determina_Equivalente maps
    ''' Param.Articulo to, with the id aliased as Id. The result is added to _Data with no clearing
    ''' in this method, _Cols is reset rather than loaded, and an empty result still returns True.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Galeria_Id", "Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Principal"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Galeria", "A", True))

            _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Data.Tables.Add(_Query.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                End If
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "List")
                _MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but maps each row into a new TRegArticuloGaleria, leaving _Data
    ''' untouched. Returns an empty list when nothing matches and Nothing on failure, with the
    ''' reason in _MsgError.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegArticuloGaleria)

        Try

            Dim _Query As New TQuery(_Transaccion.Conexion)
            Dim Lst_ArtCat As List(Of TRegArticuloGaleria) = Nothing

            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Galeria_Id", "Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))
            _Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Principal"))
            _Query.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Galeria", "A", True))

            _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            _Query.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))

            If _Query.Open Then
                Lst_ArtCat = (From A In _Query.Data.Rows
                              Select New TRegArticuloGaleria With {
                                  .Id = A("Id"),
                                  .Articulo_Id = A("Articulo_Id"),
                                  .Nombre = A("Nombre"),
                                  .Principal = A("Principal")
                                }).ToList
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            Return Lst_ArtCat
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Lists every gallery image filed for the article's set, or for the article itself when it is
    ''' not a set member. For each image it flags whether the requested article has a link row
    ''' (Activa) and whether that link is principal. It writes Param's company and article into
    ''' _Cols as a side effect, and unlike List it does not apply Determina_Equivalente.
    ''' </summary>
    Public Function Lista_ImagenActiva(ByVal Param As ParamFilter) As List(Of TRegArticuloGaleria)

        Try
            Dim pArtVariable As Boolean = False
            Dim pArtId As String = Param.Articulo
            Dim Lst_ArtCat As New List(Of TRegArticuloGaleria)

            _Cols.Emp_Id = Param.Empresa
            _Cols.Articulo_Id = Param.Articulo

            Dim pArtPrinc As Boolean = False

            'obtiene los datos necesarios
            If Not Obtener_DatosArticulo(pArtVariable, pArtId, pArtPrinc) Then
                Return Nothing
            End If

            ' A left join keeps gallery rows that have no matching link row; for those, the B
            ' columns come back null.
            Dim _Join As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Articulo_Imagenes", "B", True)

            _Join.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
            ' For a variation, gallery rows belong to the set id, so link rows are matched against
            ' the requested article id instead of A.Articulo_Id. Example: gallery rows of "A100"
            ' are joined to the link rows of "A100-R".
            If pArtVariable And (pArtId <> _Cols.Articulo_Id) Then
                _Join.Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
            Else
                _Join.Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"))
            End If
            _Join.Where(New WELVAVEX.AccesoDatos.TField("A", "Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Imagen_Path"))

            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("A", "Articulo_Galeria_Id", "Id"))
            _Query.Selected(New TField("A", "Articulo_Id"))
            _Query.Selected(New TField("A", "Nombre"))
            ' Without a link row, Principal is false and Activa is 0; with one, Principal comes
            ' from its Imagen_Principal and Activa is 1.
            _Query.Selected(New TField("", "case when B.Emp_Id is null then convert(bit,0) else B.Imagen_Principal end", "Principal"))
            _Query.Selected(New TField("", "case when B.Emp_Id is null then 0 else 1 end", "Activa"))
            _Query.From(New TFrom("Articulo_Galeria", "A", True))
            _Query.From(_Join)

            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' pArtId is the set id for a variation, so all of the set's images are listed, not
            ' only those already linked.
            _Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArtId))

            If _Query.Open Then
                Lst_ArtCat = (From A In _Query.Data.Rows
                              Select New TRegArticuloGaleria With {
                                .Id = A("Id"),
                                .Articulo_Id = A("Articulo_Id"),
                                .Nombre = A("Nombre"),
                                .Principal = A("Principal"),
                                .Activa = A("Activa")
                              }).ToList
            Else
                Throw New Exception(_Query.MSG_Error)
            End If

            Return Lst_ArtCat
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Makes one article's link rows match a chosen set of gallery ids and, when pId_Principal is
    ''' positive, marks that image as principal. Example: principal 57 and a list holding ids 57 and
    ''' 60 give pids "57,57,60" once the trailing comma is cut. Link rows whose path is the name of
    ''' any gallery outside 57 and 60 are deleted, missing links for 57 and 60 are inserted, then 57
    ''' becomes principal.
    ''' </summary>
    Public Function Asociar_ImagenesyPrincipal(ByVal pId_Principal As Integer, pArticulo As TRegArticulo,
                                               pLista As List(Of TRegArticuloGaleria)) As Boolean
        Try

            'Limpiar las imagenes y poner la principal
            _Cols.Emp_Id = pArticulo.Emp_Id
            _Cols.Articulo_Id = pArticulo.Articulo_Id
            _Cols.Id = pId_Principal

            Dim pArtVariable As Boolean = False
            Dim pArtId As String = _Cols.Articulo_Id
            Dim pImagen As String = ""
            Dim _query As New TQuery(_Transaccion.Conexion)
            Dim _Modify As New TInsert(_Transaccion.Conexion)
            Dim _Update As New TUpdate(_Transaccion.Conexion)
            Dim pids As String

            ' Only a variable article needs its set id looked up. Otherwise pArtVariable stays
            ' False and pArtId stays the article's own id, so the gallery-row principal update
            ' below always runs.
            If pArticulo.Variable Then
                Dim pArtPrinc As Boolean = False
                If Not Obtener_DatosArticulo(pArtVariable, pArtId, pArtPrinc) Then
                    Return False
                End If
            End If

            'determina si elimina imagenes
            pids = ""
            ' pids is the comma-separated list of ids to keep, passed as text to TConjunto. A
            ' principal that is also in pLista appears twice, which an IN list tolerates.
            If pId_Principal > 0 Then
                pids = pId_Principal.ToString & ","
            End If

            If pLista.Count > 0 Then
                For Each iconta As TRegArticuloGaleria In pLista
                    pids = pids & iconta.Id.ToString & ","
                Next
            End If

            If pids <> "" Then
                ' Cuts the trailing comma; Mid and Len count from 1.
                pids = Mid(pids, 1, Len(pids) - 1)
            End If

            _query.Clear()
            _query.Selected(New TField("Nombre"))
            _query.From(New TFrom("Articulo_Galeria", True))
            ' Not opened here. It becomes the delete's subquery: names of all galleries outside
            ' pids, with no company or article filter of its own; the delete's own filters narrow
            ' it.
            _query.Where(New TField("Articulo_Galeria_Id"), OperadoresFiltros.No_En, New TConjunto(pids))
            'ELIMINA LAS IMAGENES DEL DIRECTORIO
            Dim _delete As New TDelete(_Transaccion.Conexion)
            _delete.Table = "Articulo_Imagenes"
            _delete.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            _delete.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
            ' With an empty pids the subquery filter is skipped, and every link row of this
            ' company and article is deleted.
            If pids <> "" Then
                _delete.Where(New TField("Imagen_Path"), OperadoresFiltros.En, Nothing, _query)
            End If
            If Not _delete.Execute Then
                Throw New Exception(_delete.MSG_Error)
            End If

            'AGREGA LAS IMAGENES SELECCIONADAS EN LA TABLA DE DIRECTORIOS
            If pids <> "" Then
                ' Rebuilt as the paths this article already links, so the insert below skips
                ' images already linked.
                _query.Clear()
                _query.Selected(New TField("Imagen_Path"))
                _query.From(New TFrom("Articulo_Imagenes", True))
                _query.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
                _query.Where(New WELVAVEX.AccesoDatos.TField("Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))

                ' Insert-select from Articulo_Galeria: one non-principal link row for each kept
                ' gallery id whose name this article lacks, with Emp_Id and the path taken from
                ' the gallery row.
                _Modify.Clear()
                _Modify.Table = "Articulo_Imagenes"
                _Modify.Into("Emp_Id", New TField("Emp_Id"))
                _Modify.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                _Modify.Into("Imagen_Path", New TField("Nombre"))
                _Modify.Into("Imagen_Principal", New TValue(False))
                _Modify.Into("Imagen_Fec_Actualizacion", New TValue(Now))

                _Modify.From(New TFrom("Articulo_Galeria", True))
                _Modify.Where(New TField("Articulo_Galeria_Id"), OperadoresFiltros.En, New TConjunto(pids))
                _Modify.Where(New TField("Nombre"), OperadoresFiltros.No_En, Nothing, _query)
                ' This step returns False directly instead of throwing, so it bypasses the Catch
                ' but still leaves _MsgError set.
                If Not _Modify.Execute Then
                    _MsgError = _Modify.MSG_Error
                    Return False
                End If
            End If

            'VERIFICA EL PRINCIPAL
            If _Cols.Id > 0 Then
                ' Clears the previous principal in both tables for this company and article before
                ' the new one is set.
                If Not Quita_Imagen_Principal() Then
                    Return False
                End If
                _query.Clear()
                _query.Selected(New TField("Nombre"))
                _query.From(New TFrom("Articulo_Galeria", True))
                _query.Where(New TField("Articulo_Galeria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If _query.Open Then
                    If _query.RowCount > 0 Then
                        pImagen = _query.Data.Rows(0).Item("Nombre")
                    End If
                End If

                ' For a variation, the gallery row belongs to the set and its Principal flag is
                ' left alone; only the variation's link row is marked below.
                If pArtVariable And (_Cols.Articulo_Id <> pArtId) Then
                Else
                    'Galeria
                    _Update.Clear()
                    _Update.Table = "Articulo_Galeria"
                    _Update.SetValue("Principal", New TValue(True))
                    _Update.SetValue("Fec_Actualizacion", New TValue(Now))
                    _Update.Where(New TField("Articulo_Galeria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                    If Not _Update.Execute Then
                        Throw New Exception(_Update.MSG_Error)
                    End If
                End If
                'IMAGENES
                _Update.Clear()
                ' The link row is found by company, this article and the principal's file name,
                ' because link rows are keyed here by path rather than by gallery id.
                _Update.Table = "Articulo_Imagenes"
                _Update.SetValue("Imagen_Principal", New TValue(True))
                _Update.SetValue("Imagen_Fec_Actualizacion", New TValue(Now))
                _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                _Update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                _Update.Where(New TField("Imagen_Path"), OperadoresFiltros.Igual, New TValue(pImagen))
                If Not _Update.Execute Then
                    Throw New Exception(_Update.MSG_Error)
                End If

            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

#End Region

#Region "Metodos Overrides"
    ' ********************************************************************************************
    '                              DEFINICION DE METODOS DE LA TABLA
    ' ********************************************************************************************        
    Protected Overrides Sub Record_Load()

        ' Copies the first row of the first table in _Data into _Cols using ListKey's column
        ' names; fields not read here keep the values Initialize gives them.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Articulo_Galeria_Id")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Nombre = .Item("Nombre")
            _Cols.Principal = .Item("Principal")
        End With

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function


#End Region

#Region "Metodos de Clase"

    ''' <summary>
    ''' Maps an article id for List and Lista. It first checks Articulo_Equivalente, where the id is
    ''' an Equivalente_Id, then Dum14, where it is a Dum_Id; otherwise it returns the id itself.
    ''' Example: a row with Equivalente_Id "B7" and Articulo_Id "A100" maps "B7" to "A100" without
    ''' checking Dum14. Query errors and exceptions also return the given id, with the message left
    ''' in _MsgError.
    ''' </summary>
    Function Determina_Equivalente(pEmp_id As Integer, pArt_id As String) As String
        'BUSCA SI EL ARTICULO ES EQUIVALENTE,SI LO ES BUSCA EL ORIGINAL
        'PARA DETERMINAR EL DUM
        Try
            Dim _Query_2 As New TQuery(_Transaccion.Conexion)

            _Query_2.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            _Query_2.From(New WELVAVEX.AccesoDatos.TFrom("Articulo_Equivalente", "A", True))
            _Query_2.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_id))
            _Query_2.Where(New WELVAVEX.AccesoDatos.TField("A", "Equivalente_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArt_id))
            If _Query_2.Open Then
                If _Query_2.RowCount > 0 Then
                    Return _Query_2.Data.Rows(0).Item("Articulo_Id")
                Else
                    ' Second lookup, reached only when no equivalence row matched.
                    _Query_2.Clear()
                    _Query_2.Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                    _Query_2.From(New WELVAVEX.AccesoDatos.TFrom("Dum14", "A", True))
                    _Query_2.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_id))
                    _Query_2.Where(New WELVAVEX.AccesoDatos.TField("A", "Dum_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pArt_id))
                    If _Query_2.Open Then
                        If _Query_2.RowCount > 0 Then
                            Return _Query_2.Data.Rows(0).Item("Articulo_Id")
                        Else
                            Return pArt_id
                        End If
                    Else
                        Save_Msg(Me, _Query_2.MSG_Error, "Determina_Equivalente")
                        _MsgError = _Query_2.MSG_Error
                        Return pArt_id
                    End If
                End If
            Else
                Save_Msg(Me, _Query_2.MSG_Error, "Determina_Equivalente")
                _MsgError = _Query_2.MSG_Error
                Return pArt_id
            End If

        Catch ex As Exception
            ' Logs the exception's Source in place of the method name used by the other handlers.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return pArt_id
        End Try

    End Function

    ''' <summary>
    ''' Marks as principal the first gallery row the query returns for _Cols' company and article.
    ''' With no ORDER BY, the database decides which row comes first. No rows counts as success.
    ''' Unlike Quita_Imagen_Principal, it touches neither Articulo_Imagenes nor the update date.
    ''' </summary>
    Private Function Establecer_Imagen_Principal() As Boolean

        Try

            Dim pId_Principal As Integer = 0
            'Determina el principal de la lista actualizada
            Dim _query As New TQuery(_Transaccion.Conexion)
            _query.Selected(New TField("Articulo_Galeria_Id"))
            _query.From(New TFrom("Articulo_Galeria", True))
            _query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If _query.Open Then
                If _query.RowCount > 0 Then
                    pId_Principal = _query.Data.Rows(0).Item("Articulo_Galeria_Id")
                    Dim _Update As New TUpdate(_Transaccion.Conexion)

                    _Update.Table = "Articulo_Galeria"
                    _Update.SetValue("Principal", New TValue(True))
                    _Update.Where(New TField("Articulo_Galeria_Id"), OperadoresFiltros.Igual, New TValue(pId_Principal))

                    If Not _Update.Execute Then
                        _MsgError = _Update.MSG_Error
                        Return False
                    End If

                    Return True
                Else
                    Return True
                End If
            Else
                _MsgError = _query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the principal flag and stamps the date on every principal row of _Cols' company and
    ''' article, first in Articulo_Galeria and then in Articulo_Imagenes. _Cols.Emp_Id and
    ''' _Cols.Articulo_Id must be set before the call, since they are the only filters besides the
    ''' flag.
    ''' </summary>
    Private Function Quita_Imagen_Principal() As Boolean

        Try

            Dim _Update As New TUpdate(_Transaccion.Conexion)

            _Update.Table = "Articulo_Galeria"
            _Update.SetValue("Principal", New TValue(False))
            _Update.SetValue("Fec_Actualizacion", New TValue(Now))
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            _Update.Where(New TField("Principal"), OperadoresFiltros.Igual, New TValue(True))
            If Not _Update.Execute Then
                Throw New Exception(_Update.MSG_Error)
            End If

            _Update.Clear()
            _Update.Table = "Articulo_Imagenes"
            _Update.SetValue("Imagen_Principal", New TValue(False))
            _Update.SetValue("Imagen_Fec_Actualizacion", New TValue(Now))
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            _Update.Where(New TField("Imagen_Principal"), OperadoresFiltros.Igual, New TValue(True))
            If Not _Update.Execute Then
                Throw New Exception(_Update.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Quita_Imagen_Principal")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the current image as link rows to the other members of set
    ''' pArticulo_Variable_Conjunto within _Cols' company. When the image is principal, it first
    ''' clears the principal flag on those members' link rows, so the new row is left as their
    ''' principal.
    ''' </summary>
    Private Function Modificar_Variaciones(pArticulo_Variable_Conjunto As String) As Boolean
        Try

            If _Cols.Principal Then
                'Realiza la asociacion en las variaciones si es principal borra todas las imagenes principales de la variacion
                Dim _Modify As New TUpdate(_Transaccion.Conexion)

                _Modify.Table = "Articulo_Imagenes"
                _Modify.SetValue("Imagen_Principal", New TValue(False))
                _Modify.SetValue("Imagen_Fec_Actualizacion", New TValue(Now))

                _Modify.From(New TFrom("Articulo_Imagenes", "A", True))
                _Modify.From(New TFrom("Articulo", "B", True))
                _Modify.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                _Modify.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
                _Modify.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' Either branch excludes the set id itself, since the Else runs only when the set
                ' id equals _Cols.Articulo_Id. Example: set "A100" with members "A100", "A100-R"
                ' and "A100-B" touches only the last two.
                If pArticulo_Variable_Conjunto <> _Cols.Articulo_Id Then
                    _Modify.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(pArticulo_Variable_Conjunto))
                Else
                    _Modify.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Articulo_Id))
                End If

                _Modify.Where(New TField("B", "Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(pArticulo_Variable_Conjunto))
                _Modify.Where(New TField("A", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(True))
                If Not _Modify.Execute Then
                    Throw New Exception(_Modify.MSG_Error)
                End If
            End If

            'INSERTA LAS IMAGENES
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            ' Insert-select from Articulo: one link row per set member other than the set id, with
            ' company and article from the member row and path and principal flag from _Cols.
            _Insert.Table = "Articulo_Imagenes"

            _Insert.Into("Emp_Id", New TField("Emp_Id"))
            _Insert.Into("Articulo_Id", New TField("Articulo_Id"))
            _Insert.Into("Imagen_Path", New TValue(_Cols.Nombre))
            _Insert.Into("Imagen_Principal", New TValue(_Cols.Principal))
            _Insert.Into("Imagen_Fec_Actualizacion", New TValue(Now))

            _Insert.From(New TFrom("Articulo", True))
            _Insert.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            If pArticulo_Variable_Conjunto <> _Cols.Articulo_Id Then
                _Insert.Where(New TField("Articulo_Id"), OperadoresFiltros.Diferente, New TValue(pArticulo_Variable_Conjunto))
            Else
                _Insert.Where(New TField("Articulo_Id"), OperadoresFiltros.Diferente, New TValue(_Cols.Articulo_Id))
            End If
            _Insert.Where(New TField("Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(pArticulo_Variable_Conjunto))
            If Not _Insert.Execute Then
                Throw New Exception(_Insert.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Variaciones")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the Articulo row for _Cols' company and article, and always copies its
    ''' Articulo_Variable into pArtVariable. Only for a variable article that is not itself the set
    ''' id do pArtId become Articulo_Variable_Conjunto and pArtPrincipal become False; otherwise
    ''' both keep the caller's values. Example: "A100-R" in set "A100" yields pArtId "A100". A
    ''' missing article or a failed query returns False with the message logged.
    ''' </summary>
    Private Function Obtener_DatosArticulo(ByRef pArtVariable As Boolean,
                                           ByRef pArtId As String, ByRef pArtPrincipal As Boolean) As Boolean
        Try
            Dim _query As New TQuery(_Transaccion.Conexion)
            _query.Selected(New TField("A", "Emp_Id"))
            _query.Selected(New TField("A", "Articulo_Id"))
            _query.Selected(New TField("A", "Articulo_Variable"))
            _query.Selected(New TField("A", "Articulo_Variable_Conjunto"))
            _query.From(New TFrom("Articulo", "A", True))
            _query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If _query.Open Then
                If _query.RowCount > 0 Then
                    pArtVariable = _query.Data.Rows(0).Item("Articulo_Variable")
                    If pArtVariable Then
                        If _Cols.Articulo_Id <> _query.Data.Rows(0).Item("Articulo_Variable_Conjunto") Then
                            pArtId = _query.Data.Rows(0).Item("Articulo_Variable_Conjunto")
                            pArtPrincipal = False
                        End If
                    End If
                Else
                    Throw New Exception("El articulo no existe")
                End If
            Else
                Throw New Exception(_query.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_DatosArticulo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
