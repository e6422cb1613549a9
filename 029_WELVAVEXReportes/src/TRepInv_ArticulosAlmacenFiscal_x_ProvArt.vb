' Builds the same per-provider, per-article summary of foreign-order lines as the article version,
' summing requested, fiscal and received quantities and averaging gross cost. It also limits the
' headers to the providers chosen in _Param. Generar_Query fills the inherited _Query, and
' LlenarDataSet stores the resulting table in _Datos under the same name the article version uses.
Option Explicit On
Option Strict On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Public Class TRepInv_ArticulosAlmacenFiscal_x_ProvArt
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
            ' This provider filter is added every time, unlike the optional article filter. Only
            ' headers whose Prov_Id is in _Param.Proveedores take part.
            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.En, New TConjunto(_Param.Proveedores))
            ' The fiscal date is compared as YYYYMMDD text, so lexical order equals calendar
            ' order. The range includes both Fecha_Inicio and Fecha_Fin, provided they use that
            ' same form.
            .Where(New TDateTOString(New TField("A", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Orden_Fecha_Fiscal"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Detail lines match their header on company, branch and order, so lines of the same
            ' order number in another branch stay out.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("B", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            If Not _Param.TodosArticulos Then .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("D", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            .OrdenBy("D", "Prov_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Articulo_Nombre", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' A Nothing table leaves _Datos unchanged. A DataSet rejects a second table with a name it
        ' already holds.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Articulos_Alm_Fiscal"
            _Datos.Tables.Add(Dt)
        End If
    End Sub


End Class
