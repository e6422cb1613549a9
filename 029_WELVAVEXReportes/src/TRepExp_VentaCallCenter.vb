' Builds a per-branch summary of sales and returns for one call center by combining three SELECTs
' in one union: express invoices, express tickets, and returns against express invoices. All three
' give the same eight columns in the same order. Each query puts zeros in the columns it does not
' measure, so invoice and return figures sit side by side in one table. The four CASE builders are
' created once and shared by the queries. The union is stored in the inherited _Union, and
' LlenarDataSet adds a copy of the result as "VentaCallCenter".
Imports System.Data
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Int.Parametros

#Region "Venta por CallCenter"
Public Class TRepExp_VentaCallCenter
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        Dim Query_Factura As New TQuery(_Transaccion.Conexion) 'Facturas
        Dim Query_Ticket As New TQuery(_Transaccion.Conexion) 'Facturas Express son a Credito = Ticket
        Dim Query_Devolucion As New TQuery(_Transaccion.Conexion) 'Devoluciones

        ' With _Query cleared, the _Union built at the end is the only SQL definition for this
        ' report.
        _Query = Nothing

        ' This CASE on B.TipoDoc_Id yields 1 for invoice types 1 and 4, so its sum counts invoice
        ' documents. Example: a type 1 invoice of 100 and a type 4 invoice of 50 give TotalFactura
        ' 2, and _Case_Venta below gives MontoFactura 150.
        Dim _Case As New TCase(New TField("B", "TipoDoc_Id"), Nothing, "TotalFactura")
        With _Case
            .AddWhen(New TValue(1), New TValue(1))         'Factura Fiscal
            .AddWhen(New TValue(4), New TValue(1))         'Factura Directa
        End With
        Dim _Case_Venta As New TCase(New TField("B", "TipoDoc_Id"), Nothing, "MontoFactura")
        With _Case_Venta
            .AddWhen(New TValue(1), New TField("Factura_Total"))       'Factura Fiscal
            .AddWhen(New TValue(4), New TField("Factura_Total"))       'Factura Directa
        End With

        ' Counterpart for returns: types 3 and 5 count one each, and _Case_MontoDevolucion sums
        ' Devolucion_Total for them. Example: returns of 20 (type 3) and 15 (type 5) give
        ' TotalDevolucion 2 and MontoDevolucion 35.
        Dim _CaseDevolucion As New TCase(New TField("B", "TipoDoc_Id"), Nothing, "TotalDevolucion")
        With _CaseDevolucion
            .AddWhen(New TValue(3), New TValue(1))         'Devolucion Directa
            .AddWhen(New TValue(5), New TValue(1))         'Devolucion Cambio
        End With
        Dim _Case_MontoDevolucion As New TCase(New TField("B", "TipoDoc_Id"), Nothing, "MontoDevolucion")
        With _Case_MontoDevolucion
            .AddWhen(New TValue(3), New TField("Devolucion_Total"))    'Devolucion Directa
            .AddWhen(New TValue(5), New TField("Devolucion_Total"))    'Devolucion Cambio
        End With

        With Query_Factura
            .Selected(New TField("B", "Suc_Id", "Suc_Id"))
            .Selected(New TField("C", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "CC_Id", "CC_Id"))
            .Selected(New TField("D", "CC_Nombre", "CC_Nombre"))
            ' Invoice measures come from the CASE sums. The two return columns are a constant 0,
            ' so the row lines up with the return query's columns.
            .Selected(New TSum(_Case, "TotalFactura"))
            .Selected(New TSum(_Case_Venta, "MontoFactura"))
            .Selected(New TValue(0, "TotalDevolucion"))
            .Selected(New TValue(0, "MontoDevolucion"))

            .From(New TFrom("Exp_Factura_Express", "A", True))
            .From(New TFrom("Factura_Encabezado", "B", True))
            .From(New TFrom("Sucursal", "C", True))
            .From(New TFrom("Exp_CallCenter", "D", True))

            ' Express record A is tied to header B by a five-part key: company, document type,
            ' branch, register and invoice id. B joins to Sucursal for the branch name, and A
            ' joins to Exp_CallCenter for the call-center name.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("D", "CC_Id"))
            ' Only headers whose Factura_Origen is "EX" count. The return query has no such
            ' filter.
            .Where(New TField("B", "Factura_Origen"), OperadoresFiltros.Igual, New TValue("EX"))

            ' Parameter filters. The date range is inclusive on both ends and uses
            ' B.Factura_Fecha.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            .Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

        ' Uses the same columns, joins and filters as Query_Factura, but against
        ' Ticket_Encabezado. It reuses the TCase objects that reference alias B, so the header
        ' table must keep that alias here.
        With Query_Ticket
            .Selected(New TField("B", "Suc_Id", "Suc_Id"))
            .Selected(New TField("C", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "CC_Id", "CC_Id"))
            .Selected(New TField("D", "CC_Nombre", "CC_Nombre"))
            .Selected(New TSum(_Case, "TotalFactura"))
            .Selected(New TSum(_Case_Venta, "MontoFactura"))
            .Selected(New TValue(0, "TotalDevolucion"))
            .Selected(New TValue(0, "MontoDevolucion"))

            .From(New TFrom("Exp_Factura_Express", "A", True))
            .From(New TFrom("Ticket_Encabezado", "B", True))
            .From(New TFrom("Sucursal", "C", True))
            .From(New TFrom("Exp_CallCenter", "D", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("D", "CC_Id"))
            .Where(New TField("B", "Factura_Origen"), OperadoresFiltros.Igual, New TValue("EX"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            .Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("B", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
        End With

        With Query_Devolucion
            .Selected(New TField("B", "Suc_Id", "Suc_Id"))
            .Selected(New TField("C", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("D", "CC_Id", "CC_Id"))
            .Selected(New TField("D", "CC_Nombre", "CC_Nombre"))
            ' Mirror of the invoice queries: the invoice columns are 0 and the return columns
            ' carry the sums.
            .Selected(New TValue(0, "TotalFactura"))
            .Selected(New TValue(0, "MontoFactura"))
            .Selected(New TSum(_CaseDevolucion, "TotalDevolucion"))
            .Selected(New TSum(_Case_MontoDevolucion, "MontoDevolucion"))

            .From(New TFrom("Exp_Factura_Express", "A", True))
            .From(New TFrom("Factura_Devolucion", "B", True))
            .From(New TFrom("Sucursal", "C", True))
            .From(New TFrom("Exp_CallCenter", "D", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            ' Returns link to the express record through the columns that identify the original
            ' invoice. A return is therefore attributed to the call center of that invoice, while
            ' the branch shown is the return's own B.Suc_Id.
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_Factura"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Factura"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("B", "Caja_Factura"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("B", "Factura_Id"))
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("D", "CC_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            ' Returns are picked by Devolucion_Fecha, so a return dated in range counts even when
            ' its invoice falls outside the range.
            .Where(New TField("B", "Devolucion_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("B", "Devolucion_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

        ' Queries are added in this order: invoices, tickets, returns. Each must keep the same
        ' column count and order for the union to line up.
        _Union = New TUnion(_Transaccion.Conexion)
        With _Union
            .AddSql(Query_Factura)
            .AddSql(Query_Ticket)
            .AddSql(Query_Devolucion)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A missing table leaves _Datos without VentaCallCenter.
        If Not IsNothing(Dt) Then
            Dt.TableName = "VentaCallCenter"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' The returned copy keeps the VentaCallCenter name set just before the call.
        GenerarEncabezado = New DataTable("VentaCallCenter")
        GenerarEncabezado = Dt.Copy
    End Function
End Class
#End Region
