' Records and reads the log entries of one repair in one workshop, each keyed by company,
' workshop, repair and an entry number that counts up within that repair. Every query takes its
' key values from the record exposed by Col and runs on the inherited transaction connection, so
' callers fill Col before calling Insert, ListKey or List. Insert takes its entry number from
' GetNext_Identity, ListKey loads one entry back into Col through Record_Load, and List fills the
' inherited data set with every entry of the repair. Failures are saved through Save_Msg, copied
' to _MsgError and reported as a False result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TTallerReparacionBitacora
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. Its key fields filter every query, and Record_Load overwrites it with the
    ''' row read by ListKey.
    ''' </summary>
    Private _Cols As New TRegTallerReparacionBitacora

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Setting this replaces the whole record object, so the keys set on the new object are the
    ''' ones the next call uses.
    ''' </summary>
    Public Property Col() As TRegTallerReparacionBitacora
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegTallerReparacionBitacora)
            _Cols = Value
        End Set
    End Property
  
    ''' <summary>
    ''' The Bitacora_Id written comes from GetNext_Identity, not from _Cols.Bitacora_Id, and the
    ''' update column takes the current time; True only when Execute succeeds.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            With New TInsert(_Transaccion.Conexion)
                .Table = "Taller_Reparacion_Bitacora"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Taller_Id", New TValue(_Cols.Taller_Id))
                .Into("Reparacion_Id", New TValue(_Cols.Reparacion_Id))
                ' The entry number is computed while the statement is built, so a failed max query
                ' throws and ends in the Catch below. For example, existing entries 1, 2 and 5 for
                ' the same repair give 6. The number written is not copied back into _Cols.
                .Into("Bitacora_Id", New TValue(GetNext_Identity()))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .Into("Usuario_Nombre", New TValue(_Cols.Usuario_Nombre))
                .Into("Bitacora_Fecha", New TValue(_Cols.Fecha))
                .Into("Bitacora_Evento", New TValue(_Cols.Evento))
                .Into("TRB_Fec_Actualizacion", New TValue(Now()))

                If Not .Execute Then
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With
            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Fetches one entry by all four key parts. False covers both an empty result and a failure;
    ''' only the empty case sets _Eof and resets _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Taller_Id"))
                .Selected(New TField("A", "Reparacion_Id"))
                .Selected(New TField("A", "Bitacora_Id"))

                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Usuario_Nombre"))
                .Selected(New TField("A", "Bitacora_Fecha"))
                .Selected(New TField("A", "Bitacora_Evento"))

                .From(New TFrom("Taller_Reparacion_Bitacora", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Taller_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Taller_Id))
                .Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Reparacion_Id))
                .Where(New TField("A", "Bitacora_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Bitacora_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clearing first makes the result Tables(0), which Record_Load reads.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Param is not used; the filter is always the three parent keys, so the result holds every
    ''' entry of one repair under the column names Usuario, Fecha and Evento.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            With New TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Usuario_Nombre", "Usuario"))
                .Selected(New TField("A", "Bitacora_Fecha", "Fecha"))
                .Selected(New TField("A", "Bitacora_Evento", "Evento"))

                .From(New TFrom("Taller_Reparacion_Bitacora", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Taller_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Taller_Id))
                .Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Reparacion_Id))

                If .Open Then
                    ' An empty result still returns True, with _Eof set to True.
                    _Eof = (.RowCount <= 0)

                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' _Cols is reset after the query, so the keys must be set again before the
                    ' next call.
                    _Cols.Initialize()

                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table into _Cols by the stored column names that ListKey
    ''' selects; List's renamed columns do not match these names.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim hReg As DataRow

        _Cols.Initialize()
        hReg = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = hReg.Item("Emp_Id")
        _Cols.Taller_Id = hReg.Item("Taller_Id")
        _Cols.Reparacion_Id = hReg.Item("Reparacion_Id")
        _Cols.Bitacora_Id = hReg.Item("Bitacora_Id")

        _Cols.Usuario_Id = hReg.Item("Usuario_Id")
        _Cols.Usuario_Nombre = hReg.Item("Usuario_Nombre")
        _Cols.Fecha = hReg.Item("Bitacora_Fecha")
        _Cols.Evento = hReg.Item("Bitacora_Evento")

        hReg = Nothing

    End Sub
   
    ''' <summary>
    ''' Numbering restarts for each company, workshop and repair. MAX over no rows gives NULL, so
    ''' the first entry gets 1. Nothing is caught here, so a failed query throws to the caller.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        With New TQuery(_Transaccion.Conexion)
            .Selected(New TMax(New TField("A", "Bitacora_Id"), "Maximo"))
            .From(New TFrom("Taller_Reparacion_Bitacora", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Taller_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Taller_Id))
            .Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Reparacion_Id))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    ' For example, a stored maximum of 4 returns 5.
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' If the query fails to open, its error is raised to the caller.
                Throw New Exception(.MSG_Error)
            End If

        End With

    End Function

End Class
