' Replaces the contents of the DSB_TicketPromedio dashboard table, which stores per-branch,
' per-period sales totals with average-ticket figures and the branch's type, zone and three name
' levels. TicketPromedio_Insert calls Remove, then copies each incoming record field by field into
' the shared _Cols buffer and calls Insert. Insert maps that buffer onto the table's columns
' through a TInsert on the base class's _Transaccion connection. Modify, ListKey and List return
' True without touching the database, and Record_Load and GetNext_Identity load and number
' nothing, so the class only writes. Failures go to Save_Msg and _MsgError and come back as False.
Imports System
Imports System.Collections.Generic
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Public Class TDashTicketPromedio
    Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "Declaraciones"
    ''' <summary>
    ''' Row buffer read by Insert. TicketPromedio_Insert overwrites every field Insert maps before
    ''' each call, so no value carries over from the previous entry.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard
#End Region


    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


#Region "Propiedades"
    Public Property Col() As WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard)
            _Cols = Value
        End Set
    End Property
#End Region


#Region "Metodos"
    Public Overrides Function Insert() As Boolean
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "DSB_TicketPromedio"
            Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' Buffer names differ from column names from here on. Periodo and the four amounts go
            ' to Venta_ columns, while the day counts, amount, average and client count go to
            ' TicketPromedio_ columns.
            Sql.Into("Venta_Periodo", New TValue(_Cols.Periodo))
            Sql.Into("Suc_Nombre", New TValue(_Cols.Suc_Nombre))
            Sql.Into("Suc_Direccion", New TValue(_Cols.Suc_Direccion))
            Sql.Into("Tipo_Sucursal_Id", New TValue(_Cols.Tipo_Sucursal_Id))
            Sql.Into("Tipo_Sucursal_Nombre", New TValue(_Cols.Tipo_Sucursal_Nombre))
            Sql.Into("Zona_Id", New TValue(_Cols.Zona_Id))
            Sql.Into("Zona_Nombre", New TValue(_Cols.Zona_Nombre))
            Sql.Into("Nivel1_Nombre", New TValue(_Cols.Nivel1_Nombre))
            Sql.Into("Nivel2_Nombre", New TValue(_Cols.Nivel2_Nombre))
            Sql.Into("Nivel3_Nombre", New TValue(_Cols.Nivel3_Nombre))
            Sql.Into("Venta_Exento", New TValue(_Cols.Exento))
            Sql.Into("Venta_Descuento", New TValue(_Cols.Descuento))
            Sql.Into("Venta_Gravado", New TValue(_Cols.Gravado))
            Sql.Into("Venta_Impuesto", New TValue(_Cols.Impuesto))
            Sql.Into("TicketPromedio_Dias_Habiles", New TValue(_Cols.Dias_Habiles))
            Sql.Into("TicketPromedio_Dias_Transacurridos", New TValue(_Cols.Dias_Transacurridos))
            Sql.Into("TicketPromedio_Monto", New TValue(_Cols.Monto))
            Sql.Into("TicketPromedio_TicketProm", New TValue(_Cols.TicketProm))
            Sql.Into("TicketPromedio_CantidadClientes", New TValue(_Cols.CantidadClientes))
            ' The generation time is given as a TField expression instead of a TValue, so it comes
            ' from the database's Getdate() rather than the application's clock used by the other
            ' dashboard classes.
            Sql.Into("TicketPromedio_Fecha_Generacion", New TField("Getdate()"))

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If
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

            ' Only the table is set; no Where condition on company, branch or period is added
            ' before Execute.
            Sql.Table = "DSB_TicketPromedio"

            If Sql.Execute Then
                Return True
            Else
                Call Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If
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
#End Region


#Region "Operaciones"
    ''' <summary>
    ''' An empty list still runs Remove and returns True. The first failing Insert throws, which
    ''' skips the remaining entries and ends in the Catch with False; this method does not undo the
    ''' delete or the earlier inserts.
    ''' </summary>
    Function TicketPromedio_Insert(ByVal pListaTicketPromedio As Generic.List(Of TRegTicketPromedioDashboard)) As Boolean
        Try
            If Remove() Then
                For Each fila As TRegTicketPromedioDashboard In pListaTicketPromedio
                    _Cols.Emp_Id = fila.Emp_Id
                    _Cols.Suc_Id = fila.Suc_Id
                    _Cols.Periodo = fila.Periodo
                    _Cols.Suc_Nombre = fila.Suc_Nombre
                    _Cols.Suc_Direccion = fila.Suc_Direccion
                    _Cols.Tipo_Sucursal_Id = fila.Tipo_Sucursal_Id
                    _Cols.Tipo_Sucursal_Nombre = fila.Tipo_Sucursal_Nombre
                    _Cols.Zona_Id = fila.Zona_Id
                    _Cols.Zona_Nombre = fila.Zona_Nombre
                    _Cols.Nivel1_Nombre = fila.Nivel1_Nombre
                    _Cols.Nivel2_Nombre = fila.Nivel2_Nombre
                    _Cols.Nivel3_Nombre = fila.Nivel3_Nombre
                    _Cols.Exento = fila.Exento
                    _Cols.Descuento = fila.Descuento
                    _Cols.Gravado = fila.Gravado
                    _Cols.Impuesto = fila.Impuesto
                    _Cols.Dias_Habiles = fila.Dias_Habiles
                    _Cols.Dias_Transacurridos = fila.Dias_Transacurridos
                    _Cols.Monto = fila.Monto
                    _Cols.TicketProm = fila.TicketProm
                    _Cols.CantidadClientes = fila.CantidadClientes
                    ' Fields are copied instead of storing fila itself, so _Cols stays the same
                    ' object that Col exposes to callers.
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

#End Region


#Region " Carga Datos "
    Protected Overrides Sub Record_Load()

    End Sub

    ''' <summary>
    ''' Returns a fixed 0 without querying the table.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Return 0

    End Function
#End Region

End Class
