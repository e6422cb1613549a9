' Reads and writes rows of the Autorizador_Tarjeta_Respuesta table on the base manager's
' _Transaccion connection, using the record in Col as both input and output. Insert, Modify and
' Remove build a statement from that record, and the last two match the row on Emp_id,
' Autorizador_Id and Tarjeta_Respuesta_id. ListKey fetches one row by that key and copies it back
' into the record through Record_Load. List fills the base data set with a filtered result and
' resets the record. None of these five methods throws: on failure each returns False, logs
' through Save_Msg and leaves the text in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TAutorizadorTarjetaRespuesta
    Inherits TManagerTable

    ''' <summary>
    ''' Current record that every operation reads its values from, and that ListKey fills or List
    ''' and Record_Load reset; the Col setter replaces it outright.
    ''' </summary>
    Dim _Cols As New TRegAutorizadorTarjetaRespuesta

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

    End Sub

    Public Property Col As TRegAutorizadorTarjetaRespuesta
        Set(ByVal Value As TRegAutorizadorTarjetaRespuesta)
            _Cols = Value
        End Set
        Get
            Return _Cols
        End Get
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            Dim Insertar As New TInsert(_Transaccion.Conexion)
            Insertar.Table = "Autorizador_Tarjeta_Respuesta"
            Insertar.Into("Emp_id", New TValue(_Cols.Emp_id))
            Insertar.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
            Insertar.Into("Tarjeta_Respuesta_id", New TValue(_Cols.TarjetaRespuesta_id))
            Insertar.Into("Tarjeta_Respuesta_Nombre", New TValue(_Cols.Tarjeta_Respuesta_Nombre))
            ' The update time comes from the local clock at the moment of the call, not from the
            ' record.
            Insertar.Into("Tarjeta_Respuesta_Fec_Actualizacion", New TValue(Now))

            If Insertar.Execute Then
                Return True
            Else
                ' Logs under the operation's name and keeps the statement's error for the caller,
                ' then reports failure.
                Save_Msg(Me, Insertar.MSG_Error, "Insert")
                _MsgError = Insertar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are logged with ex.Source instead of the operation name, so both failure
            ' paths end in the same False result.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim Modificar As New TUpdate(_Transaccion.Conexion)
            Modificar.Table = "Autorizador_Tarjeta_Respuesta"
            ' Only the name and the timestamp change, and the three key columns below pick the
            ' row, so changing a key field in Col makes Modify target a different row.
            Modificar.SetValue("Tarjeta_Respuesta_Nombre", New TValue(_Cols.Tarjeta_Respuesta_Nombre))
            Modificar.SetValue("Tarjeta_Respuesta_Fec_Actualizacion", New TValue(Now))
            Modificar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Modificar.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            Modificar.Where(New TField("Tarjeta_Respuesta_id"), OperadoresFiltros.Igual, New TValue(_Cols.TarjetaRespuesta_id))

            If Modificar.Execute Then
                Return True
            Else
                Save_Msg(Me, Modificar.MSG_Error, "Modify")
                _MsgError = Modificar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim Borrar As New TDelete(_Transaccion.Conexion)
            Borrar.Table = "Autorizador_Tarjeta_Respuesta"
            ' All three key parts are needed to narrow the delete to one response; with
            ' Tarjeta_Respuesta_id left out, every response of that authorizer would match.
            Borrar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Borrar.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            Borrar.Where(New TField("Tarjeta_Respuesta_id"), OperadoresFiltros.Igual, New TValue(_Cols.TarjetaRespuesta_id))
            If Borrar.Execute Then
                Return True
            Else
                Save_Msg(Me, Borrar.MSG_Error, "Remove")
                _MsgError = Borrar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try

            Dim Consultar As New TQuery(_Transaccion.Conexion)
            Consultar.Selected(New TField("A", "Emp_id"))
            Consultar.Selected(New TField("A", "Autorizador_Id"))
            Consultar.Selected(New TField("A", "Tarjeta_Respuesta_id"))
            Consultar.Selected(New TField("A", "Tarjeta_Respuesta_Nombre"))
            Consultar.From(New TFrom("Autorizador_Tarjeta_Respuesta", "A", True))
            Consultar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            Consultar.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            Consultar.Where(New TField("Tarjeta_Respuesta_id"), OperadoresFiltros.Igual, New TValue(_Cols.TarjetaRespuesta_id))

            If Consultar.Open Then

                ' An empty result counts as failure here, unlike in List.
                If Consultar.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the query result is added right after
                    ' Clear().
                    Clear()
                    _Data.Tables.Add(Consultar.Data)
                    Record_Load()
                    Return True
                Else
                    ' The query ran, but no row matched: Eof is set, the record is reset so old
                    ' values don't linger, and False is returned with a fixed message.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, Consultar.MSG_Error, "ListKey")
                _MsgError = Consultar.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Consultar As New TQuery(_Transaccion.Conexion)
            Dim P As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

            ' These aliases (Id, Nombre) differ from the column names Record_Load reads, so List
            ' results are meant to be read from the data set directly; List never calls
            ' Record_Load.
            Consultar.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            Consultar.Selected(New TField("A", "Autorizador_Id", "Autorizador_Id"))
            Consultar.Selected(New TField("A", "Tarjeta_Respuesta_id", "Id"))
            Consultar.Selected(New TField("A", "Tarjeta_Respuesta_Nombre", "Nombre"))
            Consultar.From(New TFrom("Autorizador_Tarjeta_Respuesta", "A", True))
            ' The company filter always comes from Param.Empresa, not from the current record.
            Consultar.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            ' Fil_Nom_Cod matches names with the Parecido operator, Fil_Cod matches one Id
            ' exactly, and any other filter type returns every response of the company.
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Fil_Nom_Cod Then
                Consultar.Where(New TField("A", "Tarjeta_Respuesta_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Fil_Cod Then
                Consultar.Where(New TField("A", "Tarjeta_Respuesta_id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                'No hacemos filtro
            End If
            Consultar.OrdenBy(New TField("A", "Tarjeta_Respuesta_Nombre"))

            If Consultar.Open Then
                ' Zero rows still count as success; for example, a company with no responses gives
                ' True with _Eof = True, so callers must check Eof.
                If Consultar.RowCount <= 0 Then
                    _Eof = True
                Else
                    _Eof = False
                End If
                Clear()
                _Data.Tables.Add(Consultar.Data)
                _MsgError = ""
                ' List leaves the record empty because the rows stay in _Data rather than in Col.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Consultar.MSG_Error, "List")
                _MsgError = Consultar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only the first row is read, which with the full three-part key in ListKey is the one
        ' matched.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Autorizador_Id = .Item("Autorizador_Id")
            _Cols.TarjetaRespuesta_id = .Item("Tarjeta_Respuesta_id")
            ' Only the name is checked for DBNull, and it becomes an empty string; the key columns
            ' are assigned as they come.
            _Cols.Tarjeta_Respuesta_Nombre = IIf(Not IsDBNull(.Item("Tarjeta_Respuesta_Nombre")), .Item("Tarjeta_Respuesta_Nombre"), "")

        End With
    End Sub
    Protected Overrides Function GetNext_Identity() As Long
        ' Always returns 1; Insert takes Tarjeta_Respuesta_id from the record instead of
        ' generating one.
        Return 1
    End Function
End Class
