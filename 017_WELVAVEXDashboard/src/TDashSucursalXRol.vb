' Replaces the contents of Seg_Sucursal_x_Rol with a list of role, company and branch rows.
' SucursalXRol_Inserta calls Remove to empty the table, then puts each list item into _Cols and
' calls Insert, which reads only _Cols. Every step logs through Save_Msg and keeps its text in
' _MsgError, which the batch rethrows as MSG_Error.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

''' <summary>
''' Manages Seg_Sucursal_x_Rol rows for the dashboard, the same way TDashSucursalXUsuario manages
''' Seg_Sucursal_x_Usuario: the batch load clears the table and inserts every row of the list.
''' </summary>
Public Class TDashSucursalXRol
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The one row that Insert writes; Col and SucursalXRol_Inserta replace it, and Record_Load
    ''' resets it to an empty record.
    ''' </summary>
    Private _Cols As New TRegSegSucursalXRolDash

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegSegSucursalXRolDash
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegSegSucursalXRolDash)
            _Cols = Value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Seg_Sucursal_x_Rol"
            Sql.Into("Rol_Id", New TValue(_Cols.Rol_Id))
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' The stamp comes from the application's clock (Now) at the moment each row is
            ' written, not from the database.
            Sql.Into("SxR_Fec_Actualizacion", New TValue(Now))

            If Sql.Execute Then Return True
            Call Save_Msg(Me, Sql.MSG_Error, "Insert")
            _MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)

            ' No filter is added, so this deletes every row of the table for all roles and
            ' companies; the batch load relies on that.
            Sql.Table = "Seg_Sucursal_x_Rol"

            If Sql.Execute Then Return True
            Call Save_Msg(Me, Sql.MSG_Error, "Remove")
            _MsgError = Sql.MSG_Error
            Return False
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Clears the table, then inserts each list row. The first failing insert stops the loop.
    ''' </summary>
    Function SucursalXRol_Inserta(ByVal pLista As Generic.List(Of TRegSegSucursalXRolDash)) As Boolean
        Try
            ' With an empty list the table is left empty and the method still returns True.
            If Remove() Then
                For Each fila As TRegSegSucursalXRolDash In pLista
                    ' Insert reads only _Cols, so the row must be placed there first; after the
                    ' loop _Cols holds the last row of the list.
                    _Cols = fila
                    ' Insert has already logged its error; throwing stops at the failing row,
                    ' leaves the earlier rows inserted, and logs the same text again in the catch
                    ' below.
                    If Not Insert() Then Throw New Exception(Me.MSG_Error)
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        _Cols = New TRegSegSucursalXRolDash
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

End Class
