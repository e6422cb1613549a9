' Stores per-issuer electronic invoicing settings and the province catalogue through the data
' access layer's query builder classes. TParametro_FE holds fifteen settings in Col: Save replaces
' the issuer's rows in Parametro inside one transaction, and Load reads them back by position.
' Because Load reads by position, the Id order Save uses must match the row order Load expects.
' TProvincia_FE inserts, updates, deletes and queries Provincia rows keyed by IdProvincia, caching
' result sets in Data and the current record in Col. Public methods of both classes catch errors,
' return False or Nothing, and leave the text in MSG_Error.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TParametro_FE
    ''' <summary>
    ''' In-memory copy of the settings that Load fills and Save writes; callers edit it through Col
    ''' between the two calls.
    ''' </summary>
    Private _Cols As TRegParametroFE
    ''' <summary>
    ''' Each pg_ constant is the text written to the Descripcion column of its parameter row; Load
    ''' selects only Id and Valor, so this text is never read back.
    ''' </summary>
    Private Const pg_Fecha_Resolucion = "seccion de autorizacion, fecha de resolucion"
    Private Const pg_TextoFactura = "texto por imprimir en facturas"


    Private Const pg_RutaValidarXML = "Esquemas para validar el XML"
    Private Const pg_RutaCertificados = "Ubicación de certificados"
    Private Const pg_UrlAPIHacienda = "URL API Conexion con HACIENDA"
    Private Const pg_UrlTokenHacienda = "URL Token HACIENDA"
    Private Const pg_ClienteId = "CLIENTE_ID para obtener TOKEN HACIENDA"
    Private Const pg_CantidadDiasEnvioFE = "CANTIDAD MAXIMA DE DÍAS PERMITIDO PARA ENVIO DE FE SEGUN DGT-R-48-2016"
    Private Const pg_UsaFE = "Usar Factura Electronica. 1= Si, 0= No"
    Private Const pg_HorasMaximasRespuestaHacienda = "Horas maximas que tiene hacienda para responder"
    Private Const pg_Email1NotificacionProblema = "Correos a quienes se les va a notificar problemas con Factura Electrónica"
    Private Const pg_Email2NotificacionProblema = "Correos a quienes se les va a notificar problemas con Factura Electrónica"
    Private Const pg_EmailNotificacionRechazo = "Correos a quienes se les va a notificar Rechazos de Factura Electrónica"

    Private Const pg_IdRelacionMachoteCorreos = "ID Relacionado a R_MACHOTE_CORREOS"
    Private Const pg_IntentosMaximosEnvioHacienda = "Maximo de Intentos para enviar a Hacienda"


    Protected _Conexion As Acceso_Generico
    Protected _MsgError As String
    Private _TransaccionLDCOM As TTransaction

    ''' <summary>
    ''' Commands and the transaction in Save both use pConexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, ByVal pConexionLDCOM As Acceso_Generico)
        _Conexion = pConexion
        _TransaccionLDCOM = New TTransaction(pConexion)
        _Cols = New TRegParametroFE
        _MsgError = ""
    End Sub

    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property

    Public Property Col As TRegParametroFE
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegParametroFE)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Selects Id and Valor of every Parametro row for the issuer, ordered by Id, then hands the
    ''' table to the private Load overload, which maps rows to fields by position.
    ''' </summary>
    Public Function Load(ByVal pEmisor As Integer) As Boolean
        Try
            Dim loSql As New TQuery(_Conexion)
            loSql.Selected(New TField("A", "Id"))
            loSql.Selected(New TField("A", "Valor"))
            loSql.From(New TFrom("Parametro", "A", True))
            loSql.Where(New TField("A", "IdEmisor"), OperadoresFiltros.Igual, New TValue(pEmisor))
            loSql.OrdenBy(New TField("A", "Id"))
            If loSql.Open() Then
                ' Returns True even when the issuer has no rows, and then Col is reset to a
                ' new, empty record.
                Load(loSql.Data)
                Return True
            Else
                Save_Msg(Me, loSql.MSG_Error, "Load")
                _MsgError = loSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every parameter row of the issuer and inserts the fifteen values from Col, all
    ''' inside the transaction, so a failed insert also rolls back the delete. Values in Col are
    ''' written as they are; nothing is validated here.
    ''' </summary>
    Public Function Save(ByVal pEmisor As Integer) As Boolean
        Try
            _TransaccionLDCOM.BeginTransaction()

            Dim lDelete As New TDelete(_Conexion)
            lDelete.Table = "Parametro"
            lDelete.Where(New TField("IdEmisor"), OperadoresFiltros.Igual, New TValue(pEmisor))
            If Not lDelete.Execute Then
                Throw New Exception(lDelete.MSG_Error)
            End If

            Dim loSql As New TInsert(_Conexion)
            ' The Ids rise from 2 to 27 in the same order Load assigns fields from rows 0 to 14;
            ' for example, Id 21 is the ninth Id, so it is read back from row 8 into UsaFE. A new
            ' parameter needs an Id whose sorted position matches the row index Load reads it
            ' from.
            Save(loSql, 2, _Cols.FechaResolucion, pg_Fecha_Resolucion, pEmisor)
            Save(loSql, 3, _Cols.TextoFactura, pg_TextoFactura, pEmisor)
            Save(loSql, 9, _Cols.RutaValidarXML, pg_RutaValidarXML, pEmisor)
            Save(loSql, 10, _Cols.RutaCertificados, pg_RutaCertificados, pEmisor)
            Save(loSql, 11, _Cols.UrlAPIHacienda, pg_UrlAPIHacienda, pEmisor)
            Save(loSql, 12, _Cols.UrlTokenHacienda, pg_UrlTokenHacienda, pEmisor)
            Save(loSql, 13, _Cols.ClienteId, pg_ClienteId, pEmisor)
            Save(loSql, 16, _Cols.CantidadDiasEnvioFE, pg_CantidadDiasEnvioFE, pEmisor)
            Save(loSql, 21, _Cols.UsaFE, pg_UsaFE, pEmisor)
            Save(loSql, 22, _Cols.HorasMaximasRespuestaHacienda, pg_HorasMaximasRespuestaHacienda, pEmisor)
            Save(loSql, 23, _Cols.Email1NotificacionProblema, pg_Email1NotificacionProblema, pEmisor)
            Save(loSql, 24, _Cols.Email2NotificacionProblema, pg_Email2NotificacionProblema, pEmisor)
            Save(loSql, 25, _Cols.EmailNotificacionRechazo, pg_EmailNotificacionRechazo, pEmisor)
            Save(loSql, 26, _Cols.IdRelacionMachoteCorreos, pg_IdRelacionMachoteCorreos, pEmisor)
            Save(loSql, 27, _Cols.IntentosMaximosEnvioHacienda, pg_IntentosMaximosEnvioHacienda, pEmisor)

            ' Commit is reached only when the delete and all fifteen inserts succeeded; the first
            ' failing step throws and skips the remaining inserts.
            _TransaccionLDCOM.Commit()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _TransaccionLDCOM.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reuses the single TInsert from Save, clearing it first so columns from the previous
    ''' parameter do not carry over. Fec_Actualizacion is a GETDATE() field expression, so the
    ''' database server's clock sets it. On failure the exception text starts with the parameter's
    ''' description, so MSG_Error names the setting that failed.
    ''' </summary>
    Private Sub Save(ByVal pInsert As TInsert, ByVal pId As Integer, ByVal pValor As String, ByVal pDescripcion As String, ByVal pEmisor As Integer)
        pInsert.Clear()
        pInsert.Table = "Parametro"
        pInsert.Into("Id", New TValue(pId))
        pInsert.Into("Valor", New TValue(pValor))
        pInsert.Into("Descripcion", New TValue(pDescripcion))
        pInsert.Into("IdEmisor", New TValue(pEmisor))
        pInsert.Into("Fec_Actualizacion", New TField("GETDATE()"))
        If Not pInsert.Execute Then
            Throw New Exception(pDescripcion & " " & pInsert.MSG_Error)
        End If
    End Sub

    Private Sub Load(ByVal pData As DataTable)
        ' With 1 to 14 rows an exception is raised before any field is changed; Load(pEmisor)
        ' catches this and returns False. With no rows Col is reset.
        If pData.Rows.Count > 0 AndAlso pData.Rows.Count < 15 Then
            Throw New Exception("Faltan parámetros del emisor.")
        ElseIf pData.Rows.Count = 0 Then
            _Cols = New TRegParametroFE
        End If
        ' Rows are matched to fields by index, not by Id, relying on the Id ordering of the query;
        ' with more than 15 rows only the first 15 are read.
        If pData.Rows.Count > 0 Then
            _Cols.FechaResolucion = pData.Rows(0)("Valor") 'seccion de autorizacion, fecha de resolucion
            _Cols.TextoFactura = pData.Rows(1)("Valor") 'texto por imprimir en facturas

            _Cols.RutaValidarXML = pData.Rows(2)("Valor")
            _Cols.RutaCertificados = pData.Rows(3)("Valor")
            _Cols.UrlAPIHacienda = pData.Rows(4)("Valor")
            _Cols.UrlTokenHacienda = pData.Rows(5)("Valor")
            _Cols.ClienteId = pData.Rows(6)("Valor")
            _Cols.CantidadDiasEnvioFE = pData.Rows(7)("Valor")
            _Cols.UsaFE = pData.Rows(8)("Valor")
            _Cols.HorasMaximasRespuestaHacienda = pData.Rows(9)("Valor")
            _Cols.Email1NotificacionProblema = pData.Rows(10)("Valor")
            _Cols.Email2NotificacionProblema = pData.Rows(11)("Valor")
            _Cols.EmailNotificacionRechazo = pData.Rows(12)("Valor")

            _Cols.IdRelacionMachoteCorreos = pData.Rows(13)("Valor")
            _Cols.IntentosMaximosEnvioHacienda = pData.Rows(14)("Valor")

        End If
    End Sub
End Class

Public Class TProvincia_FE
    Private _Cols As TRegProvincia
    ''' <summary>
    ''' Holds the last result set from List or ListKey in Tables(0); Record_Load copies its first
    ''' row into _Cols.
    ''' </summary>
    Protected _Data As DataSet
    Protected _Conexion As Acceso_Generico
    Protected _MsgError As String
    Public Sub New(ByVal pConexion As Acceso_Generico)
        _Data = New DataSet
        _Conexion = pConexion
        _Cols = New TRegProvincia
        _MsgError = ""
    End Sub

    Public Property Data As DataSet
        Get
            Return _Data
        End Get
        Set(ByVal value As DataSet)
            _Data = value
        End Set
    End Property
    Public ReadOnly Property MSG_Error As String
        Get
            Return _MsgError
        End Get
    End Property
    Public Property Col As TRegProvincia
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegProvincia)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Checks for a duplicate IdProvincia before inserting the id and Descripcion from Col; a
    ''' duplicate or any failure returns False with the reason in MSG_Error.
    ''' </summary>
    Public Function Insert() As Boolean
        Try
            Dim loSql As New TInsert(_Conexion)
            loSql.Table = "Provincia"
            With loSql
                ' ExisteId throws when its own query fails, so the insert is not attempted.
                If ExisteId() Then
                    Throw New Exception("El identificador de la provincia ya existe.")
                End If
                .Into("IdProvincia", New TValue(_Cols.IdProvincia.ToString))
                .Into("Descripcion", New TValue(_Cols.Descripcion))
                .Into("Fec_Actualizacion", New TField("GETDATE()"))
            End With
            If loSql.Execute() Then
                Return True
            Else
                Throw New Exception(loSql.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only Descripcion and the timestamp of the row whose IdProvincia equals
    ''' Col.IdProvincia; the id itself is used only as the filter and is not changed.
    ''' </summary>
    Public Function Modify() As Boolean
        Try
            Dim loSql As New TUpdate(_Conexion)
            loSql.Table = "Provincia"
            With loSql
                .SetValue("Descripcion", New TValue(_Cols.Descripcion))
                .SetValue("Fec_Actualizacion", New TField("GETDATE()"))
                .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
            End With
            If loSql.Execute() Then
                Return True
            Else
                Throw New Exception(loSql.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Col.IdProvincia, so only the id needs to be set in Col beforehand.
    ''' </summary>
    Public Function Remove() As Boolean
        Try
            Dim loSql As New TDelete(_Conexion)
            loSql.Table = "Provincia"
            With loSql
                .Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
            End With
            If loSql.Execute() Then
                Return True
            Else
                Throw New Exception(loSql.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches the province whose id is in Col and loads it back into Col. When none matches, Col
    ''' is re-initialized and MSG_Error is set to a no-data message while False is returned.
    ''' </summary>
    Public Function ListKey() As Boolean
        Try
            Dim loSql As New TQuery(_Conexion)
            ' The column is aliased IdProvincia, not Id as in List, because Record_Load reads the
            ' IdProvincia column by name.
            loSql.Selected(New TField("A", "IdProvincia", "IdProvincia"))
            loSql.Selected(New TField("A", "Descripcion", "Descripcion"))
            loSql.From(New TFrom("Provincia", "A", True))
            loSql.Where(New TField("IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))
            If loSql.Open() Then
                If loSql.RowCount > 0 Then
                    ' _Data is cleared first because Record_Load reads only Tables(0), so the
                    ' row just fetched ends up in Col.
                    _Data.Tables.Clear()
                    _Data.Tables.Add(loSql.Data)
                    Record_Load()
                    Return True
                Else
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, loSql.MSG_Error, "ListKey")
                _MsgError = loSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills Data with provinces chosen by the ParamFilter. A Nombre filter matches Descripcion
    ''' through Parecido, an Id filter matches IdProvincia exactly, and any other TipoFiltro returns
    ''' every row. Col is re-initialized, so a record loaded earlier is not kept.
    ''' </summary>
    Public Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim loSql As New TQuery(_Conexion)
            ' The id column is aliased Id here, so this table does not have the IdProvincia column
            ' that Record_Load expects.
            loSql.Selected(New TField("A", "IdProvincia", "Id"))
            loSql.Selected(New TField("A", "Descripcion", "Descripcion"))
            If Param.TipoFiltro = TParam.Nombre Then
                loSql.Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                loSql.Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            loSql.From(New TFrom("Provincia", "A", True))
            loSql.OrdenBy(New TField("A", "IdProvincia"))
            If loSql.Open() Then
                _Data.Tables.Clear()
                _Data.Tables.Add(loSql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, loSql.MSG_Error, "List")
                _MsgError = loSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same filtered query as List but returns TRegProvincia objects instead of filling
    ''' Data. On failure it returns Nothing, not an empty list, so callers must check for it.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegProvincia)
        Try
            Dim loSql As New TQuery(_Conexion)
            loSql.Selected(New TField("A", "IdProvincia", "Id"))
            loSql.Selected(New TField("A", "Descripcion", "Descripcion"))

            If Param.TipoFiltro = TParam.Nombre Then
                loSql.Where(New TField("A", "Descripcion"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Id Then
                loSql.Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If

            loSql.From(New TFrom("Provincia", "A", True))
            ' Ordering by the id converted to smallint sorts numerically, so 2 comes before 10
            ' rather than after it as in text ordering.
            loSql.OrdenBy(New TField("convert(smallint, IdProvincia)"))
            If loSql.Open() Then
                Dim loLista = (From d In loSql.Data.Rows
                      Select New TRegProvincia() With {.IdProvincia = d("Id"), .Descripcion = d("Descripcion")}).ToList()
                Return loLista

            Else
                Throw New Exception(loSql.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads row 0 of Tables(0) in _Data, so it must only run after a query that returned at least
    ''' one row; ListKey checks RowCount before calling it.
    ''' </summary>
    Protected Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.IdProvincia = .Item("IdProvincia")
            _Cols.Descripcion = .Item("Descripcion")

        End With
    End Sub

    ''' <summary>
    ''' Returns the highest IdProvincia converted to smallint plus one; for example, a maximum of 7
    ''' gives 8. An empty table makes MAX return DBNull, which gives 1, and a failed query also
    ''' gives 1.
    ''' </summary>
    Protected Function GetNext_Identity() As Long
        Dim loSql As New TQuery(_Conexion)
        loSql.Selected(New TMax(New TField("CONVERT(SMALLINT, A.IdProvincia)"), "Maximo"))
        loSql.From(New TFrom("Provincia", "A", True))
        If loSql.Open Then
            If IsDBNull(loSql.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return loSql.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Checks whether a province with Col.IdProvincia is already stored; the result is True when
    ''' the query returns at least one row.
    ''' </summary>
    Private Function ExisteId() As Boolean
        Try
            Dim loSql As New TQuery(_Conexion)
            loSql.Selected(New TField("A", "IdProvincia", "Id"))
            loSql.From(New TFrom("Provincia", "A", True))

            loSql.Where(New TField("A", "IdProvincia"), OperadoresFiltros.Igual, New TValue(_Cols.IdProvincia))

            If loSql.Open() Then
                Return loSql.RowCount > 0
            Else
                Throw New Exception(loSql.MSG_Error)
            End If

        Catch ex As Exception
            ' Errors are thrown to Insert, which logs them and returns False.
            _MsgError = ex.Message
            Throw
        End Try
    End Function

End Class
