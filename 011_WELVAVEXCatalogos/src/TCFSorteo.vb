' Keeps rows of the Cliente_Frecuente_Sorteo table, each a draw belonging to a company and a
' frequent-customer plan, in step with one in-memory record held in _Cols. Callers fill Col and
' then call Insert, Modify, Remove or Asignar_Acciones, which read their keys and values from it.
' ListKey works the other way: it loads the matching row into _Data and then into Col through
' Record_Load. List and Lista_General fill _Data with result grids and reset Col. The data methods
' report failure by returning False with the text in _MsgError and passing it to Save_Msg, while
' GetNext_Identity throws instead.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TCFSorteo : Inherits TManagerTable


    ''' <summary>
    ''' The current record shared by the methods: Insert, Modify, Remove and Asignar_Acciones read
    ''' from it, ListKey fills it from the first matching row, and List and Lista_General reset it.
    ''' </summary>
    Private _Cols As New TRegCFSorteo
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegCFSorteo
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCFSorteo)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Dim Tabla As New TInsert(_Transaccion.Conexion)
        Try
            ' The id is taken before the row is built and stored back in Col, so after a
            ' successful Insert the caller can read the new Sorteo_Id. If GetNext_Identity throws,
            ' the Catch below returns False and Col keeps its old id.
            _Cols.Sorteo_Id = GetNext_Identity()
            Tabla.Table = "Cliente_Frecuente_Sorteo"
            Tabla.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Tabla.Into("CF_Id", New TValue(_Cols.CF_Id))
            Tabla.Into("Sorteo_Id", New TValue(_Cols.Sorteo_Id))
            Tabla.Into("Sorteo_Nombre", New TValue(_Cols.Nombre))
            Tabla.Into("Sorteo_Valor_Accion", New TValue(_Cols.Valor_Accion))
            Tabla.Into("Sorteo_Inicializa_Puntos", New TValue(_Cols.Inicializa_Puntos))
            Tabla.Into("Sorteo_Fecha", New TValue(_Cols.Fecha))
            ' The last-update column is stamped with the clock at the moment of the call, here and
            ' in Modify, so any value in Col.Ult_Fecha_Actualizacion is not written.
            Tabla.Into("Sorteo_Ult_Fecha_Actualizacion", New TValue(Now))
            Tabla.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))

            If Tabla.Execute() = True Then
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Insert")
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    Public Overrides Function Modify() As Boolean

        Try
            Dim Tabla As New TUpdate(_Transaccion.Conexion)

            Tabla.Table = "Cliente_Frecuente_Sorteo"
            Tabla.SetValue("Sorteo_Nombre", New TValue(_Cols.Nombre))
            Tabla.SetValue("Sorteo_Valor_Accion", New TValue(_Cols.Valor_Accion))
            Tabla.SetValue("Sorteo_Inicializa_Puntos", New TValue(_Cols.Inicializa_Puntos))
            Tabla.SetValue("Sorteo_Fecha", New TValue(_Cols.Fecha))
            Tabla.SetValue("Sorteo_Ult_Fecha_Actualizacion", New TValue(Now))
            Tabla.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))

            ' The row is found by the full key of company, plan and draw, and none of those three
            ' columns is in the SET list, so Modify cannot move a draw to another plan or company.
            Tabla.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("CF_Id"), , New TValue(_Cols.CF_Id))
            Tabla.Where(New TField("Sorteo_Id"), , New TValue(_Cols.Sorteo_Id))

            If Tabla.Execute = True Then
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Update")
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean

        Try
            Dim Tabla As New TDelete(_Transaccion.Conexion)

            Tabla.Table = "Cliente_Frecuente_Sorteo"

            ' Only company and draw id are matched, not CF_Id. GetNext_Identity numbers draws per
            ' company across all plans, so for ids assigned by Insert this pair picks out one
            ' draw.
            Tabla.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("Sorteo_Id"), , New TValue(_Cols.Sorteo_Id))
            If Tabla.Execute = True Then
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Remove")
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)

            Tabla.Selected(New TField("A", "Emp_Id"))
            Tabla.Selected(New TField("A", "CF_Id"))
            Tabla.Selected(New TField("A", "Sorteo_Id"))
            Tabla.Selected(New TField("A", "Sorteo_Nombre"))
            Tabla.Selected(New TField("A", "Sorteo_Valor_Accion"))
            Tabla.Selected(New TField("A", "Sorteo_Inicializa_Puntos"))
            Tabla.Selected(New TField("A", "Sorteo_Fecha"))
            Tabla.Selected(New TField("A", "Sorteo_Ult_Fecha_Actualizacion"))
            Tabla.Selected(New TField("A", "Usuario_Id"))

            Tabla.From(New TFrom("Cliente_Frecuente_Sorteo", "A", True))

            ' Same key as Remove: company and draw id, with the plan read back from the row rather
            ' than filtered on.
            Tabla.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("A", "Sorteo_Id"), , New TValue(_Cols.Sorteo_Id))

            If Tabla.Open Then
                ' When no row matches, Col is cleared and False is returned with "No hay datos",
                ' the same return value as a failed query; _Eof is set True only in this empty
                ' case, which tells the two apart.
                If Tabla.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so Record_Load reads row 0 of
                    ' table 0 from this query.
                    Clear()
                    _Data.Tables.Add(Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Tabla.MSG_Error, "ListKey")
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)

            ' Builds a CASE column aliased Inicializa: when Sorteo_Inicializa_Puntos equals True
            ' the grid shows "SI", otherwise the default "NO".
            Dim Inicializa As New TCase(New TField("A", "Sorteo_Inicializa_Puntos"), New TValue("NO"), "Inicializa")
            Inicializa.AddWhen(New TValue(True), New TValue("SI"))

            ' Columns get display aliases such as Id, Nombre and [Valor Acción], so this result
            ' lacks the names Record_Load reads, and List leaves Col reset rather than loading it.
            Tabla.Selected(New TField("A", "Sorteo_Id", "Id"))
            Tabla.Selected(New TField("A", "Sorteo_Nombre", "Nombre"))
            Tabla.Selected(New TField("A", "Sorteo_Valor_Accion", "[Valor Acción]"))
            Tabla.Selected(Inicializa)
            Tabla.Selected(New TDateTOString(New TField("A", "Sorteo_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))
            Tabla.Selected(New TField("A", "CF_Id", "[CF]"))

            Tabla.From(New TFrom("Cliente_Frecuente_Sorteo", "A", True))

            ' Company is always filtered and TipoFiltro adds at most one more condition. For
            ' example, TParam.ClienteFrecuente with ClienteFrecuente 3 lists every draw of plan 3
            ' in that company, and a filter type not tested here lists all the company's draws.
            ' Nombre is matched with the Parecido operator rather than equality.
            Tabla.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Tabla.Where(New TField("A", "Sorteo_Id"), , New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.ClienteFrecuente Then
                Tabla.Where(New TField("A", "CF_Id"), , New TValue(Param.ClienteFrecuente))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Tabla.Where(New TField("A", "Sorteo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If Tabla.Open Then
                ' An empty result still counts as success here: True is returned and _Eof is True,
                ' unlike ListKey, which returns False.
                _Eof = Tabla.RowCount <= 0
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "List")
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Public Function Asignar_Acciones() As Boolean
        Try
            Dim Tabla As New TStoreProcedure(_Transaccion.Conexion)

            ' The procedure receives its arguments by position, so they must stay in the order
            ' company, plan, draw taken from Col.
            Tabla.SpName = "Cliente_Frecuente_Asignar_Acciones"
            Tabla.Param(New TValue(_Cols.Emp_Id))
            Tabla.Param(New TValue(_Cols.CF_Id))
            Tabla.Param(New TValue(_Cols.Sorteo_Id))


            If Tabla.Execute = False Then
                Save_Msg(Me, Tabla.MSG_Error, "Asignar_Acciones")
                _MsgError = Tabla.MSG_Error
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            ' The exception's Source, not the method name, is passed as the label in this handler.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Lista_General() As Boolean
        Try
            Dim Tabla As New TQuery(_Transaccion.Conexion)

            ' Returns one row per draw of the company in Col.Emp_Id together with its company and
            ' plan names; Col's CF_Id and Sorteo_Id are not used as filters.
            Tabla.Selected(New TField("E", "Emp_Id"))
            Tabla.Selected(New TField("E", "Emp_Nombre"))
            Tabla.Selected(New TField("C", "CF_Id"))
            Tabla.Selected(New TField("C", "CF_Nombre"))
            Tabla.Selected(New TField("S", "Sorteo_Id"))
            Tabla.Selected(New TField("S", "Sorteo_Nombre"))

            ' The three tables are listed in FROM and joined only through the equality conditions
            ' below.
            Tabla.From(New TFrom("Empresa", "E", True))
            Tabla.From(New TFrom("Cliente_Frecuente", "C", True))
            Tabla.From(New TFrom("Cliente_Frecuente_Sorteo", "S", True))

            Tabla.Where(New TField("E", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Tabla.Where(New TField("C", "Emp_Id"), , New TField("E", "Emp_Id"))
            Tabla.Where(New TField("S", "Emp_Id"), , New TField("C", "Emp_Id"))
            ' S is tied to C on both Emp_Id and CF_Id, so a draw matches only the plan of its own
            ' company even when plan ids repeat across companies.
            Tabla.Where(New TField("S", "CF_Id"), , New TField("C", "CF_Id"))

            If Tabla.Open Then
                _Eof = Tabla.RowCount <= 0
                Clear()
                _Data.Tables.Add(Tabla.Data)
                _MsgError = ""
                ' Col is reset after the read, so Emp_Id must be set again before the next call
                ' that depends on it.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Tabla.MSG_Error, "Lista_General")
                _MsgError = Tabla.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_General")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into Col by column name. It expects ListKey
    ''' to have just placed a non-empty result with unaliased column names; with no rows, Rows(0)
    ''' throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim Fila As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Fila("Emp_Id")
        _Cols.CF_Id = Fila("CF_Id")
        _Cols.Sorteo_Id = Fila("Sorteo_Id")
        _Cols.Nombre = Fila("Sorteo_Nombre")
        _Cols.Valor_Accion = Fila("Sorteo_Valor_Accion")
        _Cols.Inicializa_Puntos = Fila("Sorteo_Inicializa_Puntos")
        _Cols.Fecha = Fila("Sorteo_Fecha")
        _Cols.Ult_Fecha_Actualizacion = Fila("Sorteo_Ult_Fecha_Actualizacion")
        _Cols.Usuario_Id = Fila("Usuario_Id")

        Fila = Nothing
    End Sub


    ''' <summary>
    ''' The next draw number is the highest Sorteo_Id for the company, across all its plans, plus
    ''' one. For example, draws 1, 2 and 7 give 8. A company with no draws gets 1, and a query
    ''' that fails to open raises an exception.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Tabla As New TQuery(_Transaccion.Conexion)

        ' MAX without grouping yields exactly one row even when no draws exist, which is why
        ' Rows(0) is read without a RowCount check.
        Tabla.Selected(New TMax(New TField("A", "Sorteo_Id"), "Maximo"))
        Tabla.From(New TFrom("Cliente_Frecuente_Sorteo", "A", True))

        Tabla.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))

        If Tabla.Open Then
            If IsDBNull(Tabla.Data.Rows(0)("Maximo")) = True Then
                Return 1
            Else
                Return Tabla.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' Called from Insert, this exception lands in Insert's Catch, so the insert returns
            ' False with this message and no row is written.
            Throw New Exception(Tabla.MSG_Error)
        End If

    End Function

End Class
