' Reads and writes rows of the Servicio_Externo_Llave_Consulta table, whose rows are matched on
' four columns: Emp_Id, Autorizador_Id, Servicio_Id and Servicio_Llave_Id. Insert, Modify and
' Remove build statements on the inherited transaction connection from the values held in Col.
' ListKey reads one row back into Col through Record_Load, while List and Lista fill the inherited
' data set with every key of a company, authorizer and service. Failures are not rethrown by these
' data methods: they log through MENSAJES.Metodos.Save_Msg, keep the message in _MsgError and
' return False. Actualizacion_DatosWinServices combines Modify and Insert into an
' update-or-insert.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TServicioExternoLlaveConsulta : Inherits TManagerTable

    ''' <summary>
    ''' Current record. Modify, Remove, ListKey and Lista read their filter values from here, so the
    ''' key fields must be set first. ListKey overwrites it with the loaded row.
    ''' </summary>
    Private _Cols As New TRegServicioExternoLlaveConsulta
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Record_Load writes into whatever object is assigned here, so a record passed in through the
    ''' setter has its fields overwritten by a successful ListKey.
    ''' </summary>
    Public Property Col As TRegServicioExternoLlaveConsulta
        Get
            Return _Cols
        End Get
        Set(value As TRegServicioExternoLlaveConsulta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Servicio_Fec_Actualizacion is stamped with the local clock (Now) and never taken from Col. A
    ''' failed Execute is turned into an exception so that the Catch block logs and records it like
    ''' any other error.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim lbResult As Boolean

        Try
            With New TInsert(_Transaccion.Conexion)
                .Table = "Servicio_Externo_Llave_Consulta"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
                .Into("Servicio_Llave_Id", New TValue(_Cols.Servicio_Llave_Id))
                .Into("Servicio_Llave_Nombre", New TValue(_Cols.Servicio_Llave_Nombre))
                .Into("Servicio_Fec_Actualizacion", New TValue(Now))

                If .Execute Then
                    lbResult = True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            lbResult = False
        End Try


        Return lbResult
    End Function

    ''' <summary>
    ''' Updates only the name and the timestamp, matching all four key columns. Zero affected rows
    ''' counts as failure. That lets Actualizacion_DatosWinServices fall back to Insert when the row
    ''' does not exist yet.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim lbResult As Boolean

        Try
            With New TUpdate(_Transaccion.Conexion)
                .Table = "Servicio_Externo_Llave_Consulta"
                .SetValue("Servicio_Llave_Nombre", New TValue(_Cols.Servicio_Llave_Nombre))
                .SetValue("Servicio_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
                .Where(New TField("Servicio_Llave_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Llave_Id))

                If .Execute Then

                    If .RowAfected > 0 Then
                        lbResult = True
                    Else
                        Throw New Exception("No actualizo datos")
                    End If

                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            lbResult = False
        End Try


        Return lbResult
    End Function

    ''' <summary>
    ''' Only the result of Execute is checked, so a key that matches no row still returns True,
    ''' unlike Modify.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim lbResult As Boolean

        Try
            With New TDelete(_Transaccion.Conexion)
                .Table = "Servicio_Externo_Llave_Consulta"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
                .Where(New TField("Servicio_Llave_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Llave_Id))

                If .Execute Then
                    lbResult = True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    lbResult = False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            lbResult = False
        End Try

        Return lbResult
    End Function

    ''' <summary>
    ''' Exact lookup on the full four-column key. On a hit the row is loaded into Col and the method
    ''' returns True. On a miss _Eof is set, Col is reset, _MsgError becomes "No hay datos" and the
    ''' method returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Dim pQuery As TQuery

        Try

            pQuery = New TQuery(_Transaccion.Conexion)
            With pQuery
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Servicio_Id"))
                .Selected(New TField("A", "Servicio_Llave_Id"))
                .Selected(New TField("A", "Servicio_Llave_Nombre"))
                .Selected(New TField("A", "Servicio_Fec_Actualizacion"))
                .From(New TFrom("Servicio_Externo_Llave_Consulta", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))
                .Where(New TField("Servicio_Llave_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Llave_Id))


                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Call Clear()
                        ' Record_Load reads only _Data.Tables(0).Rows(0), so the row it loads is
                        ' the first row of the first table in _Data after this Add.
                        _Data.Tables.Add(.Data)
                        Call Record_Load()
                        ListKey = True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        ListKey = False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try

    End Function

    ''' <summary>
    ''' Lists keys for the company, authorizer and service given in Param rather than in Col.
    ''' Columns are aliased Id and Nombre and rows are sorted by key id ascending. Unlike ListKey
    ''' and Lista, an empty result still returns True, with _Eof set and an empty table added.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Dim pQuery As TQuery

        Try

            pQuery = New TQuery(_Transaccion.Conexion)
            With pQuery
                .Selected(New TField("A", "Servicio_Llave_Id", "Id"))
                .Selected(New TField("A", "Servicio_Llave_Nombre", "Nombre"))
                .From(New TFrom("Servicio_Externo_Llave_Consulta", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(Param.Autorizador))
                .Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(Param.Servicio))
                .OrdenBy("A", "Servicio_Llave_Id", TipoOrden.Ascendente)

                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Call Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Col is reset rather than loaded, because the result holds only the Id and
                    ' Nombre columns and no full record.
                    _Cols.Initialize()
                    List = True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    List = False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try

    End Function

    ''' <summary>
    ''' Same filter as List but read from Col, with an extra Fecha column and no ordering. An empty
    ''' result returns False with "No hay datos". On success Record_Load is not called, so Col keeps
    ''' the filter values used here.
    ''' </summary>
    Public Function Lista() As Boolean

        Dim pQuery As TQuery

        Try

            pQuery = New TQuery(_Transaccion.Conexion)
            With pQuery
                .Selected(New TField("A", "Servicio_Llave_Id", "Id"))
                .Selected(New TField("A", "Servicio_Llave_Nombre", "Nombre"))
                .Selected(New TField("A", "Servicio_Fec_Actualizacion", "Fecha"))
                .From(New TFrom("Servicio_Externo_Llave_Consulta", "A", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
                .Where(New TField("Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Call Clear()
                        _Data.Tables.Add(.Data)
                        Lista = True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Lista = False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Lista")
                    _MsgError = .MSG_Error
                    Lista = False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = False
        End Try

    End Function

    ''' <summary>
    ''' Update-or-insert. Example: for key (1,2,3,4) with no such row, Modify affects 0 rows and
    ''' returns False, then Insert runs and the method returns True. Modify has still logged and set
    ''' _MsgError before the insert. Insert is also attempted when Modify fails for any other
    ''' reason, such as a failed Execute.
    ''' </summary>
    Public Function Actualizacion_DatosWinServices() As Boolean
        Try
            If Modify() Then
            ElseIf Insert() Then
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Each column is converted with CInt, CStr or CDate. A DBNull value, for example a null
    ''' Servicio_Llave_Nombre, makes the conversion throw. Called from ListKey, that exception is
    ''' caught there and ListKey returns False after _Eof has already been set to False.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Autorizador_Id = CInt(.Item("Autorizador_Id"))
            _Cols.Servicio_Id = CInt(.Item("Servicio_Id"))
            _Cols.Servicio_Llave_Id = CInt(.Item("Servicio_Llave_Id"))
            _Cols.Servicio_Llave_Nombre = CStr(.Item("Servicio_Llave_Nombre"))
            _Cols.Servicio_Fec_Actualizacion = CDate(.Item("Servicio_Fec_Actualizacion"))
        End With

    End Sub

    ''' <summary>
    ''' Always returns 1. Insert in this class does not call it, because all four key columns come
    ''' from Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
