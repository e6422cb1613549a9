' Checks that an order held in _Cols is complete and consistent before it is used, failing fast on
' the first problem found. Field checks run first, then the branch, the call center and the
' branch's monitoring control are looked up through the open transaction's connection. Each
' failure is thrown and caught locally, so callers get False plus a message in _MsgError rather
' than an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports System.Math
Partial Public Class TExpOrden
    Inherits TManagerTable


#Region "Metodos Generales Expres"


    Private Function Valida_Datos_Pedido() As Boolean
        Try

            ' Must precede the delivery check, which dereferences Ubicacion.
            If IsNothing(_Cols.Ubicacion) Then
                Throw New Exception("No hay ubicación")
            End If

            ' Only "EX" deliveries need every location field; an empty string or a zero Id counts
            ' as missing.
            If _Cols.Orden_Tipo_Entrega = "EX" AndAlso (_Cols.Ubicacion.ID = "" Or _Cols.Ubicacion.Nombre = "" Or _Cols.Ubicacion.Nivel1_Id = 0 Or
                _Cols.Ubicacion.Nivel1_Nombre = "" Or _Cols.Ubicacion.Nivel2_Id = 0 Or _Cols.Ubicacion.Nivel2_Nombre = "" Or _Cols.Ubicacion.Nivel3_Id = 0 Or
                _Cols.Ubicacion.Nivel3_Nombre = "" Or _Cols.Ubicacion.Nivel4_Id = 0 Or _Cols.Ubicacion.Nivel4_Nombre = "" Or _Cols.Ubicacion.Referencia = "" Or
                _Cols.Ubicacion.Ubicacion_Senas = "" Or _Cols.Ubicacion.Color_Id = 0 Or _Cols.Ubicacion.Color_Nombre = "") Then
                Throw New Exception("Faltan datos que definir en la ubicación")
            End If
            If _Cols.DetalleOrden.Count = 0 Then Throw New Exception("No hay detalles")
            ' Payment type 2 needs both a card Id and a card number.
            If _Cols.Pago_Tipo_Id = 2 AndAlso (_Cols.Pago_Tarjeta_Id = 0 Or _Cols.Pago_NumTarjeta = "") Then
                Throw New Exception("Faltan datos que definir en la tarjeta")
            End If
            Dim fil As New TSucursal(_Transaccion.Conexion)
            fil.Col.Emp_Id = _Cols.Emp_Id
            fil.Col.Suc_Id = _Cols.Suc_Id
            ' ListKey returning False means no row matched the company and branch keys.
            If fil.ListKey Then Else Throw New Exception("La sucursal no existe")
            Dim f As New TCallCenter(_Transaccion.Conexion)
            f.Col.Emp_id = _Cols.Emp_Id
            f.Col.CC_id = _Cols.CallCenter_Id
            If f.ListKey Then Else Throw New Exception("El CallCenter no existe")
            Dim qMonitoreo As New TQuery(_Transaccion.Conexion)
            qMonitoreo.Clear()
            qMonitoreo.Selected(New TField("A", "Monitoreo"))
            qMonitoreo.From(New TFrom("Exp_Control_Monitoreo", "A", True))
            qMonitoreo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qMonitoreo.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' An open that fails reports the query's own error; an open that succeeds with no rows
            ' means monitoring was never configured for the branch.
            If qMonitoreo.Open Then
                If qMonitoreo.RowCount <= 0 Then Throw New Exception("No se ha definido control de monitoreo en la sucursal " & _Cols.Suc_Id.ToString)
            Else
                Throw New Exception(qMonitoreo.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region

End Class
