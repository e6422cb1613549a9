' Records employee attendance marks as rows of Incidencia_Empleado, switching between entry and
' exit. Aplicar first finds the employee by id or identifier and applies the mandatory-fingerprint
' rule. It then looks for that employee's active row in the company and branch: if one exists it
' is closed as an exit, otherwise a new entry row is inserted with an id from GetNext_Identity.
' All steps share the _Cols record and the transaction connection inherited from TManagerTable,
' and Record_Load copies a loaded row back into _Cols.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TIncidencia
    Inherits TManagerTable

    ''' <summary>
    ''' Holds the values that Aplicar, Record_Load and GetNext_Identity all read and write.
    ''' GetNext_Identity filters on its Emp_id, Suc_id and Empleado_Id, so these must be set before
    ''' it is called.
    ''' </summary>
    Private _Cols As New TRegIncidencia

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Setting Col replaces the whole record object rather than copying its fields.
    ''' </summary>
    Public Property Col() As TRegIncidencia
        Get
            Return _Cols
        End Get
        Set(value As TRegIncidencia)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Insert, Modify, Remove, ListKey and List all return False without touching the database; in
    ''' this class marks are written only through Aplicar.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Insert = False
    End Function

    Public Overrides Function Modify() As Boolean
        Modify = False
    End Function

    Public Overrides Function Remove() As Boolean
        Remove = False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns a readable message in every case: the employee name with a timestamp on success, or
    ''' a rejection or error text; exceptions are turned into an "Error General" message rather than
    ''' raised.
    ''' </summary>
    Public Function Aplicar(pSinc_Local As Boolean) As String
        Aplicar = ""
        Try
            Dim Consecutivo As String = "", Param_Huella As Boolean = True, Fecha As DateTime
            ' When pSinc_Local is True, the stored Fecha_Ingreso is used instead of the current
            ' time, and the fingerprint check below is skipped.
            If pSinc_Local Then Fecha = _Cols.Fecha_Ingreso Else Fecha = Now

            Dim Q As New TQuery(_Transaccion.Conexion)
            'Valida el identificador en la tabla de empleados
            Q.Selected(New TField("A", "Empleado_Id"))
            Q.Selected(New TField("A", "Empleado_Nombre"))
            Q.Selected(New TField("A", "Empleado_Registro_Huella_Obligatorio"))
            Q.From(New TFrom("Empleado", "A", True))
            ' A positive Empleado_Id is searched directly; otherwise Usuario_Identificador is
            ' matched against the Empleado_Identificador column.
            If _Cols.Empleado_Id > 0 Then
                Q.Where(New TField("A", "Empleado_Id"),, New TValue(_Cols.Empleado_Id))
            Else
                Q.Where(New TField("A", "Empleado_Identificador"),, New TValue(_Cols.Usuario_Identificador))
            End If

            If Q.Open Then
                If Q.RowCount <= 0 Then
                    Return "El empleado no existe"
                Else
                    ' Consecutivo receives the employee name and becomes the prefix of both
                    ' success messages.
                    Consecutivo = Q.Data.Rows(0).Item("Empleado_Nombre")
                    Param_Huella = Q.Data.Rows(0).Item("Empleado_Registro_Huella_Obligatorio")
                    ' The required-fingerprint flag is stored as 1 or 0 and written with the mark
                    ' as its validation parameter.
                    _Cols.Param_Usuario = CInt(IIf(Param_Huella, 1, 0))
                    ' Example: Tipo_Validacion 0 with the flag set and pSinc_Local False is
                    ' rejected; the same mark with pSinc_Local True passes.
                    If _Cols.Tipo_Validacion = TipoValidacionMarca.NoCodificado And Param_Huella And Not pSinc_Local Then
                        Return "El empleado debe hacer el ingreso a través de huella."
                    End If
                    ' Fills in the id found by identifier, so the active-row search, the update
                    ' and GetNext_Identity all filter by Empleado_Id.
                    If _Cols.Empleado_Id = 0 Then _Cols.Empleado_Id = Q.Data.Rows(0).Item("Empleado_Id")
                End If
            Else
                Save_Msg(Me, Q.MSG_Error, "Aplicar")
                _MsgError = Q.MSG_Error
                Return "Error Consultando " & _MsgError
            End If

            ' Clears the query so that the employee query's fields and filters do not carry over
            ' into the lookup of the active row.
            Q.Clear()
            Q.Selected(New TField("A", "Emp_id"))
            Q.Selected(New TField("A", "Suc_id"))
            Q.Selected(New TField("A", "Inc_id"))
            Q.Selected(New TField("A", "Usuario_Identificador"))
            Q.Selected(New TField("A", "Inc_Estado"))
            Q.Selected(New TField("A", "Inc_Fecha_Ingreso"))
            Q.Selected(New TField("A", "Usuario_id"))
            Q.Selected(New TField("A", "Inc_Fecha_Salida"))
            Q.Selected(New TField("A", "Empleado_Id"))
            Q.From(New TFrom("Incidencia_Empleado", "A", True))
            Q.Where(New TField("A", "Emp_id"),, New TValue(_Cols.Emp_id))
            Q.Where(New TField("A", "Suc_id"),, New TValue(_Cols.Suc_id))
            Q.Where(New TField("A", "Empleado_Id"),, New TValue(_Cols.Empleado_Id))
            ' An active row means the employee is currently inside, so this mark is an exit; if
            ' several match, only the first row's Inc_id is closed.
            Q.Where(New TField("A", "Inc_Estado"),, New TValue(EstadoIncidencia.Activo))
            If Q.Open Then
                If Q.RowCount > 0 Then ' Es salida
                    Dim U As New TUpdate(_Transaccion.Conexion)
                    ' For a local sync the exit time comes from Fecha_Salida, so the Fecha_Ingreso
                    ' chosen earlier applies only to entries.
                    If pSinc_Local Then Fecha = _Cols.Fecha_Salida
                    _Cols.Inc_id = Q.Data.Rows(0).Item("Inc_id")
                    U.Table = "Incidencia_Empleado"
                    U.SetValue("Inc_Estado", New TValue(EstadoIncidencia.Inactivo))
                    U.SetValue("Inc_Fecha_Salida", New TValue(Fecha))
                    U.SetValue("Inc_Tipo_Validacion_Salida", New TValue(_Cols.Tipo_Validacion))
                    U.SetValue("Inc_Param_Validacion_Salida", New TValue(_Cols.Param_Usuario))
                    U.SetValue("Inc_Param_Modulo_Salida", New TValue(_Cols.Param_Modulo))
                    U.Where(New TField("Emp_id"),, New TValue(_Cols.Emp_id))
                    U.Where(New TField("Suc_id"),, New TValue(_Cols.Suc_id))
                    U.Where(New TField("Empleado_Id"),, New TValue(_Cols.Empleado_Id))
                    ' Inc_id narrows the update to the single row found above, not every active
                    ' row for the employee.
                    U.Where(New TField("Inc_id"),, New TValue(_Cols.Inc_id))
                    If Not U.Execute Then
                        Save_Msg(Me, U.MSG_Error, "Aplicar")
                        _MsgError = U.MSG_Error
                        Return "Error Actualizando " & _MsgError
                    End If
                    ' The message always shows the current time as day/month/year and 24-hour
                    ' time, even when a synced Fecha_Salida was stored.
                    Return Consecutivo & ", fecha de salida " & Now.ToString("dd/MM/yyyy HH:mm:ss")
                Else ' Es entrada
                    Dim I As New TInsert(_Transaccion.Conexion)
                    ' If the identity query fails, GetNext_Identity throws and the Catch below
                    ' returns "Error General".
                    _Cols.Inc_id = GetNext_Identity()
                    I.Table = "Incidencia_Empleado"
                    I.Into("Emp_id", New TValue(_Cols.Emp_id))
                    I.Into("Suc_id", New TValue(_Cols.Suc_id))
                    I.Into("Usuario_Identificador", New TValue(_Cols.Usuario_Identificador))
                    I.Into("Inc_id", New TValue(_Cols.Inc_id))
                    ' The state comes from _Cols.Estado rather than being forced to Activo, so the
                    ' next mark finds this row only if the caller set Estado to Activo.
                    I.Into("Inc_Estado", New TValue(_Cols.Estado))
                    I.Into("Inc_Fecha_Ingreso", New TValue(Fecha))
                    I.Into("Usuario_id", New TValue(_Cols.Usuario_id))
                    ' The exit date starts equal to the entry date and is overwritten when the
                    ' exit is recorded.
                    I.Into("Inc_Fecha_Salida", New TValue(Fecha))
                    I.Into("Empleado_Id", New TValue(_Cols.Empleado_Id))
                    I.Into("Inc_Tipo_Validacion", New TValue(_Cols.Tipo_Validacion))
                    I.Into("Inc_Param_Validacion", New TValue(_Cols.Param_Usuario))
                    I.Into("Inc_Param_Modulo", New TValue(_Cols.Param_Modulo))
                    ' The exit validation fields start at 0 and are set only by the exit update
                    ' above.
                    I.Into("Inc_Tipo_Validacion_Salida", New TValue(0)) ' Aun no se conoce, debe limpiarse
                    I.Into("Inc_Param_Validacion_Salida", New TValue(0))
                    I.Into("Inc_Param_Modulo_Salida", New TValue(0))
                    I.Into("Inc_Caja", New TValue(_Cols.Caja))
                    I.Into("Inc_Modulo", New TValue(_Cols.Modulo))

                    If Not I.Execute Then
                        Save_Msg(Me, I.MSG_Error, "Aplicar")
                        _MsgError = I.MSG_Error
                        Return "Error Insertando " & _MsgError
                    End If
                    Return Consecutivo & ", fecha de ingreso " & Now.ToString("dd/MM/yyyy HH:mm:ss")
                End If
            End If
            ' Reached only when the active-row query fails to open.
            Save_Msg(Me, Q.MSG_Error, "Aplicar")
            _MsgError = Q.MSG_Error
            Return "Error Consultando " & _MsgError
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return "Error General " & _MsgError
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Dim R As DataRow

        ' Initialize runs first, so fields not read here (such as Tipo_Validacion, Caja and
        ' Modulo) hold their initial values instead of leftovers from an earlier record.
        _Cols.Initialize()
        R = _Data.Tables(0).Rows(0) 'Solo un registro
        _Cols.Emp_id = R.Item("Emp_id")
        _Cols.Suc_id = R.Item("Suc_id")
        _Cols.Usuario_Identificador = R.Item("Usuario_Identificador")
        _Cols.Inc_id = R.Item("Inc_id")
        _Cols.Fecha_Ingreso = CDate(IIf(Not IsDBNull(R.Item("Inc_Fecha_Ingreso")), R.Item("Inc_Fecha_Ingreso"), ""))
        _Cols.Estado = CInt(IIf(Not IsDBNull(R.Item("Inc_Estado")), R.Item("Inc_Estado"), ""))
        _Cols.Usuario_id = R.Item("Usuario_id")
        _Cols.Fecha_Salida = CDate(IIf(Not IsDBNull(R.Item("Inc_Fecha_Salida")), R.Item("Inc_Fecha_Salida"), ""))
        _Cols.Empleado_Id = R.Item("Empleado_Id")
        R = Nothing
    End Sub

    ''' <summary>
    ''' Returns the highest inc_id for this company, branch and employee plus one. For example, a
    ''' highest value of 7 gives 8. If there are no rows it returns 1; a failed query raises.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Q As New TQuery(_Transaccion.Conexion)
        Q.Selected(New TMax(New TField("A", "inc_id"), "Maximo"))
        Q.From(New TFrom("Incidencia_Empleado", "A", True))
        Q.Where(New TField("A", "Emp_id"),, New TValue(_Cols.Emp_id))
        Q.Where(New TField("A", "Suc_id"),, New TValue(_Cols.Suc_id))
        Q.Where(New TField("A", "Empleado_Id"),, New TValue(_Cols.Empleado_Id))
        If Q.Open Then
            ' A MAX over no matching rows still returns one row, with NULL as its value.
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return (Q.Data.Rows(0).Item("Maximo") + 1)
            End If
        End If
        ' Because this throws, the caller must handle the failure; Aplicar does so through its
        ' Catch.
        Throw New Exception(Q.MSG_Error)
    End Function

End Class

''' <summary>
''' How a mark was validated (Inc_Tipo_Validacion): NoCodificado, the unset 0, when it carries no
''' fingerprint.
''' </summary>
Public Enum TipoValidacionMarca
    NoCodificado = 0
End Enum
