' Replaces the dashboard menu entries in the Seg_Menu table, using the connection of _Transaccion
' inherited from TManagerTable. Menu_Inserta is the bulk path: it calls Remove once, then copies
' each list entry into the shared _Cols record and calls Insert, which turns _Cols into one
' TInsert. Insert reads nothing but _Cols and the clock, so a direct caller must fill Col first.
' Every public operation logs failures with Save_Msg, keeps the text in _MsgError and returns
' False instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TDashSegMenu
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Shared row buffer read by Insert. Menu_Inserta overwrites its fields for each entry, so
    ''' values set through Col before that call do not survive it.
    ''' </summary>
    Private _Cols As New TRegSegMenuDash
    Property Col() As TRegSegMenuDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegMenuDash)
            _Cols = value
        End Set
    End Property
    Private _Usuario As TRegSegUsuario
    Public Property Usuario() As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(ByVal value As TRegSegUsuario)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the ten _Cols fields onto Seg_Menu columns. The update timestamp always comes from Now
    ''' at call time, never from _Cols. A False result from Execute and a thrown exception both end
    ''' the same way: the message is logged and copied to _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim pInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            pInsert.Table = "Seg_Menu"
            pInsert.Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo_Id))
            pInsert.Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Menu_Id))
            pInsert.Into("Menu_Padre", New WELVAVEX.AccesoDatos.TValue(_Cols.Padre))
            pInsert.Into("Menu_Posicion", New WELVAVEX.AccesoDatos.TValue(_Cols.Posicion))
            pInsert.Into("Menu_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            pInsert.Into("Menu_Nombre_Corto", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre_Corto))
            pInsert.Into("Menu_Url", New WELVAVEX.AccesoDatos.TValue(_Cols.Url))
            pInsert.Into("Menu_Url_Busqueda", New WELVAVEX.AccesoDatos.TValue(_Cols.Url_Busqueda))
            pInsert.Into("Menu_Imagen", New WELVAVEX.AccesoDatos.TValue(_Cols.Imagen))
            pInsert.Into("Menu_Orden", New WELVAVEX.AccesoDatos.TValue(_Cols.Orden))
            pInsert.Into("Menu_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If pInsert.Execute Then
                Return True
            Else
                Save_Msg(Me, pInsert.MSG_Error, "Insert")
                _MsgError = pInsert.MSG_Error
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
            Dim pUpdate As New TUpdate(_Transaccion.Conexion)
            If pUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, pUpdate.MSG_Error, "Modify")
                _MsgError = pUpdate.MSG_Error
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
            Dim pDelete As New TDelete(_Transaccion.Conexion)
            ' Only the table name is given to the delete. No column condition is added here.
            pDelete.Table = "Seg_Menu"
            If pDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, pDelete.MSG_Error, "Remove")
                _MsgError = pDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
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
    ''' Returns True only when Remove and every row insert succeed. An empty list still runs Remove
    ''' and returns True. The first failed insert throws and stops the loop, so rows before it have
    ''' already been executed on the same connection.
    ''' </summary>
    Public Function Menu_Inserta(ByVal pListaNivel1 As List(Of TRegSegMenuDash)) As Boolean
        Try
            If Remove() Then
                For Each reg In pListaNivel1
                    _Cols.Modulo_Id = reg.Modulo_Id
                    _Cols.Menu_Id = reg.Menu_Id
                    _Cols.Padre = reg.Padre
                    _Cols.Posicion = reg.Posicion
                    _Cols.Nombre = reg.Nombre
                    _Cols.Nombre_Corto = reg.Nombre_Corto
                    _Cols.Url_Busqueda = reg.Url_Busqueda
                    _Cols.Url = reg.Url
                    _Cols.Imagen = reg.Imagen
                    _Cols.Orden = reg.Orden
                    If Not Insert() Then
                        ' Converting the failure into an exception sends control to the single
                        ' Catch below, which logs the message again under this method.
                        Throw New Exception(MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

    End Sub

    ''' <summary>
    ''' Takes the maximum of Nivel1_id over Nivel1 plus one, so a maximum of 7 gives 8. A NULL
    ''' maximum (no rows) gives 1, and so does a query that fails to open.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Nivel1_id"), "Maximo"))
        SQL.From(New TFrom("Nivel1", "A", True))

        If SQL.Open Then
            If IsDBNull(SQL.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return SQL.Data.Rows(0)("Maximo") + 1
            End If

        Else
            Return 1
        End If
    End Function
End Class
