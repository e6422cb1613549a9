' Reads and writes rows of the Nivel3 table, each keyed by company, Nivel1, Nivel2 and Nivel3 ids,
' using the query builders of the data-access library. Col holds the current record: Insert,
' Modify, Remove, ListKey and GetNext_Identity take their key values from it, and ListKey writes
' the found row back into it through Record_Load and CargarTitulos. List leaves its result rows in
' the inherited data set for display, while Lista and Lista_Tdoos return typed records. Errors are
' caught, written with Save_Msg and kept in _MsgError, so callers see False or Nothing rather than
' an exception.
Imports WELVAVEX.AccesoDatos.Acceso_Generico
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Imports Welvavex.Parametros


Public Class TNivel3
    Inherits TManagerTable

    ''' <summary>
    ''' The single working record that every method shares; callers fill its key fields before
    ''' Insert, Modify, Remove or ListKey.
    ''' </summary>
    Private _Cols As New TRegNivel3
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Returns the same instance that the methods use, so the caller's edits are seen by the next
    ''' call; assigning a new object replaces it for all later calls.
    ''' </summary>
    Public Property Col() As TRegNivel3
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegNivel3)
            Me._Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Emp_id, Nivel1_id and Nivel2_id must be set first, because GetNext_Identity numbers the new
    ''' row within that group. If that lookup throws, the Catch below logs it and Insert returns
    ''' False without running the insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim Sql As New TInsert(Me._Transaccion.Conexion)
            Sql.Table = "Nivel3"
            ' Any Nivel3_id the caller set is overwritten. Col keeps the generated number, so the
            ' caller can read the new key afterwards, even when the insert statement fails.
            Me._Cols.Nivel3_id = GetNext_Identity()
            Sql.Into("Emp_id", New TValue(Me._Cols.Emp_id))
            Sql.Into("Nivel1_id", New TValue(Me._Cols.Nivel1_id))
            Sql.Into("Nivel2_id", New TValue(Me._Cols.Nivel2_id))
            Sql.Into("Nivel3_id", New TValue(Me._Cols.Nivel3_id))
            Sql.Into("Nivel3_Nombre", New TValue(Me._Cols.Nombre))
            ' The timestamp comes from the local clock at the moment the statement is built, not
            ' from the database server.
            Sql.Into("Nivel3_Fec_Actualizacion", New TValue(Now()))

            If Sql.Execute Then

                Return True

            Else

                Save_Msg(Me, Sql.MSG_Error, "Insert")
                Me._MsgError = Sql.MSG_Error

                Return False

            End If


        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Only the name and the timestamp are written; the four key columns appear only in the filter,
    ''' so Modify cannot move a row to another Nivel1 or Nivel2 parent.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim Sql As New TUpdate(Me._Transaccion.Conexion)
            Sql.Table = "Nivel3"
            Sql.SetValue("Nivel3_Nombre", New TValue(Me._Cols.Nombre))
            Sql.SetValue("Nivel3_Fec_Actualizacion", New TValue(Now()))
            ' All four key values must match, so one Nivel3_id can exist under several parents
            ' without a Modify touching the others.
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel1_id))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel2_id))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel3_id))
            If Sql.Execute Then

                Return True

            Else

                Save_Msg(Me, Sql.MSG_Error, "Modify")
                Me._MsgError = Sql.MSG_Error

                Return False

            End If


        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes by the full four-part key held in Col; the numbers it frees below the group maximum
    ''' are never handed out again by GetNext_Identity.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            Dim Sql As New TDelete(Me._Transaccion.Conexion)
            Sql.Table = "Nivel3"
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel1_id))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel2_id))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel3_id))
            If Sql.Execute Then

                Return True

            Else

                Save_Msg(Me, Sql.MSG_Error, "Remove")
                Me._MsgError = Sql.MSG_Error

                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Loads one record by its full key. On a hit the data set is replaced, Col is filled from the
    ''' first row and the level titles are loaded. False means either no row (then _Eof is True and
    ''' the message is "No hay datos") or a failed query (then _Eof keeps its old value), so _Eof
    ''' tells the two apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Emp_id"))
            Sql.Selected(New TField("A", "Nivel1_id"))
            Sql.Selected(New TField("A", "Nivel2_id"))
            Sql.Selected(New TField("A", "Nivel3_id"))
            Sql.Selected(New TField("A", "Nivel3_Nombre"))
            Sql.From(New TFrom("Nivel3", "A"))
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel1_id))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel2_id))
            Sql.Where(New TField("Nivel3_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel3_id))

            If Sql.Open Then

                ' CBool turns any nonzero row count into True.
                If CBool(Sql.RowCount) Then

                    Me._Eof = False
                    ' Clearing first makes the new result the first table, which Record_Load reads
                    ' by position.
                    Clear()
                    Me._Data.Tables.Add(Sql.Data)
                    Record_Load()
                    CargarTitulos()

                    Return True

                Else

                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    ' Resetting Col also clears the key the caller had set, so it must be set
                    ' again before another lookup.
                    Me._Cols.Initialize()

                    Return False

                End If

            Else

                Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error

                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Fills the data set for a display list of the Nivel3 rows under one company, Nivel1 and
    ''' Nivel2. The name column is aliased with the configured level name, so a bound grid shows
    ''' that name as its header. Returns True even when nothing matches; _Eof reports the empty
    ''' case.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try

            ' Without loaded general parameters the header falls back to the literal "Nivel3".
            Dim P_General As New TParametrosGeneral(Me._Transaccion.Conexion)
            Dim Titulo As String
            If P_General.Load Then
                Titulo = P_General.Param.Nivel3_Name
            Else
                Titulo = "Nivel3"
            End If
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Nivel3_id", "Id"))
            Sql.Selected(New TField("A", "Nivel3_Nombre", Titulo))
            Sql.From(New TFrom("Nivel3", "A", True))
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
            ' Objeto filters by a partial name match and Clave by exact id; any other filter type
            ' adds nothing, so every row under the parent is listed.
            If Param.TipoFiltro = TParam.Objeto Then
                Sql.Where(New TField("A", "Nivel3_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Clave Then
                Sql.Where(New TField("A", "Nivel3_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Sql.OrdenBy(New TField("A", "Nivel3_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then


                Me._Eof = Sql.RowCount <= 0
                Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                ' Col is reset because a list result is not a single current record.
                Me._Cols.Initialize()

                Return True

            Else

                Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error

                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Same filters and order as List, but returns typed records. Emp_id is not selected, so the
    ''' returned records do not carry the company. An empty result gives an empty list, while a
    ''' failure gives Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegNivel3)

        Try

            Dim _Tabla As New List(Of TRegNivel3)
            Dim P_General As New TParametrosGeneral(Me._Transaccion.Conexion)
            Dim Titulo As String
            If P_General.Load Then
                Titulo = P_General.Param.Nivel3_Name
            Else
                Titulo = "Nivel3"
            End If
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Nivel3_id", "Nivel3_Id"))
            Sql.Selected(New TField("A", "Nivel2_id", "Nivel2_Id"))
            Sql.Selected(New TField("A", "Nivel1_id", "Nivel1_Id"))
            Sql.Selected(New TField("A", "Nivel3_Nombre", "Nombre"))
            Sql.From(New TFrom("Nivel3", "A", True))
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel1))
            Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Param.Nivel2))
            If Param.TipoFiltro = TParam.Objeto Then
                Sql.Where(New TField("A", "Nivel3_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Clave Then
                Sql.Where(New TField("A", "Nivel3_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Sql.OrdenBy(New TField("A", "Nivel3_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then

                ' Each row is mapped by the aliases chosen in the select above; renaming an alias
                ' means changing the key used here too.
                _Tabla = (From A In Sql.Data.Rows
                          Select New TRegNivel3 With {
                .Nivel3_id = A("Nivel3_Id"),
                .Nivel2_id = A("Nivel2_Id"),
                .Nivel1_id = A("Nivel1_Id"),
                .Nombre = A("Nombre")
            }).ToList

                Return _Tabla

            Else

                ' Raising here sends the failure through the same Catch, which logs it and returns
                ' Nothing.
                Throw New Exception(Sql.MSG_Error)

            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing


        End Try

    End Function

    ''' <summary>
    ''' Same as Lista except that it filters only by company, so it returns Nivel3 rows from every
    ''' Nivel1 and Nivel2 parent. Rows with equal names are told apart by their Nivel1_id and
    ''' Nivel2_id.
    ''' </summary>
    Public Function Lista_Tdoos(ByVal Param As ParamFilter) As List(Of TRegNivel3)

        Try

            Dim _Tabla As New List(Of TRegNivel3)
            Dim P_General As New TParametrosGeneral(Me._Transaccion.Conexion)
            Dim Titulo As String
            If P_General.Load Then
                Titulo = P_General.Param.Nivel3_Name
            Else
                Titulo = "Nivel3"
            End If
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Nivel3_id", "Nivel3_Id"))
            Sql.Selected(New TField("A", "Nivel2_id", "Nivel2_Id"))
            Sql.Selected(New TField("A", "Nivel1_id", "Nivel1_Id"))
            Sql.Selected(New TField("A", "Nivel3_Nombre", "Nombre"))
            Sql.From(New TFrom("Nivel3", "A", True))
            Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Objeto Then
                Sql.Where(New TField("A", "Nivel3_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Clave Then
                Sql.Where(New TField("A", "Nivel3_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Sql.OrdenBy(New TField("A", "Nivel3_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then

                _Tabla = (From A In Sql.Data.Rows
                          Select New TRegNivel3 With {
                .Nivel3_id = A("Nivel3_Id"),
                .Nivel2_id = A("Nivel2_Id"),
                .Nivel1_id = A("Nivel1_Id"),
                .Nombre = A("Nombre")
            }).ToList

                Return _Tabla

            Else

                Throw New Exception(Sql.MSG_Error)

            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing


        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table into Col; it relies on ListKey having checked that
    ''' at least one row exists, since an empty table would fail on Rows(0).
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Nivel1_id = .Item("Nivel1_id")
            _Cols.Nivel2_id = .Item("Nivel2_id")
            _Cols.Nivel3_id = .Item("Nivel3_id")
            ' A NULL name becomes an empty string, so Nombre is never DBNull after a load.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Nivel3_Nombre")), .Item("Nivel3_Nombre"), "")

        End With

    End Sub
    ''' <summary>
    ''' Next Nivel3 number within the Emp_id, Nivel1_id and Nivel2_id group in Col: the group's
    ''' maximum plus one. For example, existing ids 1, 2 and 5 give 6.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Sql As New TQuery(Me._Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Nivel3_id"), "Maximo"))
        Sql.From(New TFrom("Nivel3", "A", True))
        Sql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_id))
        Sql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel1_id))
        Sql.Where(New TField("Nivel2_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Nivel2_id))

        If Sql.Open Then

            ' A group with no rows yields a NULL maximum, so numbering starts at 1.
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then

                Return 1

            Else

                ' Gaps are not reused: after ids 1 and 3 remain, the next one is 4, not 2.
                Return Sql.Data.Rows(0).Item("Maximo") + 1

            End If

        Else

            ' A failed query raises an error, so Insert stops instead of guessing a number.
            Throw New Exception(Sql.MSG_Error)

        End If

    End Function
    ''' <summary>
    ''' Sets the three level titles in Col from the general parameters, or to the literals "Nivel1",
    ''' "Nivel2" and "Nivel3" when they cannot be loaded. ListKey calls it after Record_Load, whose
    ''' Initialize call comes first.
    ''' </summary>
    Private Sub CargarTitulos()


        Dim P_General As New TParametrosGeneral(Me._Transaccion.Conexion)

        If P_General.Load Then

            Me._Cols.Titulo_Nivel1 = P_General.Param.Nivel1_Name
            Me._Cols.Titulo_Nivel2 = P_General.Param.Nivel2_Name
            Me._Cols.Titulo_Nivel3 = P_General.Param.Nivel3_Name

        Else

            Me._Cols.Titulo_Nivel1 = "Nivel1"
            Me._Cols.Titulo_Nivel2 = "Nivel2"
            Me._Cols.Titulo_Nivel3 = "Nivel3"

        End If

    End Sub

End Class
