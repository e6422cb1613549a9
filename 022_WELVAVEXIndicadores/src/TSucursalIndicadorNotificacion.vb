' Reads and writes rows of the Sucursal_Indicador_Notificacion table on top of TManagerTable,
' keeping one current record in Col. Insert, Modify, Remove, RemoveAll and ListKey take their
' values and keys from Col, so callers fill Col before calling them; ListKey copies the one
' matched row back into Col through Record_Load. List fills the inherited _Data set and clears
' Col, while Lista and ListaTipo return typed record lists. All statements run on
' _Transaccion.Conexion, and the public methods catch exceptions, log them through Save_Msg, store
' the text in _MsgError and return False or Nothing.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TSucursalIndicadorNotificacion
    Inherits TManagerTable

    ''' <summary>
    ''' The current record, shared by every method: Id and Indicador_Id form the key used by Modify,
    ''' Remove and ListKey, and the Col setter replaces the whole object.
    ''' </summary>
    Private _Cols As New TRegSucursalIndicadorNotificacion

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Property Col() As TRegSucursalIndicadorNotificacion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSucursalIndicadorNotificacion)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim oInsert As New TInsert(_Transaccion.Conexion)

            ' Id first gets the MAX+1 value, but Notificacion_Id is not one of the inserted
            ' columns. After a successful insert that value is replaced by the @@identity read
            ' below, and it stays only if that read fails.
            _Cols.Id = GetNext_Identity()

            oInsert.Table = "Sucursal_Indicador_Notificacion"
            oInsert.Into("Indicador_Id", New TValue(_Cols.Indicador_Id))
            oInsert.Into("Notificacion_Tipo", New TValue(_Cols.Tipo))
            oInsert.Into("Notificacion_Valor", New TValue(_Cols.Valor))
            oInsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The update timestamp comes from the application clock (Now), not from the database
            ' server.
            oInsert.Into("Notificacion_Fec_Actualizacion", New TValue(Now))

            If oInsert.Execute Then
                Dim oQuery As New TQuery(_Transaccion.Conexion)
                ' Reads back the identity value the database last generated on this connection,
                ' which is the Notificacion_Id of the row just inserted.
                oQuery.Selected(New TField("@@identity"))

                If oQuery.Open Then
                    _Cols.Id = oQuery.Data.Rows(0)(0)
                End If

                ' Returns True once the insert succeeds, even when the identity query fails to
                ' open.
                Return True

            Else
                Save_Msg(Me, oInsert.MSG_Error, "Insert")
                _MsgError = oInsert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Sucursal_Indicador_Notificacion"

            oUpdate.SetValue("Notificacion_Tipo", New TValue(_Cols.Tipo))
            oUpdate.SetValue("Notificacion_Valor", New TValue(_Cols.Valor))
            oUpdate.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            oUpdate.SetValue("Notificacion_Fec_Actualizacion", New TValue(Now))

            ' Both Id and Indicador_Id must match, so Modify never moves a notification to another
            ' indicator; Indicador_Id is not among the updated columns.
            oUpdate.Where(New TField("Notificacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            oUpdate.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Indicador_Id))

            If oUpdate.Execute Then
                Return True

            Else
                Save_Msg(Me, oUpdate.MSG_Error, "Modify")
                _MsgError = oUpdate.MSG_Error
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
            Dim oDelete As New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Sucursal_Indicador_Notificacion"

            ' Uses the same two-part key as Modify, so at most the one notification of this
            ' indicator with this Id is deleted.
            oDelete.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Indicador_Id))
            oDelete.Where(New TField("Notificacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If oDelete.Execute Then
                Return True

            Else
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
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
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            ' Selects the raw column names without aliases because Record_Load reads the row by
            ' those names.
            oQuery.Selected(New TField("Notificacion_Id"))
            oQuery.Selected(New TField("Indicador_Id"))
            oQuery.Selected(New TField("Notificacion_Tipo"))
            oQuery.Selected(New TField("Notificacion_Valor"))
            oQuery.Selected(New TField("Usuario_Id"))

            oQuery.From(New TFrom("Sucursal_Indicador_Notificacion", "A", True))
            oQuery.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Indicador_Id))
            oQuery.Where(New TField("Notificacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If oQuery.Open() Then
                ' A query that succeeds with no rows also returns False. It is told apart from a
                ' query error only by the "No hay datos" message, Eof being True and Col being
                ' reset.
                If oQuery.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0), so Clear() runs before the new result
                    ' table is added, and Record_Load runs only after RowCount is known to be
                    ' above zero.
                    Clear()
                    _Data.Tables.Add(oQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                _MsgError = oQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every notification whose Indicador_Id equals Param.Id, with the columns aliased as Id,
    ''' Tipo and Valor. An empty result still returns True, and callers check Eof for that case.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("A", "Notificacion_Id", "Id"))
            oQuery.Selected(New TField("A", "Notificacion_Tipo", "Tipo"))
            oQuery.Selected(New TField("A", "Notificacion_Valor", "Valor"))
            oQuery.From(New TFrom("Sucursal_Indicador_Notificacion", "A", True))

            oQuery.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If oQuery.Open() Then
                _Eof = IIf(oQuery.RowCount > 0, False, True)
                Clear()
                _Data.Tables.Add(oQuery.Data)
                _MsgError = ""
                ' Col is reset after listing, so there is no current record until ListKey or the
                ' Col setter provides one.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, oQuery.MSG_Error, "List")
                _MsgError = oQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list when the indicator has no notifications, and Nothing when the query
    ''' fails to open or throws, so callers must handle both. Usuario_Id is not selected, so the
    ''' returned records keep their default for it.
    ''' </summary>
    Public Function Lista(pIndicadorId As Integer) As List(Of TRegSucursalIndicadorNotificacion)
        Dim mResult As New List(Of TRegSucursalIndicadorNotificacion)

        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("A", "Notificacion_Id", "Id"))
            oQuery.Selected(New TField("A", "Indicador_Id", "Indicador"))
            oQuery.Selected(New TField("A", "Notificacion_Tipo", "Tipo"))
            oQuery.Selected(New TField("A", "Notificacion_Valor", "Valor"))
            oQuery.From(New TFrom("Sucursal_Indicador_Notificacion", "A", True))

            oQuery.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(pIndicadorId))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    ' Each row becomes one record by alias; for example, a row with Id 4,
                    ' Indicador 12, Tipo and Valor gives a record with Id 4 and Indicador_Id 12.
                    mResult = (From A In oQuery.Data.Rows
                               Select New TRegSucursalIndicadorNotificacion With {.Id = A("Id"),
                                                                                  .Tipo = A("Tipo"),
                                                                                  .Valor = A("Valor"),
                                                                                  .MensajeError = "",
                                                                                  .Indicador_Id = A("Indicador")}).ToList
                End If
            Else
                mResult = Nothing
            End If

            Return mResult

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same shape and return rules as Lista, but it filters on Notificacion_Tipo, so the result can
    ''' cover notifications of any indicator.
    ''' </summary>
    Public Function ListaTipo(pTipo As String) As List(Of TRegSucursalIndicadorNotificacion)
        Dim mResult As New List(Of TRegSucursalIndicadorNotificacion)

        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            oQuery.Selected(New TField("A", "Notificacion_Id", "Id"))
            oQuery.Selected(New TField("A", "Indicador_Id", "Indicador"))
            oQuery.Selected(New TField("A", "Notificacion_Tipo", "Tipo"))
            oQuery.Selected(New TField("A", "Notificacion_Valor", "Valor"))
            oQuery.From(New TFrom("Sucursal_Indicador_Notificacion", "A", True))

            oQuery.Where(New TField("Notificacion_Tipo"), OperadoresFiltros.Igual, New TValue(pTipo))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    mResult = (From A In oQuery.Data.Rows
                               Select New TRegSucursalIndicadorNotificacion With {.Id = A("Id"),
                                                                                  .Tipo = A("Tipo"),
                                                                                  .Valor = A("Valor"),
                                                                                  .MensajeError = "",
                                                                                  .Indicador_Id = A("Indicador")}).ToList
                End If
            Else
                mResult = Nothing
            End If

            Return mResult

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies only the first row of the first table into Col, so callers run it only after
    ''' confirming at least one row. It reads the unaliased column names that ListKey selects.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim drRecord As DataRow

        _Cols.Initialize()

        drRecord = _Data.Tables(0).Rows(0)

        _Cols.Id = drRecord.Item("Notificacion_Id")
        _Cols.Indicador_Id = drRecord.Item("Indicador_Id")
        _Cols.Tipo = drRecord.Item("Notificacion_Tipo")
        _Cols.Valor = drRecord.Item("Notificacion_Valor")
        _Cols.Usuario_Id = drRecord.Item("Usuario_Id")

        drRecord = Nothing
    End Sub

    ''' <summary>
    ''' Returns the highest Notificacion_Id plus one. For example, a maximum of 7 gives 8, while an
    ''' empty table gives NULL for MAX and so returns 1. A query that fails to open also returns 1.
    ''' There is no Try here, so errors reach the caller's handler.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim oQuery As New TQuery(_Transaccion.Conexion)
        oQuery.Selected(New TMax(New TField("A", "Notificacion_Id"), "Maximo"))
        oQuery.From(New TFrom("Sucursal_Indicador_Notificacion", "A", True))

        If oQuery.Open Then
            If IsDBNull(oQuery.Data.Rows(0)("Maximo")) Then
                GetNext_Identity = 1
            Else
                GetNext_Identity = oQuery.Data.Rows(0)("Maximo") + 1
            End If
        Else
            GetNext_Identity = 1
        End If
    End Function

    ''' <summary>
    ''' Deletes every notification of Col.Indicador_Id, whatever Col.Id holds. Only Indicador_Id
    ''' needs to be set beforehand.
    ''' </summary>
    Public Function RemoveAll() As Boolean
        Try
            Dim oDelete As New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Sucursal_Indicador_Notificacion"

            oDelete.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Indicador_Id))

            If oDelete.Execute Then
                Return True

            Else
                ' Failures are logged under the "Remove" label, the same as Remove, so log entries
                ' from the two methods look alike.
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
