' Builds the per-cashier sales detail. Generar_Query fills the inherited _Query with summed
' invoice-line amounts per store, cashier, department and article, computed from line-level
' expression trees. LlenarDataSet puts a copy of the returned DataTable, named VentasXCajeroDeta,
' into the inherited _Datos. The overrides share only _Query, _Param and _Datos from TReporteBase.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TRepFact_VentasXCajeroDeta
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Line amounts are expression trees, so the nesting sets the order of operations.
        ' Monto_Bruto = price × qty, Monto_Neto = (price − discount) × qty, and Monto_Total =
        ' (price − discount + tax + expense) × qty.
        Dim Monto_Bruto As New TExpOperation(New TField("DE", "Detalle_Precio_Unitario"), OperacionExp.Mult, New TField("DE", "Detalle_Cantidad"))
        Dim Monto1 As New TExpOperation(New TField("DE", "Detalle_Precio_Unitario"), OperacionExp.Resta, New TField("DE", "Detalle_Descuento_Monto"))
        Dim Monto_Neto As New TExpOperation(Monto1, OperacionExp.Mult, New TField("DE", "Detalle_Cantidad"))
        Dim Monto2 As New TExpOperation(Monto1, OperacionExp.Suma, New TField("DE", "Detalle_Impuesto_Monto"))
        Dim Monto3 As New TExpOperation(Monto2, OperacionExp.Suma, New TField("DE", "Detalle_Gasto_Monto"))
        ' With price 100, discount 10, tax 13, expense 2 and qty 3, a line gives Bruto 300, Neto
        ' 270 and Total 315.
        Dim Monto_Total As New TExpOperation(Monto3, OperacionExp.Mult, New TField("DE", "Detalle_Cantidad"))

        Dim Monto_DesCantidad As New TExpOperation(New TField("DE", "Detalle_Precio_Unitario"), OperacionExp.Mult, New TField("DE", "Detalle_Cantidad"))
        ' Discount and tax are multiplied by quantity, so the detail fields are used as per-unit
        ' amounts. In the example above, this gives Monto_Descuento 30 and Detalle_Impuesto_Monto
        ' 39.
        Dim Monto_DesDescuento As New TExpOperation(New TField("DE", "Detalle_Descuento_Monto"), OperacionExp.Mult, New TField("DE", "Detalle_Cantidad"))
        Dim Monto_DesImpuesto As New TExpOperation(New TField("DE", "Detalle_Impuesto_Monto"), OperacionExp.Mult, New TField("DE", "Detalle_Cantidad"))

        With _Query
            'SELECT
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("U", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("D", "Depto_Id", "Depto_Id"))
            .Selected(New TField("D", "Depto_Nombre", "Depto_Nombre"))
            ' The article's principal code, not Articulo_Id itself, is returned under the alias
            ' Articulo_Id.
            .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_Id"))
            .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TSum(New TField("DE", "Detalle_Cantidad"), "Detalle_Cantidad"))
            .Selected(New TSum(Monto_DesDescuento, "Monto_Descuento"))
            .Selected(New TSum(Monto_DesImpuesto, "Detalle_Impuesto_Monto"))
            .Selected(New TSum(Monto_Bruto, "Monto_Bruto"))
            .Selected(New TSum(Monto_Neto, "Monto_Neto"))
            .Selected(New TSum(Monto_Total, "Monto_Total"))
            'FROM
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Seg_Usuario", "U", True))
            .From(New TFrom("Departamento", "D", True))
            .From(New TFrom("Articulo_Info", "A", True))
            .From(New TFrom("Factura_Encabezado", "E", True))
            .From(New TFrom("Factura_Detalle", "DE", True))
            'WHERE
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Depto_Id"), OperadoresFiltros.Igual, New TField("A", "Depto_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            ' Headers with TipoDoc_id 0 are excluded from every sum.
            .Where(New TField("E", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            .Where(New TField("DE", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("E", "TipoDoc_id"))
            .Where(New TField("DE", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            .Where(New TField("DE", "Caja_Id"), OperadoresFiltros.Igual, New TField("E", "Caja_Id"))
            .Where(New TField("DE", "Factura_Id"), OperadoresFiltros.Igual, New TField("E", "Factura_Id"))
            .Where(New TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("DE", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Filters keep one company, the chosen stores and departments, and cashier ids in the
            ' inclusive Valor_Minimo to Valor_Maximo range.
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("D", "Depto_Id"), OperadoresFiltros.En, New TConjunto(_Param.Departamentos))
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("U", "Usuario_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))
            ' The raw date is compared against a half-open range whose exclusive upper bound is
            ' Fecha_Fin plus one day. With Fecha_Fin on the 10th, any time on the 10th is included
            ' but the 11th at 00:00 is not.
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("E", "Factura_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))
            'ORDER BY
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("U", "Usuario_Nombre", TipoOrden.Ascendente)
            .OrdenBy("D", "Depto_Nombre", TipoOrden.Ascendente)

        End With
    End Sub

    ''' <summary>
    ''' Nothing adds no table. Otherwise a copy is added, so Dt itself never becomes part of _Datos.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        ' Dt is renamed before copying, so the name reaches the result through Copy together with
        ' the schema and rows.
        Dt.TableName = "VentasXCajeroDeta"
        Dim Resultado As New DataTable("VentasXCajeroDeta")
        Resultado = Dt.Copy
        Return Resultado
    End Function
End Class
