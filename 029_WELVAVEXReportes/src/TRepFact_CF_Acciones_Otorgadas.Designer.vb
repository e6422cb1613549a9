Imports Tablas = WELVAVEX.AccesoDatos

Public Class TRepFact_CF_Acciones_Otorgadas
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReports2")
    End Sub
    Protected Overrides Sub Generar_Query()


        With _Query

            Dim _CaseTarjetas As New Tablas.TCase(New Tablas.TField("T", "CF_Tarjeta_Nombre"), New Tablas.TField("T", "CF_Tarjeta_Nombre"), "CF_Tarjeta_Nombre")

            _CaseTarjetas.AddWhen(New Tablas.TValue(""), New Tablas.TValue("SIN ASIGNAR"))

            .Selected(New Tablas.TField("E", "Emp_Id"))
            .Selected(New Tablas.TField("E", "Emp_Nombre"))
            .Selected(New Tablas.TField("C", "CF_Id"))
            .Selected(New Tablas.TConcat("C", "CF_Id", "C", "CF_Nombre", "CF_Nombre", " - "))

            .Selected(New Tablas.TField("F", "Sorteo_Id", "CF_Sorteo_Id"))
            .Selected(New Tablas.TConcat("F", "Sorteo_Id", "F", "Sorteo_Nombre", "CF_Sorteo_Nombre", " - "))
            .Selected(New Tablas.TField("T", "CF_Tarjeta_Id"))
            .Selected(_CaseTarjetas)
            .Selected(New Tablas.TField("D", "Detalle_Accion"))

            .From(New Tablas.TFrom("Empresa", "E", True))
            .From(New Tablas.TFrom("Cliente_Frecuente", "C", True))
            .From(New Tablas.TFrom("Cliente_Frecuente_Sorteo", "F", True))
            .From(New Tablas.TFrom("Cliente_Frecuente_Sorteo_Detalle", "D", True))
            .From(New Tablas.TFrom("Cliente_Frecuente_Tarjeta", "T", True))

            .Where(New Tablas.TField("E", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TValue(_Param.Empresa))

            .Where(New Tablas.TField("C", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("E", "Emp_Id"))
            .Where(New Tablas.TField("C", "CF_Id"), Tablas.OperadoresFiltros._In, New Tablas.TConjunto(_Param.CF))

            .Where(New Tablas.TField("F", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("C", "Emp_Id"))
            .Where(New Tablas.TField("F", "CF_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("C", "CF_Id"))
            .Where(New Tablas.TField("F", "Sorteo_Id"), Tablas.OperadoresFiltros._In, New Tablas.TConjunto(_Param.CF_Sorteos))

            .Where(New Tablas.TField("D", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("F", "Emp_Id"))
            .Where(New Tablas.TField("D", "CF_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("F", "CF_Id"))
            .Where(New Tablas.TField("D", "Sorteo_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("F", "Sorteo_Id"))
            .Where(New Tablas.TField("D", "CF_Tarjeta_Id"), Tablas.OperadoresFiltros._Mayor, New Tablas.TValue(""))
            .Where(New Tablas.TField("D", "Detalle_Accion"), Tablas.OperadoresFiltros._Distinto, New Tablas.TValue(0))

            .Where(New Tablas.TField("T", "Emp_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("D", "Emp_Id"))
            .Where(New Tablas.TField("T", "CF_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("D", "CF_Id"))
            .Where(New Tablas.TField("T", "CF_Tarjeta_Id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("D", "CF_Tarjeta_Id"))

        End With

    End Sub


    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Ds As New DataTable

        Dt.TableName = "CF_Acciones_Otorgadas"
        _Ds = Dt.Copy
        _Ds.TableName = "CF_Acciones_Otorgadas"
        Return _Ds

    End Function


End Class
