' Reads and writes rows of the Motivo_Reclamo table for one company (Emp_Id) through the
' connection of the base class's transaction. One current record lives in _Cols: Insert, Modify
' and Remove write it to the table, and ListKey reads one row by key into it through Record_Load.
' Lista and Lista_Todos instead return new lists of records and leave _Cols untouched. On failure
' the methods return False or Nothing, keep the error text in _MsgError and, in most paths, log it
' through Save_Msg. Emp_Id must be set on the record before Insert, because the next Id is
' computed per company.
Imports WELVAVEX.AccesoDatos

Imports WELVAVEX.AccesoTablas

Public Class TMotivoReclamo
    Inherits TManagerTable
    ''' <summary>
    ''' Current record shared by every method here; Insert overwrites its Id and ListKey refills it
    ''' from the database.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegMotivoReclamo
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Setting Col replaces the record object, so later calls act on the new instance rather than
    ''' copying into the old one.
    ''' </summary>
    Property Col As TRegMotivoReclamo
        Get
            Return _Cols
        End Get
        Set(value As TRegMotivoReclamo)
            _Cols = value
        End Set
    End Property

#Region "Transacciones Estandares"

    ''' <summary>
    ''' Adds the current record as a new row and returns True on success; the key is generated here,
    ''' not taken from the caller.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim _Sql As New TInsert(MyBase._Transaccion.Conexion)
            _Sql.Table = "Motivo_Reclamo"
            ' The Id supplied by the caller is discarded: it becomes the company's highest
            ' Motivo_Id plus one (existing 1, 2, 5 gives 6). It stays on _Cols even if the insert
            ' then fails, and a query error here throws into the Catch below.
            _Cols.Id = GetNext_Identity()
            _Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Sql.Into("Motivo_Id", New TValue(_Cols.Id))
            _Sql.Into("Motivo_Descripcion", New TValue(_Cols.Descripcion))
            _Sql.Into("Motivo_AplicaEn", New TValue(_Cols.AplicaEn))
            _Sql.Into("Motivo_Activo", New TValue(_Cols.Activo))
            ' The creation date comes from the local clock, not from _Cols.Fecha_Creacion; the
            ' modification columns are not written on insert.
            _Sql.Into("Motivo_Fecha_Creacion", New TValue(Now))
            _Sql.Into("Motivo_Usuario_Creacion", New TValue(_Cols.Usuario_Creacion))
            _Sql.Into("Motivo_Aplica_Condicion_Danado", New TValue(_Cols.Aplica_Condicion_Danado))
            _Sql.Into("Motivo_Aplica_Fecha_Vencimiento", New TValue(_Cols.Aplica_Fecha_Vencimiento))
            ' A failed Execute is logged and its message kept in _MsgError, so callers read the
            ' reason from there after False.
            If _Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Insert")
                MyBase._MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching the record's Emp_Id and Id, with two guarded cases that return
    ''' False without logging.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            'Validando que el id 1 y 2 no se elimine, ya que estos son requeridos por defecto en el proceso de creacion de reclamos
            If _Cols.Id = 1 Or _Cols.Id = 2 Then
                MyBase._MsgError = "No es permitido eliminar el motivo de reclamo seleccionado, se utiliza como defecto al crear los reclamos"
                Return False
            End If

            Dim _Sql As New TDelete(MyBase._Transaccion.Conexion)
            _Sql.Table = "Motivo_Reclamo"
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("Motivo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Sql.Execute Then
                Return True
            Else
                Dim Posicion As Integer = -1
                ' InStr returns a 1-based position, or 0 when the constraint name is absent, and
                ' ignores case here. Any match means the delete hit that foreign key, and it is
                ' reported as a plain message instead of the raw database text.
                Posicion = InStr(_Sql.MSG_Error, "FK_Inv_Reclamo_Motivo_Reclamo", CompareMethod.Text)
                If Posicion > 0 Then
                    MyBase._MsgError = "No se puede eliminar el motivo de reclamo ya que tiene transacciones relacionadas"
                    Return False
                Else
                    ' Any other database error is rethrown so the Catch below both logs it and
                    ' stores it in _MsgError.
                    Throw New Exception(_Sql.MSG_Error)
                End If
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            MyBase._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates the row keyed by Emp_Id and Id; the key columns and the creation date and user are
    ''' never changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim _Sql As New TUpdate(MyBase._Transaccion.Conexion)
            _Sql.Table = "Motivo_Reclamo"
            _Sql.SetValue("Motivo_Descripcion", New TValue(_Cols.Descripcion))
            _Sql.SetValue("Motivo_AplicaEn", New TValue(_Cols.AplicaEn))
            _Sql.SetValue("Motivo_Activo", New TValue(_Cols.Activo))
            ' As in Insert, the timestamp comes from Now, so any value in _Cols.Fecha_Modificacion
            ' is ignored.
            _Sql.SetValue("Motivo_Fecha_Modificacion", New TValue(Now))
            _Sql.SetValue("Motivo_Usuario_Modificacion", New TValue(_Cols.Usuario_Modificacion))
            _Sql.SetValue("Motivo_Aplica_Condicion_Danado", New TValue(_Cols.Aplica_Condicion_Danado))
            _Sql.SetValue("Motivo_Aplica_Fecha_Vencimiento", New TValue(_Cols.Aplica_Fecha_Vencimiento))
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("Motivo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Sql.MSG_Error, "Modify")
                MyBase._MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the row with the record's Emp_Id and Id into _Cols; True only when a row was found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Tabla As New TQuery(MyBase._Transaccion.Conexion)
            _Tabla.Selected(New TField("A", "Emp_Id"))
            _Tabla.Selected(New TField("A", "Motivo_Id"))
            _Tabla.Selected(New TField("A", "Motivo_Descripcion"))
            _Tabla.Selected(New TField("A", "Motivo_AplicaEn"))
            _Tabla.Selected(New TField("A", "Motivo_Activo"))
            _Tabla.Selected(New TField("A", "Motivo_Fecha_Creacion"))
            _Tabla.Selected(New TField("A", "Motivo_Usuario_Creacion"))
            _Tabla.Selected(New TField("A", "Motivo_Fecha_Modificacion"))
            _Tabla.Selected(New TField("A", "Motivo_Usuario_Modificacion"))
            _Tabla.Selected(New TField("A", "Motivo_Aplica_Condicion_Danado"))
            _Tabla.Selected(New TField("A", "Motivo_Aplica_Fecha_Vencimiento"))

            _Tabla.From(New TFrom("Motivo_Reclamo", "A", True))

            _Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Tabla.Where(New TField("Motivo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    MyBase._Eof = False
                    ' Clear runs before the new table is added so that Tables(0), which
                    ' Record_Load reads, is this query's result.
                    Me.Clear()
                    MyBase._Data.Tables.Add(_Tabla.Data)
                    Record_Load()
                    Return True
                Else
                    ' Not found also returns False, but with _MsgError emptied, so callers can
                    ' tell a missing row from a query error by checking the message.
                    MyBase._Eof = True
                    MyBase._MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Tabla.MSG_Error, "ListKey")
                MyBase._MsgError = _Tabla.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the company's reasons sorted by description, filtered by Param; an empty result
    ''' gives an empty list and only errors give Nothing.
    ''' </summary>
    Public Function Lista(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegMotivoReclamo)
        Try

            Dim _Tabla As New TQuery(MyBase._Transaccion.Conexion)
            Dim _Items As New List(Of TRegMotivoReclamo)
            ' The audit columns are not selected, so the returned records keep the defaults of a
            ' newly created TRegMotivoReclamo for those fields.
            _Tabla.Selected(New TField("A", "Emp_Id"))
            _Tabla.Selected(New TField("A", "Motivo_Id"))
            _Tabla.Selected(New TField("A", "Motivo_Descripcion"))
            _Tabla.Selected(New TField("A", "Motivo_AplicaEn"))
            _Tabla.Selected(New TField("A", "Motivo_Activo"))
            _Tabla.Selected(New TField("A", "Motivo_Aplica_Condicion_Danado"))
            _Tabla.Selected(New TField("A", "Motivo_Aplica_Fecha_Vencimiento"))

            _Tabla.From(New TFrom("Motivo_Reclamo", "A", True))

            ' Rows are always limited to Param.Empresa. TipoFiltro adds at most one more
            ' condition: Nombre for name, Codigo for code, Activo for active only. Any other value lists
            ' every reason of the company.
            _Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then ' NOMBRE
                _Tabla.Where(New TField("A", "Motivo_Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then '0.CODIGO
                _Tabla.Where(New TField("A", "Motivo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            If Param.TipoFiltro = TParam.Activo Then 'Activos
                _Tabla.Where(New TField("Motivo_Activo"), OperadoresFiltros.Igual, New TValue(True))
            End If


            _Tabla.OrdenBy(New TField("Motivo_Descripcion"), TipoOrden.Ascendente)
            If _Tabla.Open Then
                ' Row values are assigned straight from the columns, without the DBNull checks
                ' used in Record_Load.
                _Items = (From A In _Tabla.Data.Rows
                          Select New TRegMotivoReclamo With {
                               .Emp_Id = A("Emp_Id"),
                               .Id = A("Motivo_Id"),
                               .Descripcion = A("Motivo_Descripcion"),
                               .AplicaEn = A("Motivo_AplicaEn"),
                               .Activo = A("Motivo_Activo"),
                               .Aplica_Condicion_Danado = A("Motivo_Aplica_Condicion_Danado"),
                               .Aplica_Fecha_Vencimiento = A("Motivo_Aplica_Fecha_Vencimiento")
    }).ToList
            Else
                ' Throwing sends the query error to the Catch, which logs it, stores it and
                ' returns Nothing.
                Throw New Exception(_Tabla.MSG_Error)
            End If

            Return _Items

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista")
            MyBase._MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every reason of Param.Empresa sorted by description; TipoFiltro and the other Param
    ''' fields are not used, and the two Aplica_ columns are not read.
    ''' </summary>
    Public Function Lista_Todos(Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegMotivoReclamo)
        Try

            Dim _Tabla As New TQuery(MyBase._Transaccion.Conexion)
            Dim _Items As New List(Of TRegMotivoReclamo)
            _Tabla.Selected(New TField("A", "Emp_Id"))
            _Tabla.Selected(New TField("A", "Motivo_Id"))
            _Tabla.Selected(New TField("A", "Motivo_Descripcion"))
            _Tabla.Selected(New TField("A", "Motivo_AplicaEn"))
            _Tabla.Selected(New TField("A", "Motivo_Activo"))
            _Tabla.Selected(New TField("A", "Motivo_Fecha_Creacion"))
            _Tabla.Selected(New TField("A", "Motivo_Usuario_Creacion"))
            _Tabla.Selected(New TField("A", "Motivo_Fecha_Modificacion"))
            _Tabla.Selected(New TField("A", "Motivo_Usuario_Modificacion"))

            _Tabla.From(New TFrom("Motivo_Reclamo", "A", True))

            _Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))


            _Tabla.OrdenBy(New TField("Motivo_Descripcion"), TipoOrden.Ascendente)
            If _Tabla.Open Then
                ' Null audit columns become 1900-01-01 for dates and 0 for users, matching the
                ' defaults Record_Load uses.
                _Items = (From A In _Tabla.Data.Rows
                          Select New TRegMotivoReclamo With {
                               .Emp_Id = A("Emp_Id"),
                               .Id = A("Motivo_Id"),
                               .Descripcion = A("Motivo_Descripcion"),
                               .AplicaEn = A("Motivo_AplicaEn"),
                               .Activo = A("Motivo_Activo"),
                               .Fecha_Creacion = IIf(Not IsDBNull(A("Motivo_Fecha_Creacion")), A("Motivo_Fecha_Creacion"), CDate("1900-01-01")),
                               .Usuario_Creacion = IIf(Not IsDBNull(A("Motivo_Usuario_Creacion")), A("Motivo_Usuario_Creacion"), 0),
                               .Fecha_Modificacion = IIf(Not IsDBNull(A("Motivo_Fecha_Modificacion")), A("Motivo_Fecha_Modificacion"), CDate("1900-01-01")),
                               .Usuario_Modificacion = IIf(Not IsDBNull(A("Motivo_Usuario_Modificacion")), A("Motivo_Usuario_Modificacion"), 0)
}).ToList
            Else
                Throw New Exception(_Tabla.MSG_Error)
            End If

            Return _Items

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            MyBase._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region
#Region "Metodos"

    ''' <summary>
    ''' Precondition: _Data.Tables(0) holds at least one row, as ListKey guarantees before calling;
    ''' only the first row is read. Null columns become empty text, 0, False or 1900-01-01, while
    ''' Emp_Id and Motivo_Id are read without checks as key columns.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With MyBase._Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Id = .Item("Motivo_Id")
            _Cols.Descripcion = IIf(Not IsDBNull(.Item("Motivo_Descripcion")), .Item("Motivo_Descripcion"), "")
            _Cols.AplicaEn = IIf(Not IsDBNull(.Item("Motivo_AplicaEn")), .Item("Motivo_AplicaEn"), 0)
            _Cols.Activo = IIf(Not IsDBNull(.Item("Motivo_Activo")), .Item("Motivo_Activo"), False)
            _Cols.Fecha_Creacion = IIf(Not IsDBNull(.Item("Motivo_Fecha_Creacion")), .Item("Motivo_Fecha_Creacion"), CDate("1900-01-01"))
            _Cols.Usuario_Creacion = IIf(Not IsDBNull(.Item("Motivo_Usuario_Creacion")), .Item("Motivo_Usuario_Creacion"), 0)
            _Cols.Fecha_Modificacion = IIf(Not IsDBNull(.Item("Motivo_Fecha_Modificacion")), .Item("Motivo_Fecha_Modificacion"), CDate("1900-01-01"))
            _Cols.Usuario_Modificacion = IIf(Not IsDBNull(.Item("Motivo_Usuario_Modificacion")), .Item("Motivo_Usuario_Modificacion"), 0)
            _Cols.Aplica_Condicion_Danado = IIf(Not IsDBNull(.Item("Motivo_Aplica_Condicion_Danado")), .Item("Motivo_Aplica_Condicion_Danado"), False)
            _Cols.Aplica_Fecha_Vencimiento = IIf(Not IsDBNull(.Item("Motivo_Aplica_Fecha_Vencimiento")), .Item("Motivo_Aplica_Fecha_Vencimiento"), False)
        End With
    End Sub

    ''' <summary>
    ''' Computes MAX(Motivo_Id) + 1 within the record's company only, so each company numbers its
    ''' reasons separately.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Tabla As New TQuery(MyBase._Transaccion.Conexion)
        _Tabla.Selected(New TMax(New TField("A", "Motivo_Id"), "Maximo"))
        _Tabla.From(New TFrom("Motivo_Reclamo", "A", True))
        _Tabla.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If _Tabla.Open Then
            ' MAX over no rows is DBNull, so a company with no reasons yet starts at 1.
            If IsDBNull(_Tabla.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return _Tabla.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' A failed query throws, which Insert catches and reports as a failed insert.
            Throw New Exception(_Tabla.MSG_Error)
        End If
    End Function

#End Region
End Class
