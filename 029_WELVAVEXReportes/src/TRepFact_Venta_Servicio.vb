' Builds a header-level report of service sales, with one row per invoice or ticket header that
' has a nonzero Factura_Servicios value, each row carrying its branch name and a readable
' document-type label. Generar_Query sets up a UNION ALL of an invoice-header query and a
' ticket-header query. Both filter on the same company, branch set and date range from _Param.
' LlenarDataSet then stores the returned table in _Datos under a fixed name.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient


#Region " Reportes TPaqueteFacturas_Venta_Detalle "
Public Class TRepFact_Venta_Servicio : Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)

        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()
        ' Single query is cleared; results come from _Union.
        _Query = Nothing

        Dim Qry As New TQuery(_Transaccion.Conexion)
        Dim Qry2 As New TQuery(_Transaccion.Conexion)

        _Union.Aplicar_Union_All = True

        ' Maps TipoDoc_Id to a label column aliased TipoDoc_Nombre: 4 gives CREDITO, both 3 and 5
        ' give DEVOLUCION, and an unlisted value such as 7 falls to INDEFINIDO.
        Dim Case_Nombre_TipoDoc As New TCase(New TField("A", "TipoDoc_Id"), New TValue("INDEFINIDO"), "TipoDoc_Nombre")
        Case_Nombre_TipoDoc.AddWhen(New TValue(1), New TValue("CONTADO"))
        Case_Nombre_TipoDoc.AddWhen(New TValue(2), New TValue("APARTADO"))
        Case_Nombre_TipoDoc.AddWhen(New TValue(3), New TValue("DEVOLUCION"))
        Case_Nombre_TipoDoc.AddWhen(New TValue(4), New TValue("CREDITO"))
        Case_Nombre_TipoDoc.AddWhen(New TValue(5), New TValue("DEVOLUCION"))

        With Qry

            ' Only header totals are read, with no detail join, so each document yields one row.
            .Selected(New TField("A", "Emp_id"))
            .Selected(New TField("A", "Suc_id"))
            .Selected(New TField("B", "Suc_Nombre"))

            .Selected(New TField("A", "Caja_id"))
            .Selected(New TField("A", "TipoDoc_id"))
            ' The same TCase instance is selected by Qry2 as well, so editing its cases changes
            ' both halves of the union.
            .Selected(Case_Nombre_TipoDoc)
            .Selected(New TField("A", "Factura_Id"))
            .Selected(New TField("A", "Factura_SubTotal"))
            .Selected(New TField("A", "Factura_Impuesto"))
            .Selected(New TField("A", "Factura_Descuento"))
            .Selected(New TField("A", "Factura_Servicios"))
            .Selected(New TField("A", "Factura_Total "))


            .From(New TFrom("Factura_Encabezado", "A", True))
            .From(New TFrom("Sucursal", "B", True))

            ' Joins the branch table on company and branch to obtain Suc_Nombre.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Date bounds compare yyyyMMdd text against the parameter strings, inclusive at both
            ' ends.
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Keeps only documents with a nonzero Factura_Servicios value.
            .Where(New TField("A", "Factura_Servicios"), OperadoresFiltros.Diferente, New TValue(0))

        End With
        With Qry2

            .Selected(New TField("A", "Emp_id"))
            .Selected(New TField("A", "Suc_id"))
            .Selected(New TField("B", "Suc_Nombre"))

            .Selected(New TField("A", "Caja_id"))
            .Selected(New TField("A", "TipoDoc_id"))
            .Selected(Case_Nombre_TipoDoc)
            .Selected(New TField("A", "Factura_Id"))
            .Selected(New TField("A", "Factura_SubTotal"))
            .Selected(New TField("A", "Factura_Impuesto"))
            .Selected(New TField("A", "Factura_Descuento"))
            .Selected(New TField("A", "Factura_Servicios"))
            .Selected(New TField("A", "Factura_Total "))


            ' Ticket headers are read with the same column list and filters, so column order must
            ' stay aligned with Qry.
            .From(New TFrom("Ticket_Encabezado", "A", True))
            .From(New TFrom("Sucursal", "B", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("A", "Factura_Servicios"), OperadoresFiltros.Diferente, New TValue(0))

        End With

        ' Invoice rows are added before ticket rows in the union.
        _Union.AddSql(Qry)
        _Union.AddSql(Qry2)

    End Sub
    ''' <summary>
    ''' Names the table and adds it to _Datos; a Nothing table adds nothing.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then

            Dt.TableName = "Fact_Venta_Servicio"

            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class

#End Region
