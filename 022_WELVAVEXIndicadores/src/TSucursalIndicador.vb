' Keeps rows of the Sucursal_Indicador table in step with the TRegSucursalIndicador record exposed
' as Col, building insert, update, delete and select statements on the base class's transaction
' connection. Insert, Modify, Remove and ListKey read their values and key from Col, so callers
' fill Col (at least its Id) before calling them. ListKey loads one row into _Data and copies it
' into Col through Record_Load, List loads a summary table into _Data and resets Col, and Lista
' returns records directly without touching _Data. Each failure is logged with Save_Msg and copied
' into _MsgError, and the caller gets False or Nothing instead of an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TSucursalIndicador
    Inherits TManagerTable

    ''' <summary>
    ''' Shared record that serves as the input of every write and of ListKey, and as the output of
    ''' ListKey through Record_Load.
    ''' </summary>
    Private _Cols As New TRegSucursalIndicador

    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing the record here changes what the next Insert, Modify, Remove or ListKey reads and
    ''' writes.
    ''' </summary>
    Public Property Col As TRegSucursalIndicador
        Get
            Return _Cols
        End Get
        Set(value As TRegSucursalIndicador)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes every column from Col except Indicador_Id, which the database generates. The
    ''' generated Id is then read back into Col.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim insertarSQL As New TInsert(_Transaccion.Conexion)

            ' GetNext_Identity returns 1, so Id holds 1 only until the identity query below
            ' replaces it. The value is never written to the table.
            _Cols.Id = CInt(GetNext_Identity())

            insertarSQL.Table = "Sucursal_Indicador"
            insertarSQL.Into("Indicador_Nombre", New TValue(_Cols.Nombre))
            insertarSQL.Into("Indicador_TipoValor", New TValue(_Cols.TipoValor))
            insertarSQL.Into("Indicador_Valor", New TValue(_Cols.Valor))
            insertarSQL.Into("Indicador_Notificacion_SMS", New TValue(_Cols.Notificacion_SMS))
            insertarSQL.Into("Indicador_Notificacion_EMail", New TValue(_Cols.Notificacion_EMail))
            insertarSQL.Into("Indicador_Notificacion_WhatSap", New TValue(_Cols.Notificacion_WhatSap))
            insertarSQL.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' Passed as a TField rather than a TValue, so the database evaluates Getdate() and
            ' stamps the row with the server's time.
            insertarSQL.Into("Indicador_Fec_Actualizacion", New TField("Getdate()"))

            If insertarSQL.Execute Then
                Dim Query As New TQuery(_Transaccion.Conexion)
                ' The query runs on the same connection as the insert, so @@identity returns the
                ' Id generated by the insert just executed.
                Query.Selected(New TField("@@identity"))
                If Query.Open Then
                    ' If this query does not open, Id keeps the value 1 from GetNext_Identity, and
                    ' Insert still returns True because the insert itself succeeded.
                    _Cols.Id = CType(Query.Data.Rows(0)(0), Integer)
                End If
                Return True
            End If

            Call Save_Msg(Me, insertarSQL.MSG_Error, "Insert")
            _MsgError = insertarSQL.MSG_Error
            Return False

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row whose Indicador_Id equals Col.Id. Col should
    ''' therefore be fully loaded, for example by ListKey, or the unset fields replace the stored
    ''' ones.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim modifySQL As New TUpdate(_Transaccion.Conexion)

            modifySQL.Table = "Sucursal_Indicador"
            modifySQL.SetValue("Indicador_Nombre", New TValue(_Cols.Nombre))
            modifySQL.SetValue("Indicador_TipoValor", New TValue(_Cols.TipoValor))
            modifySQL.SetValue("Indicador_Valor", New TValue(_Cols.Valor))
            modifySQL.SetValue("Indicador_Notificacion_SMS", New TValue(_Cols.Notificacion_SMS))
            modifySQL.SetValue("Indicador_Notificacion_EMail", New TValue(_Cols.Notificacion_EMail))
            modifySQL.SetValue("Indicador_Notificacion_WhatSap", New TValue(_Cols.Notificacion_WhatSap))
            modifySQL.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            modifySQL.SetValue("Indicador_Fec_Actualizacion", New TField("Getdate()"))

            ' This filter limits the update to one row. Without it, every row in the table would
            ' receive Col's values.
            modifySQL.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If modifySQL.Execute Then
                Return True
            End If

            Call Save_Msg(Me, modifySQL.MSG_Error, "Modify")
            _MsgError = modifySQL.MSG_Error
            Return False

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row whose Indicador_Id equals Col.Id. Col's other fields are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try
            Dim removeSQL As New TDelete(_Transaccion.Conexion)

            removeSQL.Table = "Sucursal_Indicador"

            removeSQL.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            removeSQL.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If removeSQL.Execute Then
                Return True
            End If

            Call Save_Msg(Me, removeSQL.MSG_Error, "Remove")
            _MsgError = removeSQL.MSG_Error
            Return False

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row for Col.Id. If a row is found, _Eof becomes False and Col holds its values. If
    ''' none is found, _Eof becomes True, Col is reset and the result is False. If the query fails,
    ''' _Eof is left unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Indicador_Id"))
            Query.Selected(New TField("A", "Indicador_Nombre"))
            Query.Selected(New TField("A", "Indicador_TipoValor"))
            Query.Selected(New TField("A", "Indicador_Valor"))
            Query.Selected(New TField("A", "Indicador_Notificacion_SMS"))
            Query.Selected(New TField("A", "Indicador_Notificacion_EMail"))
            Query.Selected(New TField("A", "Indicador_Notificacion_WhatSap"))
            Query.Selected(New TField("A", "Usuario_Id"))

            Query.From(New TFrom("Sucursal_Indicador", "A", True))

            Query.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads only _Data.Tables(0), so Clear runs before the new result
                    ' is added to make it the first table.
                    Clear()
                    _Data.Tables.Add(Query.Data)

                    ' Any cast failure inside Record_Load is caught by this method's handler, and
                    ' ListKey then returns False.
                    Record_Load()

                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If

            Call Save_Msg(Me, Query.MSG_Error, "ListKey")
            _MsgError = Query.MSG_Error
            Return False

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads only Id, Nombre and Tipo into _Data for browsing. A TipoFiltro other than Nombre or
    ''' Codigo applies no filter and lists every row.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Indicador_Id", "Id"))
            Query.Selected(New TField("A", "Indicador_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Indicador_TipoValor", "Tipo"))

            Query.From(New TFrom("Sucursal_Indicador", "A", True))

            If Param.TipoFiltro = TParam.Nombre Then
                ' Parecido matches names that contain Param.Nombre anywhere (Like '%...%').
                Query.Where(New TField("Indicador_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                ' A code search returns at most the one row with exactly this Id.
                Query.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Query.OrdenBy("A", "Indicador_Nombre", TipoOrden.Ascendente)

            If Query.Open Then

                ' Zero rows still returns True, with _Eof set to True. For example, a name filter
                ' that matches nothing gives _Eof = True and an empty table, so callers must check
                ' Eof rather than the return value.
                _Eof = (Query.RowCount <= 0)

                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' Col is reset, so after List there is no current record until ListKey is called.
                _Cols.Initialize()
                Return True
            End If

            Call Save_Msg(Me, Query.MSG_Error, "List")
            _MsgError = Query.MSG_Error
            Return False

        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Uses the same filters and ordering as List but returns typed records built from more
    ''' columns. _Data and _Eof are left untouched. Zero rows and query errors both give Nothing,
    ''' never an empty list.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegSucursalIndicador)

        Dim listado = New List(Of TRegSucursalIndicador)

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Indicador_Id", "Id"))
            Query.Selected(New TField("A", "Indicador_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Indicador_TipoValor", "Tipo"))
            Query.Selected(New TField("A", "Indicador_Valor", "Valor"))
            Query.Selected(New TField("A", "Indicador_Notificacion_SMS", "Notificacion_SMS"))
            Query.Selected(New TField("A", "Indicador_Notificacion_EMail", "Notificacion_EMail"))
            Query.Selected(New TField("A", "Indicador_Notificacion_WhatSap", "Notificacion_WhatSap"))
            ' The records receive Menu_Id, while Usuario_Id is not selected and is not assigned in
            ' the projection.
            Query.Selected(New TField("A", "Menu_Id", "Menu_Id"))

            Query.From(New TFrom("Sucursal_Indicador", "A", True))

            If Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("Indicador_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Codigo Then
                Query.Where(New TField("Indicador_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            Query.OrdenBy("A", "Indicador_Nombre", TipoOrden.Ascendente)

            If Query.Open Then

                If Query.RowCount > 0 Then

                    ' Each column is converted with CInt, CStr, CDbl or CBool. A DBNull in any row
                    ' makes the conversion throw, and the catch block then turns the whole result
                    ' into Nothing.
                    listado = (From Fila In Query.Data.Rows
                               Select New TRegSucursalIndicador() With {
                                   .Id = CInt(Fila("Id")),
                                   .Nombre = CStr(Fila("Nombre")),
                                   .TipoValor = CStr(Fila("Tipo")),
                                   .MensajeError = "",
                                   .Valor = CDbl(Fila("Valor")),
                                   .Notificacion_SMS = CBool(Fila("Notificacion_SMS")),
                                   .Notificacion_EMail = CBool(Fila("Notificacion_EMail")),
                                   .Notificacion_WhatSap = CBool(Fila("Notificacion_WhatSap")),
                                   .Menu_Id = CInt(Fila("Menu_Id"))}).ToList()

                    Return listado

                End If

                ' Throwing here sends the empty case through the same catch path, so _MsgError
                ' becomes "No hay Datos" and Nothing is returned.
                Throw New Exception("No hay Datos")

            Else
                Throw New Exception(Query.MSG_Error)
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into Col using the unaliased column names that
    ''' ListKey selects. It does not fit the aliased table built by List.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Id = CType(.Item("Indicador_Id"), Integer)
            ' Only Nombre tolerates DBNull, which becomes "". A null in any other column makes
            ' CType throw.
            _Cols.Nombre = CStr(IIf(Not IsDBNull(.Item("Indicador_Nombre")), .Item("Indicador_Nombre"), ""))
            _Cols.TipoValor = CType(.Item("Indicador_TipoValor"), String)
            _Cols.Valor = CType(.Item("Indicador_Valor"), Double)
            _Cols.Notificacion_SMS = CType(.Item("Indicador_Notificacion_SMS"), Boolean)
            _Cols.Notificacion_EMail = CType(.Item("Indicador_Notificacion_EMail"), Boolean)
            _Cols.Notificacion_WhatSap = CType(.Item("Indicador_Notificacion_WhatSap"), Boolean)
            _Cols.Usuario_Id = CType(.Item("Usuario_Id"), Integer)
            _Cols.MensajeError = ""
        End With

    End Sub

    ''' <summary>
    ''' Always returns 1. The real key comes from the database identity that Insert reads back.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
