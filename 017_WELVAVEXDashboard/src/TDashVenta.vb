' Writes a list of sales summary records into DSB_Venta, after first running a delete on that
' table. Venta_Insert drives the flow. It calls Remove, then copies each record into the shared
' _Cols buffer and calls Insert, which maps the buffer onto DSB_Venta columns. Both commands run
' on the connection of the inherited _Transaccion. Every failure is logged with Save_Msg, stored
' in _MsgError and returned as False instead of being thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES


Public Class TDashVenta
    Inherits TManagerTable
    ''' <summary>
    ''' Single reusable buffer: Insert reads it and Venta_Insert overwrites it for each record, so
    ''' after a batch it holds the last record written.
    ''' </summary>
    Private _Cols As New TRegVentasDashboard

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub
#Region "Propiedades"
    Public Property Col() As WELVAVEX.AccesoTablas.TRegVentasDashboard
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegVentasDashboard)
            Me._Cols = value
        End Set
    End Property
#End Region
#Region "Métodos de acceso a Datos"
    ''' <summary>
    ''' Builds one insert from whatever _Cols holds at the call. The period and the four amount
    ''' fields map to prefixed columns (Periodo to Venta_Periodo, Exento to Venta_Exento), so
    ''' renaming either side means editing this mapping.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim wComando As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            With wComando
                .Table = "DSB_Venta"
            End With
            wComando.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            wComando.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
            wComando.Into("Venta_Periodo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Periodo))
            wComando.Into("Suc_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Nombre))
            wComando.Into("Suc_Direccion", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Direccion))
            wComando.Into("Tipo_Sucursal_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Tipo_Sucursal_Id))
            wComando.Into("Tipo_Sucursal_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Tipo_Sucursal_Nombre))
            wComando.Into("Zona_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Zona_Id))
            wComando.Into("Zona_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Zona_Nombre))
            wComando.Into("Nivel1_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nivel1_Nombre))
            wComando.Into("Nivel2_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nivel2_Nombre))
            wComando.Into("Nivel3_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nivel3_Nombre))
            wComando.Into("Venta_Exento", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Exento))
            wComando.Into("Venta_Descuento", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Descuento))
            wComando.Into("Venta_Gravado", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Gravado))
            wComando.Into("Venta_Impuesto", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Impuesto))
            ' The generation stamp is the expression Getdate() wrapped in TField, not a value from
            ' _Cols, so no record field can set it.
            wComando.Into("Venta_Fecha_Generacion", New WELVAVEX.AccesoDatos.TField("Getdate()"))
            If wComando.Execute Then
                Return True
            Else
                Save_Msg(Me, wComando.MSG_Error, "Insert")
                Me._MsgError = wComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with ex.Source as the origin rather than the method name used
            ' in the branch above, then turned into False.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Only the table name is set and no condition is added, so the delete is not narrowed
            ' by anything held in _Cols.
            Dim wComando As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            With wComando
                .Table = "DSB_Venta"
            End With
            If wComando.Execute Then
                Return True
            Else
                Save_Msg(Me, wComando.MSG_Error, "Remove")
                Me._MsgError = wComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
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
    ''' Remove must succeed before any insert runs, and the first failed insert stops the loop. Rows
    ''' already inserted in this call have therefore been executed on the connection by the time
    ''' False comes back. An empty list runs only the delete and returns True.
    ''' </summary>
    Public Function Venta_Insert(pListaVenta As List(Of TRegVentasDashboard)) As Boolean
        Try
            If Remove() Then
                For Each wReg As TRegVentasDashboard In pListaVenta
                    ' Fields are copied into the existing _Cols rather than replacing it, so the
                    ' list items are never modified.
                    With Me._Cols
                        .Emp_Id = wReg.Emp_Id
                        .Suc_Id = wReg.Suc_Id
                        .Periodo = wReg.Periodo
                        .Suc_Nombre = wReg.Suc_Nombre
                        .Suc_Direccion = wReg.Suc_Direccion
                        .Tipo_Sucursal_Id = wReg.Tipo_Sucursal_Id
                        .Tipo_Sucursal_Nombre = wReg.Tipo_Sucursal_Nombre
                        .Zona_Id = wReg.Zona_Id
                        .Zona_Nombre = wReg.Zona_Nombre
                        .Nivel1_Nombre = wReg.Nivel1_Nombre
                        .Nivel2_Nombre = wReg.Nivel2_Nombre
                        .Nivel3_Nombre = wReg.Nivel3_Nombre
                        .Exento = wReg.Exento
                        .Descuento = wReg.Descuento
                        .Gravado = wReg.Gravado
                        .Impuesto = wReg.Impuesto
                    End With
                    If Not Insert() Then
                        ' A False from Insert is turned into an exception, so the catch below logs
                        ' its message a second time and returns False.
                        Throw New Exception(Me.MSG_Error)
                    End If
                Next
            Else
                ' The same path is taken when the delete fails, so no insert is attempted after a
                ' failed Remove.
                Throw New Exception(Me.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        'No Code
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function
#End Region
End Class
