' Builds the register-close sales summary. Generar_Query fills the inherited _Query with totals of
' invoice headers per store, cashier and register. LlenarDataSet puts a copy of the returned
' DataTable, named VentasXCajas, into the inherited _Datos. The two overrides share only _Query,
' _Param and _Datos from TReporteBase, and neither calls the other.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_VentasXCajeroCierre
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Returns column: a case expression on E.Tipo_Id, built with the value 0 and a branch that
        ' yields Factura_Total when Tipo_Id is 3. Its sum is exposed as Factura_Devoluciones,
        ' while every other money column sums a stored header field directly.
        Dim Ventas As New TCase(New TField("E", "Tipo_Id"), New TValue(0))
        With Ventas
            .AddWhen(New TValue(3), New TField("E", "Factura_Total"))
        End With

        With _Query
            'SELECT
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("U", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New TField("C", "Caja_Nombre", "Caja_Nombre"))
            .Selected(New TSum(New TField("E", "Factura_SubTotal"), "Ventas_Brutas"))
            .Selected(New TSum(New TField("E", "Factura_Descuento"), "Factura_Descuento"))
            .Selected(New TSum(New TField("E", "Factura_Redondeo"), "Factura_Redondeo"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto"), "Factura_Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_FP_NotaCredito"), "Factura_NotaCredito"))
            .Selected(New TSum(Ventas, "Factura_Devoluciones"))
            .Selected(New TSum(New TField("E", "Factura_FP_Efectivo"), "Factura_Efectivo"))
            .Selected(New TSum(New TField("E", "Factura_FP_Tarjeta"), "Factura_Tarjeta"))
            .Selected(New TSum(New TField("E", "Factura_FP_Cheque"), "Factura_Cheque"))
            .Selected(New TSum(New TField("E", "Factura_FP_Monedero"), "Factura_Monedero"))
            .Selected(New TSum(New TField("E", "Factura_FP_Cupon"), "Factura_Cupones"))
            .Selected(New TSum(New TField("E", "Factura_Gasto", ""), "Factura_Gasto"))
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicio"))
            'FROM
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Seg_Usuario", "U", True))
            .From(New TFrom("Factura_Encabezado", "E", True))
            'WHERE
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' Headers with TipoDoc_id 0 are left out of every total.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
            ' Both bounds compare the invoice date formatted as YYYYMMdd, so the time of day is
            ' dropped and both ends are inclusive. With Fecha_Fin on the 10th, an invoice at 23:59
            ' that day still counts.
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Cashier ids are kept within the inclusive range Valor_Minimo to Valor_Maximo.
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
            'ORDER BY
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("U", "Usuario_Nombre", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing, so _Datos then has no VentasXCajas. Otherwise a copy is added,
    ''' because a DataTable can belong to only one DataSet.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Resultado As New DataTable

        ' Dt is renamed first, and Copy carries that name along with schema and rows.
        Dt.TableName = "VentasXCajas"
        Resultado = Dt.Copy
        Resultado.TableName = "VentasXCajas"
        Return Resultado
    End Function
End Class
