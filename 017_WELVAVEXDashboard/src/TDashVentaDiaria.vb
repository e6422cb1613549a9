' Loads sales records carrying a date, an amount and a quantity into DSB_VentaDiaria, after first
' running a delete on that table. VentaDiaria_Insert calls Remove, then copies each record's
' fields into the shared _Cols buffer and calls Insert, which turns the buffer into one insert
' command. Everything runs on the inherited _Transaccion connection. Failures are logged through
' Save_Msg, kept in _MsgError and reported as False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TDashVentaDiaria
    Inherits TManagerTable
    ''' <summary>
    ''' Buffer shared between VentaDiaria_Insert, which fills it, and Insert, which reads it. It
    ''' keeps the last record of the most recent batch.
    ''' </summary>
    Private _Cols As New TRegVentaDiariaDashboard

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub
#Region "Propiedades"
    ''' <summary>
    ''' Returns the buffer itself, so an object obtained here changes whenever a batch is written.
    ''' </summary>
    Public Property Col() As TRegVentaDiariaDashboard
        Get
            Return Me._Cols
        End Get
        Set(ByVal value As TRegVentaDiariaDashboard)
            Me._Cols = value
        End Set
    End Property
#End Region
#Region "Métodos de acceso a Datos"
    ''' <summary>
    ''' Uses only _Cols, so the buffer must be filled beforehand. Besides the branch and zone
    ''' columns, it writes VentaDiaria_Fecha from Fecha and the Monto and Cantidad totals into
    ''' prefixed columns.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim wComando As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            With wComando
                .Table = "DSB_VentaDiaria"
            End With
            wComando.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
            wComando.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
            wComando.Into("VentaDiaria_Periodo", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Periodo))
            wComando.Into("VentaDiaria_Fecha", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Fecha))
            wComando.Into("Suc_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Nombre))
            wComando.Into("Suc_Direccion", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Direccion))
            wComando.Into("Tipo_Sucursal_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Tipo_Sucursal_Id))
            wComando.Into("Tipo_Sucursal_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Tipo_Sucursal_Nombre))
            wComando.Into("Zona_Id", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Zona_Id))
            wComando.Into("Zona_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Zona_Nombre))
            wComando.Into("Nivel1_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nivel1_Nombre))
            wComando.Into("Nivel2_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nivel2_Nombre))
            wComando.Into("Nivel3_Nombre", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Nivel3_Nombre))
            wComando.Into("VentaDiaria_Monto", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Monto))
            wComando.Into("VentaDiaria_Cantidad", New WELVAVEX.AccesoDatos.TValue(Me._Cols.Cantidad))
            ' Unlike the other columns, the generation time comes from the expression Getdate()
            ' passed as a TField, not from the record.
            wComando.Into("VentaDiaria_Fecha_Generacion", New WELVAVEX.AccesoDatos.TField("Getdate()"))
            If wComando.Execute Then
                Return True
            Else
                ' A failed execute keeps the command's error text both in the log, tagged Insert,
                ' and in _MsgError for the caller.
                Save_Msg(Me, wComando.MSG_Error, "Insert")
                Me._MsgError = wComando.MSG_Error
                Return False
            End If
        Catch ex As Exception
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
            ' The delete gets a table name and no condition, so it does not use the keys held in
            ' _Cols.
            Dim wComando As New WELVAVEX.AccesoDatos.TDelete(Me._Transaccion.Conexion)
            With wComando
                .Table = "DSB_VentaDiaria"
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
    ''' Remove runs first and must succeed. Each record is then inserted in list order, and the
    ''' first failure ends the batch with False, leaving the earlier inserts of this call already
    ''' executed. An empty list performs only the delete and returns True.
    ''' </summary>
    Public Function VentaDiaria_Insert(pListaVentaDiaria As List(Of TRegVentaDiariaDashboard)) As Boolean
        Try
            If Remove() Then
                For Each wReg As TRegVentaDiariaDashboard In pListaVentaDiaria
                    ' Copying field by field keeps _Cols as the same object and leaves the
                    ' caller's list untouched.
                    With Me._Cols
                        .Emp_Id = wReg.Emp_Id
                        .Suc_Id = wReg.Suc_Id
                        .Periodo = wReg.Periodo
                        .Fecha = wReg.Fecha
                        .Suc_Nombre = wReg.Suc_Nombre
                        .Suc_Direccion = wReg.Suc_Direccion
                        .Tipo_Sucursal_Id = wReg.Tipo_Sucursal_Id
                        .Tipo_Sucursal_Nombre = wReg.Tipo_Sucursal_Nombre
                        .Zona_Id = wReg.Zona_Id
                        .Zona_Nombre = wReg.Zona_Nombre
                        .Nivel1_Nombre = wReg.Nivel1_Nombre
                        .Nivel2_Nombre = wReg.Nivel2_Nombre
                        .Nivel3_Nombre = wReg.Nivel3_Nombre
                        .Monto = wReg.Monto
                        .Cantidad = wReg.Cantidad
                    End With
                    If Not Insert() Then
                        ' Throwing sends the message Insert stored to the catch below, where it is
                        ' saved a second time.
                        Throw New Exception(Me.MSG_Error)
                    End If
                Next
            Else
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
