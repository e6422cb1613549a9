''' <summary>
''' Lists returns (devoluciones) that still carry a positive Devolucion_Saldo, each with the invoice
''' or ticket it returns and its branch name. Generar_Query builds two selects with the same nine
''' output columns and the same filters. They differ only in whether table B is Factura_Encabezado
''' or Ticket_Encabezado, and both are handed to _Union. LlenarDataSet then names the returned table
''' DevolucionesconSaldos and adds a copy of it to _Datos. Company, branch list and date range are
''' read from _Param, and the constructor passes "DsReportes" to the base.
''' </summary>
Public Class TRegFact_DevolucionesconSaldos

    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)

        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()
        ' _Query is cleared, so this report's rows come only from the two selects added to _Union
        ' at the end.
        _Query = Nothing

        ' Both builders use the connection of the current _Transaccion; FacturaQ matches returns
        ' to invoice headers and TicketQ matches them to ticket headers.
        Dim FacturaQ As New AccesoDatos.TQuery(_Transaccion.Conexion)
        Dim TicketQ As New AccesoDatos.TQuery(_Transaccion.Conexion)



        With FacturaQ
            .Selected(New AccesoDatos.TField("A", "Suc_Id", "Sucursal_Id"))
            .Selected(New AccesoDatos.TField("C", "Suc_Nombre", "Sucursal_Nombre"))
            ' The shown invoice number combines B.Caja_Id and A.Factura_Id, each cast to Int, with
            ' "-" as the separator argument, so caja 2 and invoice 150 give a value like 2-150
            ' under the alias Factura_Id.
            .Selected(New AccesoDatos.TConcat(
                      New AccesoDatos.TCast(New AccesoDatos.TField("B", "Caja_Id"), AccesoDatos.TypeField.Int),
                      New AccesoDatos.TCast(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.TypeField.Int),
                      "Factura_Id", "-"))
            .Selected(New AccesoDatos.TField("B", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New AccesoDatos.TField("B", "Factura_Total", "Factura_Total"))
            ' The return number takes its caja prefix from B, the header, not from the return row;
            ' the join conditions below make B.Caja_Id equal A.Caja_Factura.
            .Selected(New AccesoDatos.TConcat(
                      New AccesoDatos.TCast(New AccesoDatos.TField("B", "Caja_Id"), AccesoDatos.TypeField.Int),
                      New AccesoDatos.TCast(New AccesoDatos.TField("A", "Devolucion_Id"), AccesoDatos.TypeField.Int),
                      "Devolucion_Id", "-"))
            .Selected(New AccesoDatos.TField("A", "Devolucion_Fecha", "Devolucion_Fecha"))
            .Selected(New AccesoDatos.TField("A", "Devolucion_Total", "Devolucion_Total"))
            .Selected(New AccesoDatos.TField("A", "Devolucion_Saldo", "Devolucion_Saldo"))

            ' Aliases A, B and C are joined only through the equality conditions in the Where
            ' calls below, so dropping any of them multiplies rows.
            .From(New AccesoDatos.TFrom("Factura_Devolucion", "A", True))
            .From(New AccesoDatos.TFrom("Factura_Encabezado", "B", True))
            .From(New AccesoDatos.TFrom("Sucursal", "C", True))

            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Param.Empresa))
            ' The return's TipoDoc_Id must be in the literal set 3,5; this set is fixed here
            ' rather than taken from _Param, and TicketQ repeats it.
            .Where(New AccesoDatos.TField("A", "TipoDoc_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto("3,5"))
            .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.Sucursales))
            ' The lower bound is inclusive, so a return stamped at Fecha_Inicio 00:00 is kept.
            .Where(New AccesoDatos.TField("A", "Devolucion_Fecha"), AccesoDatos.OperadoresFiltros.MayorOIgual, New AccesoDatos.TValue(_Param.Fecha_Inicio))
            ' The bound is one day past Fecha_Fin and compared with <, so a return dated
            ' exactly midnight of that next day is left out.
            .Where(New AccesoDatos.TField("A", "Devolucion_Fecha"), AccesoDatos.OperadoresFiltros.Menor, New AccesoDatos.TValue(_Param.Fecha_Fin.AddDays(1)))
            ' Only a Devolucion_Saldo strictly above zero passes, so returns with saldo 0 or below
            ' never appear.
            .Where(New AccesoDatos.TField("A", "Devolucion_Saldo"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))

            ' These five equalities tie each return to the header it returns, matching company,
            ' document type, branch, caja and invoice number through A's *_Factura columns.
            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            .Where(New AccesoDatos.TField("A", "TipoDoc_Factura"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "TipoDoc_Id"))
            .Where(New AccesoDatos.TField("A", "Suc_Factura"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))
            .Where(New AccesoDatos.TField("A", "Caja_Factura"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Caja_Id"))
            .Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Factura_Id"))

            ' C is matched on the return's own A.Suc_Id, so Sucursal_Nombre is the branch of the
            ' return, not the invoice's branch in A.Suc_Factura.
            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
            .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Suc_Id"))

        End With

        ' Identical to FacturaQ except that B is Ticket_Encabezado, read under the same column
        ' names and aliases so both selects line up column by column.
        With TicketQ
            .Selected(New AccesoDatos.TField("A", "Suc_Id", "Sucursal_Id"))
            .Selected(New AccesoDatos.TField("C", "Suc_Nombre", "Sucursal_Nombre"))
            .Selected(New AccesoDatos.TConcat(
                      New AccesoDatos.TCast(New AccesoDatos.TField("B", "Caja_Id"), AccesoDatos.TypeField.Int),
                      New AccesoDatos.TCast(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.TypeField.Int),
                      "Factura_Id", "-"))
            .Selected(New AccesoDatos.TField("B", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New AccesoDatos.TField("B", "Factura_Total", "Factura_Total"))
            .Selected(New AccesoDatos.TConcat(
                      New AccesoDatos.TCast(New AccesoDatos.TField("B", "Caja_Id"), AccesoDatos.TypeField.Int),
                      New AccesoDatos.TCast(New AccesoDatos.TField("A", "Devolucion_Id"), AccesoDatos.TypeField.Int),
                      "Devolucion_Id", "-"))
            .Selected(New AccesoDatos.TField("A", "Devolucion_Fecha", "Devolucion_Fecha"))
            .Selected(New AccesoDatos.TField("A", "Devolucion_Total", "Devolucion_Total"))
            .Selected(New AccesoDatos.TField("A", "Devolucion_Saldo", "Devolucion_Saldo"))

            .From(New AccesoDatos.TFrom("Factura_Devolucion", "A", True))
            .From(New AccesoDatos.TFrom("Ticket_Encabezado", "B", True))
            .From(New AccesoDatos.TFrom("Sucursal", "C", True))

            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Param.Empresa))
            .Where(New AccesoDatos.TField("A", "TipoDoc_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto("3,5"))
            .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.Sucursales))
            .Where(New AccesoDatos.TField("A", "Devolucion_Fecha"), AccesoDatos.OperadoresFiltros.MayorOIgual, New AccesoDatos.TValue(_Param.Fecha_Inicio))
            .Where(New AccesoDatos.TField("A", "Devolucion_Fecha"), AccesoDatos.OperadoresFiltros.Menor, New AccesoDatos.TValue(_Param.Fecha_Fin.AddDays(1)))
            .Where(New AccesoDatos.TField("A", "Devolucion_Saldo"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))

            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Emp_Id"))
            .Where(New AccesoDatos.TField("A", "TipoDoc_Factura"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "TipoDoc_Id"))
            .Where(New AccesoDatos.TField("A", "Suc_Factura"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Suc_Id"))
            .Where(New AccesoDatos.TField("A", "Caja_Factura"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Caja_Id"))
            .Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("B", "Factura_Id"))

            .Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
            .Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Suc_Id"))

            ' Ordering is declared only on TicketQ, by output aliases with an empty table prefix:
            ' branch name, then invoice number, then invoice date.
            .OrdenBy("", "Sucursal_Nombre")
            .OrdenBy("", "Factura_Id")
            .OrdenBy("", "Factura_Fecha")
        End With

        ' FacturaQ is added before TicketQ; both must keep the same column count and order for the
        ' union.
        _Union.AddSql(FacturaQ)
        _Union.AddSql(TicketQ)

    End Sub

    ''' <summary>
    ''' Does nothing when Dt is Nothing, so _Datos then gets no table. The name is set on Dt first
    ''' so the copy made by GenerarEncabezado carries it.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "DevolucionesconSaldos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of Dt with its schema and rows, so the table placed in _Datos belongs to no
    ''' other DataSet; a DataTable can sit in only one DataSet at a time.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Tabla As New DataTable("DevolucionesconSaldos")

        ' The table created on the Dim line is replaced here, so the result's name is Dt.TableName
        ' as set by LlenarDataSet.
        Tabla = Dt.Copy()
        Return Tabla
    End Function

End Class
