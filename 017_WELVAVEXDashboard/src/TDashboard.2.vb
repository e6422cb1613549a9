' Three table managers each handle one security table through a shared TManagerTable base and the
' connection of its _Transaccion. Each class keeps a single working record in _Cols. Insert writes
' _Cols as one row, and the bulk *_Inserta method calls Remove, then copies every list item into
' _Cols and calls Insert for it. Only the security-parameter class reads data back: ListKey
' queries its table and Record_Load copies the first row into _Cols. Failures are logged with
' Save_Msg, stored in _MsgError and reported as False rather than thrown to the caller.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TDashParametroSeguridad
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Working record shared by the whole class: Record_Load fills it, the Inserta loop overwrites
    ''' it for each entry, and Insert reads it at call time. The Col setter swaps in a caller's
    ''' instance rather than copying its values.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegParamSeguridadDash
    Private _Usuario As WELVAVEX.AccesoTablas.TRegSegUsuario

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegParamSeguridadDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegParamSeguridadDash)
            _Cols = value
        End Set
    End Property

    Public Property Usuario() As WELVAVEX.AccesoTablas.TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegUsuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Writes a single row from the current _Cols values, including the Bitacora columns.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)

            With Sql
                .Table = "Parametro_Seguridad"
                .Into("Longitud", New WELVAVEX.AccesoDatos.TValue(_Cols.Longitud))
                .Into("Historia", New WELVAVEX.AccesoDatos.TValue(_Cols.Historia))
                .Into("Vigencia", New WELVAVEX.AccesoDatos.TValue(_Cols.Vigencia))
                .Into("Bitacora_Exitos", New WELVAVEX.AccesoDatos.TValue(_Cols.Exitos))
                .Into("Bitacora_Fallidos", New WELVAVEX.AccesoDatos.TValue(_Cols.Fallidos))
                .Into("Max_Dia_Cambio_Pw", New WELVAVEX.AccesoDatos.TValue(_Cols.Max_Dia_Cambio_Pw))
                .Into("Bloquear_Cuenta_Intentos_Fallidos", New WELVAVEX.AccesoDatos.TValue(_Cols.Bloquear_Cuenta_Intentos_Fallidos))
                .Into("Cantidad_Intentos_Fallidos", New WELVAVEX.AccesoDatos.TValue(_Cols.Cantidad_Intentos_Fallidos))
                .Into("Tiempo_Bloqueo", New WELVAVEX.AccesoDatos.TValue(_Cols.Tiempo_Bloqueo))
                .Into("Heredar_Permisos_Usuarios_Rol", New WELVAVEX.AccesoDatos.TValue(_Cols.Heredar_Permisos_Usuarios_Rol))
                ' The update stamp comes from the local clock at the moment of each Insert, not
                ' from _Cols, so rows written in one batch can carry slightly different times.
                .Into("PS_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))


                ' The builder's error text is both logged and kept in _MsgError, so a caller that
                ' sees False can read why the statement failed.
                If Not .Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

            Return True
        Catch ex As Exception
            ' Any exception, including one raised while building the statement, becomes a False
            ' result; here the exception source is logged instead of the method name.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            With Sql
                If Not .Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            With Sql
                ' Only the table name is given to the delete, with no filter set on it;
                ' ParametrosSeguridad_Inserta calls this before writing its new list.
                .Table = "Parametro_Seguridad"

                If Not .Execute() Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try

            ' Reads the ten configuration columns from Parametro_Seguridad with no filter, under
            ' alias A.
            Dim Sql As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            With Sql
                ' Selecciona los Campos
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Longitud"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Historia"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Vigencia"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Bitacora_Exitos"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Bitacora_Fallidos"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Max_Dia_Cambio_Pw"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Bloquear_Cuenta_Intentos_Fallidos"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Cantidad_Intentos_Fallidos"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Tiempo_Bloqueo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Heredar_Permisos_Usuarios_Rol"))

                .From(New WELVAVEX.AccesoDatos.TFrom("Parametro_Seguridad", "A", True))

                If .Open Then
                    If .RowCount > 0 Then
                        Me._Eof = False
                        ' Record_Load reads _Data.Tables(0), so anything left from an earlier load
                        ' must be cleared before this result is added.
                        Me.Clear()

                        Me._Data.Tables.Add(Sql.Data)
                        ' Only the first returned row is copied into _Cols; any further rows stay
                        ' in _Data but are not loaded.
                        Record_Load()

                        Return True
                    Else
                        ' With no rows, _Cols is reset so values from an earlier load are not
                        ' mistaken for current data, and False is returned with Eof set.
                        Me._Eof = True
                        Me._MsgError = "No hay datos"
                        Me._Cols.Initialize()
                        Return False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The order matters: Remove runs first, and if it fails nothing is inserted. An empty list
    ''' still runs Remove and then returns True. If an Insert fails partway, the method does not
    ''' undo the earlier delete or the rows already written; whether they persist depends on the
    ''' transaction behind _Transaccion. The failing step has already logged its message, and the
    ''' catch logs it a second time.
    ''' </summary>
    Public Function ParametrosSeguridad_Inserta(ByVal pListaParam As List(Of TRegParamSeguridadDash)) As Boolean
        Try
            If Remove() Then
                For Each lsegSeg As TRegParamSeguridadDash In pListaParam
                    ' _Cols is reused for every entry, and Insert reads it at call time, so all
                    ' fields must be assigned before Insert.
                    _Cols.Longitud = lsegSeg.Longitud
                    _Cols.Exitos = lsegSeg.Exitos
                    _Cols.Fallidos = lsegSeg.Fallidos
                    _Cols.Historia = lsegSeg.Historia
                    _Cols.Vigencia = lsegSeg.Vigencia
                    _Cols.Max_Dia_Cambio_Pw = lsegSeg.Max_Dia_Cambio_Pw
                    _Cols.Bloquear_Cuenta_Intentos_Fallidos = lsegSeg.Bloquear_Cuenta_Intentos_Fallidos
                    _Cols.Cantidad_Intentos_Fallidos = lsegSeg.Cantidad_Intentos_Fallidos
                    _Cols.Tiempo_Bloqueo = lsegSeg.Tiempo_Bloqueo
                    _Cols.Heredar_Permisos_Usuarios_Rol = lsegSeg.Heredar_Permisos_Usuarios_Rol
                    ' Throwing stops the loop at this entry, so later entries are not attempted
                    ' and control jumps to the catch below.
                    If Not Insert() Then Throw New Exception(MSG_Error)

                Next

            Else
                Throw New Exception(MSG_Error)
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False

        End Try
    End Function

    Protected Overrides Sub Record_Load()

        ' Resets _Cols before copying so no value from a previous load or batch survives in the
        ' record.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            ' CType on a DBNull column throws InvalidCastException; because ListKey calls this
            ' inside its Try, a NULL in any of these columns makes ListKey return False with that
            ' message.
            _Cols.Longitud = CType(.Item("Longitud"), Integer)
            _Cols.Historia = CType(.Item("Historia"), Integer)
            _Cols.Vigencia = CType(.Item("Vigencia"), Integer)
            ' The two log flags are read from Bitacora_Exitos and Bitacora_Fallidos, the same
            ' columns Insert writes them to.
            _Cols.Exitos = CType(.Item("Bitacora_Exitos"), Boolean)
            _Cols.Fallidos = CType(.Item("Bitacora_Fallidos"), Boolean)
            _Cols.Max_Dia_Cambio_Pw = CType(.Item("Max_Dia_Cambio_Pw"), Integer)
            _Cols.Bloquear_Cuenta_Intentos_Fallidos = CType(.Item("Bloquear_Cuenta_Intentos_Fallidos"), Boolean)
            _Cols.Cantidad_Intentos_Fallidos = CType(.Item("Cantidad_Intentos_Fallidos"), Integer)
            _Cols.Tiempo_Bloqueo = CType(.Item("Tiempo_Bloqueo"), Integer)
            _Cols.Heredar_Permisos_Usuarios_Rol = CType(.Item("Heredar_Permisos_Usuarios_Rol"), Boolean)
        End With
    End Sub

    ''' <summary>
    ''' Returns the column maximum plus one. MAX without grouping yields one row even on an empty
    ''' table, with a DBNull value, which gives 1. For example, a maximum of 41 gives 42. A query
    ''' that fails to open also gives 1, without logging. This runs outside any Try, so an exception
    ''' from the query reaches the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        With Sql
            .Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"), "Maximo"))
            .From(New WELVAVEX.AccesoDatos.TFrom("Sucursal", "A", True))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return CLng(.Data.Rows(0).Item("Maximo") + 1)
                End If

            Else
                Return 1
            End If
        End With
    End Function


End Class
''' <summary>
''' Writes schedule rows to Seg_Horario using the same clear-then-insert bulk pattern as the
''' parameter class.
''' </summary>
Public Class TDashSegHorario
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As New WELVAVEX.AccesoTablas.TRegSegHorarioDash
    Private _Usuario As WELVAVEX.AccesoTablas.TRegSegUsuario

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegSegHorarioDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegHorarioDash)
            _Cols = value
        End Set
    End Property
    Public Property Usuario() As WELVAVEX.AccesoTablas.TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegUsuario)
            _Usuario = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)

            With Sql
                .Table = "Seg_Horario"
                .Into("Horario_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
                ' Horario_Id is written as supplied in _Cols; Insert does not call
                ' GetNext_Identity, so the caller's list supplies the ids.
                .Into("Horario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Horario_Id))
                .Into("Horario_Fecha_Inicio", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Inicio))
                .Into("Horario_Fecha_Final", New WELVAVEX.AccesoDatos.TValue(_Cols.Fecha_Final))
                ' Each row gets its own update stamp from the clock at the moment of its Insert.
                .Into("Horario_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                If Not .Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            With Sql
                If Not .Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            With Sql
                ' No filter is set on the delete; SegHorario_Inserta runs this before inserting
                ' its list.
                .Table = "Seg_Horario"

                If Not .Execute() Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean

        Return True

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True

    End Function
    ''' <summary>
    ''' Remove runs before any insert, and a failed Remove or Insert throws into the catch, so False
    ''' means the table may hold only part of the list. Each entry's id, name and both dates are
    ''' copied into the shared _Cols before its Insert.
    ''' </summary>
    Public Function SegHorario_Inserta(ByVal pListaSegHorario As List(Of WELVAVEX.AccesoTablas.TRegSegHorarioDash)) As Boolean
        Try
            If Remove() Then
                For Each lsegSeg As WELVAVEX.AccesoTablas.TRegSegHorarioDash In pListaSegHorario
                    _Cols.Horario_Id = lsegSeg.Horario_Id
                    _Cols.Nombre = lsegSeg.Nombre
                    _Cols.Fecha_Inicio = lsegSeg.Fecha_Inicio
                    _Cols.Fecha_Final = lsegSeg.Fecha_Final
                    If Not Insert() Then Throw New Exception(MSG_Error)

                Next

            Else
                Throw New Exception(MSG_Error)
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False

        End Try
    End Function

    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

    End Sub

    ''' <summary>
    ''' Next id is the highest Horario_Id plus one, so gaps are not reused: ids 1, 2 and 5 give 6.
    ''' An empty table or a failed query gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        With Sql
            .Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Horario_Id"), "Maximo"))
            .From(New WELVAVEX.AccesoDatos.TFrom("Seg_Horario", "A", True))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return CLng(.Data.Rows(0).Item("Maximo") + 1)
                End If

            Else
                Return 1
            End If
        End With
    End Function

End Class
''' <summary>
''' Writes user-to-schedule link rows to Seg_Horario_x_Usuario, one row per user and schedule pair,
''' using the same clear-then-insert bulk pattern.
''' </summary>
Public Class TDashSegHorarioXUsuario
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As New WELVAVEX.AccesoTablas.TRegSegHorarioXUsuarioDash
    Private _Usuario As WELVAVEX.AccesoTablas.TRegSegUsuario

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegSegHorarioXUsuarioDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegHorarioXUsuarioDash)
            _Cols = value
        End Set
    End Property
    Public Property Usuario() As WELVAVEX.AccesoTablas.TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegSegUsuario)
            _Usuario = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)

            With Sql
                .Table = "Seg_Horario_x_Usuario"
                ' Only the two ids and the update stamp are written; no check is made here that
                ' either id exists in its own table.
                .Into("Usuario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Usuario_Id))
                .Into("Horario_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Horario_Id))

                .Into("HxU_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))

                If Not .Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Return False
                End If

            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)

            With Sql
                If Not .Execute Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Dim Sql As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)

            With Sql
                ' No filter is set on the delete; HorarioXUsuario_Inserta runs this before
                ' inserting its pairs.
                .Table = "Seg_Horario_x_Usuario"

                If Not .Execute() Then
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean

        Return True

    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Return True

    End Function
    ''' <summary>
    ''' Each list item becomes one link row. Entries are written in list order, and a pair that
    ''' appears twice is passed to Insert twice. A failure stops the loop, leaving any rows already
    ''' written.
    ''' </summary>
    Public Function HorarioXUsuario_Inserta(ByVal pListHorarioUsuario As List(Of WELVAVEX.AccesoTablas.TRegSegHorarioXUsuarioDash)) As Boolean
        Try
            If Remove() Then
                For Each lsegSeg As WELVAVEX.AccesoTablas.TRegSegHorarioXUsuarioDash In pListHorarioUsuario
                    _Cols.Usuario_Id = lsegSeg.Usuario_Id
                    _Cols.Horario_Id = lsegSeg.Horario_Id

                    If Not Insert() Then Throw New Exception(MSG_Error)

                Next

            Else
                Throw New Exception(MSG_Error)
            End If

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False

        End Try
    End Function

    Protected Overrides Sub Record_Load()

        _Cols.Initialize()


    End Sub

    ''' <summary>
    ''' Follows the same maximum-plus-one rule as the other classes: an empty result or a failed
    ''' query gives 1, and a maximum of 9 gives 10.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Sql As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

        With Sql
            .Selected(New WELVAVEX.AccesoDatos.TMax(New WELVAVEX.AccesoDatos.TField("A", "Nivel1_id"), "Maximo"))
            .From(New WELVAVEX.AccesoDatos.TFrom("Seg_Horario_x_Usuario", "A", True))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return CLng(.Data.Rows(0).Item("Maximo") + 1)
                End If

            Else
                Return 1
            End If
        End With
    End Function

End Class
