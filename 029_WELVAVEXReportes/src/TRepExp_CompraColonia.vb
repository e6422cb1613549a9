' Summarizes sales for one company and call center from orders with Estatus_Id 'T' whose
' Orden_Fec_Terminada falls within a date range. Each row gives the call center, the three
' location levels of the order's location, the billed units, the sales amount and the finish date.
' Generar_Query joins order headers to their detail lines, then to the location and its level
' tables. LlenarDataSet adds a copy of the result, renamed CompraColonia, to the inherited _Datos.
Imports WELVAVEX.AccesoDatos
Public Class TRepExp_CompraColonia
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' The line amount is billed quantity times unit price. Summed as Venta, detail lines of 2
        ' at 5 and 3 at 4 give Venta 22, while Articulos gives 5.
        Dim Total As New TExpOperation(New TField("D", "Detalle_Facturar"), OperacionExp.Mult, New TField("D", "Detalle_Precio_Unit"))

        With _Query
            ' This column is passed as raw SQL text rather than through TConcat, so it must stay
            ' valid for the database. The alias carries quotes because it contains a space.
            .Selected(New TField("", "convert(varchar, T.CC_Id)+'-'+T.CC_Nombre", "'Call Center'"))
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel1_Id")), New TField("P", "Nivel1_Nombre"), "Provincia", "-"))
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel2_Id")), New TField("C", "Nivel2_Nombre"), "Canton", "-"))
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel3_Id")), New TField("Dt", "Nivel3_Nombre"), "Distrito", "-"))
            .Selected(New TSum(New TField("D", "Detalle_Facturar"), "Articulos"))
            .Selected(New TSum(Total, "Venta"))
            .Selected(New TField("E", "Orden_Fec_Terminada", "Fecha"))
            .From(New TFrom("Exp_Orden_Encabezado", "E", True))
            .From(New TFrom("Exp_Suborden_Detalle", "D", True))
            .From(New TFrom("Exp_Ubicacion", "U", True))
            .From(New TFrom("Exp_CallCenter", "T", True))
            .From(New TFrom("Nivel1", "P", True))
            .From(New TFrom("Nivel2", "C", True))
            .From(New TFrom("Nivel3", "Dt", True))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            .Where(New TField("E", "Estatus_Id"), OperadoresFiltros.Igual, New TValue("'T'"))
            .Where(New TField("E", "Orden_Fec_Terminada"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("E", "Orden_Fec_Terminada"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Detail lines match their header on Emp_Id, CC_Id and Orden_Id together, so each
            ' header contributes only its own lines.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TField("D", "CC_Id"))
            .Where(New TField("E", "Orden_Id"), OperadoresFiltros.Igual, New TField("D", "Orden_Id"))
            ' Detail lines with Suc_Id 0 or an empty Articulo_Id are left out of both sums.
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue("''"))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TField("T", "CC_Id"))
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("U", "Emp_Id"))
            .Where(New TField("E", "CC_Id"), OperadoresFiltros.Igual, New TField("U", "CC_Id"))
            ' The location is reached through the order's Ubicacion_Id, within the same company
            ' and call center.
            .Where(New TField("E", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("U", "Ubicacion_Id"))
            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("P", "Nivel1_Id"))
            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            .Where(New TField("U", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))
            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("Dt", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel1_Id"))
            .Where(New TField("U", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel2_Id"))
            .Where(New TField("U", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel3_Id"))

            .OrdenBy("", "Provincia", TipoOrden.Ascendente)
            .OrdenBy("", "Canton", TipoOrden.Ascendente)
            .OrdenBy("", "Distrito", TipoOrden.Ascendente)
            ' After the three level aliases, the finish date is ordered as YYYYMMDD text, whose
            ' character order follows date order.
            .OrdenBy(New TDateTOString(New TField("E", "Orden_Fec_Terminada", "Fecha"), FormatoFechas.YYYYMMDD), TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As Data.DataTable)
        If Not IsNothing(Dt) Then
            ' Renaming before the copy lets the copy keep the name; when Dt is Nothing no table is
            ' added.
            Dt.TableName = "CompraColonia"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim Tabla As New Data.DataTable("CompraColonia")
        Tabla = Dt.Copy()

        Return Tabla
    End Function

End Class
