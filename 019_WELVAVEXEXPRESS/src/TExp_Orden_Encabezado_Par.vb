' Updates rows of the Exp_Orden_Encabezado_Par table. Callers fill the record exposed through Col
' with key and value fields, then call one of the four update methods. Each method builds a
' TUpdate on the connection of the inherited _Transaccion, copies its columns from that record,
' filters by key columns and executes. On success it returns True. On a failed execute or an
' exception it logs the message through Save_Msg, stores it in _MsgError and returns False.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Partial Public Class TExp_Orden_Encabezado_Par
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' The record is created once and shared by every update method, so values set for one call
    ''' stay in place for the next unless the caller overwrites them or replaces the record through
    ''' Col.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegExp_Orden_Encabezado_Par

    ''' <summary>
    ''' The connection goes only to the base class; the methods below reach the database through the
    ''' inherited _Transaccion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegExp_Orden_Encabezado_Par
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegExp_Orden_Encabezado_Par)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the invoice, print and dispatch dates and the status of the one order matched by
    ''' Emp_Id, CC_Id and Orden_Id. All four columns are written as Col holds them, so any field the
    ''' caller left unset is written too.
    ''' </summary>
    Public Function Modicar() As Boolean
        Try

            Dim oUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            oUpdate.Table = "Exp_Orden_Encabezado_Par"

            oUpdate.SetValue("Orden_Fec_Factura", New WELVAVEX.AccesoDatos.TValue(_Cols.Fec_Factura))
            oUpdate.SetValue("Estatus_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Estatus_id))
            oUpdate.SetValue("Orden_Fec_Imprime", New WELVAVEX.AccesoDatos.TValue(_Cols.Fec_Imprime))
            oUpdate.SetValue("Orden_Fec_Despacho", New WELVAVEX.AccesoDatos.TValue(_Cols.Fec_Despacho))

            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("CC_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.CC_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))

            ' Only a False from Execute falls through to the logging below; a successful update
            ' returns without touching _MsgError.
            If oUpdate.Execute() Then
                Return True
            End If

            ' The failure path logs with the fixed label "Modify", while the exception path below
            ' uses ex.Source as the label.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oUpdate.MSG_Error, "Modify")
            Me._MsgError = oUpdate.MSG_Error

            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Marks an order finished by writing the completion date and the status from Col. The extra
    ''' filter on Estatus_id restricts this to orders whose current status is "R".
    ''' </summary>
    Public Function ModicarEstatusTracking() As Boolean
        Try

            Dim oUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            oUpdate.Table = "Exp_Orden_Encabezado_Par"

            ' The timestamp comes from the clock of the machine running this code, not from the
            ' database server.
            oUpdate.SetValue("Orden_fec_terminada", New WELVAVEX.AccesoDatos.TValue(DateTime.Now))
            oUpdate.SetValue("Estatus_id", New WELVAVEX.AccesoDatos.TValue(_Cols.Estatus_id))


            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("CC_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.CC_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Estatus_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue("R"))

            If oUpdate.Execute() Then
                Return True
            End If

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oUpdate.MSG_Error, "Modify")
            Me._MsgError = oUpdate.MSG_Error

            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores latitude and longitude. The rows are matched by Ubicacion_Id and Detalle_Id instead
    ''' of Orden_Id, so every row in the company and cost centre that shares those two values is
    ''' updated, as long as its status is in the listed set.
    ''' </summary>
    Public Function ModicarCoordenadas() As Boolean
        Try

            Dim oUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            oUpdate.Table = "Exp_Orden_Encabezado_Par"

            oUpdate.SetValue("Orden_Latitud", New WELVAVEX.AccesoDatos.TValue(_Cols.Latitud))
            oUpdate.SetValue("Orden_Longitud", New WELVAVEX.AccesoDatos.TValue(_Cols.Longitud))

            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("CC_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.CC_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Ubicacion_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Ubicacion_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Detalle_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Detalle_Id))
            ' TConjunto receives the status list as literal text. To change the set of statuses,
            ' edit this string and keep each code quoted and comma-separated.
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Estatus_id"), WELVAVEX.AccesoDatos.OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto("'C','D','E','F','V','I','O','M'"))

            If oUpdate.Execute() Then
                Return True
            End If

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oUpdate.MSG_Error, "Modify")
            Me._MsgError = oUpdate.MSG_Error

            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the total, the cash change and the rounding amount for one order, using the values
    ''' already set in Col; no arithmetic is done here, so the caller must supply consistent
    ''' figures.
    ''' </summary>
    Public Function ModicarTotal() As Boolean
        Try

            Dim oUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            oUpdate.Table = "Exp_Orden_Encabezado_Par"

            oUpdate.SetValue("Orden_Total", New WELVAVEX.AccesoDatos.TValue(_Cols.Total))
            oUpdate.SetValue("Orden_Cambio_Efectivo", New WELVAVEX.AccesoDatos.TValue(_Cols.Cambio_Efectivo))
            oUpdate.SetValue("Orden_Redondeo", New WELVAVEX.AccesoDatos.TValue(_Cols.Redondeo))


            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("CC_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.CC_Id))
            oUpdate.Where(New WELVAVEX.AccesoDatos.TField("Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Orden_Id))

            If oUpdate.Execute() Then
                Return True
            End If

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oUpdate.MSG_Error, "Modify")
            Me._MsgError = oUpdate.MSG_Error

            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
