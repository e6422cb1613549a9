' Reads and writes the security parameters kept in table Parametro_Seguridad, copying values
' between its columns and the fields of a TRegParamSeguridad record. Insert and Modify write every
' record field, plus the current time as the update stamp. Remove deletes with no condition set.
' ListKey reads the table and loads the first row back into the record, while List keeps the
' result set but resets the record. Every operation runs on the connection of the inherited
' _Transaccion, returns False on failure and leaves the error text in _MsgError.
Imports System.Data
Imports System.Data.OleDb
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TParametrosSeguridad
    Inherits TManagerTable
    ''' <summary>
    ''' Shared record: Insert and Modify read its fields, and Record_Load fills them. ListKey's
    ''' empty case and List reset it through Initialize.
    ''' </summary>
    Private _Cols As New TRegParamSeguridad

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting replaces the record object itself, so a reference the caller took earlier keeps
    ''' pointing at the old record and will not see later loads.
    ''' </summary>
    Public Property Col As TRegParamSeguridad
        Set(ByVal value As TRegParamSeguridad)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property
    ''' <summary>
    ''' Builds one insert from the current _Cols values and returns True only when Execute succeeds;
    ''' no check is made on how many rows the table already holds.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' Needs _Transaccion to be set with a connection; if it is Nothing, the resulting
            ' NullReferenceException lands in the Catch below and the call returns False.
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            With oInsert
                .Table = "Parametro_Seguridad"

                .Into("Longitud", New TValue(_Cols.Longitud))
                .Into("Historia", New TValue(_Cols.Historia))
                .Into("Vigencia", New TValue(_Cols.Vigencia))
                ' Column names and record names differ here: Bitacora_Exitos comes from Exitos and
                ' Bitacora_Fallidos from Fallidos. Modify and Record_Load use the same pairing, so
                ' change all three together.
                .Into("Bitacora_Exitos", New TValue(_Cols.Exitos))
                .Into("Bitacora_Fallidos", New TValue(_Cols.Fallidos))
                ' The update stamp is taken from the local clock of the running process at call
                ' time, not from any field of _Cols.
                .Into("PS_Fec_Actualizacion", New TValue(Now))
                .Into("Max_Dia_Cambio_Pw", New TValue(_Cols.Max_Dia_Cambio_Pw))
                .Into("Bloquear_Cuenta_Intentos_Fallidos", New TValue(_Cols.Bloquear_Cuenta_Intentos_Fallidos))
                .Into("Cantidad_Intentos_Fallidos", New TValue(_Cols.Cantidad_Intentos_Fallidos))
                .Into("Tiempo_Bloqueo", New TValue(_Cols.Tiempo_Bloqueo))
                .Into("Heredar_Permisos_Usuarios_Rol", New TValue(_Cols.Heredar_Permisos_Usuarios_Rol))
                .Into("Maximo_Historial_Bitacora", New TValue(_Cols.Maximo_Historial_Bitacora))
                .Into("Deshabilitar_Cuenta_Roles", New TValue(_Cols.Deshabilitar_Cuenta_Roles))
                .Into("Deshabilitar_Cuenta_Sucursales", New TValue(_Cols.Deshabilitar_Cuenta_Sucursales))
                .Into("Deshabilitar_Cuenta_Permisos", New TValue(_Cols.Deshabilitar_Cuenta_Permisos))
                .Into("Deshabilitar_Cuenta_Asignar_Rol", New TValue(_Cols.Deshabilitar_Cuenta_Asignar_Rol))
                .Into("Deshabilitar_Cuenta_Asignar_Rol_Id", New TValue(_Cols.Deshabilitar_Cuenta_Asignar_Rol_Id))
                .Into("Max_Dia_Autentica_DobleFactor", New TValue(_Cols.Max_Dia_Autentica_DobleFactor))
                .Into("Pais", New TValue(_Cols.Pais))
                .Into("Max_Dia_Deshabilita_CuentasInactivas", New TValue(_Cols.Max_Dia_Deshabilita_CuentasInactivas))

                If .Execute() Then
                    Return True
                Else
                    ' A failed Execute is logged with the fixed context "Insert" and its message
                    ' is copied to _MsgError for the caller.
                    WELVAVEX.MENSAJES.Save_Msg(Me, oInsert.MSG_Error, "Insert")
                    Me._MsgError = oInsert.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            ' Exceptions are logged with ex.Source as context, not the method name.
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every column from _Cols, with no condition added here to narrow which rows are
    ''' updated. Success needs both a successful Execute and at least one affected row.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim Update As New TUpdate(_Transaccion.Conexion)

            With Update
                .Table = "Parametro_Seguridad"

                .SetValue("Longitud", New TValue(_Cols.Longitud))
                .SetValue("Historia", New TValue(_Cols.Historia))
                .SetValue("Vigencia", New TValue(_Cols.Vigencia))
                .SetValue("Bitacora_Exitos", New TValue(_Cols.Exitos))
                .SetValue("Bitacora_Fallidos", New TValue(_Cols.Fallidos))
                .SetValue("PS_Fec_Actualizacion", New TValue(Now))
                .SetValue("Max_Dia_Cambio_Pw", New TValue(_Cols.Max_Dia_Cambio_Pw))
                .SetValue("Bloquear_Cuenta_Intentos_Fallidos", New TValue(_Cols.Bloquear_Cuenta_Intentos_Fallidos))
                .SetValue("Cantidad_Intentos_Fallidos", New TValue(_Cols.Cantidad_Intentos_Fallidos))
                .SetValue("Tiempo_Bloqueo", New TValue(_Cols.Tiempo_Bloqueo))
                .SetValue("Heredar_Permisos_Usuarios_Rol", New TValue(_Cols.Heredar_Permisos_Usuarios_Rol))
                .SetValue("Maximo_Historial_Bitacora", New TValue(_Cols.Maximo_Historial_Bitacora))
                .SetValue("Deshabilitar_Cuenta_Roles", New TValue(_Cols.Deshabilitar_Cuenta_Roles))
                .SetValue("Deshabilitar_Cuenta_Sucursales", New TValue(_Cols.Deshabilitar_Cuenta_Sucursales))
                .SetValue("Deshabilitar_Cuenta_Permisos", New TValue(_Cols.Deshabilitar_Cuenta_Permisos))
                .SetValue("Deshabilitar_Cuenta_Asignar_Rol", New TValue(_Cols.Deshabilitar_Cuenta_Asignar_Rol))
                .SetValue("Deshabilitar_Cuenta_Asignar_Rol_Id", New TValue(_Cols.Deshabilitar_Cuenta_Asignar_Rol_Id))
                .SetValue("Max_Dia_Autentica_DobleFactor", New TValue(_Cols.Max_Dia_Autentica_DobleFactor))
                .SetValue("Pais", New TValue(_Cols.Pais))
                .SetValue("Max_Dia_Deshabilita_CuentasInactivas", New TValue(_Cols.Max_Dia_Deshabilita_CuentasInactivas))


                If .Execute Then
                    ' Zero affected rows means the table is empty. For example, on an empty table
                    ' Execute returns True and RowAfected is 0, so the method returns False with
                    ' "No existen los parámetros". This case is not passed to Save_Msg, so only
                    ' the message tells it apart from a database error.
                    If .RowAfected > 0 Then
                        Return True
                    Else
                        Me._MsgError = "No existen los parámetros"
                        Return False
                    End If

                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, Update.MSG_Error, "Modify")
                    Me._MsgError = Update.MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets only the table name, with no condition. The result is just Execute's result; RowAfected
    ''' is not checked, so an empty table still gives True.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim [Delete] As New TDelete(_Transaccion.Conexion)
            With [Delete]
                .Table = "Parametro_Seguridad"

                If .Execute Then
                    Return True
                Else
                    ' Logged under the context "Delete", not "Remove".
                    WELVAVEX.MENSAJES.Save_Msg(Me, [Delete].MSG_Error, "Delete")
                    Me._MsgError = [Delete].MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Despite its name, this applies no key filter. It selects the 19 columns that Record_Load
    ''' reads and leaves out PS_Fec_Actualizacion. Any column added to Record_Load must also be
    ''' selected here, or row.Item throws.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query

                .Selected(New TField("A", "Longitud"))
                .Selected(New TField("A", "Historia"))
                .Selected(New TField("A", "Vigencia"))
                .Selected(New TField("A", "Bitacora_Exitos"))
                .Selected(New TField("A", "Bitacora_Fallidos"))

                .Selected(New TField("A", "Max_Dia_Cambio_Pw"))
                .Selected(New TField("A", "Bloquear_Cuenta_Intentos_Fallidos"))
                .Selected(New TField("A", "Cantidad_Intentos_Fallidos"))
                .Selected(New TField("A", "Tiempo_Bloqueo"))
                .Selected(New TField("A", "Heredar_Permisos_Usuarios_Rol"))
                .Selected(New TField("A", "Maximo_Historial_Bitacora"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Roles"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Sucursales"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Permisos"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Asignar_Rol"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Asignar_Rol_Id"))
                .Selected(New TField("A", "Max_Dia_Autentica_DobleFactor"))
                .Selected(New TField("A", "Pais"))
                .Selected(New TField("A", "Max_Dia_Deshabilita_CuentasInactivas"))

                ' Alias "A" must match the alias given to every TField above.
                .From(New TFrom("Parametro_Seguridad", "A"))


                If .Open Then

                    ' Record_Load reads _Data.Tables(0), so this result is added after Clear and
                    ' before Record_Load. If the table holds several rows, only the first reaches
                    ' _Cols.
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' An empty table is not logged as an error: _Eof becomes True, _Cols goes
                        ' back to its Initialize defaults and the method returns False.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If

                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not used, so every call runs the same query. It returns True even with zero rows;
    ''' emptiness is reported only through _Eof. _Cols is reset rather than loaded, so callers must
    ''' read values from _Data.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            With Query

                .Selected(New TField("A", "Longitud"))
                .Selected(New TField("A", "Historia"))
                .Selected(New TField("A", "Vigencia"))
                .Selected(New TField("A", "Bitacora_Exitos"))
                .Selected(New TField("A", "Bitacora_Fallidos"))
                .Selected(New TField("A", "Max_Dia_Cambio_Pw"))
                .Selected(New TField("A", "Bloquear_Cuenta_Intentos_Fallidos"))
                .Selected(New TField("A", "Cantidad_Intentos_Fallidos"))
                .Selected(New TField("A", "Tiempo_Bloqueo"))
                .Selected(New TField("A", "Heredar_Permisos_Usuarios_Rol"))
                .Selected(New TField("A", "Maximo_Historial_Bitacora"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Roles"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Sucursales"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Permisos"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Asignar_Rol"))
                .Selected(New TField("A", "Deshabilitar_Cuenta_Asignar_Rol_Id"))
                .Selected(New TField("A", "Max_Dia_Autentica_DobleFactor"))
                .Selected(New TField("A", "Pais"))
                .Selected(New TField("A", "Max_Dia_Deshabilita_CuentasInactivas"))
                ' Builds the same select list as ListKey, but passes a third True argument to
                ' TFrom.
                .From(New TFrom("Parametro_Seguridad", "A", True))

                If .Open Then

                    ' _Eof is True only when no row came back; for example, RowCount 1 gives _Eof
                    ' False.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    ' _MsgError is cleared on success, unlike in ListKey, where a previous message
                    ' remains after a successful load.
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True

                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires at least one row in _Data.Tables(0); in this class it is called only from ListKey,
    ''' after RowCount &gt; 0 is checked. There is no Try here, so a conversion failure goes up to
    ''' the caller's Catch.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim row As DataRow
        ' _Cols is reset first, so any field not assigned below keeps its Initialize default.
        _Cols.Initialize()
        ' Only row 0 is read; any further rows are ignored.
        row = _Data.Tables(0).Rows(0)

        _Cols.Longitud = CInt(row.Item("Longitud"))
        _Cols.Historia = CInt(row.Item("Historia"))
        _Cols.Vigencia = CInt(row.Item("Vigencia"))
        ' CBool turns a numeric column into a flag: 0 gives False and any other number, such as 1
        ' or -1, gives True. A DBNull in this or any other column makes the conversion throw,
        ' leaving _Cols filled only up to that column when ListKey's Catch returns False.
        _Cols.Exitos = CBool(row.Item("Bitacora_Exitos"))
        _Cols.Fallidos = CBool(row.Item("Bitacora_Fallidos"))
        _Cols.Max_Dia_Cambio_Pw = CInt(row.Item("Max_Dia_Cambio_Pw"))
        _Cols.Bloquear_Cuenta_Intentos_Fallidos = CBool(row.Item("Bloquear_Cuenta_Intentos_Fallidos"))
        _Cols.Cantidad_Intentos_Fallidos = CInt(row.Item("Cantidad_Intentos_Fallidos"))
        _Cols.Tiempo_Bloqueo = CInt(row.Item("Tiempo_Bloqueo"))
        _Cols.Heredar_Permisos_Usuarios_Rol = CBool(row.Item("Heredar_Permisos_Usuarios_Rol"))
        _Cols.Maximo_Historial_Bitacora = CInt(row.Item("Maximo_Historial_Bitacora"))
        _Cols.Deshabilitar_Cuenta_Roles = CBool(row.Item("Deshabilitar_Cuenta_Roles"))
        _Cols.Deshabilitar_Cuenta_Sucursales = CBool(row.Item("Deshabilitar_Cuenta_Sucursales"))
        _Cols.Deshabilitar_Cuenta_Permisos = CBool(row.Item("Deshabilitar_Cuenta_Permisos"))
        _Cols.Deshabilitar_Cuenta_Asignar_Rol = CBool(row.Item("Deshabilitar_Cuenta_Asignar_Rol"))
        _Cols.Deshabilitar_Cuenta_Asignar_Rol_Id = CInt(row.Item("Deshabilitar_Cuenta_Asignar_Rol_Id"))
        _Cols.Max_Dia_Autentica_DobleFactor = CInt(row.Item("Max_Dia_Autentica_DobleFactor"))
        ' CStr of a DBNull throws as well, so Pais must hold a value for the load to finish.
        _Cols.Pais = CStr(row.Item("Pais"))
        _Cols.Max_Dia_Deshabilita_CuentasInactivas = CInt(row.Item("Max_Dia_Deshabilita_CuentasInactivas"))
    End Sub
    ''' <summary>
    ''' Always returns 1 without querying the table, whatever rows it holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Int64
        Return 1
    End Function

End Class
