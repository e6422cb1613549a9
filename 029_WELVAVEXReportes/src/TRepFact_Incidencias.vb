' Builds an employee incidence report. Generar_Query fills the inherited _Query with a select over
' branches, incidences and employees, filtered by the company, the chosen branches and a date
' range taken from _Param. LlenarDataSet then receives the result table and adds a renamed copy of
' it to the inherited _Datos set. The two methods share only those inherited fields.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_Incidencias
    Inherits TReporteBase
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("S", "Suc_id", "Suc_id"))
            .Selected(New TField("S", "Suc_nombre", "Suc_nombre"))
            .Selected(New TField("E", "Empleado_Nombre", "Empleado_Nombre"))
            .Selected(New TField("I", "Usuario_identificador", "Usuario_identificador"))
            .Selected(New TField("I", "Inc_Fecha_ingreso", "Inc_Fecha_ingreso"))
            .Selected(New TField("I", "Inc_Fecha_Salida", "Inc_Fecha_Salida"))
            .Selected(New TField("I", "Inc_Estado", "Inc_Estado"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Incidencia_Empleado", "I", True))
            .From(New TFrom("Empleado", "E", True))

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))

            .Where(New TField("S", "Suc_id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' The range applies to the exit date, not the entry date. The exit date is compared as
            ' a yyyyMMdd string, so Fecha_Inicio and Fecha_Fin must arrive in that same form, and
            ' both ends are inclusive.
            .Where(New TDateTOString(New TField("I", "Inc_Fecha_Salida"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("I", "Inc_Fecha_Salida"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' These equalities act as the joins: incidences match a branch by company and branch,
            ' and employees match incidences by identifier.
            .Where(New TField("I", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("I", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            .Where(New TField("E", "Empleado_Identificador"), OperadoresFiltros.Igual, New TField("I", "Usuario_Identificador"))
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("I", "Usuario_Identificador", TipoOrden.Ascendente)
            .OrdenBy("I", "Inc_Fecha_ingreso", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        ' A Nothing result adds no table, so _Datos is left without an Insidencias table.
        If Not IsNothing(Dt) Then _Datos.Tables.Add(GenerarEncabezado(Dt))
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim DtEncabezado As New DataTable
        ' Renaming Dt before Copy lets the copy carry the name, and the next assignment sets it
        ' again on the copy.
        Dt.TableName = "Insidencias"
        DtEncabezado = Dt.Copy
        DtEncabezado.TableName = "Insidencias"
        Return DtEncabezado
    End Function
End Class
