' Keeps the links between article specifications and specification groups in
' Articulo_Especif_x_Grupo, and reads and writes each article's specification values in
' Articulo_Especificacion. Every statement is built with the WELVAVEX.AccesoDatos query objects on
' _Transaccion.Conexion. Insert, Remove, ListKey, ModifyOneRow and Existe_Especificacion_x_Grupo
' all work on the three-part key held in _Cols (Emp_Id, Espec_Id, GrupoEsp_Id), so a caller sets
' or loads _Cols first. Modify fills _Cols from each row of _Data and then reuses the same
' helpers. Several read methods call Clear and add their result table to _Data, setting _Eof and
' _MsgError for the caller to inspect. Failed statements and caught exceptions are logged through
' MENSAJES.Metodos.Save_Msg and come back as False, Nothing or an empty string, not as a thrown
' exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TEspecificacionesXGrupos

    Inherits TManagerTable
    ''' <summary>
    ''' Current record. Insert, Remove, ListKey and the existence check read its three key columns,
    ''' and Record_Load or the caller fills them. Modify overwrites it row by row, so after Modify
    ''' it holds the key of the last row it reached.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegEspecificacionesXGrupos
    ''' <summary>
    ''' Link flag read only by ModifyOneRow, where VB converts it to Boolean. It must hold
    ''' convertible text such as "True", "False" or a number, where any nonzero number counts as
    ''' True.
    ''' </summary>
    Private _Asociado As String = ""

    Public Property Col() As WELVAVEX.AccesoTablas.TRegEspecificacionesXGrupos
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegEspecificacionesXGrupos)
            _Cols = value
        End Set
    End Property

    Public Property Asociado() As String
        Get
            Return _Asociado
        End Get
        Set(ByVal Value As String)
            _Asociado = Value
        End Set
    End Property

    ''' <summary>
    ''' Hands the connection to TManagerTable; every statement in this class is then built on
    ''' _Transaccion.Conexion from the base class.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' Adds one group link from the key in _Cols and stamps GrupoEsp_Fec_Actualizacion with the
    ''' local time from Now. A failed execute copies the statement's error into _MsgError and
    ''' returns False. An exception is handled the same way using its message.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

            Sql.Table = "Articulo_Especif_x_Grupo"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("GrupoEsp_Id", New TValue(_Cols.GrupoEsp_Id))
            Sql.Into("Espec_Id", New TValue(_Cols.Espec_Id))
            Sql.Into("GrupoEsp_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute Then

                Return True

            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")

                _MsgError = Sql.MSG_Error

                Return False
            End If

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Synchronises group links from _Data.Tables(0), whose rows must carry Emp_Id, Espec_Id,
    ''' GrupoEsp_Id and a Boolean-convertible Asociado. For example, a row with Asociado True whose
    ''' key already exists only gets its date refreshed. A row with True and no stored link is
    ''' inserted, and a row with False goes to Remove. Processing stops at the first failed
    ''' statement, so the rows before it have already been written.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' With no DataSet loaded, nothing touches the database: the call sets "No hay datos"
            ' and returns False.
            If Not IsNothing(_Data) Then
                Dim row As DataRow = Nothing
                ' The update and insert objects are created once and reused for every row. Each is
                ' cleared after a successful execute, before the next row sets its own table,
                ' values and filters.
                Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

                Dim SqlIns As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                For Each row In _Data.Tables(0).Rows
                    ' Copying the row's key into _Cols is what lets Existe_Especificacion_x_Grupo
                    ' and Remove act on this row, since both read only _Cols.
                    _Cols.Emp_Id = row("Emp_Id")
                    _Cols.Espec_Id = row("Espec_Id")
                    _Cols.GrupoEsp_Id = row("GrupoEsp_Id")


                    ' VB converts Asociado to Boolean here. A DBNull or text that cannot be
                    ' converted throws, and the whole call ends in the Catch with False.
                    If row("Asociado") Then
                        ' An existing link keeps its key and only gets a new date. A failed
                        ' existence query also returns False, so that case takes the insert
                        ' branch.
                        If Existe_Especificacion_x_Grupo() Then

                            Sql.Table = "Articulo_Especif_x_Grupo"
                            ' Only the timestamp is set. The filter on all three key columns
                            ' limits the update to this link's rows.
                            Sql.SetValue("GrupoEsp_Fec_Actualizacion", New TValue(Now))
                            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            Sql.Where(New TField("Espec_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))
                            Sql.Where(New TField("GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoEsp_Id))


                            If Sql.Execute Then
                                Sql.Clear()

                            Else
                                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")

                                Return False
                            End If

                        Else

                            SqlIns.Table = "Articulo_Especif_x_Grupo"
                            SqlIns.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            SqlIns.Into("espec_Id", New TValue(_Cols.Espec_Id))
                            SqlIns.Into("GrupoEsp_Id", New TValue(_Cols.GrupoEsp_Id))
                            SqlIns.Into("GrupoEsp_Fec_Actualizacion", New TValue(Now))

                            If SqlIns.Execute Then
                                SqlIns.Clear()

                            Else
                                Call MENSAJES.Metodos.Save_Msg(Me, SqlIns.MSG_Error, "Modify")

                                _MsgError = SqlIns.MSG_Error

                                Return False
                            End If

                        End If


                    Else
                        ' A failed delete stops the loop and returns False. Remove has already
                        ' logged it and set _MsgError.
                        If Not Remove() Then
                            Return False
                        End If
                    End If

                Next

                ' Reached only when every row succeeded. An empty table also returns True without
                ' running any statement.
                Return True
            Else

                _MsgError = "No hay datos"

                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Deletes the link rows matching all three key columns of _Cols. This is the delete path for
    ''' both Modify and ModifyOneRow, which set _Cols beforehand.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            Sql.Table = "Articulo_Especif_x_Grupo"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Espec_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))
            Sql.Where(New TField("GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoEsp_Id))

            If Sql.Execute Then

                Return True

            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")

                _MsgError = Sql.MSG_Error

                Return False
            End If

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the link named by _Cols. When found, _Eof is False, the result is added to _Data
    ''' after Clear, and Record_Load copies the first row back into _Cols together with the stored
    ''' update date. When nothing matches, _Eof becomes True and _Cols.Initialize is called before
    ''' returning False. A caller that wants to Insert afterwards should therefore set _Cols again.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' These are exactly the four columns Record_Load reads, so the query and Record_Load
            ' must change together.
            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Espec_Id"))
            Sql.Selected(New TField("A", "GrupoEsp_Id"))
            Sql.Selected(New TField("A", "GrupoEsp_Fec_Actualizacion"))

            Sql.From(New TFrom("Articulo_Especif_x_Grupo", "A"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))
            Sql.Where(New TField("A", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoEsp_Id))


            If Sql.Open Then
                ' A query that ran but found nothing is told apart from a failed query only by
                ' _MsgError: "No hay datos" here, the statement's error in the Else branch below.
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)

                    Record_Load()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")

                _MsgError = Sql.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists every specification definition with an Asociado column telling whether it belongs to
    ''' group Param.Id of company Param.Empresa. The group and company tests sit in the LEFT JOIN
    ''' condition, not the WHERE. Definitions outside the group therefore still appear, with null B
    ''' columns, instead of being dropped.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Left, "Articulo_Especif_x_Grupo", "B")

            Sql.Where(New TField("B", "Espec_Id"), OperadoresFiltros.Igual, New TField("A", "Espec_Id"))
            Sql.Where(New TField("B", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Worked example: definition 7 linked to group 3 gets B.GrupoEsp_Id 3, ISNULL keeps 3,
            ' no WHEN matches, and the case yields the constructor's value 1. Definition 8 with no
            ' link gets null, ISNULL turns it into 0, and AddWhen(0, 0) yields 0.
            Dim iss = New TIsNull(New TField("B", "GrupoEsp_Id"), New TValue(0))
            Dim caso = New TCase(iss, New TValue(1), "Asociado")

            caso.AddWhen(New TValue(0), New TValue(0))


            Dim Sql2 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Sql2.Selected(New TField("A", "Espec_Id", "Id"))
            Sql2.Selected(New TField("A", "Espec_Nombre", "Nombre"))
            Sql2.Selected(caso)

            Sql2.From(New TFrom("Articulo_Especif_Definicion", "A"))
            Sql2.From(Sql)

            ' A blank or all-space Filtro lists every type; otherwise only definitions whose
            ' Espec_Tipo equals the trimmed text are listed. Filtro must not be Nothing, because
            ' Trim would throw and the method would return False through the Catch.
            If Param.Filtro.Trim <> "" Then
                Sql2.Where(New TField("A", "Espec_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Filtro.Trim))
            End If

            Sql2.OrdenBy(New TField("A", "Espec_Orden"), TipoOrden.Ascendente)

            If Sql2.Open Then

                ' Zero rows still returns True; _Eof is what tells the caller the list is empty.
                _Eof = (Sql2.RowCount <= 0)

                Clear()

                _Data.Tables.Add(Sql2.Data)

                _MsgError = ""
                ' _Cols is reinitialised because this result is a list, not one keyed record.
                _Cols.Initialize()

                Return True
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql2.MSG_Error, "List")

                _MsgError = Sql2.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Applies the Asociado property to the one link whose key is in _Cols. It refreshes the date
    ''' of an existing link, inserts a missing one, or deletes the link when the flag converts to
    ''' False. _Data must be non-Nothing even though only _Cols is read, so an earlier load on this
    ''' instance is required.
    ''' </summary>
    Public Function ModifyOneRow() As Boolean
        Try
            If Not IsNothing(_Data) Then
                Dim row As DataRow = Nothing
                Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

                Dim SqlIns As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)


                ' The string is converted to Boolean here. Text that cannot be converted throws
                ' and ends in the Catch with False.
                If (_Asociado) Then
                    If Existe_Especificacion_x_Grupo() Then
                        Sql.Table = "Articulo_Especif_x_Grupo"
                        Sql.SetValue("GrupoEsp_Fec_Actualizacion", New TValue(Now))
                        Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        Sql.Where(New TField("Espec_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))
                        Sql.Where(New TField("GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoEsp_Id))

                        If Sql.Execute Then
                            Sql.Clear()

                        Else
                            Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")

                            Return False
                        End If

                    Else

                        SqlIns.Table = "Articulo_Especif_x_Grupo"
                        SqlIns.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        SqlIns.Into("espec_Id", New TValue(_Cols.Espec_Id))
                        SqlIns.Into("GrupoEsp_Id", New TValue(_Cols.GrupoEsp_Id))
                        SqlIns.Into("GrupoEsp_Fec_Actualizacion", New TValue(Now))

                        If SqlIns.Execute Then
                            SqlIns.Clear()

                        Else
                            Call MENSAJES.Metodos.Save_Msg(Me, SqlIns.MSG_Error, "Modify")

                            _MsgError = SqlIns.MSG_Error

                            Return False
                        End If
                    End If
                Else
                    ' As in Modify, a failed Remove returns False.
                    If Not Remove() Then
                        Return False
                    End If
                End If

                ' Only one statement ran, so True means that single update, insert or delete
                ' succeeded.
                Return True
            Else

                _MsgError = "No hay datos"

                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Checks whether a link row with the _Cols key exists. It returns False both when none is
    ''' found and when the query fails or throws. It never sets _MsgError, so a caller can only
    ''' learn of such a failure from the log.
    ''' </summary>
    Private Function Existe_Especificacion_x_Grupo() As Boolean
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            Sql.Selected(New TField("espec_Id"))


            Sql.From(New TFrom("Articulo_Especif_x_Grupo"))
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("Espec_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Espec_Id))
            Sql.Where(New TField("GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.GrupoEsp_Id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then

                    Return True

                Else
                    Return False
                End If

            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Existe_Especificacion_x_Grupo")

                Return False
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the id and definition name of each specification linked to group Param.Id of
    ''' Param.Empresa, using an inner join with the definitions. There are three outcomes: a list of
    ''' matches; an empty list when the query ran but found none; Nothing when the query failed or
    ''' threw. _Data and _Eof are left as they were.
    ''' </summary>
    Function EspecificacionxGrupoLista(ByVal Param As ParamFilter) As List(Of TRegEspecificacionesXGrupos)
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim lData As New List(Of TRegEspecificacionesXGrupos)
            Sql.Selected(New TField("A", "Espec_Id", "Id"))
            Sql.Selected(New TField("B", "Espec_Nombre", "Nombre"))

            Sql.From(New TFrom("Articulo_Especif_x_Grupo", "A"))
            Sql.From(New TFrom("Articulo_Especif_Definicion", "B"))

            Sql.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' Only Espec_Id and Espec_Nombre are filled. Every other field keeps whatever
                    ' value a new TRegEspecificacionesXGrupos starts with.
                    lData = (From A In Sql.Data.Rows
                             Select New TRegEspecificacionesXGrupos With {.Espec_Id = A("Id"), .Espec_Nombre = A("Nombre")}).ToList

                End If
            Else
                lData = Nothing

            End If

            Return lData
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored ArtEsp_Valor of one specification of one article, matched on company,
    ''' specification, custom id and article. As a side effect, the query table is added to _Data
    ''' after Clear and _Cols is initialised. A missing value and a failed query both return "", so
    ''' only _MsgError ("No hay datos" versus the statement error) tells them apart.
    ''' </summary>
    Private Function Busca_Especificacion_Articulo(ByVal pEmpId As Integer, ByVal pArtid As String, ByVal pEspecId As Integer, ByVal pEspecCustomId As Integer) As String
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "ArtEsp_Valor", "Valor"))

            Sql.From(New TFrom("Articulo_Especificacion", "A"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            Sql.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TValue(pEspecId))
            Sql.Where(New TField("A", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TValue(pEspecCustomId))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArtid))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)

                    _MsgError = ""
                    _Cols.Initialize()

                    ' If several rows match, only the first one's value is returned.
                    Return _Data.Tables(0).Rows(0)("Valor")
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return ""
                End If
            Else
                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")

                _MsgError = Sql.MSG_Error

                Return ""
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists the value of every specification stored for article pArtid of company pEmpId, sorted
    ''' by custom id and then by specification id. An article with no values gives an empty list.
    ''' _Data is not touched.
    ''' </summary>
    Public Function Articulo_Especificacion_Lista(ByVal pEmpId As Integer, ByVal pArtid As String) As List(Of TRegArticuloEspecificacion)
        Try
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim lEspecificaciones As New List(Of TRegArticuloEspecificacion)
            Sql.Selected(New TField("A", "Espec_Id", "Espec_Id"))
            Sql.Selected(New TField("A", "Espec_Custom_Id", "Espec_Custom_Id"))
            Sql.Selected(New TField("A", "ArtEsp_Valor", "Nombre"))


            Sql.From(New TFrom("Articulo_Especificacion", "A"))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArtid))

            Sql.OrdenBy(New TField("A", "Espec_Custom_Id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("A", "Espec_Id"), TipoOrden.Ascendente)

            If Sql.Open Then
                lEspecificaciones = (From A
                                In CType(Sql.Data, DataTable).Rows
                                    Select New TRegArticuloEspecificacion _
                                        With {.Espec_Id = A("Espec_Id"),
                                            .Espec_Custom_Id = A("Espec_Custom_Id"),
                                             .ArtEspec_Valor = A("Nombre")
                                                    }).ToList
            Else
                ' A failed query is turned into an exception so that the single Catch logs it,
                ' sets _MsgError and returns Nothing.
                Throw New Exception(Sql.MSG_Error)
            End If

            Return lEspecificaciones
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists each specification linked to group Param.Id with its name, type and search type. The
    ''' result is added to _Data, and the method returns that same _Data reference. Zero rows still
    ''' returns the DataSet, with _Eof True; a failure returns Nothing. Errors are logged under the
    ''' label "List".
    ''' </summary>
    Function EspecificacionArticulo_List(Param As ParamFilter) As DataSet
        Try
            Dim Sql2 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Sql2.Selected(New TField("A", "Espec_Id", "Id"))
            Sql2.Selected(New TField("B", "Espec_Nombre", "Nombre"))
            Sql2.Selected(New TField("B", "Espec_Tipo", "Tipo"))
            Sql2.Selected(New TField("B", "Espec_Tipo_Busqueda", "Tipo_Busqueda"))

            Sql2.From(New TFrom("Articulo_Especif_x_Grupo", "A"))
            Sql2.From(New TFrom("Articulo_Especif_Definicion", "B"))

            Sql2.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))
            Sql2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql2.Where(New TField("A", "GrupoEsp_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If Sql2.Open Then

                _Eof = (Sql2.RowCount <= 0)

                Clear()

                _Data.Tables.Add(Sql2.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return _Data
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql2.MSG_Error, "List")

                _MsgError = Sql2.MSG_Error

                Return Nothing
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every specification value of one article together with the article's name. Article C,
    ''' definition F and values A are joined through WHERE conditions. The custom table B is a LEFT
    ''' JOIN on company, specification and custom id, so value rows without a custom entry keep
    ''' their row.
    ''' </summary>
    Function EspecificacionArticulo_Lista(ByVal pEmpresa As Integer, ByVal pArticulo As String) As DataSet
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            Sql.Selected(New TField("C", "Articulo_Id", "Art_Id"))
            Sql.Selected(New TField("C", "Articulo_Nombre", "Art_Nombre"))
            Sql.Selected(New TField("A", "Espec_Id"))
            Sql.Selected(New TField("A", "Espec_Custom_Id", "Id"))
            Sql.Selected(New TField("A", "ArtEsp_Valor", "Valor"))

            ' Nombre prefers the custom entry's name. For example, a value row whose custom id has
            ' an entry named X shows X; a row without an entry shows its own ArtEsp_Valor text.
            Sql.Selected(New TIsNull(New TField("B", "Espec_Custom_Nombre"), New TField("A", "ArtEsp_Valor"), "Nombre"))

            Sql.From(New TFrom("Articulo", "C"))
            Sql.From(New TFrom("Articulo_Especif_Definicion", "F"))
            Sql.From(New TFrom("Articulo_Especificacion ", "A"))
            Dim Join As New TJoin(TTipoJoin.Left, "Articulo_Espec_Custom", "B")
            Join.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Join.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))
            Join.Where(New TField("A", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Custom_Id"))
            Sql.From(Join)

            Sql.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("F", "Espec_Id"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' Sorting by article, then custom id, then the definition's display order keeps the
            ' rows of one custom id together.
            Sql.OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("A", "Espec_Custom_Id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("F", "Espec_Orden"), TipoOrden.Ascendente)


            If Sql.Open Then

                _Eof = (Sql.RowCount <= 0)

                Clear()

                _Data.Tables.Add(Sql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return _Data
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "EspecificacionArticulo_Lista")

                _MsgError = Sql.MSG_Error

                Return Nothing
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same joins, filters and order as EspecificacionArticulo_Lista. Only Valor differs:
    ''' here it carries the definition's Espec_Nombre instead of the stored ArtEsp_Valor, while
    ''' Nombre still prefers the custom name. Failures are logged under the label
    ''' EspecificacionArticulo_Lista.
    ''' </summary>
    Function EspecificacionArticulo_ListaCA(ByVal pEmpresa As Integer, ByVal pArticulo As String) As DataSet
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            Sql.Selected(New TField("C", "Articulo_Id", "Art_Id"))
            Sql.Selected(New TField("C", "Articulo_Nombre", "Art_Nombre"))
            Sql.Selected(New TField("A", "Espec_Id"))
            Sql.Selected(New TField("A", "Espec_Custom_Id", "Id"))
            Sql.Selected(New TField("F", "Espec_Nombre", "Valor"))

            Sql.Selected(New TIsNull(New TField("B", "Espec_Custom_Nombre"), New TField("A", "ArtEsp_Valor"), "Nombre"))

            Sql.From(New TFrom("Articulo", "C"))
            Sql.From(New TFrom("Articulo_Especif_Definicion", "F"))
            Sql.From(New TFrom("Articulo_Especificacion ", "A"))
            Dim Join As New TJoin(TTipoJoin.Left, "Articulo_Espec_Custom", "B")
            Join.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Join.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))
            Join.Where(New TField("A", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Custom_Id"))
            Sql.From(Join)

            Sql.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("F", "Espec_Id"))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            Sql.OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("A", "Espec_Custom_Id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("F", "Espec_Orden"), TipoOrden.Ascendente)


            If Sql.Open Then

                _Eof = (Sql.RowCount <= 0)

                Clear()

                _Data.Tables.Add(Sql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return _Data
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "EspecificacionArticulo_Lista")

                _MsgError = Sql.MSG_Error

                Return Nothing
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the specification values of every article whose Grupo_Esp_ID is pGrupo, keeping only
    ''' articles that pass the correlated EXISTS below. Results go into _Data the same way as in the
    ''' other list methods.
    ''' </summary>
    Function EspecificacionCustom_Lista(ByVal pEmpresa As Integer, ByVal pGrupo As Integer, ByVal pEspecificacion As Integer, ByVal pCustom As String) As DataSet
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)


            Sql.Selected(New TField("AE", "Articulo_id", "Art_Id"))
            Sql.Selected(New TField("C", "Articulo_Nombre", "Art_Nombre"))
            Sql.Selected(New TField("AE", "Espec_Id"))
            Sql.Selected(New TField("AE", "Espec_Custom_Id", "Id"))
            Sql.Selected(New TField("AE", "ArtEsp_Valor", "Valor"))

            Sql.Selected(New TIsNull(New TField("AC", "Espec_Custom_Nombre"), New TField("AE", "ArtEsp_Valor"), "Nombre"))

            Sql.From(New TFrom("Articulo", "C"))
            Sql.From(New TFrom("Articulo_Especif_Definicion", "D"))
            Sql.From(New TFrom("Articulo_Especificacion ", "AE"))

            Dim Join As New TJoin(TTipoJoin.Left, "Articulo_Espec_Custom", "AC")

            Join.Where(New TField("AE", "Emp_Id"), OperadoresFiltros.Igual, New TField("AC", "Emp_Id"))
            Join.Where(New TField("AE", "Espec_Id"), OperadoresFiltros.Igual, New TField("AC", "Espec_Id"))
            ' Unlike EspecificacionArticulo_Lista, this join reads ArtEsp_Valor as a reference to
            ' a custom entry by comparing it with AC.Espec_Custom_Id cast to varchar. For example,
            ' a value "5" picks up custom entry 5 of the same company and specification, and
            ' Nombre shows that entry's name. A value matching no entry falls back to its own
            ' text.
            Join.Where(New TField("AE", "ArtEsp_Valor"), OperadoresFiltros.Igual, New TCast(New TField("AC", "Espec_Custom_Id"), TypeField.Varchar))

            Sql.From(Join)


            Sql.Where(New TField("AE", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sql.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("AE", "Emp_id"))
            Sql.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("AE", "Articulo_id"))
            Sql.Where(New TField("C", "Grupo_Esp_ID"), OperadoresFiltros.Igual, New TValue(pGrupo))
            Sql.Where(New TField("D", "Espec_Id"), OperadoresFiltros.Igual, New TField("AE", "Espec_Id"))

            ' The subquery's row B is another value row of the same article and the same
            ' Espec_Custom_Id as the outer row AE, for specification pEspecificacion. That row's
            ' value must name a custom entry A, of the same company and specification, whose
            ' Espec_Custom_Nombre passes the Parecido comparison with pCustom. For example, with
            ' pEspecificacion 4, an outer row of article X survives only if X also stores, for
            ' specification 4, a custom id whose name matches pCustom.
            Dim Exist As New TExists(_Transaccion.Conexion)


            Exist.From(New TFrom("Articulo_Espec_Custom", "A"))
            Exist.From(New TFrom("Articulo_Especificacion", "B"))

            Exist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Exist.Where(New TField("B", "Espec_Id"), OperadoresFiltros.Igual, New TValue(pEspecificacion))
            Exist.Where(New TField("A", "Espec_Custom_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pCustom))

            Exist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Exist.Where(New TField("A", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "ArtEsp_Valor"))
            Exist.Where(New TField("AE", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            Exist.Where(New TField("AE", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Custom_Id"))
            Exist.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))


            Sql.AndExits(Exist)

            Sql.OrdenBy(New TField("AE", "Articulo_id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("AE", "Espec_Custom_Id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("D", "Espec_Orden"), TipoOrden.Ascendente)

            If Sql.Open Then

                _Eof = (Sql.RowCount <= 0)

                Clear()

                _Data.Tables.Add(Sql.Data)

                _MsgError = ""
                _Cols.Initialize()

                Return _Data
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "EspecificacionCustom_Lista")

                _MsgError = Sql.MSG_Error

                Return Nothing
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Runs the same query as EspecificacionCustom_Lista. The rows are then copied into a new
    ''' DataTable named "Especificacion" with fixed column types, and that table is added to _Data.
    ''' Zero rows leave the typed table empty and set _Eof True.
    ''' </summary>
    Function EspecificacionCustom_ListaSuc(ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pGrupo As Integer, ByVal pEspecificacion As Integer, ByVal pCustom As String) As DataSet
        Try
            Dim mDt As DataTable = Nothing
            Dim mRow As DataRow = Nothing
            Dim dsX As New DataTable("Especificacion")
            dsX.Columns.Add("Art_Id", Type.GetType("System.String"))
            dsX.Columns.Add("Art_Nombre", Type.GetType("System.String"))
            ' Espec_Id and Id are Int16. A value outside -32768 to 32767 makes the copy below
            ' throw, and the method returns Nothing through the Catch.
            dsX.Columns.Add("Espec_Id", Type.GetType("System.Int16"))
            dsX.Columns.Add("Id", Type.GetType("System.Int16"))
            dsX.Columns.Add("Valor", Type.GetType("System.String"))
            dsX.Columns.Add("Nombre", Type.GetType("System.String"))

            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("AE", "Articulo_id", "Art_Id"))
            Sql.Selected(New TField("C", "Articulo_Nombre", "Art_Nombre"))
            Sql.Selected(New TField("AE", "Espec_Id"))
            Sql.Selected(New TField("AE", "Espec_Custom_Id", "Id"))
            Sql.Selected(New TField("AE", "ArtEsp_Valor", "Valor"))

            Sql.Selected(New TIsNull(New TField("AC", "Espec_Custom_Nombre"), New TField("AE", "ArtEsp_Valor"), "Nombre"))

            Sql.From(New TFrom("Articulo", "C"))
            Sql.From(New TFrom("Articulo_Especif_Definicion", "D"))
            Sql.From(New TFrom("Articulo_Especificacion ", "AE"))

            Dim Join As New TJoin(TTipoJoin.Left, "Articulo_Espec_Custom", "AC")

            Join.Where(New TField("AE", "Emp_Id"), OperadoresFiltros.Igual, New TField("AC", "Emp_Id"))
            Join.Where(New TField("AE", "Espec_Id"), OperadoresFiltros.Igual, New TField("AC", "Espec_Id"))
            Join.Where(New TField("AE", "ArtEsp_Valor"), OperadoresFiltros.Igual, New TCast(New TField("AC", "Espec_Custom_Id"), TypeField.Varchar))

            Sql.From(Join)


            Sql.Where(New TField("AE", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Sql.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("AE", "Emp_id"))
            Sql.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("AE", "Articulo_id"))
            Sql.Where(New TField("C", "Grupo_Esp_ID"), OperadoresFiltros.Igual, New TValue(pGrupo))
            Sql.Where(New TField("D", "Espec_Id"), OperadoresFiltros.Igual, New TField("AE", "Espec_Id"))

            Dim Exist As New TExists(_Transaccion.Conexion)


            Exist.From(New TFrom("Articulo_Espec_Custom", "A"))
            Exist.From(New TFrom("Articulo_Especificacion", "B"))

            Exist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            Exist.Where(New TField("B", "Espec_Id"), OperadoresFiltros.Igual, New TValue(pEspecificacion))
            Exist.Where(New TField("A", "Espec_Custom_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pCustom))

            Exist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Exist.Where(New TField("A", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "ArtEsp_Valor"))
            Exist.Where(New TField("AE", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            Exist.Where(New TField("AE", "Espec_Custom_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Custom_Id"))
            Exist.Where(New TField("A", "Espec_Id"), OperadoresFiltros.Igual, New TField("B", "Espec_Id"))


            Sql.AndExits(Exist)

            Sql.OrdenBy(New TField("AE", "Articulo_id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("AE", "Espec_Custom_Id"), TipoOrden.Ascendente)
            Sql.OrdenBy(New TField("D", "Espec_Orden"), TipoOrden.Ascendente)

            If Sql.Open Then

                _Eof = (Sql.RowCount <= 0)

                Clear()

                ' Columns are copied by name, so the query's aliases must keep matching the column
                ' names declared above.
                For Each mRow2 As DataRow In Sql.Data.Rows
                    mRow = dsX.NewRow
                    mRow("Art_Id") = mRow2("Art_Id")
                    mRow("Art_Nombre") = mRow2("Art_Nombre")
                    mRow("Espec_Id") = mRow2("Espec_Id")
                    mRow("Id") = mRow2("Id")
                    mRow("Valor") = mRow2("Valor")
                    mRow("Nombre") = mRow2("Nombre")
                    dsX.Rows.Add(mRow)
                Next

                _Data.Tables.Add(dsX)


                _MsgError = ""
                _Cols.Initialize()

                Return _Data
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "EspecificacionCustom_Lista")

                _MsgError = Sql.MSG_Error

                Return Nothing
            End If
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Builds a DataSet with one table, "Especif". For each specification linked to group pParam.Id
    ''' it holds the id, name, type, search type and the value article pParam.Articulo stores for
    ''' it. Names and types come from EspecificacionArticulo_List; each value comes from one
    ''' Busca_Especificacion_Articulo query per row.
    ''' </summary>
    Function Especificaciones_Articulo(ByVal pParam As ParamFilter) As DataSet
        Try
            Dim Sql As DataSet = Nothing
            Dim mTable As New DataTable
            Dim mDs As New DataSet
            Dim oEspecificaciones2 As New TEspecificacionesXGrupos(_Transaccion.Conexion)
            Sql = EspecificacionArticulo_List(pParam)
            Dim row As DataRow
            ' especCustomId is never assigned, so it keeps VB's default of 0, and every lookup
            ' below asks for Espec_Custom_Id 0.
            Dim id, especCustomId As Integer
            Dim nombre, tipo, tipobusqueda, valor As String

            mTable.TableName = "Especif"
            mTable.Columns.Add("Id", Type.GetType("System.Int16"))
            mTable.Columns.Add("Nombre", Type.GetType("System.String"))
            mTable.Columns.Add("Tipo", Type.GetType("System.String"))
            mTable.Columns.Add("Tipo_Busqueda", Type.GetType("System.String"))
            mTable.Columns.Add("Valor", Type.GetType("System.String"))

            mDs.Tables.Add(mTable)


            ' If EspecificacionArticulo_List returned Nothing, reading Tables throws and the
            ' method returns Nothing through the Catch.
            For Each row In Sql.Tables(0).Rows
                id = row("Id")
                nombre = row("Nombre")
                tipo = row("Tipo")
                tipobusqueda = row("Tipo_Busqueda")
                ' A specification with no stored value for the article gets "" in Valor.
                valor = Busca_Especificacion_Articulo(pParam.Empresa, pParam.Articulo, id, especCustomId)
                ' Rows.Add fills columns by position, in the order they were added above: Id,
                ' Nombre, Tipo, Tipo_Busqueda, Valor.
                mDs.Tables(0).Rows.Add(id, nombre, tipo, tipobusqueda, valor)
            Next
            Return mDs
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Replaces all specification values of one article. It first deletes every
    ''' Articulo_Especificacion row of the company and article, then inserts one row per row of
    ''' pDs.Tables(0), reading the columns Espec_id, ID and Valor. ADO.NET matches column names
    ''' without regard to case, so a table shaped like EspecificacionArticulo_Lista's result
    ''' (Espec_Id, Id, Valor) fits. An empty table leaves the article with no values and returns
    ''' True.
    ''' </summary>
    Function Especificacion_Articulo_Insert(ByVal pEmp_Id As Integer, ByVal pArt_id As String, ByVal pDs As DataSet) As Boolean
        Try
            Dim row As DataRow = Nothing
            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            Sql.Table = "Articulo_Especificacion"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Sql.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))

            If Sql.Execute Then
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")

                _MsgError = Sql.MSG_Error
                Return False
            End If

            ' Inserts stop at the first failure, after the delete and any earlier inserts have
            ' already executed.
            Dim SqlIns As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            For Each row In pDs.Tables(0).Rows
                ' The single insert object is cleared at the start of each pass, before this row's
                ' table and values are set.
                SqlIns.Clear()
                SqlIns.Table = "Articulo_Especificacion"
                SqlIns.Into("Emp_Id", New TValue(pEmp_Id))
                SqlIns.Into("Articulo_Id", New TValue(pArt_id))
                SqlIns.Into("Espec_Id", New TValue(row("Espec_id")))
                SqlIns.Into("Espec_Custom_Id", New TValue(row("ID")))
                SqlIns.Into("ArtEsp_Valor", New TValue(row("Valor")))
                SqlIns.Into("ArtEsp_Fec_Actualizacion", New TValue(Now))

                If SqlIns.Execute Then
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, SqlIns.MSG_Error, "Insert")

                    _MsgError = SqlIns.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same inserts as Especificacion_Articulo_Insert but without the preceding delete, so
    ''' the values are added next to the existing ones. The custom id is read from column
    ''' Espec_Custom_Id instead of ID. The loop stops at the first failed insert, and rows inserted
    ''' before it remain.
    ''' </summary>
    Function Especificacion_Articulo_Insert_Unitario(ByVal pEmp_Id As Integer, ByVal pArt_id As String, ByVal pDs As DataSet) As Boolean
        Try
            Dim SqlIns As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Dim row As DataRow = Nothing

            For Each row In pDs.Tables(0).Rows
                SqlIns.Clear()
                SqlIns.Table = "Articulo_Especificacion"
                SqlIns.Into("Emp_Id", New TValue(pEmp_Id))
                SqlIns.Into("Articulo_Id", New TValue(pArt_id))
                SqlIns.Into("Espec_Id", New TValue(row("Espec_id")))
                SqlIns.Into("Espec_Custom_Id", New TValue(row("Espec_Custom_Id")))
                SqlIns.Into("ArtEsp_Valor", New TValue(row("Valor")))
                SqlIns.Into("ArtEsp_Fec_Actualizacion", New TValue(Now))

                If SqlIns.Execute Then
                Else
                    Call MENSAJES.Metodos.Save_Msg(Me, SqlIns.MSG_Error, "Insert")

                    _MsgError = SqlIns.MSG_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")

            _MsgError = ex.Message

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes one custom entry's values from an article and then renumbers. First it deletes every
    ''' row of company pEmp_Id and article pArt_id whose Espec_Custom_Id is pCustonId.
    ''' </summary>
    Function Especificacion_Articulo_Eliminar_Unitario(ByVal pEmp_Id As Integer, ByVal pArt_id As String, ByVal pCustonId As Integer, ByVal pDs As DataSet) As Boolean
        Try
            Dim row As DataRow = Nothing
            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

            Sql.Table = "Articulo_Especificacion"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Sql.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
            Sql.Where(New TField("Espec_Custom_Id"), OperadoresFiltros.Igual, New TValue(pCustonId))

            If Sql.Execute Then
            Else

                Call MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")

                _MsgError = Sql.MSG_Error
                Return False
            End If

            ' For each pDs row, this sets Espec_Custom_Id to IdNew on rows of company pEmp_Id and
            ' article row("Articulo_Id") whose Espec_Custom_Id equals row("Espec_Id"). For
            ' example, a row with Espec_Id 3, IdNew 2 and Articulo_Id X moves X's entries from
            ' custom id 3 to 2. The article comes from each row, not from pArt_id, and the updates
            ' run in pDs row order.
            Dim Sql2 As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            For Each row In pDs.Tables(0).Rows
                Sql2.Clear()
                Sql2.Table = "Articulo_Especificacion"

                Sql2.SetValue("Espec_Custom_Id", New TValue(row("IdNew")))
                Sql2.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                Sql2.Where(New TField("Espec_Custom_Id"), OperadoresFiltros.Igual, New TValue(row("Espec_Id")))
                Sql2.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(row("Articulo_Id")))

                If Sql2.Execute Then
                Else

                    Call MENSAJES.Metodos.Save_Msg(Me, Sql2.MSG_Error, "Modificar")

                    _MsgError = Sql2.MSG_Error
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols after Initialize, including
    ''' GrupoEsp_Fec_Actualizacion into Fec_Actualizacion. It needs at least one row and the four
    ''' columns ListKey selects; ListKey ensures both by checking RowCount before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Espec_Id = .Item("Espec_Id")
            _Cols.GrupoEsp_Id = .Item("GrupoEsp_Id")
            _Cols.Fec_Actualizacion = .Item("GrupoEsp_Fec_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' Returns the constant 1. Insert takes every key column from _Cols and does not call it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1

    End Function
End Class
