' Reads and writes the criteria rows of table Plan_Monedero_Criterio, keyed by Emp_Id plus
' Monedero_Criterio_Id, through the query builders of the data-access layer. Every statement runs
' on the connection of the inherited _Transaccion and takes its key and values from the shared
' _Cols record, so callers fill Col, or load it with ListKey, before calling Insert, Modify,
' Remove, Subir_Nivel or Bajar_Nivel. ListKey, List and ListKeyXPrioridad leave their results in
' the inherited _Data and _Eof, while Lista returns a list without touching that state. Ordering
' is kept in Monedero_Criterio_Prioridad: Insert appends at the end, the level methods swap a row
' with its neighbour, and InsertarPrioridad rewrites rows by deleting and re-inserting them.
' Public methods report failures by logging through Save_Msg and leaving the text in _MsgError,
' then returning False, 0 or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TMonederoPlanCriterio
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by all methods: statements read keys and values from it, and ListKey
    ''' fills it through Record_Load, so its contents depend on which call ran last.
    ''' </summary>
    Private _Cols As New TRegMonederoPlanCriterio
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The setter swaps in the caller's object, so later loads write into that object and not into
    ''' the one held before.
    ''' </summary>
    Public Property Col() As TRegMonederoPlanCriterio
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegMonederoPlanCriterio)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Id and Prioridad are always recomputed here, so values the caller put in them are ignored,
    ''' and both lookups filter on _Cols.Emp_id, which must already be set. _Cols keeps the new Id
    ''' and priority even if the insert then fails.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Exec As TInsert
        Try
            '----
            Exec = New TInsert(_Transaccion.Conexion)
            '----
            _Cols.Id = Me.GetNext_Identity()
            ' Both helpers throw when their MAX query fails; that exception reaches the Catch
            ' below, so Insert returns False before any row is written.
            _Cols.Prioridad = Me.GetNext_Prioridad()
            '----
            Exec.Table = "Plan_Monedero_Criterio"
            '----
            Exec.Into("Emp_Id", New TValue(_Cols.Emp_id))
            Exec.Into("Monedero_Criterio_Id", New TValue(_Cols.Id))
            Exec.Into("Monedero_Criterio_Nombre", New TValue(_Cols.Nombre))
            Exec.Into("Monedero_Criterio_Tipo", New TValue(_Cols.Tipo))
            Exec.Into("Monedero_Criterio_Prioridad", New TValue(_Cols.Prioridad))
            Exec.Into("Monedero_Criterio_Valor", New TValue(_Cols.Valor))
            Exec.Into("Monedero_Criterio_Periodo", New TValue(_Cols.Periodo))
            Exec.Into("Monedero_Criterio_Plan", New TValue(_Cols.PlanMonedero))
            Exec.Into("Monedero_Criterio_Activo", New TValue(_Cols.Activo))
            ' The update timestamp comes from Now on this machine, unlike the level methods, which
            ' use TGetDate.
            Exec.Into("Monedero_Criterio_Fecha_Actualizacion", New TValue(Now))
            ' On failure the builder's message is both logged under the method name and copied to
            ' _MsgError, so the caller can read why False came back.
            If Exec.Execute Then
                Insert = True
            Else
                Save_Msg(Me, Exec.MSG_Error, "Insert")
                _MsgError = Exec.MSG_Error
                Insert = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function
    ''' <summary>
    ''' Every column except the two key columns and Prioridad is overwritten; priority changes only
    ''' through Subir_Nivel, Bajar_Nivel, InsertarPrioridad and Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim Exec As TUpdate
        Try
            '---
            Exec = New TUpdate(_Transaccion.Conexion)
            '----
            Exec.Table = "Plan_Monedero_Criterio"
            '----
            Exec.SetValue("Monedero_Criterio_Nombre", New TValue(_Cols.Nombre))
            Exec.SetValue("Monedero_Criterio_Tipo", New TValue(_Cols.Tipo))
            Exec.SetValue("Monedero_Criterio_Valor", New TValue(_Cols.Valor))
            Exec.SetValue("Monedero_Criterio_Periodo", New TValue(_Cols.Periodo))
            Exec.SetValue("Monedero_Criterio_Plan", New TValue(_Cols.PlanMonedero))
            Exec.SetValue("Monedero_Criterio_Activo", New TValue(_Cols.Activo))
            Exec.SetValue("Monedero_Criterio_Fecha_Actualizacion", New TValue(Now))
            '----
            Exec.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            ' Filtering on both key columns confines the change to one company's row, since Ids
            ' are numbered per company and repeat across companies.
            Exec.Where(New TField("Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Exec.Execute Then
                Modify = True
            Else
                Save_Msg(Me, Exec.MSG_Error, "Modify")
                _MsgError = Exec.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function
    ''' <summary>
    ''' Deleting a row leaves a gap in the company's priorities, because nothing here renumbers the
    ''' remaining rows; for example 1, 2, 3 with 2 removed becomes 1, 3.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim Exec As TDelete
        Try
            '---
            Exec = New TDelete(_Transaccion.Conexion)
            '----
            Exec.Table = "Plan_Monedero_Criterio"
            '----
            Exec.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Exec.Where(New TField("Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Exec.Execute Then
                Remove = True
            Else
                Save_Msg(Me, Exec.MSG_Error, "Remove")
                _MsgError = Exec.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function
    ''' <summary>
    ''' Loads one criterion by _Cols.Emp_id and _Cols.Id; the aliases given to the columns are the
    ''' names Record_Load reads back.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim Consulta As TQuery
        Try
            '----
            Consulta = New TQuery(_Transaccion.Conexion)
            '----
            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Id", "Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Tipo", "Tipo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Prioridad", "Prioridad"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Valor", "Valor"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Periodo", "Periodo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Plan", "PlanMonedero"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Activo", "Activo"))

            Consulta.From(New TFrom("Plan_Monedero_Criterio", "A", True))

            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Consulta.Where(New TField("A", "Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Consulta.Open Then
                '------------
                If Consulta.RowCount > 0 Then
                    '-----
                    _Eof = False
                    ' Clear runs before the new table is added, and Record_Load then reads the
                    ' first row of _Data.Tables(0).
                    Me.Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    '-----
                    ListKey = True
                Else
                    ' A successful query with no rows sets _Eof and passes _Cols to Initialize,
                    ' while a failed query below leaves both _Eof and _Cols as they were.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
                '------------
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKey")
                _MsgError = Consulta.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            '----------------
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
            '----------------
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with criteria ordered by priority; a Param.Empresa or Param.Id of zero or less
    ''' drops that filter. For example Empresa 3 and Id 0 give every criterion of company 3, lowest
    ''' priority first.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim Tabla As TJoin
        Dim Consulta As TQuery
        Try
            ' A left join, so criteria whose plan has no matching Monedero_Plan row in the same
            ' company are still listed.
            Tabla = New TJoin(TTipoJoin.Left, "Monedero_Plan", "B", True)
            '-----
            Tabla.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Tabla.Where(New TField("B", "Monedero_id"), OperadoresFiltros.Igual, New TField("A", "Monedero_Criterio_Plan"))
            '----
            Consulta = New TQuery(_Transaccion.Conexion)
            '----
            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Id", "Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Tipo", "Tipo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Prioridad", "Prioridad"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Valor", "Valor"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Periodo", "Periodo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Plan", "PlanMonedero"))
            ' When the join finds no plan, TIsNull supplies the given default, so
            ' PlanMonederoNombre is never null in the result.
            Consulta.Selected(New TIsNull(New TField("B", "Monedero_Nombre"), New TValue(""), "PlanMonederoNombre"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Activo", "Activo"))

            Consulta.From(New TFrom("Plan_Monedero_Criterio", "A", True))
            Consulta.From(Tabla)
            '-------------
            If Param.Empresa > 0 Then
                Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            End If

            If Param.Id > 0 Then
                Consulta.Where(New TField("A", "Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            '-------------------------------
            Consulta.OrdenBy("A", "Monedero_Criterio_Prioridad", TipoOrden.Ascendente)
            '-------------------------------
            If Consulta.Open Then
                '------------
                _Eof = Consulta.RowCount <= 0
                ' Unlike ListKey, an empty result still returns True; callers tell it apart
                ' through _Eof, and _Cols is initialized, not loaded from a row.
                Me.Clear()
                '-----
                _Data.Tables.Add(Consulta.Data)
                _MsgError = ""
                _Cols.Initialize()
                List = True
            Else
                Save_Msg(Me, Consulta.MSG_Error, "List")
                _MsgError = Consulta.MSG_Error
                List = False
            End If
            '------------
        Catch ex As Exception
            '----------------
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
            '----------------
        End Try

    End Function
    ''' <summary>
    ''' Same query as List but returned as new record objects. Here the company filter is applied
    ''' even when Param.Empresa is 0, and Param.Id is ignored. Returns an empty list for no rows and
    ''' Nothing on any failure, so callers must test for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegMonederoPlanCriterio)
        Dim resultado As List(Of TRegMonederoPlanCriterio)
        Dim Tabla As TJoin
        Dim Consulta As TQuery
        Try
            resultado = New List(Of TRegMonederoPlanCriterio)
            '-----Define el Join
            Tabla = New TJoin(TTipoJoin.Left, "Monedero_Plan", "B", True)
            '-----
            Tabla.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Tabla.Where(New TField("B", "Monedero_id"), OperadoresFiltros.Igual, New TField("A", "Monedero_Criterio_Plan"))
            '----
            Consulta = New TQuery(_Transaccion.Conexion)
            '----
            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Id", "Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Tipo", "Tipo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Prioridad", "Prioridad"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Valor", "Valor"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Periodo", "Periodo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Plan", "PlanMonedero"))
            Consulta.Selected(New TIsNull(New TField("B", "Monedero_Nombre"), New TValue(""), "PlanMonederoNombre"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Activo", "Activo"))
            '----- define la consulta
            Consulta.From(New TFrom("Plan_Monedero_Criterio", "A", True))
            Consulta.From(Tabla)
            '---
            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            '-------------------------------
            Consulta.OrdenBy("A", "Monedero_Criterio_Prioridad", TipoOrden.Ascendente)
            '-------------------------------
            If Consulta.Open Then
                '-----Convierte el datatable a una lista
                resultado = (From A In Consulta.Data.Rows
                        Select New TRegMonederoPlanCriterio With {
                            .Emp_id = A("Emp_Id"),
                            .Id = A("Id"),
                            .Nombre = A("Nombre"),
                            .Tipo = A("Tipo"),
                            .Prioridad = A("Prioridad"),
                            .Valor = A("Valor"),
                            .Periodo = A("Periodo"),
                            .PlanMonedero = A("PlanMonedero"),
                            .PlanMonederoNombre = A("PlanMonederoNombre"),
                            .Activo = A("Activo")
                        }).ToList
                ' A column value that its property cannot take raises an exception during the
                ' projection, which the Catch turns into Nothing rather than a partial list.
                Return resultado
            Else
                ' Throwing sends a failed Open through the same Catch that logs errors from the
                ' projection.
                Throw New Exception(Consulta.MSG_Error)
            End If
            '------------

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the Id of the row in _Cols.Emp_id's company holding priority pPrioridad, or 0 when
    ''' there is none or the query fails; if several rows share that priority the first returned row
    ''' wins. It replaces _Data without loading _Cols, but on a miss or failure it does pass _Cols
    ''' to Initialize.
    ''' </summary>
    Public Function ListKeyXPrioridad(ByVal pPrioridad As Integer) As Integer
        Dim Consulta As TQuery
        Try
            '----
            Consulta = New TQuery(_Transaccion.Conexion)
            '----
            Consulta.Selected(New TField("A", "Emp_Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Id", "Id"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Nombre", "Nombre"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Tipo", "Tipo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Prioridad", "Prioridad"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Valor", "Valor"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Periodo", "Periodo"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Plan", "PlanMonedero"))
            Consulta.Selected(New TField("A", "Monedero_Criterio_Activo", "Activo"))

            Consulta.From(New TFrom("Plan_Monedero_Criterio", "A", True))

            Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Consulta.Where(New TField("A", "Monedero_Criterio_Prioridad"), OperadoresFiltros.Igual, New TValue(pPrioridad))
            If Consulta.Open Then
                '------------
                If Consulta.RowCount > 0 Then
                    '-----
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Consulta.Data)
                    '-----
                    With _Data.Tables(0).Rows(0)
                        ' Id here is the alias given to Monedero_Criterio_Id in the select list.
                        ListKeyXPrioridad = !Id
                    End With
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKeyXPrioridad = 0
                End If
                '------------
            Else
                Save_Msg(Me, Consulta.MSG_Error, "ListKeyXPrioridad")
                _MsgError = Consulta.MSG_Error
                _Cols.Initialize()
                ListKeyXPrioridad = 0
            End If
        Catch ex As Exception
            '----------------
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Cols.Initialize()
            ListKeyXPrioridad = 0
            '----------------
        End Try
    End Function
    ''' <summary>
    ''' Moves the loaded criterion one place earlier by swapping priorities with its neighbour.
    ''' Example: Id 5 at priority 3 and Id 9 at priority 2; Id 9 is found, Id 5 is set to 2, then
    ''' Modificar_Orden sets Id 9 to 3. The caller must set _Cols.Emp_id and _Cols.Id first, since
    ''' ListKey reads them.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Try
            Dim actual As Integer
            Dim Anterior As Integer
            If Not ListKey() Then
                Return False
            End If
            'Si existe optiene el orden actual menos uno (1)
            actual = Me.Col.Prioridad
            Anterior = actual - 1

            ' The neighbour is found before the current row changes; after the update both rows
            ' would hold the same priority and the lookup could return either. When no row has
            ' that priority the result is 0, and the second update targets Id 0.
            Dim id As Integer = ListKeyXPrioridad(Anterior)
            '------Actualiza
            Dim Exec As New TUpdate(_Transaccion.Conexion)
            Exec.Table = "Plan_Monedero_Criterio"

            Exec.SetValue("Monedero_Criterio_Prioridad", New TValue(Anterior))
            Exec.SetValue("Monedero_Criterio_Fecha_Actualizacion", New TGetDate)
            '----
            Exec.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Exec.Where(New TField("Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            ' An empty success branch; only the failure matters, and it is raised so the Catch
            ' logs it and returns False.
            If Exec.Execute Then
            Else
                Throw New Exception(Exec.MSG_Error)
            End If

            ' If this second update fails, the first one has already moved the current row, so
            ' both rows hold the same priority until corrected.
            If Not Modificar_Orden(actual, id) Then
                Throw New Exception(_MsgError)
            End If

            Subir_Nivel = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            Subir_Nivel = False
        End Try
    End Function
    ''' <summary>
    ''' Mirror of Subir_Nivel using priority plus one. Example: Id 5 at priority 3 and Id 7 at
    ''' priority 4; Id 5 becomes 4 and Id 7 becomes 3.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Try
            Dim actual As Integer
            Dim Siguiente As Integer
            If Not ListKey() Then
                Return False
            End If
            'Si existe optiene el orden actual mas uno (1)
            actual = Me.Col.Prioridad
            Siguiente = actual + 1

            ' Looked up before the current row is updated, for the same reason as in Subir_Nivel.
            Dim id As Integer = ListKeyXPrioridad(Siguiente)
            '------Actualiza
            Dim Exec As New TUpdate(_Transaccion.Conexion)
            Exec.Table = "Plan_Monedero_Criterio"

            Exec.SetValue("Monedero_Criterio_Prioridad", New TValue(Siguiente))
            Exec.SetValue("Monedero_Criterio_Fecha_Actualizacion", New TGetDate)
            '----
            Exec.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Exec.Where(New TField("Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Exec.Execute Then
            Else
                Throw New Exception(Exec.MSG_Error)
            End If

            ' Modificar_Orden has already logged its error and set _MsgError; rethrowing it logs
            ' it again under this method.
            If Not Modificar_Orden(actual, id) Then
                Throw New Exception(_MsgError)
            End If

            Bajar_Nivel = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            Bajar_Nivel = False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites each given row by deleting and re-inserting it with the Id and Prioridad taken from
    ''' the table, not recomputed as in Insert. The company column is read as EmpId, unlike the
    ''' Emp_Id used elsewhere. Ends with _Cols holding the last row.
    ''' </summary>
    Public Function InsertarPrioridad(ByVal pDatos As DataTable) As Boolean
        Try
            For Each registro As DataRow In pDatos.Rows
                ' A missing column or a value that cannot be converted throws here and stops the
                ' loop, leaving earlier rows already rewritten and returning False.
                _Cols.Emp_id = registro("EmpId")
                _Cols.Id = registro("Id")
                _Cols.Nombre = registro("Nombre")
                _Cols.Tipo = registro("Tipo")
                _Cols.Prioridad = registro("Prioridad")
                _Cols.Valor = registro("Valor")
                _Cols.Periodo = registro("Periodo")
                _Cols.PlanMonedero = registro("PlanMonedero")
                _Cols.Activo = registro("Activo")
                ' Delete then insert, so a row with no earlier match is simply added. Errors
                ' inside these helpers are only logged, so the loop continues and the method can
                ' return True even if some rows failed.
                BorrarRegistro()
                InsertarRegistro()
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Remove, neither returns a status nor sets _MsgError; a failed statement is only
    ''' logged.
    ''' </summary>
    Private Sub BorrarRegistro()
        Dim Exec As TDelete
        Exec = New TDelete(_Transaccion.Conexion)
        Exec.Table = "Plan_Monedero_Criterio"
        Exec.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Exec.Where(New TField("Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
        If Exec.Execute Then
        Else
            Save_Msg(Me, Exec.MSG_Error, "BorrarRegistro")
        End If
    End Sub
    ''' <summary>
    ''' Writes the same columns as Insert but keeps the Id and Prioridad already in _Cols.
    ''' </summary>
    Private Sub InsertarRegistro()
        Dim Exec As TInsert
        Exec = New TInsert(_Transaccion.Conexion)
        Exec.Table = "Plan_Monedero_Criterio"
        Exec.Into("Emp_Id", New TValue(_Cols.Emp_id))
        Exec.Into("Monedero_Criterio_Id", New TValue(_Cols.Id))
        Exec.Into("Monedero_Criterio_Nombre", New TValue(_Cols.Nombre))
        Exec.Into("Monedero_Criterio_Tipo", New TValue(_Cols.Tipo))
        Exec.Into("Monedero_Criterio_Prioridad", New TValue(_Cols.Prioridad))
        Exec.Into("Monedero_Criterio_Valor", New TValue(_Cols.Valor))
        Exec.Into("Monedero_Criterio_Periodo", New TValue(_Cols.Periodo))
        Exec.Into("Monedero_Criterio_Plan", New TValue(_Cols.PlanMonedero))
        Exec.Into("Monedero_Criterio_Activo", New TValue(_Cols.Activo))
        Exec.Into("Monedero_Criterio_Fecha_Actualizacion", New TValue(Now))
        If Exec.Execute Then
        Else
            Save_Msg(Me, Exec.MSG_Error, "InsertarRegistro")
        End If
    End Sub
    ''' <summary>
    ''' Reads the first row of the first table by the aliases ListKey selects; PlanMonederoNombre is
    ''' not loaded because ListKey does not select it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = !Emp_Id
            _Cols.Id = !Id
            _Cols.Nombre = !Nombre
            _Cols.Tipo = !Tipo
            _Cols.Prioridad = !Prioridad
            _Cols.Valor = !Valor
            _Cols.Periodo = !Periodo
            _Cols.PlanMonedero = !PlanMonedero
            _Cols.Activo = !Activo
        End With
    End Sub
    ''' <summary>
    ''' Gives the row pId of _Cols.Emp_id's company the priority pPrioridadActual; the level methods
    ''' use it to move the neighbour into the slot the current row left.
    ''' </summary>
    Private Function Modificar_Orden(ByVal pPrioridadActual As Integer, ByVal pId As Integer) As Boolean
        Try
            '------Actualiza
            Dim Exec As New TUpdate(_Transaccion.Conexion)
            Exec.Table = "Plan_Monedero_Criterio"

            Exec.SetValue("Monedero_Criterio_Prioridad", New TValue(pPrioridadActual))
            Exec.SetValue("Monedero_Criterio_Fecha_Actualizacion", New TGetDate)
            '----
            Exec.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Exec.Where(New TField("Monedero_Criterio_Id"), OperadoresFiltros.Igual, New TValue(pId))
            If Exec.Execute Then
            Else
                Throw New Exception(Exec.MSG_Error)
            End If
            Modificar_Orden = True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
            Modificar_Orden = False
        End Try
    End Function
    ''' <summary>
    ''' Ids are numbered per company as the highest Id plus one. Example: highest Id 12 gives 13; no
    ''' rows gives 1, and a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Consulta As TQuery
        Consulta = New TQuery(_Transaccion.Conexion)
        Consulta.Selected(New TMax(New TField("A", "Monedero_Criterio_Id"), "Maximo"))
        Consulta.From(New TFrom("Plan_Monedero_Criterio", "A", True))
        Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        If Consulta.Open Then
            ' MAX over no rows still yields one row holding a null, so the null check, not a row
            ' count, detects a company without criteria.
            If IsDBNull(Consulta.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Consulta.Data.Rows(0)("Maximo") + 1
            End If
        End If
        Throw New Exception(Consulta.MSG_Error)
    End Function
    ''' <summary>
    ''' Priority is counted per company, not per plan, so criteria from every plan of a company
    ''' share one order. Example: highest priority 7 gives 8; no rows gives 1, and a failed query
    ''' raises its error.
    ''' </summary>
    Private Function GetNext_Prioridad() As Long
        Dim Consulta As TQuery
        Consulta = New TQuery(_Transaccion.Conexion)
        Consulta.Selected(New TMax(New TField("A", "Monedero_Criterio_Prioridad"), "Maximo"))
        Consulta.From(New TFrom("Plan_Monedero_Criterio", "A", True))
        Consulta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        If Consulta.Open Then
            ' Same null test as GetNext_Identity, applied to the priority column.
            If IsDBNull(Consulta.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Consulta.Data.Rows(0)("Maximo") + 1
            End If
        End If
        Throw New Exception(Consulta.MSG_Error)
    End Function
End Class
