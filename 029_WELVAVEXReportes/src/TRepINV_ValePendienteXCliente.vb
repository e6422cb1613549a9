' Builds a per-client report of goods still owed to customers. Two queries with the same nine
' columns pick detail lines from Factura_Detalle_Pendiente_Entrega whose ordered quantity exceeds
' the quantity delivered. One query joins the lines to Factura_Encabezado and the other to
' Ticket_Encabezado, and both are added to _Union. Each query filters by the company, branch set
' and date range in _Param, and orders by company, branch, client and article. When the result
' table arrives, LlenarDataSet names it ValePendienteCliente and stores a copy, with an extra
' Titulo column, in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlDbType
Imports WELVAVEX.Tipos
Public Class TRepINV_ValePendienteXCliente
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the parameters and the dataset name DsReportes to TReporteBase.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' _Query is cleared here, and this report's rows are described by the two TQuery objects
        ' below, both built on the current transaction's connection.
        _Query = Nothing
        Dim _QueryFactura As New TQuery(_Transaccion.Conexion)
        Dim _QueryTicket As New TQuery(_Transaccion.Conexion)

        With _QueryFactura
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("B", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Articulo_id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("D", "Cliente_Id"))
            .Selected(New TField("E", "Cliente_Nombre"))
            .Selected(New TField("A", "Factura_Id"))
            ' Pendiente sums the undelivered quantity of each line: a line with Detalle_Cantidad
            ' 10 and Detalle_Entregado 4 contributes 6.
            .Selected(New TSum(New TField("", "(A.Detalle_Cantidad - A.Detalle_Entregado)"), "Pendiente"))
            .From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A"))
            .From(New TFrom("Sucursal", "B"))
            .From(New TFrom("Articulo", "C"))
            .From(New TFrom("Factura_Encabezado", "D"))
            .From(New TFrom("Cliente", "E"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            ' Only lines with something left to deliver pass, so every term in the Pendiente sum
            ' is positive.
            .Where(New TField("A", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Entregado"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("D", "Factura_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("D", "Cliente_Id"), OperadoresFiltros.Igual, New TField("E", "Cliente_Id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' The branch must be one of the ids in _Param.Sucursales.
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("D", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            ' The end bound is exclusive and moved one day on, so a Fecha_Fin of 31 March keeps
            ' invoices stamped at any time on 31 March and stops at 1 April 00:00.
            .Where(New TField("D", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .OrdenBy("A", "Emp_Id")
            .OrdenBy("B", "Suc_Id")
            .OrdenBy("D", "Cliente_Id")
            .OrdenBy("A", "Articulo_Id")

        End With

        ' Mirrors the invoice query column for column and swaps only the header table for
        ' Ticket_Encabezado; a change to one select list must be made to the other, since a SQL
        ' UNION needs the same column count and order.
        With _QueryTicket
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("B", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Articulo_id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("D", "Cliente_Id"))
            .Selected(New TField("E", "Cliente_Nombre"))
            .Selected(New TField("A", "Factura_Id"))
            .Selected(New TSum(New TField("", "(A.Detalle_Cantidad - A.Detalle_Entregado)"), "Pendiente"))
            .From(New TFrom("Factura_Detalle_Pendiente_Entrega", "A"))
            .From(New TFrom("Sucursal", "B"))
            .From(New TFrom("Articulo", "C"))
            .From(New TFrom("Ticket_Encabezado", "D"))
            .From(New TFrom("Cliente", "E"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            .Where(New TField("A", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Entregado"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("D", "Factura_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("D", "Cliente_Id"), OperadoresFiltros.Igual, New TField("E", "Cliente_Id"))
            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("D", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("D", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            .OrdenBy("A", "Emp_Id")
            .OrdenBy("B", "Suc_Id")
            .OrdenBy("D", "Cliente_Id")
            .OrdenBy("A", "Articulo_Id")
        End With

        ' Both queries are registered on _Union, the invoice query first and the ticket query
        ' second.
        _Union.AddSql(_QueryFactura)
        _Union.AddSql(_QueryTicket)

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            ' Naming Dt before the copy matters: DataTable.Copy carries the table name, so the
            ' table added to _Datos is called ValePendienteCliente.
            Dt.TableName = "ValePendienteCliente"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' This new table is replaced by Dt.Copy on the next line, so its name, schema and rows all
        ' come from Dt.
        Dim _Tabla As New DataTable("ValePendienteCliente")
        _Tabla = Dt.Copy
        ' Titulo is added with no type given, so it is a String column holding DBNull in every
        ' copied row.
        _Tabla.Columns.Add("Titulo")
        Return _Tabla
    End Function


End Class
