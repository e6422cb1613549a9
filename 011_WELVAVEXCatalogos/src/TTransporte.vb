' Maps rows of the Transporte table, keyed by company (Emp_Id) and Transporte_Id, to the
' TRegTransporte record exposed through Col. Inserts, updates, deletes and lookups are built with
' query objects bound to the inherited transaction's connection. Insert assigns the new id itself
' through GetNext_Identity before writing. ListKey loads one row into Col through Record_Load,
' List fills the inherited data set for browsing, and Lista returns detached records. Each public
' operation catches failures, stores the message in _MsgError and logs it with Save_Msg, so it
' reports failure by returning False or Nothing rather than throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TTransporte
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by all operations: Insert writes the generated Transporte_Id back into
    ''' it, ListKey overwrites it from the database, and List resets it.
    ''' </summary>
    Private _Cols As TRegTransporte = New TRegTransporte()
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegTransporte
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTransporte)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(Me._Transaccion.Conexion)
            ' The id is computed from Col's Emp_Id, so Emp_Id must be set before Insert is called;
            ' storing it in Col also lets the caller read the id that was assigned.
            Me._Cols.Transporte_Id = GetNext_Identity()
            Sql.Table = "Transporte"
            Sql.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
            Sql.Into("Transporte_Id", New TValue(Me._Cols.Transporte_Id))
            Sql.Into("Transporte_Nombre", New TValue(Me._Cols.Nombre))
            ' The update timestamp comes from the application machine's local clock, not from the
            ' database server.
            Sql.Into("Transporte_Fec_Actualizacion", New TValue(Now))


            If Sql.Execute() Then
                Return True
            End If
            ' The label passed to Save_Msg names the operation that failed, and the builder's
            ' message is also kept in _MsgError for the caller.
            Save_Msg(Me, Sql.MSG_Error, "Insert")
            Me._MsgError = Sql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the timestamp are rewritten; both key columns appear in the WHERE clause,
    ''' so Modify can never change a record's company or id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql As New TUpdate(Me._Transaccion.Conexion)
            Sql.Table = "Transporte"

            Sql.SetValue("Transporte_Nombre", New TValue(Me._Cols.Nombre))
            Sql.SetValue("Transporte_Fec_Actualizacion", New TValue(Now))

            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("Transporte_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Transporte_Id))

            If Sql.Execute() Then
                Return True
            End If
            Save_Msg(Me, Sql.MSG_Error, "Modify")
            Me._MsgError = Sql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single row matched by both key columns taken from Col, so both must be set
    ''' first.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(Me._Transaccion.Conexion)
            Sql.Table = "Transporte"
            Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("Transporte_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Transporte_Id))

            If Sql.Execute() Then
                Return True
            End If
            Save_Msg(Me, Sql.MSG_Error, "Remove")
            Me._MsgError = Sql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the row matching Col's Emp_Id and Transporte_Id; on a hit Col is refilled from the
    ''' database, on a miss Col is wiped and False is returned with "No hay datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Transporte_Id"))
            Sql.Selected(New TField("A", "Transporte_Nombre"))
            Sql.From(New TFrom("Transporte", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("A", "Transporte_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Transporte_Id))

            If Sql.Open() Then

                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    ' Record_Load reads Tables(0).Rows(0), so this result must end up as the first
                    ' table in _Data.
                    Me._Data.Tables.Add(Sql.Data)
                    Me.Record_Load()
                    Return True
                End If

                Me._Eof = True
                Me._MsgError = "No hay datos"
                ' Resetting Col here discards the keys that were searched for, so a caller
                ' retrying must set them again.
                Me._Cols.Initialize()
                Return False
            End If
            Save_Msg(Me, Sql.MSG_Error, "ListKey")
            Me._MsgError = Sql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Emp_Id always filters; TipoFiltro adds either an exact id match or a Parecido name match,
    ''' and any other value lists every carrier of the company, ordered by name.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Sql.Selected(New TField("A", "Transporte_Id", "Id"))
            Sql.Selected(New TField("A", "Transporte_Nombre", "Nombre"))
            Sql.From(New TFrom("Transporte", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Transporte_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("A", "Transporte_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Sql.OrdenBy(New TField("A", "Transporte_Nombre"), TipoOrden.Ascendente)

            If Sql.Open() Then
                ' An empty result still counts as success; _Eof marks it, and Col is reset instead
                ' of loaded, since no single row is selected.
                Me._Eof = (Sql.RowCount <= 0)
                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            End If

            Save_Msg(Me, Sql.MSG_Error, "List")
            Me._MsgError = Sql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as List but returns new TRegTransporte objects holding only Id and
    ''' Nombre, leaving _Data and Col untouched.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegTransporte)
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            Dim Tmp As New List(Of TRegTransporte)
            Sql.Selected(New TField("A", "Transporte_Id", "Id"))
            Sql.Selected(New TField("A", "Transporte_Nombre", "Nombre"))
            Sql.From(New TFrom("Transporte", "A", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Id Then
                Sql.Where(New TField("A", "Transporte_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("A", "Transporte_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Sql.OrdenBy(New TField("A", "Transporte_Nombre"), TipoOrden.Ascendente)

            If Sql.Open() Then

                ' A NULL name makes CStr throw, which the Catch turns into a Nothing result.
                Tmp = (From A As Object In Sql.Data.Rows
                       Select New TRegTransporte With {
                           .Transporte_Id = CInt(A("Id")),
                           .Nombre = CStr(A("Nombre"))
                       }).ToList()

            Else

                ' Throwing sends the query error through the same Catch, so the result is Nothing
                ' on failure but an empty list when nothing matches.
                Throw New Exception(Sql.MSG_Error)

            End If

            Return Tmp
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Precondition: the first table in _Data has at least one row, which ListKey guarantees by
    ''' checking RowCount before calling this.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Transporte_Id = .Item("Transporte_Id")
            Me._Cols.Nombre = .Item("Transporte_Nombre")
        End With
    End Sub

    ''' <summary>
    ''' Next number is the highest Transporte_Id for this company plus one. For example, if the
    ''' highest is 7 this returns 8. With no carriers it returns 1, and a failed query raises its
    ''' error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New TQuery(Me._Transaccion.Conexion)
        Sql.Selected(New TMax(New TField("A", "Transporte_Id"), "Maximo"))
        Sql.From(New TFrom("Transporte", "A", True))
        Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))

        If Sql.Open() Then
            ' MAX over zero rows still yields one row whose value is NULL, so the NULL check
            ' rather than RowCount detects a company with no carriers.
            If IsDBNull(Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            End If
            Return (Sql.Data.Rows(0).Item("Maximo") + 1)
        End If
        Throw New Exception(Sql.MSG_Error)
    End Function


End Class
