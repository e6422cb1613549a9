' Builds a guide list limited to a single state. Generar_Query fills the inherited query with one
' row per guide in the requested company, branches, inclusive creation-date range and state.
' LlenarDataSet stores the resulting DataTable in the report dataset as Guia_Estados.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepGuias_Estado
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)

        MyBase.New(pParamRep, "DsReportes")



    End Sub


    Protected Overrides Sub Generar_Query()

        Dim Est As TCase

        ' The CASE maps five stored state codes to labels, including "AN" as ANULADO. The output
        ' column keeps the name Guia_Estado.
        Est = New TCase(New TField("A", "Guia_Estado"), Nothing, "Guia_Estado")

        With Est
            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("LI"), New TValue("LIQUIDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("NU"), New TValue("NUEVO"))
            .AddWhen(New TValue("AN"), New TValue("ANULADO"))
        End With


        ' Joins are written as equality conditions in Where, so a guide without a matching route,
        ' branch, truck, driver or creating user is left out.
        With _Query
            .Selected(New TField("A", "Guia_Id"))
            .Selected(New TField("A", "Guia_Fec_Crea"))
            .Selected(New TField("R", "Ruta_Nombre"))
            .Selected(Est)
            .Selected(New TField("S", "Suc_Nombre"))
            .Selected(New TField("B", "Usuario_Id"))
            .Selected(New TField("B", "Usuario_Nombre"))
            .Selected(New TField("CA", "Camion_Nombre"))
            .Selected(New TField("CH", "Chofer_Nombre"))
            .From(New TFrom("Inv_Guia_Encabezado", "A", True))
            .From(New TFrom("Seg_Usuario", "B", True))
            .From(New TFrom("Inv_Ruta", "R", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Camion", "CA", True))
            .From(New TFrom("Chofer", "CH", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("CA", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("CH", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Camion_Id"), OperadoresFiltros.Igual, New TField("CA", "Camion_Id"))
            .Where(New TField("A", "Chofer_Id"), OperadoresFiltros.Igual, New TField("CH", "Chofer_Id"))
            ' The filter compares the raw stored code and not the CASE label, so _Param.Estado
            ' must hold a code such as "AN", not "ANULADO".
            .Where(New TField("A", "Guia_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            .Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TField("A", "Guia_Usuario_Crea"))
            .Where(New TField("R", "Ruta_Id"), OperadoresFiltros.Igual, New TField("A", "Ruta_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Dates are compared as YYYYMMdd strings with both bounds inclusive, so the parameters
            ' must use the same year-first, fixed-width format.
            .Where(New TDateTOString(New TField("A", "Guia_Fec_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Guia_Fec_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .OrdenBy("A", "Guia_Id", TipoOrden.Ascendente)
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        ' When the query returned no table, nothing is added and the dataset stays without
        ' Guia_Estados.
        If Not IsNothing(Dt) Then
            Dt.TableName = "Guia_Estados"
            _Datos.Tables.Add(Dt)
        End If

    End Sub

End Class
