' Reads and writes rows of the Inv_Posicion_Z table, whose key is company, branch, warehouse, X
' position, Y position and a Z id numbered within that X/Y pair. The caller fills the shared
' record exposed by Col, then calls a method that builds a TInsert, TUpdate, TDelete or TQuery on
' _Transaccion.Conexion; key values come from that record, except in List and
' Lista_Nombre_Con_Codigo, which filter by a ParamFilter. Query results go into the inherited
' _Data set and _Eof flag, and only ListKey copies a found row back into the record, through
' Record_Load. Each public Boolean method reports failure by returning False after logging through
' Save_Msg and storing the text in _MsgError; GetNext_Identity instead throws, and Insert's
' handler turns that into a False result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TInvPosicionZ
    Inherits TManagerTable

    ''' <summary>
    ''' The one record every method reads its keys and values from, and the one ListKey fills;
    ''' callers must set it through Col before calling Insert, Modify, Remove, ListKey or the
    ''' printer methods.
    ''' </summary>
    Private _Cols As TRegInvPosicionZ
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

        _Cols = New WELVAVEX.AccesoTablas.TRegInvPosicionZ
    End Sub

    ''' <summary>
    ''' The getter hands out the shared record itself, so changes the caller makes to it are seen by
    ''' the next command; the setter swaps in a different record wholesale.
    ''' </summary>
    Public Property Col() As TRegInvPosicionZ
        Get
            Col = _Cols
        End Get
        Set(ByVal value As TRegInvPosicionZ)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one row under the record's company, branch, warehouse, X and Y; the caller supplies
    ''' those keys but not the Z id, which is computed here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim com As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            ' The new id is written into the record before the command is built, so after a
            ' successful insert the caller can read it from Col.Posicion_Z_Id. GetNext_Identity
            ' throws when its query fails, and this Try turns that into a False result with
            ' _MsgError set.
            _Cols.Posicion_Z_Id = GetNext_Identity()

            com.Table = "Inv_Posicion_Z"
            com.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            com.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            com.Into("Bodega_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            com.Into("Posicion_X_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_X_Id))
            com.Into("Posicion_Y_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Y_Id))
            com.Into("Posicion_Z_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Z_Id))
            com.Into("Posicion_Z_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Z_Nombre))
            ' Record properties named Z_... map to table columns named Posicion_Z_...; keep both
            ' sides of the mapping in step here, in Modify, in ListKey and in Record_Load.
            com.Into("Posicion_Z_Ocupada", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Ocupada))
            com.Into("Posicion_Z_Cubicaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Cubicaje))
            com.Into("Posicion_Z_Cubicaje_Ocupado", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Cubicaje_Ocupado))
            com.Into("Unidad_Id_Volumen", New WELVAVEX.AccesoDatos.TValue(_Cols.Unidad_Id_Volumen))
            com.Into("Posicion_Z_Largo", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Largo))
            com.Into("Posicion_Z_Ancho", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Ancho))
            com.Into("Posicion_Z_Alto", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Alto))
            com.Into("Unidad_Id_Longitud", New WELVAVEX.AccesoDatos.TValue(_Cols.Unidad_Id_Longitud))
            ' The update timestamp comes from the local clock at the moment the command is built,
            ' not from the record.
            com.Into("Posicion_Z_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

            com.Into("Impresor_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Impresor_Id))

            ' On failure the command's own message is both logged with the method name and kept in
            ' _MsgError for the caller.
            If com.Execute() Then
                Insert = True
            Else
                Save_Msg(Me, com.MSG_Error, "Insert")
                _MsgError = com.MSG_Error
                Insert = False
            End If

        Catch ex As Exception
            ' An exception is logged with its Source rather than the method name, and the method
            ' returns False instead of rethrowing.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every non-key column of the row matched by the full six-part key; the key columns
    ''' are only used in the filter, so a row cannot be re-keyed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim com As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            com.Table = "Inv_Posicion_Z"
            com.SetValue("Posicion_Z_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Z_Nombre))
            com.SetValue("Posicion_Z_Ocupada", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Ocupada))
            com.SetValue("Posicion_Z_Cubicaje", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Cubicaje))
            com.SetValue("Posicion_Z_Cubicaje_Ocupado", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Cubicaje_Ocupado))
            com.SetValue("Unidad_Id_Volumen", New WELVAVEX.AccesoDatos.TValue(_Cols.Unidad_Id_Volumen))
            com.SetValue("Posicion_Z_Largo", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Largo))
            com.SetValue("Posicion_Z_Ancho", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Ancho))
            com.SetValue("Posicion_Z_Alto", New WELVAVEX.AccesoDatos.TValue(_Cols.Z_Alto))
            com.SetValue("Unidad_Id_Longitud", New WELVAVEX.AccesoDatos.TValue(_Cols.Unidad_Id_Longitud))
            ' The timestamp is refreshed to the current local time on every modify.
            com.SetValue("Posicion_Z_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            com.SetValue("Impresor_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Impresor_Id))
            ' All six key columns are compared for equality, so the filter names at most one Z
            ' position.
            com.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_X_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_Y_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Y_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_Z_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Z_Id))

            If com.Execute() Then
                Modify = True
            Else
                Save_Msg(Me, com.MSG_Error, "Modify")
                _MsgError = com.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching the full six-part key taken from the record; only the key fields of
    ''' Col need to be set.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim com As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            com.Table = "Inv_Posicion_Z"
            com.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_X_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_Y_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Y_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_Z_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Z_Id))

            If com.Execute() Then
                Remove = True
            Else
                Save_Msg(Me, com.MSG_Error, "Remove")
                _MsgError = com.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one row by the full key in Col and, when found, loads it back into Col; a True
    ''' result means Col now holds the stored values.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_X_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Y_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Id"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Nombre"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Ocupada"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Cubicaje"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Cubicaje_Ocupado"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Unidad_Id_Volumen"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Largo"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Ancho"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Alto"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Unidad_Id_Longitud"))
            query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Impresor_Id"))
            query.From(New WELVAVEX.AccesoDatos.TFrom("Inv_Posicion_Z", "A", True))

            ' All six key filters come from Col, so the caller sets the key in Col before calling.
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_X_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Y_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Y_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Z_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Z_Id))
            ' Three outcomes: rows found returns True, an empty result returns False with _Eof
            ' set, and a failed query returns False after logging.
            If query.Open() Then
                If query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0), so the table added here must be the first in
                    ' _Data; Clear runs before the Add for that reason.
                    Clear()
                    _Data.Tables.Add(query.Data)
                    ' Any conversion that throws while copying columns into Col lands in this
                    ' method's Catch, so ListKey then returns False.
                    Record_Load()
                    Return True
                Else
                    ' An empty result is not logged through Save_Msg; only _Eof and the fixed
                    ' message tell the caller that nothing matched.
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' After a miss the record is reinitialized, so the caller should not count on
                    ' the key values it set in Col still being there.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, query.MSG_Error, "ListKey")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every Z position under one company, branch, warehouse, X and Y, taken from Param
    ''' rather than from Col, for display.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' Builds a computed Estado column from Posicion_Z_Ocupada; AddWhen maps the value 1 to
            ' OCUPADA, and DESOCUPADA is the value supplied when the case is constructed.
            Dim caseEstado As New TCase(New TField("A", "Posicion_Z_Ocupada"), New TValue("DESOCUPADA"), "Estado")
            caseEstado.AddWhen(New TValue(1), New TValue("OCUPADA"))
            ' Columns are aliased (X_Id, Y_Id, Id, Nombre, Estado), so consumers of _Data must
            ' read them by these names rather than by the table's column names.
            query.Selected(New TField("A", "Posicion_X_Id", "X_Id"))
            query.Selected(New TField("A", "Posicion_Y_Id", "Y_Id"))
            query.Selected(New TField("A", "Posicion_Z_Id", "Id"))
            query.Selected(New TField("A", "Posicion_Z_Nombre", "Nombre"))
            query.Selected(caseEstado)
            query.Selected(New TField("A", "Impresor_Id"))
            query.From(New WELVAVEX.AccesoDatos.TFrom("Inv_Posicion_Z", "A", True))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Bodega))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.PosicionX))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Y_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.PosicionY))


            ' Unlike ListKey, an empty result still returns True; _Eof is the only sign that no
            ' rows came back.
            If query.Open Then
                _Eof = (query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(query.Data)
                _MsgError = ""
                ' No row is copied into Col here, so Col is left reinitialized and the results are
                ' read only from _Data.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, query.MSG_Error, "List")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same filter as List but returns only the Id and Nombre columns, for pick lists that show a
    ''' code beside a name.
    ''' </summary>
    Public Function Lista_Nombre_Con_Codigo(Param As ParamFilter) As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            query.Selected(New TField("A", "Posicion_Z_Id", "Id"))
            query.Selected(New TField("A", "Posicion_Z_Nombre", "Nombre"))
            query.From(New WELVAVEX.AccesoDatos.TFrom("Inv_Posicion_Z", "A", True))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Sucursal))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Bodega))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.PosicionX))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Posicion_Y_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.PosicionY))


            ' As in List, success with zero rows returns True and leaves _Eof set, and Col is
            ' reinitialized rather than loaded.
            If query.Open Then
                _Eof = (query.RowCount <= 0)
                Clear()
                _Data.Tables.Add(query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, query.MSG_Error, "Lista_Nombre_Con_Codigo")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Impresor_Id and the timestamp on every Z row under the record's company, branch,
    ''' warehouse, X and Y at once; the record's Z id is not part of the filter.
    ''' </summary>
    Public Function Modify_Impresores() As Boolean
        Try
            Dim com As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            com.Table = "Inv_Posicion_Z"
            com.SetValue("Posicion_Z_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            com.SetValue("Impresor_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Impresor_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_X_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_Y_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_Y_Id))


            ' A failure is logged under the name Modify, the same label Modify itself uses.
            If com.Execute() Then
                Modify_Impresores = True
            Else
                Save_Msg(Me, com.MSG_Error, "Modify")
                _MsgError = com.MSG_Error
                ' Nothing assigned to a Boolean result is False, so callers see False on any
                ' failure here.
                Modify_Impresores = Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify_Impresores = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Broader than Modify_Impresores: the filter stops at X, so every Z row under every Y of that
    ''' X position gets the record's Impresor_Id and a fresh timestamp.
    ''' </summary>
    Public Function Modify_Impresores_Codigo_X() As Boolean
        Try
            Dim com As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            com.Table = "Inv_Posicion_Z"
            com.SetValue("Posicion_Z_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            com.SetValue("Impresor_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Impresor_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Bodega_Id))
            com.Where(New WELVAVEX.AccesoDatos.TField("Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion_X_Id))

            If com.Execute() Then
                Modify_Impresores_Codigo_X = True
            Else
                Save_Msg(Me, com.MSG_Error, "Modify")
                _MsgError = com.MSG_Error
                ' As above, Nothing becomes False for the Boolean return.
                Modify_Impresores_Codigo_X = Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify_Impresores_Codigo_X = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Answers whether any Z position in the record's company and branch, in any warehouse, has the
    ''' record's Impresor_Id; it leaves _Data, _Eof and Col untouched.
    ''' </summary>
    Public Function ExisteImpresorAsociado() As Boolean
        Try
            Dim query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Suc_Id"))
            query.Selected(New TField("A", "Bodega_Id"))
            query.Selected(New TField("A", "Posicion_X_Id"))

            query.From(New WELVAVEX.AccesoDatos.TFrom("Inv_Posicion_Z", "A", True))

            ' Only company, branch and printer are filtered, so warehouse and position values in
            ' Col have no effect on the answer.
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id))
            query.Where(New WELVAVEX.AccesoDatos.TField("A", "Impresor_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Impresor_Id))

            ' Both an empty result and a failed query return False; only in the failure case is
            ' _MsgError updated, so a caller must check _MsgError to tell the two apart.
            If query.Open() Then
                If query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, query.MSG_Error, "ListKey")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into Col; it needs that table to hold at least one
    ''' row with every column named below, which ListKey ensures by checking RowCount and selecting
    ''' exactly these columns.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim Dr As DataRow
        ' The record is reinitialized first, then every column is copied over it, so no value from
        ' the previous record survives a load.
        _Cols.Initialize()
        ' Only row 0 is used; with the full key in the filter ListKey expects at most one match.
        Dr = _Data.Tables(0).Rows(0)
        ' Each DataRow value is an Object converted on assignment to the record's property; a
        ' DBNull in a column whose property cannot hold it makes the conversion throw.
        _Cols.Emp_Id = Dr("Emp_Id")
        _Cols.Suc_Id = Dr("Suc_Id")
        _Cols.Bodega_Id = Dr("Bodega_Id")
        _Cols.Posicion_X_Id = Dr("Posicion_X_Id")
        _Cols.Posicion_Y_Id = Dr("Posicion_Y_Id")
        _Cols.Posicion_Z_Id = Dr("Posicion_Z_Id")
        _Cols.Posicion_Z_Nombre = Dr("Posicion_Z_Nombre")
        _Cols.Z_Ocupada = Dr("Posicion_Z_Ocupada")
        _Cols.Z_Cubicaje = Dr("Posicion_Z_Cubicaje")
        _Cols.Z_Cubicaje_Ocupado = Dr("Posicion_Z_Cubicaje_Ocupado")
        _Cols.Unidad_Id_Volumen = Dr("Unidad_Id_Volumen")
        _Cols.Z_Largo = Dr("Posicion_Z_Largo")
        _Cols.Z_Ancho = Dr("Posicion_Z_Ancho")
        _Cols.Z_Alto = Dr("Posicion_Z_Alto")
        _Cols.Unidad_Id_Longitud = Dr("Unidad_Id_Longitud")
        _Cols.Impresor_Id = Dr("Impresor_Id")
    End Sub

    ''' <summary>
    ''' Computes the next Z id as one more than the highest existing id under the same company,
    ''' branch, warehouse, X and Y, so Z ids are numbered separately for each X/Y pair.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        ' MAX over the filtered rows is returned in a single row aliased Maximo.
        Query.Selected(New TMax(New TField("A", "Posicion_Z_Id"), "Maximo"))
        Query.From(New WELVAVEX.AccesoDatos.TFrom("Inv_Posicion_Z", "A", True))
        Query.Where(New TField("A", "Emp_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Query.Where(New TField("A", "Suc_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Query.Where(New TField("A", "Bodega_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        Query.Where(New TField("Posicion_X_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Posicion_X_Id))
        Query.Where(New TField("Posicion_Y_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Posicion_Y_Id))
        ' A failed query throws with the query's message instead of returning a value, because no
        ' sensible id can be produced; Insert catches this.
        If Query.Open Then
            ' With no existing rows MAX yields a single DBNull row, so the first Z position under
            ' an X/Y pair gets id 1.
            If IsDBNull(Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' With existing ids 1, 2 and 5 the maximum is 5, so the new id is 6; gaps left by
                ' deleted rows are not reused.
                Return Query.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' A failed query throws its error.
            Throw New Exception(Query.MSG_Error)
        End If
    End Function
End Class
