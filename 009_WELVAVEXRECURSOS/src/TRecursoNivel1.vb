' Maps the Nivel1 table, keyed by the pair Emp_id and Nivel1_id, to a manager that builds each
' statement with TInsert, TUpdate, TDelete or TQuery on the connection of the inherited
' transaction. Writes take their values from _Cols. Reads replace the inherited _Data with the
' query result, set _Eof, and then either copy the first row back into _Cols through Record_Load
' or reset _Cols. Each public method returns False on failure, logs through Save_Msg and keeps the
' text in _MsgError instead of letting the exception escape. Insert needs _Cols.Emp_id set first,
' because the next id is computed per Emp_id.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TRecursoNivel1
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The current row: input for Insert, Modify, Remove, ListKey and Lista, and output of
    ''' Record_Load.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegRecursoNivel1

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegRecursoNivel1
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegRecursoNivel1)
            Me._Cols = value
        End Set
    End Property

    ''' <summary>
    ''' On success, _Cols.Nivel1_id holds the newly assigned id, so the caller can read it back. If
    ''' GetNext_Identity throws, the Catch below logs it under "Insert" and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Declaro el Objeto Sql que consumará la Consulta
            Dim mySql As New TInsert(MyBase._Transaccion.Conexion)

            mySql.Table = "Nivel1"
            ' Ahora Cargo los Campos a Insertar
            mySql.Into("Emp_id", New TValue(_Cols.Emp_id))
            ' The id comes from GetNext_Identity, so any Nivel1_id already in _Cols is ignored
            ' here and replaced with the new value.
            _Cols.Nivel1_id = GetNext_Identity()
            mySql.Into("Nivel1_id", New TValue(_Cols.Nivel1_id))
            mySql.Into("Nivel1_Nombre", New TValue(_Cols.Nombre))
            mySql.Into("Nivel1_Email", New TValue(_Cols.Email))
            mySql.Into("Nivel1_Notificar", New TValue(_Cols.Notificar))
            ' The update timestamp always comes from the local clock; _Cols.Fec_Actualizacion is
            ' not used for writes.
            mySql.Into("Nivel1_Fec_Actualizacion", New TValue(Now))

            If mySql.Execute Then
                Return True
            End If
            ' Execute reported failure without throwing, so the builder's own error text is logged
            ' and kept.
            Save_Msg(Me, mySql.MSG_Error, "Insert")
            _MsgError = mySql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only name, email, notify flag and timestamp are written. Emp_id and Nivel1_id act only as
    ''' the key, so they can't be changed here. Failures are logged under the tag "Update".
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            ' Declaro el Objeto Sql que consumará la Consulta
            Dim mySql As New TUpdate(MyBase._Transaccion.Conexion)

            mySql.Table = "Nivel1"
            ' Ahora Cargo los Campos a Modificar
            mySql.SetValue("Nivel1_Nombre", New TValue(_Cols.Nombre))
            mySql.SetValue("Nivel1_Email", New TValue(_Cols.Email))
            mySql.SetValue("Nivel1_Notificar", New TValue(_Cols.Notificar))
            mySql.SetValue("Nivel1_Fec_Actualizacion", New TValue(Now))

            ' Ids are numbered per company by GetNext_Identity, so both conditions are needed to
            ' reach a single row. Nivel1_id alone would also match rows of other companies.
            mySql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            mySql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))

            If mySql.Execute Then
                Return True
            End If
            Save_Msg(Me, mySql.MSG_Error, "Update")
            _MsgError = mySql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same composite key as Modify; only the two key fields of _Cols are read.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            ' Declaro el Objeto Sql que consumará la Consulta
            Dim mySql As New TDelete(MyBase._Transaccion.Conexion)

            mySql.Table = "Nivel1"
            ' Ahora Cargo los Campos a Eliminar
            mySql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            mySql.Where(New TField("Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))

            If mySql.Execute Then
                Return True
            End If
            Save_Msg(Me, mySql.MSG_Error, "Remove")
            _MsgError = mySql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A False result may mean an empty result rather than a query error. In that case _Eof is
    ''' True, _MsgError is "No hay datos" and _Cols is reset.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            ' Declaro el Objeto Sql que consumará la Consulta
            Dim mySql As New TQuery(MyBase._Transaccion.Conexion)

            mySql.Selected(New TField("A", "Emp_id"))
            mySql.Selected(New TField("A", "Nivel1_id"))
            mySql.Selected(New TField("A", "Nivel1_Nombre"))
            mySql.Selected(New TField("A", "Nivel1_Email"))
            mySql.Selected(New TField("A", "Nivel1_Notificar"))
            mySql.Selected(New TField("A", "Nivel1_Fec_Actualizacion"))

            mySql.From(New TFrom("Nivel1", "A"))

            mySql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            mySql.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(_Cols.Nivel1_id))

            ' Open failing is a query error, handled after this block. An empty result is handled
            ' inside it.
            If mySql.Open Then
                If mySql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(mySql.Data)
                    ' The column names selected above must match those Record_Load reads.
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            Save_Msg(Me, mySql.MSG_Error, "ListKey")
            _MsgError = mySql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rows are always limited to Param.Empresa. The filter then adds the id or the name according
    ''' to TipoFiltro, and any other TipoFiltro lists the whole company. The method returns True
    ''' even with no rows, so callers check _Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            ' Declaro el Objeto Sql que consumará la Consulta
            Dim mySql As New TQuery(MyBase._Transaccion.Conexion)

            mySql.Selected(New TField("A", "Nivel1_id"))
            mySql.Selected(New TField("A", "Nivel1_Nombre"))

            mySql.From(New TFrom("Nivel1", "A"))

            mySql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Id Then
                mySql.Where(New TField("A", "Nivel1_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                ' This is an exact match on the name, not a partial one.
                mySql.Where(New TField("A", "Nivel1_Nombre"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If

            If mySql.Open Then
                _Eof = (mySql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(mySql.Data)
                _MsgError = ""
                ' Only id and name were selected, so Record_Load couldn't read this result. _Cols
                ' is reset instead.
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, mySql.MSG_Error, "List")
            _MsgError = mySql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns one concatenated id/name column per row, built by TConcat, for the company in
    ''' _Cols.Emp_id, sorted by name ascending.
    ''' </summary>
    Public Function Lista() As Boolean
        Try

            ' Declaro el Objeto Sql que consumará la Consulta
            Dim mySql As New TQuery(MyBase._Transaccion.Conexion)

            mySql.Selected(New TConcat("A", "Nivel1_id", "A", "Nivel1_Nombre", "Nivel1", "-"))

            mySql.From(New TFrom("Nivel1", "A"))

            mySql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

            mySql.OrdenBy("A", "Nivel1_Nombre", TipoOrden.Ascendente)

            If mySql.Open Then
                _Eof = (mySql.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(mySql.Data)
                _MsgError = ""
                ' This also clears _Cols.Emp_id, so it must be set again before another call that
                ' filters by it, such as Lista or Insert.
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, mySql.MSG_Error, "Lista")
            _MsgError = mySql.MSG_Error
            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ' Rutina de ayuda para el Load
    Protected Overrides Sub Record_Load()
        ' Reads Rows(0) with no bounds check. It relies on the caller having seen RowCount > 0, as
        ' ListKey does.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Nivel1_id = .Item("Nivel1_id")
            _Cols.Nombre = .Item("Nivel1_Nombre")
            _Cols.Email = .Item("Nivel1_Email")
            _Cols.Notificar = .Item("Nivel1_Notificar")
            _Cols.Fec_Actualizacion = .Item("Nivel1_Fec_Actualizacion")
        End With
    End Sub

    ''' <summary>
    ''' Computes MAX(Nivel1_Id) + 1 within the current Emp_id, so numbering starts at 1 for each
    ''' company. For example, existing ids 1, 2 and 5 give 6. Unlike the public methods, it throws
    ''' when the query fails instead of returning a flag.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        ' Declaro el Objeto Sql que consumará la Consulta

        Dim mySql As New TQuery(MyBase._Transaccion.Conexion)

        mySql.Selected(New TMax(New TField("A", "Nivel1_Id"), "Maximo"))

        mySql.From(New TFrom("Nivel1", "A"))

        mySql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))

        If mySql.Open() Then
            ' MAX over no matching rows yields a single row holding DBNull, which is where
            ' numbering starts.
            If IsDBNull(mySql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' Item returns an Object, so the + 1 is a late-bound numeric addition converted to
                ' Int64 on return.
                Return mySql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(mySql.MSG_Error)
        End If

    End Function

End Class
