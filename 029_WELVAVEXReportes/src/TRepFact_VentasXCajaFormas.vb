' Builds a sales summary per branch, cash register and user from invoice headers, then turns each
' summary row into several labelled amount rows. Generar_Query fills the inherited _Query with
' grouped fields, sums, joins written as Where equalities, company, branch and date filters taken
' from _Param, and an ordering. LlenarDataSet takes a result table, reshapes it through
' GenerarDataset and adds the reshaped table to the inherited _Datos.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_VentasXCajaFormas
    Inherits TReporteBase


    Sub New(ByVal pParamRep As TParamRep)

        ' Passes the report parameters and the fixed name "DsReportes" to TReporteBase.
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        Dim Case1 As TCase
        Dim case2 As TCase

        ' Case1 yields Factura_SubTotal when Tipo_Id is 1, 2 or 4, and 0 for any other type, so
        ' summing it counts only those document types as gross sales.
        Case1 = New TCase(New TField("E", "Tipo_Id"), New TValue(0))
        With Case1
            .AddWhen(New TValue(1), New TField("E", "Factura_SubTotal"))
            .AddWhen(New TValue(2), New TField("E", "Factura_SubTotal"))
            .AddWhen(New TValue(4), New TField("E", "Factura_SubTotal"))
        End With

        ' case2 does the same for Tipo_Id 3 alone. Its total becomes Venta_Devoluciones, so no
        ' invoice adds its subtotal to both sums.
        case2 = New TCase(New TField("E", "Tipo_Id"), New TValue(0))
        With case2
            .AddWhen(New TValue(3), New TField("E", "Factura_SubTotal"))
        End With

        With _Query
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("U", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New TField("C", "Caja_Nombre", "Caja_Nombre"))
            .Selected(New TSum(Case1, "Venta_Bruta"))
            .Selected(New TSum(case2, "Venta_Devoluciones"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto"), "Factura_Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_Descuento"), "Factura_Descuento"))
            ' The Redondeos column is the sum of Factura_Total_Sin_Redondeo, under that alias.
            .Selected(New TSum(New TField("E", "Factura_Total_Sin_Redondeo"), "Redondeos"))

            ' The four tables are joined only through the Where equalities below. Sucursal links
            ' to Caja on Emp_Id and Suc_Id, Caja links to Factura_Encabezado on Emp_Id, Suc_Id and
            ' Caja_Id, and Usuario links to the invoice on Usuario_Id alone.
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Usuario", "U", True))
            .From(New TFrom("Factura_Encabezado", "E", True))

            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' Leaves out invoices whose TipoDoc_id is 0.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))

            ' The invoice date is turned into fixed-width year-month-day digits before comparing
            ' it with the parameter values. Text in that form sorts in date order, so both bounds
            ' work as an inclusive range.
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))

            ' Results are ordered by branch name, then register name, then user name.
            ' GenerarDataset keeps this order because it appends rows in input order.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Caja_Nombre", TipoOrden.Ascendente)
            .OrdenBy("U", "Usuario_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
    ''' <summary>
    ''' A missing result table adds nothing to _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarDataset(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Unpivots each summary row into up to five rows that share the branch, user and register
    ''' columns. FormaPago holds a label and Monto holds the matching amount. Example: Venta_Bruta
    ''' 500, Venta_Devoluciones 0, Factura_Impuesto 65, Factura_Descuento 0 and Redondeos 565 give
    ''' three rows: "Venta Bruta" 500, "Impuestos" 65 and "Redondeos" 565.
    ''' </summary>
    Private Function GenerarDataset(ByVal Dt As DataTable) As DataTable
        Dim dtnew As New DataTable("VentasxCajeroRes")
        Dim rowNew As DataRow

        With dtnew.Columns
            .Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
            .Add(New DataColumn("Suc_Nombre", Type.GetType("System.String")))
            .Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))
            .Add(New DataColumn("Usuario_Nombre", Type.GetType("System.String")))
            .Add(New DataColumn("Caja_Id", Type.GetType("System.Int32")))
            .Add(New DataColumn("Caja_Nombre", Type.GetType("System.String")))
            .Add(New DataColumn("FormaPago", Type.GetType("System.String")))
            .Add(New DataColumn("Monto", Type.GetType("System.Double")))
        End With

        For Each Row As DataRow In Dt.Rows

            ' Each of the five blocks adds a row only when its amount is non-zero, so zero amounts
            ' never reach the report.
            If Not Row.Item("Venta_Bruta") = 0 Then
                rowNew = dtnew.NewRow

                rowNew.Item("Suc_Id") = Row.Item("Suc_Id")
                rowNew.Item("Suc_Nombre") = Row.Item("Suc_Nombre")

                rowNew.Item("Usuario_Id") = Row.Item("Usuario_Id")
                rowNew.Item("Usuario_Nombre") = Row.Item("Usuario_Nombre")
                rowNew.Item("Caja_Id") = Row.Item("Caja_Id")
                rowNew.Item("Caja_Nombre") = Row.Item("Caja_Nombre")
                rowNew.Item("FormaPago") = "Venta Bruta"
                rowNew.Item("Monto") = Row.Item("Venta_Bruta")
                dtnew.Rows.Add(rowNew)
            End If

            If Not Row.Item("Venta_Devoluciones") = 0 Then
                rowNew = dtnew.NewRow
                rowNew.Item("Suc_Id") = Row.Item("Suc_Id")
                rowNew.Item("Suc_Nombre") = Row.Item("Suc_Nombre")

                rowNew.Item("Usuario_Id") = Row.Item("Usuario_Id")
                rowNew.Item("Usuario_Nombre") = Row.Item("Usuario_Nombre")
                rowNew.Item("Caja_Id") = Row.Item("Caja_Id")
                rowNew.Item("Caja_Nombre") = Row.Item("Caja_Nombre")
                rowNew.Item("FormaPago") = "Devoluciones"
                rowNew.Item("Monto") = Row.Item("Venta_Devoluciones")
                dtnew.Rows.Add(rowNew)
            End If

            If Not Row.Item("Factura_Impuesto") = 0 Then
                rowNew = dtnew.NewRow
                rowNew.Item("Suc_Id") = Row.Item("Suc_Id")
                rowNew.Item("Suc_Nombre") = Row.Item("Suc_Nombre")
                rowNew.Item("Usuario_Id") = Row.Item("Usuario_Id")
                rowNew.Item("Usuario_Nombre") = Row.Item("Usuario_Nombre")
                rowNew.Item("Caja_Id") = Row.Item("Caja_Id")
                rowNew.Item("Caja_Nombre") = Row.Item("Caja_Nombre")
                rowNew.Item("FormaPago") = "Impuestos"
                rowNew.Item("Monto") = Row.Item("Factura_Impuesto")
                dtnew.Rows.Add(rowNew)
            End If

            If Not Row.Item("Factura_Descuento") = 0 Then
                rowNew = dtnew.NewRow
                rowNew.Item("Suc_Id") = Row.Item("Suc_Id")
                rowNew.Item("Suc_Nombre") = Row.Item("Suc_Nombre")

                rowNew.Item("Usuario_Id") = Row.Item("Usuario_Id")
                rowNew.Item("Usuario_Nombre") = Row.Item("Usuario_Nombre")
                rowNew.Item("Caja_Id") = Row.Item("Caja_Id")
                rowNew.Item("Caja_Nombre") = Row.Item("Caja_Nombre")

                rowNew.Item("FormaPago") = "Descuentos"
                rowNew.Item("Monto") = Row.Item("Factura_Descuento")
                dtnew.Rows.Add(rowNew)
            End If

            If Not Row.Item("Redondeos") = 0 Then
                rowNew = dtnew.NewRow
                rowNew.Item("Suc_Id") = Row.Item("Suc_Id")
                rowNew.Item("Suc_Nombre") = Row.Item("Suc_Nombre")

                rowNew.Item("Usuario_Id") = Row.Item("Usuario_Id")
                rowNew.Item("Usuario_Nombre") = Row.Item("Usuario_Nombre")
                rowNew.Item("Caja_Id") = Row.Item("Caja_Id")
                rowNew.Item("Caja_Nombre") = Row.Item("Caja_Nombre")

                rowNew.Item("FormaPago") = "Redondeos"
                rowNew.Item("Monto") = Row.Item("Redondeos")
                dtnew.Rows.Add(rowNew)
            End If

        Next
        ' Renames the caller's input table. The returned table gets its name from dtnew.
        Dt.TableName = "VentasxCajeroRes"
        Dim NEWDT As New DataTable("VentasxCajeroRes")
        ' Returns a copy of dtnew, so the table added to _Datos has its own rows and schema.
        NEWDT = dtnew.Copy
        Return NEWDT
    End Function

End Class
