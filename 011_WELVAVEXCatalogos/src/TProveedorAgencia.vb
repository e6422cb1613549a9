' Maps rows of the Proveedor_Agencia table to and from one in-memory record held in _Cols,
' building insert, update, delete, select and stored-procedure commands on the connection of the
' inherited _Transaccion. Callers fill Col with the Emp_Id, Prov_Id and Agencia_Id keys, plus the
' data fields for writes, before calling Insert, Modify, Remove, ModifyCedula or ListKey. ListKey
' loads the matching row back into Col through Record_Load, while List only fills the inherited
' _Data tables and resets Col. Failures are reported by returning False (Nothing for Lista),
' keeping the text in _MsgError and logging it with Save_Msg. GetNext_Identity instead throws, and
' Insert's catch turns that into a False result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TProveedorAgencia
    Inherits TManagerTable

    ''' <summary>
    ''' The current record: it supplies the keys and values for every write and filter, and ListKey
    ''' fills it from the database.
    ''' </summary>
    Private _Cols As TRegProveedorAgencia
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegProveedorAgencia

    End Sub
    ''' <summary>
    ''' Setting Col replaces the record object, and each method reads whatever object is held when
    ''' it is called.
    ''' </summary>
    Public Property Col() As TRegProveedorAgencia
        Get
            Return _Cols
        End Get
        Set(pvalor As TRegProveedorAgencia)
            _Cols = pvalor
        End Set
    End Property

    ''' <summary>
    ''' Any Agencia_Id set by the caller is overwritten with the next number for this Emp_Id and
    ''' Prov_Id, so after a successful call Col holds the id that was stored. Example: existing
    ''' agencies 1, 2 and 5 for the supplier give a new id of 6.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Reg As New AccesoDatos.TInsert(_Transaccion.Conexion)
            ' GetNext_Identity throws when its query fails; the catch below then returns False
            ' with that query's message.
            _Cols.Agencia_Id = GetNext_Identity()
            Reg.Table = "Proveedor_Agencia"
            Reg.Into("Emp_Id", New AccesoDatos.TValue(_Cols.Emp_Id))
            Reg.Into("Prov_Id", New AccesoDatos.TValue(_Cols.Prov_Id))
            Reg.Into("Agencia_Id", New AccesoDatos.TValue(_Cols.Agencia_Id))
            Reg.Into("Agencia_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            Reg.Into("Agencia_Cedula", New AccesoDatos.TValue(_Cols.Cedula))
            Reg.Into("Agencia_Direccion", New AccesoDatos.TValue(_Cols.Direccion))
            Reg.Into("Agencia_Email", New AccesoDatos.TValue(_Cols.Email))
            Reg.Into("Agencia_Fax", New AccesoDatos.TValue(_Cols.Fax))
            Reg.Into("Agencia_Telefono", New AccesoDatos.TValue(_Cols.Telefono))
            Reg.Into("Agencia_Administrador", New AccesoDatos.TValue(_Cols.Administrador))
            Reg.Into("Agencia_GLN", New AccesoDatos.TValue(_Cols.GLN))
            ' The update date is always taken from the local clock with Now; any Fec_Actualizacion
            ' value already in Col is not written.
            Reg.Into("Agencia_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            Reg.Into("Agencia_distribuye", New AccesoDatos.TValue(_Cols.Distribuye))
            Reg.Into("Agencia_descuento_financiero", New AccesoDatos.TValue(_Cols.Descuento_Financiero))
            Reg.Into("Agencia_dias_reposicion", New AccesoDatos.TValue(_Cols.Dias_reposicion))
            Reg.Into("Agencia_Factura_Manual", New AccesoDatos.TValue(_Cols.Agencia_Factura_Manual))
            If Reg.Execute() = True Then
                Return True
            End If
            ' A failed command keeps its own error text in _MsgError, so callers see the data
            ' layer's message.
            Save_Msg(Me, Reg.MSG_Error, "Insert")
            _MsgError = Reg.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every non-key column of the row that matches the three key values in Col; the keys
    ''' themselves are never changed here. Fec_Actualizacion is again set from Now.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Reg As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Reg.Table = "Proveedor_Agencia"
            Reg.SetValue("Agencia_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            Reg.SetValue("Agencia_Cedula", New AccesoDatos.TValue(_Cols.Cedula))
            Reg.SetValue("Agencia_Direccion", New AccesoDatos.TValue(_Cols.Direccion))
            Reg.SetValue("Agencia_Email", New AccesoDatos.TValue(_Cols.Email))
            Reg.SetValue("Agencia_Fax", New AccesoDatos.TValue(_Cols.Fax))
            Reg.SetValue("Agencia_Telefono", New AccesoDatos.TValue(_Cols.Telefono))
            Reg.SetValue("Agencia_Administrador", New AccesoDatos.TValue(_Cols.Administrador))
            Reg.SetValue("Agencia_GLN", New AccesoDatos.TValue(_Cols.GLN))
            Reg.SetValue("Agencia_Fec_Actualizacion", New AccesoDatos.TValue(Now))
            Reg.SetValue("Agencia_distribuye", New AccesoDatos.TValue(_Cols.Distribuye))
            Reg.SetValue("Agencia_descuento_financiero", New AccesoDatos.TValue(_Cols.Descuento_Financiero))
            Reg.SetValue("Agencia_Factura_Manual", New AccesoDatos.TValue(_Cols.Agencia_Factura_Manual))
            Reg.SetValue("Agencia_dias_reposicion", New AccesoDatos.TValue(_Cols.Dias_reposicion))
            ' The three key conditions, Emp_Id, Prov_Id and Agencia_Id, narrow the update to one
            ' agency of one supplier in one company.
            Reg.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            Reg.Where(New AccesoDatos.TField("Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prov_Id))
            Reg.Where(New AccesoDatos.TField("Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Agencia_Id))
            If Reg.Execute() = True Then
                Return True
            End If
            Save_Msg(Me, Reg.MSG_Error, "Update")
            _MsgError = Reg.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row matching the three keys. On failure the error text is checked for two named
    ''' foreign-key constraints, and the first one found replaces the raw text with a readable
    ''' Spanish message.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Reg As New AccesoDatos.TDelete(_Transaccion.Conexion)
            Reg.Table = "Proveedor_Agencia"
            Reg.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            Reg.Where(New AccesoDatos.TField("Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prov_Id))
            Reg.Where(New AccesoDatos.TField("Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Agencia_Id))
            If Reg.Execute() = False Then
                Dim Pos As Integer = -1
                ' InStr returns a 1-based position, or 0 when the constraint name is absent, so
                ' Pos > 0 means this constraint blocked the delete. CompareMethod.Text makes the
                ' match ignore case.
                Pos = InStr(Reg.MSG_Error, "FK_Proveedor_Agencia_x_Proveedor_Agencia_Agencia", CompareMethod.Text)
                If Pos > 0 Then
                    _MsgError = "No se puede eliminar la Agencia por proveedor si tiene sucursales asignadas"
                    MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Remove")
                    Return False
                End If
                Pos = -1
                ' Checked only after the branch constraint fails to match, so a message naming
                ' both constraints gets the branch wording.
                Pos = InStr(Reg.MSG_Error, "FK_Articulo_Prov_Agencia_Descuento_Proveedor_Agencia", CompareMethod.Text)
                If Pos > 0 Then
                    _MsgError = "No se puede eliminar la Agencia por proveedor si tiene descuentos asignados"
                    MENSAJES.Metodos.Save_Msg(Me, _MsgError, "Remove")
                    Return False
                End If
                Pos = -1
                ' Any other failure keeps the data layer's text unchanged.
                _MsgError = Reg.MSG_Error
                Save_Msg(Me, _MsgError, "Remove")
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads all columns of the single row matching the three keys in Col. On success that row is
    ''' copied into Col, so Col must already hold the keys before the call.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Reg As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Reg.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            Reg.Selected(New AccesoDatos.TField("A", "Prov_Id"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Id"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Nombre"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Cedula"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Direccion"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Email"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Fax"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Telefono"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Administrador"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_GLN"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Fec_Actualizacion"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_distribuye"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_descuento_financiero"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_dias_reposicion"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Factura_Manual"))
            Reg.From(New TFrom("Proveedor_Agencia", "A", True))
            Reg.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            Reg.Where(New AccesoDatos.TField("A", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prov_Id))
            Reg.Where(New AccesoDatos.TField("A", "Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Agencia_Id))
            If Reg.Open Then
                If Reg.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0).Rows(0), so the new result has to be the
                    ' first table; Clear runs before the Add for that reason.
                    Clear()
                    _Data.Tables.Add(Reg.Data)
                    Record_Load()
                    Return True
                End If
                ' An empty result is reported as False with _Eof True and the message "No hay
                ' datos", which callers can tell apart from a query error.
                _Eof = True
                _MsgError = "No hay datos"
                ' Col is reset through Initialize when nothing is found, so the caller's keys are
                ' not kept in Col afterwards.
                _Cols.Initialize()
                Return False
            End If
            Save_Msg(Me, Reg.MSG_Error, "ListKey")
            _MsgError = Reg.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Browse query for one supplier of one company, with columns renamed to Id, Nombre, Teléfono,
    ''' Administrador and Agencia_Factura_Manual. PorId adds an id filter and PorNombre a name
    ''' filter; any other TipoFiltro adds neither, so every agency of the supplier is returned.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Reg As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Id", "Id"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Nombre", "Nombre"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Telefono", "Teléfono"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Administrador", "Administrador"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Factura_Manual", "Agencia_Factura_Manual"))
            Reg.From(New TFrom("Proveedor_Agencia", "A", True))
            Reg.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
            Reg.Where(New AccesoDatos.TField("A", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Proveedor))
            If Param.TipoFiltro = TParam.PorId Then
                Reg.Where(New AccesoDatos.TField("A", "Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.PorNombre Then
                ' The name filter uses the En operator with a TConjunto built from Param.Nombre,
                ' not an equality test.
                Reg.Where(New AccesoDatos.TField("A", "Agencia_Nombre"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(Param.Nombre))
            End If
            If Reg.Open() = True Then
                ' True is returned even for zero rows; emptiness is signalled only through _Eof.
                ' Example: RowCount 0 gives _Eof True.
                _Eof = Reg.RowCount <= 0
                Clear()
                _Data.Tables.Add(Reg.Data)
                _MsgError = ""
                ' No single record is loaded here, so Col is reset instead of being filled.
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Reg.MSG_Error, "List")
            _MsgError = Reg.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same query as List, but each row becomes a TRegProveedorAgencia carrying only Agencia_Id,
    ''' Nombre, Telefono and Administrador. Zero rows give an empty list, and a failure gives
    ''' Nothing with _MsgError set.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegProveedorAgencia)
        Try
            Dim Reg As New AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim sal As New List(Of TRegProveedorAgencia)
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Id", "Id"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Nombre", "Nombre"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Telefono", "Teléfono"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Administrador", "Administrador"))
            Reg.Selected(New AccesoDatos.TField("A", "Agencia_Factura_Manual", "Agencia_Factura_Manual"))
            Reg.From(New TFrom("Proveedor_Agencia", "A", True))
            Reg.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
            Reg.Where(New AccesoDatos.TField("A", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Proveedor))
            If Param.TipoFiltro = TParam.PorId Then
                Reg.Where(New AccesoDatos.TField("A", "Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.PorNombre Then
                Reg.Where(New AccesoDatos.TField("A", "Agencia_Nombre"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(Param.Nombre))
            End If
            If Reg.Open Then
                ' Rows are cast to Object, so A("Id") is a late-bound lookup by name. The names
                ' must match the aliases chosen above, including the accented "Teléfono".
                sal = (From A In Reg.Data.Rows.Cast(Of Object) _
                      Select New TRegProveedorAgencia With {.Agencia_Id = A("Id"), .Nombre = A("Nombre"), .Telefono = A("Teléfono"), .Administrador = A("Administrador")}).ToList
            Else
                ' A failed query is turned into an exception so that it ends in the same catch as
                ' other errors; the catch logs ex.Source as the method name.
                Throw New Exception(Reg.MSG_Error)
            End If
            Return sal
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    Public Function Obtener_Agencia_x_Sucursal() As Boolean
        Try

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_Agencia_x_Sucursal")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the stored procedure CU_Actualizar_Catalogo_Agencia_Proveedor with four input values
    ''' added in this order: Emp_Id and Prov_Id from Col, then the origin agency id and the
    ''' destination agency id. Only success or failure is reported back.
    ''' </summary>
    Public Function Actualizar_Catalogo_Agencia_Proveedor(pAgencia_Origen_Id As Integer, pAgencia_Destino_Id As Integer) As Boolean
        Try
            Dim Reg As New AccesoDatos.TStoreProcedure(_Transaccion.Conexion)
            Reg.SpName = "CU_Actualizar_Catalogo_Agencia_Proveedor"
            Reg.Param(New AccesoDatos.TValue(_Cols.Emp_Id), AccesoDatos.TTipoParamSP.Input)
            Reg.Param(New AccesoDatos.TValue(_Cols.Prov_Id), AccesoDatos.TTipoParamSP.Input)
            Reg.Param(New AccesoDatos.TValue(pAgencia_Origen_Id), AccesoDatos.TTipoParamSP.Input)
            Reg.Param(New AccesoDatos.TValue(pAgencia_Destino_Id), AccesoDatos.TTipoParamSP.Input)
            If Reg.Execute = False Then
                Save_Msg(Me, Reg.MSG_Error, "Actualizar_Catalogo_Agencia_Proveedor")
                _MsgError = Reg.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Actualizar_Catalogo_Agencia_Proveedor")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only Agencia_Cedula of the row matching the three keys. Unlike Modify, it leaves
    ''' Agencia_Fec_Actualizacion untouched.
    ''' </summary>
    Public Function ModifyCedula() As Boolean
        Try
            Dim Reg As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Reg.Table = "Proveedor_Agencia"
            Reg.SetValue("Agencia_Cedula", New AccesoDatos.TValue(_Cols.Cedula))
            Reg.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            Reg.Where(New AccesoDatos.TField("Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prov_Id))
            Reg.Where(New AccesoDatos.TField("Agencia_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Agencia_Id))
            If Reg.Execute() = True Then
                Return True
            End If
            Save_Msg(Me, Reg.MSG_Error, "ModifyCedula")
            _MsgError = Reg.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first _Data table into Col using the raw column names. It
    ''' therefore fits ListKey's result, but not List's, whose columns are renamed, for example to
    ''' Id and Nombre.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Prov_Id = .Item("Prov_Id")
            _Cols.Agencia_Id = .Item("Agencia_Id")
            _Cols.Nombre = .Item("Agencia_Nombre")
            _Cols.Cedula = .Item("Agencia_Cedula")
            _Cols.Direccion = .Item("Agencia_Direccion")
            _Cols.Email = .Item("Agencia_Email")
            _Cols.Fax = .Item("Agencia_Fax")
            _Cols.Telefono = .Item("Agencia_Telefono")
            _Cols.Administrador = .Item("Agencia_Administrador")
            _Cols.GLN = .Item("Agencia_GLN")
            _Cols.Fec_Actualizacion = .Item("Agencia_Fec_Actualizacion")
            _Cols.Distribuye = .Item("Agencia_distribuye")
            _Cols.Descuento_Financiero = .Item("Agencia_descuento_financiero")
            _Cols.Dias_reposicion = .Item("Agencia_dias_reposicion")
            _Cols.Agencia_Factura_Manual = .Item("Agencia_Factura_Manual")
        End With
    End Sub
    ''' <summary>
    ''' The next agency number is MAX(Agencia_Id) + 1, counted separately for each Emp_Id and
    ''' Prov_Id pair, so numbering restarts for each supplier. Example: a highest id of 7 gives 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Reg As New AccesoDatos.TQuery(_Transaccion.Conexion)
        Reg.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Agencia_Id"), "Maximo"))
        Reg.From(New TFrom("Proveedor_Agencia", "A", True))
        Reg.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
        Reg.Where(New AccesoDatos.TField("A", "Prov_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Prov_Id))
        If Reg.Open = True Then
            ' MAX over no rows yields DBNull rather than no row, so a supplier's first agency gets
            ' 1.
            If IsDBNull(Reg.Data.Rows(0).Item("Maximo")) = False Then
                Return Reg.Data.Rows(0).Item("Maximo") + 1
            Else
                Return 1
            End If
        End If
        ' Reached only when the query fails. The exception carries the data layer's message to the
        ' caller's catch.
        Throw New Exception(Reg.MSG_Error)
    End Function
End Class
