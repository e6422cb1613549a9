' Lists the locations of one company and one call center whose Ubicacion_Ultima_Orden falls within
' a date range. Each row shows the call-center id and name, three location levels shown as id-name
' text, the Barrio field and the last-order value. Generar_Query builds the select, joins, filters
' and ordering on the inherited _Query. LlenarDataSet then adds a copy of the returned table,
' renamed ClientePedidoRealizado, to the inherited _Datos.
Imports WELVAVEX.AccesoDatos
Public Class TRepExp_ClientePedidoRealizado
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("U", "Ubicacion_Id"))
            .Selected(New TField("U", "Ubicacion_Nombre"))
            .Selected(New TField("T", "CC_Id"))
            .Selected(New TField("T", "CC_Nombre"))

            ' Each level column joins the id, converted to text, and the level's name with "-"
            ' under the alias that OrdenBy uses later. Because the column is text, an id of 10
            ' sorts before an id of 2.
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel1_Id")), New TField("P", "Nivel1_Nombre"), "Provincia", "-"))
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel2_Id")), New TField("C", "Nivel2_Nombre"), "Canton", "-"))
            .Selected(New TConcat(New TConvertToString(New TField("U", "Nivel3_Id")), New TField("Dt", "Nivel3_Nombre"), "Distrito", "-"))
            .Selected(New TField("U", "Ubicacion_Barrio"))


            .Selected(New TField("U", "Ubicacion_Ultima_Orden"))
            .From(New TFrom("Exp_Ubicacion", "U", True))
            .From(New TFrom("Exp_CallCenter", "T", True))
            .From(New TFrom("Nivel1", "P", True))
            .From(New TFrom("Nivel2", "C", True))
            .From(New TFrom("Nivel3", "Dt", True))

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("U", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            ' Rows with an empty location id are dropped; the value string carries its own quotes.
            .Where(New TField("U", "Ubicacion_Id"), OperadoresFiltros.Diferente, New TValue("''"))
            ' Both bounds on the last-order value are inclusive.
            .Where(New TField("U", "Ubicacion_Ultima_Orden"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("U", "Ubicacion_Ultima_Orden"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            .Where(New TField("U", "CC_Id"), OperadoresFiltros.Igual, New TField("T", "CC_Id"))
            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("P", "Nivel1_Id"))

            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel1_Id"))
            .Where(New TField("U", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("C", "Nivel2_Id"))

            ' Nivel3 is matched on Emp_Id and the full chain of level ids, just as Nivel2 is
            ' matched on two levels, so each location picks the level rows under its own parent
            ' levels.
            .Where(New TField("U", "Emp_Id"), OperadoresFiltros.Igual, New TField("Dt", "Emp_Id"))
            .Where(New TField("U", "Nivel1_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel1_Id"))
            .Where(New TField("U", "Nivel2_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel2_Id"))
            .Where(New TField("U", "Nivel3_Id"), OperadoresFiltros.Igual, New TField("Dt", "Nivel3_Id"))

            ' Ordering uses the select aliases, hence the empty table prefix, and then the
            ' location name within each district.
            .OrdenBy("", "Provincia", TipoOrden.Ascendente)
            .OrdenBy("", "Canton", TipoOrden.Ascendente)
            .OrdenBy("", "Distrito", TipoOrden.Ascendente)
            .OrdenBy("U", "Ubicacion_Nombre", TipoOrden.Ascendente)

        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "ClientePedidoRealizado"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim Tabla As New Data.DataTable("ClientePedidoRealizado")
        Tabla = Dt.Copy()

        Return Tabla
    End Function

End Class
