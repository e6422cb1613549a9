Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TDashboardData
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True and replaces listaRetorno only when the query opens; otherwise it returns False
    ''' and leaves listaRetorno as it was. Errors are logged and kept in _MsgError.
    ''' </summary>
    Public Function Lista_Ticket_Promedio_XML(ByRef listaRetorno As List(Of TRegTicketPromedioDashboard), pPeriodo As String, pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As Boolean
        Dim listaSucursales As List(Of Integer) = New List(Of Integer)
        Dim _TransaccionSeg As TTransaction = Nothing

        Try

            ' The allowed branches come from the security database through its own transaction.
            ' The dashboard query below uses this instance's _Transaccion connection.
            _TransaccionSeg = New TTransaction(WELVAVEX.AccesoDatos.GalvoVel.SegLiquidacion.ToString(), "")
            Dim _seg As New WELVAVEX.Seguridad.TSegUsuario(_TransaccionSeg.Conexion)

            ' If the branch lookup fails, listaSucursales stays empty, so every row is filtered
            ' out and the method returns True with an empty list.
            If _seg.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                ' A null suc_id becomes 0, so it only lets through rows whose Suc_Id is 0.
                listaSucursales = (From a In _seg.Data.Tables("Asociadas").Rows() Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList()
            End If

            Dim qDSBTicket As New TQuery(_Transaccion.Conexion)

            qDSBTicket.Selected(New TField("A", "Emp_Id"))
            qDSBTicket.Selected(New TField("A", "Suc_Id"))
            qDSBTicket.Selected(New TField("A", "Venta_Periodo"))
            qDSBTicket.Selected(New TField("A", "Suc_Nombre"))
            qDSBTicket.Selected(New TField("A", "Suc_Direccion"))
            qDSBTicket.Selected(New TField("A", "Tipo_Sucursal_Id"))
            qDSBTicket.Selected(New TField("A", "Tipo_Sucursal_Nombre"))
            qDSBTicket.Selected(New TField("A", "Zona_Id"))
            qDSBTicket.Selected(New TField("A", "Zona_Nombre"))
            qDSBTicket.Selected(New TField("A", "Nivel1_Nombre"))
            qDSBTicket.Selected(New TField("A", "Nivel2_Nombre"))
            qDSBTicket.Selected(New TField("A", "Nivel3_Nombre"))

            qDSBTicket.Selected(New TField("A", "Venta_Exento"))
            qDSBTicket.Selected(New TField("A", "Venta_Descuento"))
            qDSBTicket.Selected(New TField("A", "Venta_Gravado"))
            qDSBTicket.Selected(New TField("A", "Venta_Impuesto"))

            qDSBTicket.Selected(New TField("A", "TicketPromedio_Dias_Habiles"))
            qDSBTicket.Selected(New TField("A", "TicketPromedio_Dias_Transacurridos"))
            qDSBTicket.Selected(New TField("A", "TicketPromedio_Monto"))
            qDSBTicket.Selected(New TField("A", "TicketPromedio_TicketProm"))
            qDSBTicket.Selected(New TField("A", "TicketPromedio_CantidadClientes"))
            qDSBTicket.Selected(New TField("A", "TicketPromedio_Fecha_Generacion"))


            qDSBTicket.From(New TFrom("DSB_TicketPromedio", "A", True))

            ' The SQL filters only by company and period, so all of the company's branches are
            ' read. Branch visibility is applied in memory afterwards.
            qDSBTicket.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            qDSBTicket.Where(New TField("A", "Venta_Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))

            If qDSBTicket.Open() Then
                Dim tickets As List(Of TRegTicketPromedioDashboard) = (From A In qDSBTicket.Data.Rows() Select New TRegTicketPromedioDashboard With
                                                                           {
                                                                           .Emp_Id = A("Emp_id"),
                                                                           .Suc_Id = A("Suc_Id"),
                                                                           .Periodo = A("Venta_Periodo"),
                                                                           .Suc_Nombre = A("Suc_Nombre"),
                                                                           .Suc_Direccion = A("Suc_Direccion"),
                                                                           .Tipo_Sucursal_Id = A("Tipo_Sucursal_Id"),
                                                                           .Tipo_Sucursal_Nombre = A("Tipo_Sucursal_Nombre"),
                                                                           .Zona_Id = A("Zona_Id"),
                                                                           .Zona_Nombre = A("Zona_Nombre"),
                                                                           .Nivel1_Nombre = A("Nivel1_Nombre"),
                                                                           .Nivel2_Nombre = A("Nivel2_Nombre"),
                                                                           .Nivel3_Nombre = A("Nivel3_Nombre"),
                                                                           .Exento = A("Venta_Exento"),
                                                                           .Descuento = A("Venta_Descuento"),
                                                                           .Gravado = A("Venta_Gravado"),
                                                                           .Impuesto = A("Venta_Impuesto"),
                                                                           .Dias_Habiles = A("TicketPromedio_Dias_Habiles"),
                                                                           .Dias_Transacurridos = A("TicketPromedio_Dias_Transacurridos"),
                                                                           .Monto = A("TicketPromedio_Monto"),
                                                                           .TicketProm = A("TicketPromedio_TicketProm"),
                                                                           .CantidadClientes = A("TicketPromedio_CantidadClientes"),
                                                                           .FechaGeneracion = A("TicketPromedio_Fecha_Generacion")
                                                                           }).ToList()

                ' This keeps only the rows whose Suc_Id is among the branches the role and user
                ' may see. For example, allowed {3, 7} and rows for branches 3, 5 and 7 give the
                ' rows for 3 and 7.
                tickets = (From L In tickets Where listaSucursales.Contains(L.Suc_Id) Select L).ToList()

                listaRetorno = tickets

                Return True
            Else
                ' In a Boolean function, Nothing is False.
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        Finally
            If _TransaccionSeg IsNot Nothing Then _TransaccionSeg.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest TicketPromedio_Fecha_Generacion among the visible branches of the
    ''' company, across all periods. If nothing is found or an error occurs, it returns the
    ''' 1900-01-01 fallback.
    ''' </summary>
    Public Function Consulta_Fecha_Ticket(pEmp_Id As Integer, pRol_Id As Integer, pUsuario_Id As Integer) As DateTime
        Dim listaSucursales As List(Of Integer) = New List(Of Integer)
        Dim tickets As List(Of TRegTicketPromedioDashboard)
        ' This fallback is returned whenever no date is found, including from the Catch block.
        Dim fecha As DateTime = CDate("1900-01-01")
        Dim _TransaccionSeg As TTransaction = Nothing

        Try

            _TransaccionSeg = New TTransaction(WELVAVEX.AccesoDatos.GalvoVel.SegLiquidacion.ToString(), "")
            Dim _seg As New WELVAVEX.Seguridad.TSegUsuario(_TransaccionSeg.Conexion)

            If _seg.Obtener_Localizacion(pRol_Id, pUsuario_Id) Then
                listaSucursales = (From a In _seg.Data.Tables("Asociadas").Rows() Select CInt(IIf(IsDBNull(a("suc_id")), 0, a("suc_id")))).ToList()
            End If

            Dim qDSBTicket As New TQuery(_Transaccion.Conexion)

            ' Only the date and the keys needed for the branch filter are read.
            qDSBTicket.Selected(New TField("A", "TicketPromedio_Fecha_Generacion"))
            qDSBTicket.Selected(New TField("A", "Emp_Id"))
            qDSBTicket.Selected(New TField("A", "Suc_Id"))

            qDSBTicket.From(New TFrom("DSB_TicketPromedio", "A", True))
            ' There is no period filter here, unlike Lista_Ticket_Promedio_XML.
            qDSBTicket.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))

            If qDSBTicket.Open() Then
                tickets = (From A In qDSBTicket.Data.Rows() Select New TRegTicketPromedioDashboard With
                              {
                                  .Emp_Id = A("Emp_id"),
                                  .Suc_Id = A("Suc_Id"),
                                  .FechaGeneracion = A("TicketPromedio_Fecha_Generacion")
                              }).ToList()

                ' The branch filter is applied before the count is checked, so Max never sees an
                ' empty set.
                tickets = (From L In tickets Where listaSucursales.Contains(L.Suc_Id) Select L).ToList()
                If tickets.Count > 0 Then
                    fecha = (From L In tickets Select L.FechaGeneracion).Max()
                End If

            End If

            Return fecha
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return fecha
        Finally
            If _TransaccionSeg IsNot Nothing Then _TransaccionSeg.Conexion.Close()
        End Try
    End Function

End Class
