' Reloads the DSB_Inventario dashboard table from a list of TRegInventarioDashboard records.
' Inventario_Insert runs Remove, then walks the list. For each record it copies fifteen fields
' into the single _Cols buffer and calls Insert, which turns that buffer into one row. Failures
' are logged with MENSAJES.Metodos.Save_Msg and stored in _MsgError. The bulk method rethrows them
' so its result becomes False. The remaining overrides return fixed values or do nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TDashInventario
    Inherits TManagerTable

#Region "miembros estaticos"
#End Region

#Region "miembros de instancia"
    ''' <summary>
    ''' Single row buffer that Insert reads. Inventario_Insert overwrites it for every record, so
    ''' after a non-empty run it holds the last record's values.
    ''' </summary>
    Private _Cols As TRegInventarioDashboard
#End Region

#Region "Propiedades"
    Public Property Col() As TRegInventarioDashboard
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegInventarioDashboard)
            _Cols = value

        End Set
    End Property

#End Region

#Region "Sobrecarga de propiedades"
#End Region

#Region "Metodos Publicos"
#Region "Metodos nuevos"

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegInventarioDashboard
    End Sub


    ''' <summary>
    ''' Writes fifteen buffer values and a generation stamp. Buffer names map to prefixed columns;
    ''' for example, Periodo goes to Inventario_Periodo and Cantidad to Inventario_Cantidad. On
    ''' failure it stores the builder's message in _MsgError and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim LSql As TInsert
            LSql = New TInsert(_Transaccion.Conexion)
            LSql.Table = "DSB_Inventario"
            LSql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            LSql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            LSql.Into("Inventario_Periodo", New TValue(_Cols.Periodo))
            LSql.Into("Inventario_Fecha", New TValue(_Cols.Fecha))
            LSql.Into("Suc_Nombre", New TValue(_Cols.Suc_Nombre))
            LSql.Into("Suc_Direccion", New TValue(_Cols.Suc_Direccion))
            LSql.Into("Tipo_Sucursal_Id", New TValue(_Cols.Tipo_Sucursal_Id))
            LSql.Into("Tipo_Sucursal_Nombre", New TValue(_Cols.Tipo_Sucursal_Nombre))
            LSql.Into("Zona_Id", New TValue(_Cols.Zona_Id))
            LSql.Into("Zona_Nombre", New TValue(_Cols.Zona_Nombre))
            LSql.Into("Nivel1_Nombre", New TValue(_Cols.Nivel1_Nombre))
            LSql.Into("Nivel2_Nombre", New TValue(_Cols.Nivel2_Nombre))
            LSql.Into("Nivel3_Nombre", New TValue(_Cols.Nivel3_Nombre))
            LSql.Into("Inventario_Monto", New TValue(_Cols.Monto))
            LSql.Into("Inventario_Cantidad", New TValue(_Cols.Cantidad))
            ' This is the only column given as a TField naming Getdate() rather than a TValue, so
            ' its value is not read from the buffer.
            LSql.Into("Inventario_Fecha_Generacion", New TField("Getdate()"))
            If LSql.Execute Then
                Return True
            End If
            MENSAJES.Metodos.Save_Msg(Me, LSql.MSG_Error, "Insert")
            _MsgError = LSql.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True with no statement built.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Deletes from DSB_Inventario with no condition added here. A failure is logged and kept in
    ''' _MsgError, as with Insert.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim LSql As TDelete
            LSql = New TDelete(_Transaccion.Conexion)
            LSql.Table = "DSB_Inventario"
            If LSql.Execute Then
                Return True
            End If
            MENSAJES.Metodos.Save_Msg(Me, LSql.MSG_Error, "Remove")
            _MsgError = LSql.MSG_Error
            Return False
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The delete runs before the loop and must succeed, or nothing is inserted and the delete's
    ''' message becomes the result. An empty list ends with only the delete done and returns True. A
    ''' Nothing list throws after the delete and returns False.
    ''' </summary>
    Public Function Inventario_Insert(ByVal pListaInventario As List(Of TRegInventarioDashboard)) As Boolean
        Try

            If Me.Remove Then

                For Each Reg As TRegInventarioDashboard In pListaInventario
                    _Cols.Emp_Id = Reg.Emp_Id
                    _Cols.Suc_Id = Reg.Suc_Id
                    _Cols.Periodo = Reg.Periodo
                    _Cols.Fecha = Reg.Fecha
                    _Cols.Suc_Nombre = Reg.Suc_Nombre
                    _Cols.Suc_Direccion = Reg.Suc_Direccion
                    _Cols.Tipo_Sucursal_Id = Reg.Tipo_Sucursal_Id
                    _Cols.Tipo_Sucursal_Nombre = Reg.Tipo_Sucursal_Nombre
                    _Cols.Zona_Id = Reg.Zona_Id
                    _Cols.Zona_Nombre = Reg.Zona_Nombre
                    _Cols.Nivel1_Nombre = Reg.Nivel1_Nombre
                    _Cols.Nivel2_Nombre = Reg.Nivel2_Nombre
                    _Cols.Nivel3_Nombre = Reg.Nivel3_Nombre
                    _Cols.Monto = Reg.Monto
                    _Cols.Cantidad = Reg.Cantidad

                    ' Stops at the first failed row, and rows already inserted by this loop are
                    ' not removed here. The failure message is saved by Insert and saved again in
                    ' the catch.
                    If Not Me.Insert Then

                        Throw New Exception(Me.MSG_Error)

                    End If
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()


    End Sub
    ''' <summary>
    ''' Always returns 0 without reading the database.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Return 0

    End Function
#End Region
#End Region
End Class
