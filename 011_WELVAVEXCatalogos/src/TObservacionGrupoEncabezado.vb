' Reads and writes rows of the Observacion_Grupo_Encabezado table, keyed by company (Emp_Id) and
' group id, using query-builder objects on the inherited transaction's connection. The Col record
' is the shared state: callers fill it before Insert, Modify, Remove or ListKey, and ListKey fills
' it back from the fetched row through Record_Load. List instead loads an Id/Nombre result set for
' one company into the inherited data set and resets Col. Each public operation returns False on
' failure, storing the message in _MsgError and passing it to Save_Msg with the operation's name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TObservacionGrupoEncabezado

    Inherits TManagerTable

    ''' <summary>
    ''' Created with the instance, so Col has a record to fill before any operation runs; the setter
    ''' can replace it.
    ''' </summary>
    Private _Cols As New TRegObservacionGrupoEncabezado

    Public Sub New(ByVal pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub

    Public Property Col() As TRegObservacionGrupoEncabezado
        Get
            Return _Cols
        End Get
        Set(value As TRegObservacionGrupoEncabezado)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean

        Try

            ' Reaching GetNext_Identity inside this Try means a failed MAX query is caught below
            ' and reported as an Insert failure.
            Dim Query As New TInsert(_Transaccion.Conexion)

            Query.Table = "Observacion_Grupo_Encabezado"
            Query.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ' The new id is computed per company rather than read from Col; it is passed only to
            ' the query, and Col.Id keeps whatever value it had.
            Query.Into("Grupo_Observ_Id", New TValue(GetNext_Identity))
            Query.Into("Grupo_Observ_Nombre", New TValue(_Cols.Nombre))
            Query.Into("Grupo_Observ_Receta", New TValue(_Cols.Receta))
            Query.Into("Grupo_Observ_Imprimir_Venta", New TValue(_Cols.Imprimir_Venta))
            Query.Into("Grupo_Observ_Agregar_PV", New TValue(_Cols.Agregar_PV))
            ' The update timestamp comes from the local clock at insert time, not from the caller.
            Query.Into("Grupo_Observ_Fec_Actualizacion", New TValue(Now))

            If (Query.Execute()) Then
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "Insert")
                _MsgError = Query.MSG_Error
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

            ' Emp_Id and Id are not updated here; they only select the row, so changing a key
            ' requires Remove followed by Insert.
            Dim sql As New TUpdate(_Transaccion.Conexion)

            sql.Table = "Observacion_Grupo_Encabezado"
            sql.SetValue("Grupo_Observ_Nombre", New TValue(_Cols.Nombre))
            sql.SetValue("Grupo_Observ_Receta", New TValue(_Cols.Receta))
            sql.SetValue("Grupo_Observ_Imprimir_Venta", New TValue(_Cols.Imprimir_Venta))
            sql.SetValue("Grupo_Observ_Agregar_PV", New TValue(_Cols.Agregar_PV))
            sql.SetValue("Grupo_Observ_Fec_Actualizacion", New TValue(Now))

            ' Both key parts are required; leaving out Emp_Id would match the same group id in
            ' every company.
            sql.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Grupo_Observ_Id"), , New TValue(_Cols.Id))

            If (sql.Execute()) Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Update")
                _MsgError = sql.MSG_Error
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

            ' Deletes by the same two-column key as Modify, so Col.Emp_Id and Col.Id must be set
            ' first.
            Dim sql As New TDelete(_Transaccion.Conexion)
            sql.Table = "Observacion_Grupo_Encabezado"
            sql.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Grupo_Observ_Id"), , New TValue(_Cols.Id))

            If (sql.Execute()) Then
                Return True
            Else
                Save_Msg(Me, sql.MSG_Error, "Remove")
                _MsgError = sql.MSG_Error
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

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Grupo_Observ_Id"))
            Query.Selected(New TField("A", "Grupo_Observ_Nombre"))
            Query.Selected(New TField("A", "Grupo_Observ_Receta"))
            Query.Selected(New TField("A", "Grupo_Observ_Imprimir_Venta"))
            Query.Selected(New TField("A", "Grupo_Observ_Agregar_PV"))
            Query.Selected(New TField("A", "Grupo_Observ_Fec_Actualizacion"))

            Query.From(New TFrom("Observacion_Grupo_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Grupo_Observ_Id"), , New TValue(_Cols.Id))

            ' A query that opens but returns no rows is not an error here: Col is reset, _Eof is
            ' set and False is returned with a fixed message, without calling Save_Msg.
            If Query.Open Then

                If Query.RowCount > 0 Then

                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0).Rows(0), so this result is expected to be the
                    ' first table in _Data after Clear.
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True

                Else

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

            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            ' Columns are aliased to Id and Nombre, so consumers of the list read those names, not
            ' the table's column names.
            Query.Selected(New TField("A", "Grupo_Observ_Id", "Id"))
            Query.Selected(New TField("A", "Grupo_Observ_Nombre", "Nombre"))

            Query.From(New TFrom("Observacion_Grupo_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))

            ' Any filter type other than Nombre or Id leaves only the company condition, listing
            ' every group of that company.
            If (Param.TipoFiltro = TParam.Nombre) Then

                ' Name search uses the Parecido operator with a TConjunto value instead of
                ' equality, unlike the id branch.
                Query.Where(New TField("A", "Grupo_Observ_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf (Param.TipoFiltro = TParam.Id) Then

                Query.Where(New TField("A", "Grupo_Observ_Id"), , New TValue(Param.Id))

            End If

            ' Unlike ListKey, an empty result still returns True; callers detect it through _Eof.
            If Query.Open Then
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True

            Else

                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    Protected Overrides Sub Record_Load()

        ' Only called after ListKey has confirmed RowCount > 0, so row 0 exists; each field is
        ' assigned straight from the row item.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Id = .Item("Grupo_Observ_Id")
            _Cols.Nombre = .Item("Grupo_Observ_Nombre")
            _Cols.Receta = .Item("Grupo_Observ_Receta")
            _Cols.Imprimir_Venta = .Item("Grupo_Observ_Imprimir_Venta")
            _Cols.Agregar_PV = .Item("Grupo_Observ_Agregar_PV")
            _Cols.Fec_Actualizacion = .Item("Grupo_Observ_Fec_Actualizacion")
        End With

    End Sub

    Protected Overrides Function GetNext_Identity() As Long

        Dim Query As New TQuery(_Transaccion.Conexion)

        ' MAX is taken per company, so ids restart at 1 for each Emp_Id; for existing ids 1, 2 and
        ' 5 the next is 6.
        Query.Selected(New TMax(New TField("A", "Grupo_Observ_Id"), "Maximo"))
        Query.From(New TFrom("Observacion_Grupo_Encabezado", "A", True))
        Query.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))

        If Query.Open Then

            ' With no rows for the company, MAX yields NULL and the first id is 1.
            If IsDBNull(Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0)("Maximo") + 1
            End If

        Else

            Save_Msg(Me, Query.MSG_Error, "GetNext_Identity")
            ' This throws instead of returning a value, because no valid id can be produced;
            ' Insert's handler turns it into False.
            Throw New Exception(Query.MSG_Error)

        End If

    End Function

End Class
