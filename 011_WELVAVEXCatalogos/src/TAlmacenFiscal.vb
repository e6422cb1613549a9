' Maintains one company's rows in the Almacen_Fiscal table, keyed by Emp_Id plus
' Almacen_Fiscal_Id, through the query builders of the data-access layer. The record held in _Cols
' is the shared state: callers fill its key and values before Insert, Modify, Remove or ListKey,
' and ListKey refills it from the fetched row through Record_Load. Each public write opens a
' transaction on _Transaccion, runs its private worker (Insertar, Modificar, Borrar) on that
' connection, and commits or rolls back according to the worker's result. List loads a filtered
' Id/Nombre result into _Data, while Lista returns the same projection as a list of records.
' Errors reach the caller as a False or Nothing result plus a message in _MsgError, and are also
' logged through Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Public Class TAlmacenFiscal
    Inherits TManagerTable
    ''' <summary>
    ''' Current record, used both as input (key, values and filters for writes) and as output
    ''' (filled by ListKey). Setting Col replaces the object that every method here reads and
    ''' writes.
    ''' </summary>
    Dim _Cols As New TRegAlmacenFiscal


    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegAlmacenFiscal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegAlmacenFiscal)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False with _MsgError set instead of throwing, so Insert can decide about the
    ''' transaction. The caller's Id is always overwritten by a generated one. After success the new
    ''' key can be read back through Col. The update date comes from Now, not from _Cols.
    ''' </summary>
    Private Function Insertar() As Boolean
        Try
            Dim _Q As New TInsert(_Transaccion.Conexion)
            _Q.Table = "Almacen_Fiscal"
            ' GetNext_Identity filters on _Cols.Emp_Id, so that field must be set first. It runs
            ' on the same connection as the insert. If its query fails, the exception it throws
            ' lands in the Catch below and becomes a False result.
            _Cols.Id = GetNext_Identity()
            _Q.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Q.Into("Almacen_Fiscal_Id", New TValue(_Cols.Id))
            _Q.Into("Almacen_Fiscal_Nombre", New TValue(_Cols.Nombre))
            _Q.Into("Almacen_Fiscal_Direccion", New TValue(_Cols.Direccion))
            _Q.Into("Almacen_Fiscal_Telefono", New TValue(_Cols.Telefono))
            _Q.Into("Almacen_Fiscal_Fax", New TValue(_Cols.Fax))
            _Q.Into("Almacen_Fiscal_Email", New TValue(_Cols.Email))
            _Q.Into("Almacen_Fiscal_Fec_Actualizacion", New TValue(Now))
            _Q.Into("Almacen_Fiscal_CodHacienda", New TValue(_Cols.CodHacienda))
            _Q.Into("Almacen_Fiscal_Activo", New TValue(_Cols.Activo))
            _Q.Into("Almacen_Fiscal_Contacto", New TValue(_Cols.Contacto))
            If _Q.Execute Then
                Return True
            Else
                Save_Msg(Me, _Q.MSG_Error, "Insert")
                _MsgError = _Q.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A False result from Insertar is turned into an exception so that one Catch handles both
    ''' kinds of failure and rolls back. The exception carries the text already stored in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Insertar() = False Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates every column except the two key columns, matching on Emp_id and Almacen_Fiscal_Id
    ''' from _Cols, so the key itself cannot be changed this way. Only Execute's result is checked
    ''' here, not how many rows matched. The update date is stamped with Now.
    ''' </summary>
    Private Function Modificar() As Boolean
        Try

            Dim _Q As New TUpdate(_Transaccion.Conexion)
            _Q.Table = "Almacen_Fiscal"
            _Q.SetValue("Almacen_Fiscal_Nombre", New TValue(_Cols.Nombre))
            _Q.SetValue("Almacen_Fiscal_Direccion", New TValue(_Cols.Direccion))
            _Q.SetValue("Almacen_Fiscal_Telefono", New TValue(_Cols.Telefono))
            _Q.SetValue("Almacen_Fiscal_Fax", New TValue(_Cols.Fax))
            _Q.SetValue("Almacen_Fiscal_Email", New TValue(_Cols.Email))
            _Q.SetValue("Almacen_Fiscal_Fec_Actualizacion", New TValue(Now))
            _Q.SetValue("Almacen_Fiscal_CodHacienda", New TValue(_Cols.CodHacienda))
            _Q.SetValue("Almacen_Fiscal_Activo", New TValue(_Cols.Activo))
            _Q.SetValue("Almacen_Fiscal_Contacto", New TValue(_Cols.Contacto))
            _Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Q.Where(New TField("Almacen_Fiscal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Q.Execute Then
                Return True
            Else
                Save_Msg(Me, _Q.MSG_Error, "Modify")
                _MsgError = _Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The inner Try commits, or rolls back after logging. The outer Catch only sees errors raised
    ''' inside the inner Catch, such as RollBack itself throwing, and logs those under "Update".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Try
                _Transaccion.BeginTransaction()
                If Modificar() = False Then
                    Throw New Exception(_MsgError)
                End If

                _Transaccion.Commit()
                Return True
            Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
                _Transaccion.RollBack()
                Return False

            End Try
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row matching both key fields of _Cols. Every other value in _Cols is ignored.
    ''' </summary>
    Private Function Borrar() As Boolean
        Try

            Dim _Q As New TDelete(_Transaccion.Conexion)
            _Q.Table = "Almacen_Fiscal"
            _Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Q.Where(New TField("Almacen_Fiscal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Q.Execute Then
                Return True
            Else
                Save_Msg(Me, _Q.MSG_Error, "Remove")
                _MsgError = _Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as Insert: begin the transaction, turn the worker's False into an
    ''' exception, and roll back in the single Catch.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Borrar() = False Then
                Throw New Exception(_MsgError)
            End If
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fetches every column of the row whose key is in _Cols. When it is found, _Eof becomes False
    ''' and Record_Load copies the row into _Cols. When no row exists, it returns False with _Eof
    ''' True and "No hay datos", and Initialize also wipes the key the caller set. When the query
    ''' fails, it returns False and leaves _Eof untouched.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            _Q.Selected(New TField("A", "Emp_id"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Id"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Nombre"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Direccion"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Telefono"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Fax"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Email"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Fec_Actualizacion"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_CodHacienda"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Activo"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Contacto"))
            _Q.From(New TFrom("Almacen_Fiscal", "A", True))
            _Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Q.Where(New TField("Almacen_Fiscal_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If _Q.Open Then
                If _Q.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads Tables(0).Rows(0), so this relies on the new table being
                    ' the first one in _Data after Clear.
                    _Data.Tables.Add(_Q.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Q.MSG_Error, "ListKey")
                _MsgError = _Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Every query is limited to Param.Empresa. TipoFiltro Nombre adds a Parecido match on the
    ''' name, and Id adds an exact Id match. Any other value lists all of the company's rows,
    ''' ordered by name ascending with columns aliased Id and Nombre. An empty result still returns
    ''' True.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            Dim _T As New TParametrosGeneral(_Transaccion.Conexion)

            _Q.Selected(New TField("A", "Almacen_Fiscal_Id", "Id"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Nombre", "Nombre"))
            _Q.From(New TFrom("Almacen_Fiscal", "A", True))
            _Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                _Q.Where(New TField("A", "Almacen_Fiscal_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                _Q.Where(New TField("A", "Almacen_Fiscal_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            _Q.OrdenBy(New TField("A", "Almacen_Fiscal_Nombre"), TipoOrden.Ascendente)

            If _Q.Open Then
                ' For example, 0 rows gives _Eof True and 3 rows gives False. After a successful
                ' List, _Cols is reset, so no record from an earlier ListKey remains.
                _Eof = _Q.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Q.MSG_Error, "List")
                _MsgError = _Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the same query as List but leaves _Data, _Eof and _Cols alone. Each row becomes a new
    ''' record with only Id and Nombre set. An empty result gives an empty list. A failed query or a
    ''' failed row conversion gives Nothing with _MsgError set, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegAlmacenFiscal)
        Try
            Dim _Q As New TQuery(_Transaccion.Conexion)
            Dim _T As New TParametrosGeneral(_Transaccion.Conexion)
            Dim _Lista As New List(Of TRegAlmacenFiscal)
            _Q.Selected(New TField("A", "Almacen_Fiscal_Id", "Id"))
            _Q.Selected(New TField("A", "Almacen_Fiscal_Nombre", "Nombre"))
            _Q.From(New TFrom("Almacen_Fiscal", "A", True))

            _Q.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                _Q.Where(New TField("A", "Almacen_Fiscal_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                _Q.Where(New TField("A", "Almacen_Fiscal_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            _Q.OrdenBy(New TField("A", "Almacen_Fiscal_Nombre"), TipoOrden.Ascendente)
            If _Q.Open Then
                ' A("Id") and A("Nombre") resolve because of the aliases given in the Selected
                ' calls above.
                _Lista = (From A In _Q.Data.Rows
                          Select New TRegAlmacenFiscal With {.Id = A("Id"),
                    .Nombre = A("Nombre")}).ToList()
                Return _Lista
            Else
                Throw New Exception(_Q.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of the first table in _Data, so it needs at least one row; ListKey
    ''' calls it only when RowCount is above zero. Initialize runs first so that no value from a
    ''' previous record survives. Emp_Id and Id are copied without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim dRow As DataRow = _Data.Tables(0).Rows(0)


        _Cols.Emp_Id = dRow("Emp_id")
        _Cols.Id = dRow("Almacen_Fiscal_Id")
        ' Each nullable column falls back to a default: "" for the text fields and True for
        ' Activo. IIf always evaluates both branches and returns Object, which is then converted
        ' to the property's type on assignment.
        _Cols.Nombre = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Nombre")), dRow("Almacen_Fiscal_Nombre"), "")
        _Cols.Direccion = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Direccion")), dRow("Almacen_Fiscal_Direccion"), "")
        _Cols.Telefono = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Telefono")), dRow("Almacen_Fiscal_Telefono"), "")
        _Cols.Fax = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Fax")), dRow("Almacen_Fiscal_Fax"), "")
        _Cols.Email = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Email")), dRow("Almacen_Fiscal_Email"), "")
        _Cols.Fec_Actualizacion = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Fec_Actualizacion")), dRow("Almacen_Fiscal_Fec_Actualizacion"), "")
        _Cols.CodHacienda = IIf(Not IsDBNull(dRow("Almacen_Fiscal_CodHacienda")), dRow("Almacen_Fiscal_CodHacienda"), "")
        _Cols.Activo = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Activo")), dRow("Almacen_Fiscal_Activo"), True)
        _Cols.Contacto = IIf(Not IsDBNull(dRow("Almacen_Fiscal_Contacto")), dRow("Almacen_Fiscal_Contacto"), "")

        dRow = Nothing
    End Sub

    ''' <summary>
    ''' Next number is the company's highest Almacen_Fiscal_Id plus one, e.g. max 7 gives 8. No rows
    ''' yet (MAX is null) gives 1; a failed query throws its error. _Cols.Emp_Id must already be set.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Q As New TQuery(_Transaccion.Conexion)
        _Q.Selected(New TMax(New TField("A", "Almacen_Fiscal_Id"), "Maximo"))
        _Q.From(New TFrom("Almacen_Fiscal", "A", True))
        _Q.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If _Q.Open Then
            If IsDBNull(_Q.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return _Q.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(_Q.MSG_Error)
        End If
    End Function
End Class
