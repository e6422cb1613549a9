' Builds the supplier-dispatch list for one suggestion. Generar_Query joins the suggestion's order
' detail to the local order headers, suggestion detail, branch, provider and article tables. It
' keeps only orders flagged Prov_Distribuye = 1 and detail lines with a nonzero suggested amount.
' Each row carries the order, delivery date, branch address and article, with a summed quantity.
' LlenarDataSet names the result SugeridoDespachoProveedor and adds a copy to the inherited
' _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepCom_SugeridoDespachoProveedor
    Inherits TReporteBase

#Region "Query"
    Protected Overloads Overrides Sub Generar_Query()

            _Query.Selected(New TField("A", "Emp_id"))
            _Query.Selected(New TField("A", "Sugerido_id"))
            _Query.Selected(New TField("B", "Orden_id"))
            _Query.Selected(New TField("E", "Prov_Nombre"))
            _Query.Selected(New TField("B", "Orden_Fecha_Entrada_Estimada", "Fecha_Entrega"))
            _Query.Selected(New TField("D", "Suc_id"))
            _Query.Selected(New TField("D", "Suc_Nombre"))
            _Query.Selected(New TField("D", "Suc_Direccion"))
            _Query.Selected(New TField("F", "Articulo_id"))
            _Query.Selected(New TField("F", "Articulo_Nombre"))

            ' The quantity is the sum of Cantidad plus Bonificado, so a detail line with 10
            ' ordered and 2 bonus contributes 12 to the total shown as Cantidad.
            _Query.Selected(New TSum(New TExpOperation(New TField("C", "Cantidad"), OperacionExp.Suma, New TField("C", "Bonificado")), "Cantidad"))

            _Query.From(New TFrom("Sugerido_Pedido_Orden_Detalle", "A", True))
            _Query.From(New TFrom("Orden_local_Encabezado", "B", True))
            _Query.From(New TFrom("Sugerido_Detalle", "C", True))
            _Query.From(New TFrom("Sucursal", "D", True))
            _Query.From(New TFrom("Proveedor", "E", True))
            _Query.From(New TFrom("Articulo_info", "F", True))

            'cambio se debe realizar en base al campo prov_Distribuye = 1
            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Only the single suggestion given by _Param.Numero_Sugerido is reported.
            _Query.Where(New TField("A", "Sugerido_id"), OperadoresFiltros.Igual, New TValue(_Param.Numero_Sugerido))
            _Query.Where(New TField("B", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(1))
            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
            _Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            ' Documento_id in the suggestion's order detail is the local order's Orden_id;
            ' together with Emp_id and Suc_id, this ties each detail row to its own order.
            _Query.Where(New TField("A", "Documento_id"), OperadoresFiltros.Igual, New TField("B", "Orden_id"))
            _Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            _Query.Where(New TField("A", "Sugerido_id"), OperadoresFiltros.Igual, New TField("C", "Sugerido_id"))
            ' Suggestion detail lines are matched to the order by provider, so each order collects
            ' only the articles suggested for its provider.
            _Query.Where(New TField("B", "Prov_id"), OperadoresFiltros.Igual, New TField("C", "Proveedor_ID"))
            ' Lines whose suggested amount is 0 are dropped.
            _Query.Where(New TField("C", "Sugerido"), OperadoresFiltros.Diferente, New TValue(0))
            _Query.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
            _Query.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("D", "Suc_id"))
            _Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
            _Query.Where(New TField("B", "Prov_id"), OperadoresFiltros.Igual, New TField("E", "Prov_id"))
            _Query.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("F", "Emp_id"))
            _Query.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("F", "Articulo_id"))

            ' Sorted by order, then branch, then article, so each order's lines stay together.
            _Query.OrdenBy("B", "Orden_id", TipoOrden.Ascendente)
            _Query.OrdenBy("D", "Suc_id", TipoOrden.Ascendente)
            _Query.OrdenBy("F", "Articulo_id", TipoOrden.Ascendente)

    End Sub


#End Region
#Region "DATASET y Hoja"

#Region "Arma el DS"
    ''' <summary>
    ''' llena el DS con las tablas
    ''' </summary>
    Protected Overloads Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then

            ' Copy keeps this name on the added table; when Dt is Nothing, no table is added.
            Dt.TableName = "SugeridoDespachoProveedor"
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Arma la tabla
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dtb As New DataTable("SugeridoDespachoProveedor")
        dtb = Dt.Copy
        Return dtb
    End Function
#End Region


#End Region

    Public Sub New(pParamRep As TParamRep)
        ' Unlike the other reports here, this one passes the dataset name DsReportes2 to
        ' TReporteBase.
        MyBase.New(pParamRep, "DsReportes2")
    End Sub


End Class
