' Replaces the role hierarchy rows in Seg_Rol, each with an id, a name, a parent and a level.
' Rol_Inserta calls Remove once, then loads each list entry into the shared _Cols record and calls
' Insert, which emits one TInsert on the _Transaccion connection. Every public method catches its
' own exceptions, logs them with Save_Msg, stores the text in _MsgError and returns False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TDashSegRol
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Buffer for the role being written. Rol_Inserta overwrites its four fields per entry, and
    ''' Insert reads them.
    ''' </summary>
    Private _Cols As New TRegSegRolDash
    Property Col() As TRegSegRolDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegRolDash)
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
    ''' Writes the four role columns from _Cols and stamps Rol_Fec_Actualizacion with Now. A False
    ''' result from Execute is logged under "Insert" and copied to _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim pInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            pInsert.Table = "Seg_Rol"
            pInsert.Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Rol_Id))
            pInsert.Into("Rol_Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            pInsert.Into("Rol_Padre", New WELVAVEX.AccesoDatos.TValue(_Cols.Padre))
            pInsert.Into("Rol_Nivel", New WELVAVEX.AccesoDatos.TValue(_Cols.Nivel))
            pInsert.Into("Rol_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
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
            ' The delete is configured with the table name alone.
            pDelete.Table = "Seg_Rol"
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
    ''' Remove runs first. If it fails, the method throws before any insert. Otherwise the entries
    ''' are inserted in list order, and the first failure stops the loop, leaving earlier rows
    ''' already executed. An empty list yields True after the delete.
    ''' </summary>
    Public Function Rol_Inserta(ByVal pListaRol As List(Of TRegSegRolDash)) As Boolean
        Try
            If Remove() Then

                For Each reg In pListaRol
                    _Cols.Rol_Id = reg.Rol_Id
                    _Cols.Nombre = reg.Nombre
                    _Cols.Padre = reg.Padre
                    _Cols.Nivel = reg.Nivel
                    If Not Insert() Then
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
    ''' Next Rol_Id is the current maximum plus one, so a maximum of 4 gives 5. A NULL maximum, as
    ''' in an empty table, gives 1, and a query that does not open also gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Rol_Id"), "Maximo"))
        SQL.From(New TFrom("Seg_Rol", "A", True))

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
