' Maps rows of the Convenio_x_Articulo table to one record held in Col, whose fields drive every
' insert, update, delete and key lookup. Callers fill Col and then call Insert, Modify or Remove.
' ListKey and ListKey_Articulo load the first matching row back into Col through Record_Load. List
' leaves its rows in the inherited data set, and Lista returns its rows as a new list. Each query
' method catches its own exceptions, logs them with Save_Msg, stores the text in _MsgError and
' reports failure by returning False or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Public Class TConvenioXArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    Private _Cols As TRegConvenioXArticulo
    Public Property Col As TRegConvenioXArticulo
        Get
            Return _Cols
        End Get
        Set(Value As TRegConvenioXArticulo)
            _Cols = Value
        End Set
    End Property
    ''' <summary>
    ''' Hands the connection to the base class and creates an empty record, so Col can be used
    ''' straight after construction.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        Me._Cols = New TRegConvenioXArticulo
    End Sub
    ''' <summary>
    ''' Writes Col's three ids plus the current time. Col.Id is not written because the database
    ''' assigns the key, which is read back after the insert succeeds.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim QSava As New TInsert(_Transaccion.Conexion)
            With QSava
                .Table = "Convenio_x_Articulo"
                .Into("Convenio_Id", New TValue(_Cols.Convenio_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                ' Now is this process's local clock, so the stored timestamp follows the client
                ' machine rather than the database server.
                .Into("ArticuloCon_Fec_Actualizacion", New TValue(Now))
                If .Execute Then
                    Dim QIdenty As New TQuery(Me._Transaccion.Conexion)
                    ' Reads this session's last identity value back so Col.Id holds the new row's
                    ' number. If this read fails, Insert still returns True and Col.Id keeps its
                    ' previous value.
                    QIdenty.Selected(New TField("@@IDENTITY"))
                    If QIdenty.Open Then
                        Me._Cols.Id = CType(QIdenty.Data.Rows(0)(0), Integer)
                    End If
                    Insert = True
                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, .MSG_Error, "Insert")
                    Me._MsgError = .MSG_Error
                    Insert = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Insert = False
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the three ids and the timestamp of the row whose Convenio_x_Articulo_Id equals
    ''' Col.Id. Col.Id must already hold that row's key, for example from Insert or ListKey, or no
    ''' intended row is matched.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim QUpdate As New TUpdate(_Transaccion.Conexion)
            With QUpdate
                .Table = "Convenio_x_Articulo"
                .SetValue("Convenio_Id", New TValue(_Cols.Convenio_Id))
                .SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .SetValue("ArticuloCon_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Convenio_x_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

                If .Execute Then

                    Modify = True
                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, .MSG_Error, "Modify")
                    Me._MsgError = .MSG_Error
                    Modify = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Modify = False
        End Try
    End Function
    ''' <summary>
    ''' Both conditions are added, so a row is deleted only when Col.Id and Col.Convenio_Id both
    ''' match it. A Col with the right Id but another Convenio_Id matches no row.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Qdelete As New TDelete(_Transaccion.Conexion)
            With Qdelete
                .Table = "Convenio_x_Articulo"
                .Where(New TField("Convenio_x_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                .Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Convenio_Id))
                If .Execute Then
                    Remove = True
                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, .MSG_Error, "Remove")
                    Me._MsgError = .MSG_Error
                    Remove = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Remove = False
        End Try
    End Function
    ''' <summary>
    ''' Looks up one row by Col.Id and loads it into Col. When no row matches, Col is reset and the
    ''' method returns False, so the Id that was searched for is lost. When the query itself fails,
    ''' Col is left untouched.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim QList As New TQuery(Me._Transaccion.Conexion)
            With QList
                .Selected(New TField("A", "Convenio_x_Articulo_Id"))
                .Selected(New TField("A", "Convenio_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .From(New TFrom("Convenio_x_Articulo", "A", True))
                .Where(New TField("Convenio_x_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' The old tables are cleared before the result is added so that
                        ' Record_Load, which reads Tables(0), sees this query's rows.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        ListKey = True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        ListKey = False
                    End If
                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    ListKey = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function
    ''' <summary>
    ''' Param.TipoFiltro picks the filter. Nombre compares Articulo_Id against Param.Articulo with
    ''' Parecido, Id matches the key against Param.Id, and any other value adds no condition, so
    ''' every row is returned. Unlike ListKey, this method returns True even when there are zero
    ''' rows, and only _Eof tells the caller the result is empty.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim QList As New TQuery(Me._Transaccion.Conexion)
            With QList
                .Selected(New TField("A", "Convenio_x_Articulo_Id"))
                .Selected(New TField("A", "Convenio_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .From(New TFrom("Convenio_x_Articulo", "A", True))

                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Convenio_x_Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                .OrdenBy(New TField("A", "Articulo_Id"))
                If .Open Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Col is reset rather than loaded. The rows stay in _Data for the caller to
                    ' walk.
                    _Cols.Initialize()
                    List = True
                Else
                    WELVAVEX.MENSAJES.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    List = False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function
    ''' <summary>
    ''' Always restricted to the Convenio_Id given by Param.Id, converted to text. TipoFiltro then
    ''' adds an Articulo_Id condition built from Param.Nombre. The result is a new list, and _Data,
    ''' _Eof and Col are not touched. No matching rows gives an empty list, while a failure gives
    ''' Nothing, so callers must check for both.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegConvenioXArticulo)
        Try
            Dim QSava As New TQuery(Me._Transaccion.Conexion)
            Dim _lista As New List(Of TRegConvenioXArticulo)
            With QSava
                .Selected(New TField("A", "Convenio_x_Articulo_Id", "Id"))
                .Selected(New TField("A", "Convenio_Id", "Convenio_Id"))
                .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
                .From(New TFrom("Convenio_x_Articulo", "A", True))
                .Where(New TField("A", "Convenio_Id"), OperadoresFiltros.Igual, New TConjunto(CStr(Param.Id)))
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TValue(Param.Nombre))
                End If
                .OrdenBy(New TField("A", "Articulo_Id"))
                If .Open Then
                    ' The aliases given in Selected (Id, Convenio_Id, Articulo_Id) are the names
                    ' read from each row here. Renaming one side without the other breaks the
                    ' mapping.
                    _lista = (From A In .Data.Rows
                              Select New TRegConvenioXArticulo With {.Id = A("Id"), .Convenio_Id = A("Convenio_Id"), .Articulo_Id = A("Articulo_Id")}).ToList
                Else
                    Throw New Exception(.MSG_Error)
                End If
                Lista = _lista
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the row that links Col.Convenio_Id with Col.Articulo_Id and loads it into Col. A
    ''' failed query is thrown into this method's own Catch, so the error is logged under the
    ''' method's name.
    ''' </summary>
    Public Function ListKey_Articulo() As Boolean
        Try
            Dim QList As New TQuery(Me._Transaccion.Conexion)
            With QList
                .Selected(New TField("A", "Convenio_x_Articulo_Id"))
                .Selected(New TField("A", "Convenio_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .From(New TFrom("Convenio_x_Articulo", "A", True))
                .Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Convenio_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        ListKey_Articulo = True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        ListKey_Articulo = False
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "ListKey_Articulo")
            _MsgError = ex.Message
            ListKey_Articulo = False
        End Try

    End Function
    ''' <summary>
    ''' Returns 0. Insert obtains the new key from the identity read instead of calling this.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function
    ''' <summary>
    ''' Requires _Data.Tables(0) to hold at least one row and reads only the first row, even when
    ''' several rows matched. A DBNull Articulo_Id is replaced with an empty string, while the other
    ''' two columns are assigned directly.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Id = .Item("Convenio_x_Articulo_Id")
            Me._Cols.Convenio_Id = .Item("Convenio_Id")
            _Cols.Articulo_Id = IIf(Not IsDBNull(.Item("Articulo_Id")), .Item("Articulo_Id"), "")

        End With
    End Sub
End Class
