' Produces one row per branch and cash register with summed sales, discount, rounding, tax,
' payment method, expense and service amounts from invoice headers. It applies to one company, the
' chosen branches and an inclusive date range. Generar_Query states the whole query on the
' inherited _Query: columns, sources, linking conditions, filters and ordering. LlenarDataSet
' turns a received DataTable into a named copy held in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_Servicio_Externo_Venta_General
    Inherits TReporteBase

    ''' <summary>
    ''' The constructor hands the parameter object and the "DsReportes" name to the base report.
    ''' Generar_Query reads company, branches and dates from _Param.
    ''' </summary>
    Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New TField("C", "Caja_Nombre", "Caja_Nombre"))
            ' The aliases set the result's column names. Two of them differ from their sources:
            ' the subtotal sum is Ventas_Brutas and the coupon payment sum is Factura_Cupones.
            .Selected(New TSum(New TField("E", "Factura_SubTotal"), "Ventas_Brutas"))
            .Selected(New TSum(New TField("E", "Factura_Descuento"), "Factura_Descuento"))
            .Selected(New TSum(New TField("E", "Factura_Redondeo"), "Factura_Redondeo"))
            .Selected(New TSum(New TField("E", "Factura_Impuesto"), "Factura_Impuesto"))
            .Selected(New TSum(New TField("E", "Factura_FP_NotaCredito"), "Factura_NotaCredito"))
            .Selected(New TSum(New TField("E", "Factura_FP_Efectivo"), "Factura_Efectivo"))
            .Selected(New TSum(New TField("E", "Factura_FP_Tarjeta"), "Factura_Tarjeta"))
            .Selected(New TSum(New TField("E", "Factura_FP_Cheque"), "Factura_Cheque"))
            .Selected(New TSum(New TField("E", "Factura_FP_Monedero"), "Factura_Monedero"))
            .Selected(New TSum(New TField("E", "Factura_FP_Cupon"), "Factura_Cupones"))
            .Selected(New TSum(New TField("E", "Factura_Gasto", ""), "Factura_Gasto"))
            .Selected(New TSum(New TField("E", "Factura_Servicios", ""), "Factura_Servicios"))

            ' No join objects are used. The equality filters that follow do the linking, so a
            ' header with no matching register or branch drops out.
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Factura_Encabezado", "E", True))

            ' "en" with TConjunto keeps only branches listed in _Param.Sucursales, and only within
            ' _Param.Empresa.
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.en, New TConjunto(_Param.Sucursales))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            ' Document type 0 is excluded. Company, branch and register ids must all match the
            ' register row.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("E", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))

            ' The invoice date becomes yyyyMMdd text before comparison, so times are ignored and
            ' the whole end day is included. The parameters must use the same eight-character
            ' form.
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("E", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("C", "Caja_Nombre", TipoOrden.Ascendente)

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)

        If Not IsNothing(Dt) Then
            With Dt
                ' The name is set on Dt first so that Copy passes it on.
                .TableName = "Fact_Servicio_Venta_General"
            End With

            ' Tables.Add throws if _Datos already contains a table of the same name.
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    ''' <summary>
    ''' Dt.Copy replaces the freshly created table, so the result has Dt's name and rows, not
    ''' "MetasXSucursal".
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As System.Data.DataTable
        Dim Tabla As New Data.DataTable("MetasXSucursal")
        Tabla = Dt.Copy
        Return Tabla
    End Function

End Class
