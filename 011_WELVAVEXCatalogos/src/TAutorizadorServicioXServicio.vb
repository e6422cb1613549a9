' Reads and writes rows of the Autorizador_Servicio_x_Servicio table, each identified by the key
' Emp_Id, Autorizador_Id and Servicio_Id. Callers fill Col and then call Insert, Modify, Remove,
' Borrar_x_Servicio or ListKey, which build their commands from those values on the connection of
' the inherited _Transaccion. ListKey puts the matched row into _Data and copies it back into Col
' through Record_Load. List instead joins four tables under a ParamFilter and leaves the whole
' result in _Data. Every method traps failures: it logs them through Metodos.Save_Msg, stores the
' text in _MsgError and returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TAutorizadorServicioXServicio
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Holds the working record. Every command reads its values from here, and ListKey overwrites
    ''' it. Replacing it through Col changes what the next command sends.
    ''' </summary>
    Private _Cols As TRegAutorizadorServicioXServicio = New TRegAutorizadorServicioXServicio


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    Public Property Col() As TRegAutorizadorServicioXServicio
        Set(ByVal value As TRegAutorizadorServicioXServicio)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property


    Public Overrides Function Insert() As Boolean
        Try
            ' The command runs on the transaction's connection, so it commits or rolls back with
            ' that transaction.
            Dim Cmd As TInsert = New TInsert(_Transaccion.Conexion)

            Cmd.Table = "Autorizador_Servicio_x_Servicio"
            Cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Cmd.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
            Cmd.Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
            ' Property names of the record drop the AxS_ prefix that the table columns carry, so
            ' each mapping names both sides.
            Cmd.Into("AxS_Codigo_Origen", New TValue(_Cols.Codigo_Origen))
            Cmd.Into("AxS_Articulo_Id", New TValue(_Cols.Articulo_Id))
            Cmd.Into("AxS_Monto", New TValue(_Cols.Monto))
            Cmd.Into("AxS_Comision", New TValue(_Cols.Comision))
            Cmd.Into("AxS_Server", New TValue(_Cols.Server))
            Cmd.Into("AxS_Port", New TValue(_Cols.Port))
            Cmd.Into("AxS_SubTipo", New TValue(_Cols.SubTipo))
            ' The update date always comes from the clock at insert time. Any value placed in
            ' Col.Fec_Actualizacion is ignored here.
            Cmd.Into("AxS_Fec_Actualizacion", New TValue(Now()))

            If Cmd.Execute Then
                Return True
            Else
                ' Logs the command's own error text before copying it to _MsgError. Only then does
                ' the caller get False.
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "Insert")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Cmd As TUpdate = New TUpdate(_Transaccion.Conexion)

            Cmd.Table = "Autorizador_Servicio_x_Servicio"
            ' Only the non-key columns are set. The three key columns in the filter below are
            ' never updated, so changing a key takes a Remove followed by an Insert.
            Cmd.SetValue("AxS_Codigo_Origen", New TValue(_Cols.Codigo_Origen))
            Cmd.SetValue("AxS_Articulo_Id", New TValue(_Cols.Articulo_Id))
            Cmd.SetValue("AxS_Monto", New TValue(_Cols.Monto))
            Cmd.SetValue("AxS_Comision", New TValue(_Cols.Comision))
            Cmd.SetValue("AxS_Server", New TValue(_Cols.Server))
            Cmd.SetValue("AxS_Port", New TValue(_Cols.Port))
            Cmd.SetValue("AxS_SubTipo", New TValue(_Cols.SubTipo))
            ' The update date is stamped with Now() on every modify, as in Insert.
            Cmd.SetValue("AxS_Fec_Actualizacion", New TValue(Now()))
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            Cmd.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

            If Cmd.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "Update")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Cmd As TDelete = New TDelete(_Transaccion.Conexion)

            Cmd.Table = "Autorizador_Servicio_x_Servicio"
            ' Deletes by the full three-part key, so it targets the single pairing of this
            ' authorizer with this service in this company.
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            Cmd.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

            If Cmd.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "Remove")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Function Borrar_x_Servicio() As Boolean
        Try
            Dim Cmd As TDelete = New TDelete(_Transaccion.Conexion)

            Cmd.Table = "Autorizador_Servicio_x_Servicio"
            ' Leaves out Autorizador_Id, so it deletes every authorizer row linked to this service
            ' in this company. Only Emp_Id and Servicio_Id in Col matter here.
            Cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

            If Cmd.Execute Then
                Return True
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "Borrar_x_Servicio")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "Borrar_x_Servicio")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function ListKey() As Boolean
        Try
            Dim Cmd As TQuery = New TQuery(_Transaccion.Conexion)

            Cmd.Selected(New TField("A", "Emp_Id"))
            Cmd.Selected(New TField("A", "Autorizador_Id"))
            Cmd.Selected(New TField("A", "Servicio_Id"))
            Cmd.Selected(New TField("A", "AxS_Codigo_Origen"))
            Cmd.Selected(New TField("A", "AxS_Articulo_Id"))
            Cmd.Selected(New TField("A", "AxS_Monto"))
            Cmd.Selected(New TField("A", "AxS_Comision"))
            Cmd.Selected(New TField("A", "AxS_Server"))
            Cmd.Selected(New TField("A", "AxS_Port"))
            Cmd.Selected(New TField("A", "AxS_SubTipo"))
            Cmd.Selected(New TField("A", "AxS_Fec_Actualizacion"))
            ' Selects the raw AxS_ column names with no aliases, because Record_Load reads them
            ' under those exact names.
            Cmd.From(New TFrom("Autorizador_Servicio_x_Servicio", "A", True))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Cmd.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            Cmd.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

            If Cmd.Open Then
                If Cmd.RowCount > 0 Then
                    _Eof = False
                    ' Clears _Data before adding the new table, so the table at index 0 that
                    ' Record_Load reads is this result. Without the clear, index 0 could still
                    ' hold an older table.
                    Me.Clear()
                    _Data.Tables.Add(Cmd.Data)
                    ' Record_Load converts each column with CInt, CStr, CDbl or CDate. A DBNull in
                    ' any column throws there, and the Catch below then returns False with the
                    ' exception message.
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' When no row matches, Col is reset so it does not keep the previous record's
                    ' values.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "ListKey")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function [List](ByVal Param As ParamFilter) As Boolean
        Try
            Dim Cmd As TQuery = New TQuery(_Transaccion.Conexion)

            ' Adds a column built from the expression 0 with the alias Id, and below a quoted
            ' empty literal aliased Servicio_Tipo_Nombre. The result set therefore carries those
            ' names without reading them from any table.
            Cmd.Selected(New TField("", "0", "Id"))
            Cmd.Selected(New TField("A", "Emp_Id"))
            Cmd.Selected(New TField("A", "Autorizador_Id"))
            Cmd.Selected(New TField("B", "Autorizador_Nombre"))
            Cmd.Selected(New TField("A", "Servicio_Id"))
            Cmd.Selected(New TField("C", "Servicio_Nombre"))
            Cmd.Selected(New TField("C", "Servicio_Tipo"))
            Cmd.Selected(New TValue("''", "Servicio_Tipo_Nombre"))
            ' Aliases the AxS_ columns to short names such as Codigo_Origen. Record_Load expects
            ' the AxS_ names, so it cannot read this result.
            Cmd.Selected(New TField("A", "AxS_Codigo_Origen", "Codigo_Origen"))
            Cmd.Selected(New TField("A", "AxS_Articulo_Id", "Articulo_Id"))
            Cmd.Selected(New TField("D", "Articulo_Nombre"))
            Cmd.Selected(New TField("A", "AxS_Monto", "Monto"))
            Cmd.Selected(New TField("A", "AxS_Comision", "Comision"))
            Cmd.Selected(New TField("A", "AxS_Server", "Server"))
            Cmd.Selected(New TField("A", "AxS_Port", "Port"))
            Cmd.Selected(New TField("A", "AxS_SubTipo", "SubTipo"))
            Cmd.Selected(New TField("B", "Autorizador_CodigoInterno", "CodigoInterno"))
            Cmd.From(New TFrom("Autorizador_Servicio_x_Servicio", "A", True))
            Cmd.From(New TFrom("Autorizador_Servicio", "B", True))
            Cmd.From(New TFrom("Servicio_Externo", "C", True))
            Cmd.From(New TFrom("Articulo", "D", True))
            ' The joins are written as equality filters across A, B, C and D. A link row with no
            ' matching authorizer, service or article for the same Emp_Id is left out of the
            ' result.
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Cmd.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("B", "Autorizador_Id"))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Cmd.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TField("C", "Servicio_Id"))
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Cmd.Where(New TField("A", "AxS_Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            ' The company filter is always applied. The authorizer, service and service-type
            ' filters are added only when their Filtrar_x_ flag is set; for example, setting only
            ' Filtrar_x_Tipo lists every service of that type for the company.
            Cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.Filtrar_x_Autorizador Then Cmd.Where(New TField("A", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
            If Param.Filtrar_x_Servicio Then Cmd.Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(Param.Servicio))
            If Param.Filtrar_x_Tipo Then Cmd.Where(New TField("C", "Servicio_Tipo"), OperadoresFiltros.Igual, New TValue(Param.Tipo_Servicio))

            If Cmd.Open Then
                ' An empty result still returns True. Callers must check _Eof to find out whether
                ' any rows came back.
                _Eof = Cmd.RowCount <= 0
                Me.Clear()
                For Each R As DataRow In Cmd.Data.Rows
                Next
                _Data.Tables.Add(Cmd.Data)
                _MsgError = ""
                ' List leaves Col reset rather than loaded, since the result may hold many rows.
                ' Callers read the rows from _Data.
                _Cols.Initialize()
                Return True
            Else
                Call Metodos.Save_Msg(Me, Cmd.MSG_Error, "List")
                _MsgError = Cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols after resetting it. It runs only
    ''' after ListKey has placed exactly that query's result at index 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Autorizador_Id = CInt(.Item("Autorizador_Id"))
            _Cols.Servicio_Id = CInt(.Item("Servicio_Id"))
            _Cols.Codigo_Origen = CStr(.Item("AxS_Codigo_Origen"))
            _Cols.Articulo_Id = CStr(.Item("AxS_Articulo_Id"))
            _Cols.Monto = CDbl(.Item("AxS_Monto"))
            _Cols.Comision = CDbl(.Item("AxS_Comision"))
            _Cols.Server = CStr(.Item("AxS_Server"))
            _Cols.Port = CInt(.Item("AxS_Port"))
            _Cols.SubTipo = CInt(.Item("AxS_SubTipo"))
            _Cols.Fec_Actualizacion = CDate(.Item("AxS_Fec_Actualizacion"))
        End With
    End Sub

    ''' <summary>
    ''' Returns 0. Insert in this class never calls it; every key value comes from Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

End Class
