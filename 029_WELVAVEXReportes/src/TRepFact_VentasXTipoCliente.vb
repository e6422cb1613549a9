' Totals invoice amounts by customer type and branch for one company over an inclusive date range,
' limited to the chosen branches and customer types. Generar_Query fills the inherited _Query with
' summed columns from Factura_Encabezado, joins them to Cliente, Tipo_Cliente and Sucursal through
' Where equalities, and sets _Union to Nothing. LlenarDataSet then adds a renamed copy of the
' resulting DataTable to _Datos.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_VentasXTipoCliente
    Inherits TReporteBase


    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("C", "Tipo_Id", "Tipo_Id"))
            .Selected(New TField("C", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(New TField("D", "Suc_Id", "Suc_Id"))
            .Selected(New TField("D", "Suc_Nombre", "Suc_Nombre"))
            ' Each of the five amount columns is wrapped in TSum, giving one total per column.
            ' Factura_Servicios is summed under the alias Factura_Servicio, without the final s.
            .Selected(New TSum(New TField("A", "Factura_SubTotal"), "Factura_SubTotal"))
            .Selected(New TSum(New TField("A", "Factura_Descuento"), "Factura_Descuento"))
            .Selected(New TSum(New TField("A", "Factura_Impuesto"), "Factura_Impuesto"))
            .Selected(New TSum(New TField("A", "Factura_Servicios", ""), "Factura_Servicio"))
            .Selected(New TSum(New TField("A", "Factura_Total"), "Factura_Total"))

            .From(New TFrom("Factura_Encabezado", "A", True))
            .From(New TFrom("Cliente", "B", True))
            .From(New TFrom("Tipo_Cliente", "C", True))
            .From(New TFrom("Sucursal", "D", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_ID"))

            ' An invoice is matched to its customer on Emp_Id and Cliente_Id, and the customer's
            ' Tipo_Id links it to Tipo_Cliente, so each invoice is counted under its customer's
            ' type.
            .Where(New TField("C", "Tipo_Id"), OperadoresFiltros.Igual, New TField("B", "Tipo_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TField("B", "Cliente_Id"))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("C", "Tipo_Id"), OperadoresFiltros.En, New TConjunto(_Param.TiposDeCliente))
            ' Factura_Fecha is turned into a YYYYMMdd string and compared as text, with both
            ' bounds inclusive. If the parameters use the same year-month-day digit layout, text
            ' order matches calendar order.
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With
        _Union = Nothing

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        If Not IsNothing(Dt) Then
            ' Dt is named Ventas_x_TipoCliente here, then renamed VentasxTipoCliente inside
            ' GenerarEncabezado, and the copy is renamed back. As a result _Datos receives a table
            ' named Ventas_x_TipoCliente, while Dt ends up named VentasxTipoCliente.
            Dt.TableName = "Ventas_x_TipoCliente"

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt1 As New DataTable

        Dt.TableName = "VentasxTipoCliente"

        ' Copy brings over both the columns and the rows, so the table added to _Datos is separate
        ' from Dt.
        Dt1 = Dt.Copy
        Dt1.TableName = "Ventas_x_TipoCliente"

        Return Dt1

    End Function

End Class
