' Lists, for each provider, article and order, the summed requested, fiscal and received
' quantities and the average gross cost from foreign-order detail lines. Generar_Query builds the
' inherited _Query from _Param, and LlenarDataSet then receives the resulting table and adds it to
' _Datos under a fixed name.
Option Explicit On
Option Strict On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_ArticulosAlmacenFiscal_x_Art
    Inherits TReporteBase


    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("D", "Prov_Id"))
            .Selected(New TField("D", "Prov_Nombre"))
            .Selected(New TField("C", "Articulo_Id"))
            .Selected(New TField("C", "Articulo_Nombre"))
            .Selected(New TField("B", "Orden_Id"))
            .Selected(New TSum(New TField("B", "Detalle_Cantidad"), "Cantidad_Solicitada"))
            .Selected(New TSum(New TField("B", "Detalle_Cantidad_Fiscal"), "Cantidad_AF"))
            .Selected(New TSum(New TField("B", "Detalle_Recibido"), "Cantidad_Nacionalizado"))
            .Selected(New TAVG(New TField("B", "Detalle_Costo_Bruto"), "Orden_Costo"))

            .From(New TFrom("Orden_Exterior_Encabezado", "A", True))
            .From(New TFrom("Orden_Exterior_Detalle", "B", True))
            .From(New TFrom("Articulo_Info", "C", True))
            .From(New TFrom("Proveedor", "D", True))


            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AF"))
            ' The fiscal date is turned into YYYYMMDD text, so text order matches calendar order.
            ' Both bounds are inclusive. Fecha_Inicio and Fecha_Fin must use the same eight-digit
            ' form, or the comparison goes wrong.
            .Where(New TDateTOString(New TField("A", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))


            ' Detail lines join their header on company, branch and order together, so an order
            ' number that repeats in another branch does not pull in that branch's lines.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("B", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            If Not _Param.TodosArticulos Then .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' The provider comes from the header's Prov_Id. Its company is tied to the article's,
            ' which the chain of joins makes equal to the header's.
            .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            .OrdenBy("D", "Prov_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Articulo_Nombre", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' A Nothing table is skipped and _Datos gets no table. Otherwise the table is named so
        ' that readers of _Datos find it as Articulos_Alm_Fiscal.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Articulos_Alm_Fiscal"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
