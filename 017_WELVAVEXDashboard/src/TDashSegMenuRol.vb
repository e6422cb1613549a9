' Rebuilds the menu-to-role assignments in Seg_Menu_x_Rol, using the connection of _Transaccion.
' MenuXRol_Inserta runs Remove once, then loads each pair of menu and role ids into the shared
' _Cols record and calls Insert, which writes exactly those three ids plus a timestamp. Failures
' are logged with Save_Msg and kept in _MsgError, and every public operation reports them as
' False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TDashSegMenuRol
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Buffer holding the one assignment that Insert writes. MenuXRol_Inserta replaces its three
    ''' ids on every iteration.
    ''' </summary>
    Private _Cols As New TRegSegMenuXRolDash
    Property Col() As TRegSegMenuXRolDash
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSegMenuXRolDash)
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
    ''' Writes Modulo_Id, Menu_Id and Rol_Id from _Cols. MxR_Fec_Actualizacion is stamped with the
    ''' current time. The builder's error text is logged under "Insert" and stored in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim pInsert As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            pInsert.Table = "Seg_Menu_x_Rol"
            pInsert.Into("Modulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Modulo_Id))
            pInsert.Into("Menu_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Menu_Id))
            pInsert.Into("Rol_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Rol_Id))
            pInsert.Into("MxR_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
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
            ' The delete carries the table name and nothing else.
            pDelete.Table = "Seg_Menu_x_Rol"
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
    ''' The order matters: Remove must succeed before any insert runs, otherwise the method throws
    ''' at once and nothing is inserted. Within the loop, the first failing pair stops processing.
    ''' An empty list still returns True after Remove.
    ''' </summary>
    Public Function MenuXRol_Inserta(ByVal pLista As List(Of TRegSegMenuXRolDash)) As Boolean
        Try
            If Remove() Then
                For Each reg In pLista
                    _Cols.Modulo_Id = reg.Modulo_Id
                    _Cols.Menu_Id = reg.Menu_Id
                    _Cols.Rol_Id = reg.Rol_Id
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
    ''' Returns the maximum Suc_Id found in Sucursal plus one. For example, a maximum of 12 yields
    ''' 13. A NULL maximum or a failed query yields 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Suc_Id"), "Maximo"))
        SQL.From(New TFrom("Sucursal", "A", True))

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
