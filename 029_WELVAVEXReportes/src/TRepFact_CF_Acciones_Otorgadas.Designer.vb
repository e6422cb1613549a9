Imports AccesoDatos = WELVAVEX.AccesoDatos

Public Class TRepFact_CF_Acciones_Otorgadas
    Inherits WELVAVEX.Reportes.TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReports2")
    End Sub
    Protected Overrides Sub Generar_Query()


        With _Query

            Dim _CaseTarjetas As New AccesoDatos.TCase(New AccesoDatos.TField("T", "CF_Tarjeta_Nombre"), New AccesoDatos.TField("T", "CF_Tarjeta_Nombre"), "CF_Tarjeta_Nombre")

            _CaseTarjetas.AddWhen(New AccesoDatos.TValue(""), New AccesoDatos.TValue("SIN ASIGNAR"))

            .Selected(New AccesoDatos.TField("E", "Emp_Id"))
            .Selected(New AccesoDatos.TField("E", "Emp_Nombre"))
            .Selected(New AccesoDatos.TField("C", "CF_Id"))
            .Selected(New AccesoDatos.TConcat("C", "CF_Id", "C", "CF_Nombre", "CF_Nombre", " - "))

            .Selected(New AccesoDatos.TField("F", "Sorteo_Id", "CF_Sorteo_Id"))
            .Selected(New AccesoDatos.TConcat("F", "Sorteo_Id", "F", "Sorteo_Nombre", "CF_Sorteo_Nombre", " - "))
            .Selected(New AccesoDatos.TField("T", "CF_Tarjeta_Id"))
            .Selected(_CaseTarjetas)
            .Selected(New AccesoDatos.TField("D", "Detalle_Accion"))

            .From(New AccesoDatos.TFrom("Empresa", "E", True))
            .From(New AccesoDatos.TFrom("Cliente_Frecuente", "C", True))
            .From(New AccesoDatos.TFrom("Cliente_Frecuente_Sorteo", "F", True))
            .From(New AccesoDatos.TFrom("Cliente_Frecuente_Sorteo_Detalle", "D", True))
            .From(New AccesoDatos.TFrom("Cliente_Frecuente_Tarjeta", "T", True))

            .Where(New AccesoDatos.TField("E", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Param.Empresa))

            .Where(New AccesoDatos.TField("C", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("E", "Emp_Id"))
            .Where(New AccesoDatos.TField("C", "CF_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.CF))

            .Where(New AccesoDatos.TField("F", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "Emp_Id"))
            .Where(New AccesoDatos.TField("F", "CF_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("C", "CF_Id"))
            .Where(New AccesoDatos.TField("F", "Sorteo_Id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.CF_Sorteos))

            .Where(New AccesoDatos.TField("D", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Emp_Id"))
            .Where(New AccesoDatos.TField("D", "CF_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "CF_Id"))
            .Where(New AccesoDatos.TField("D", "Sorteo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("F", "Sorteo_Id"))
            .Where(New AccesoDatos.TField("D", "CF_Tarjeta_Id"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(""))
            .Where(New AccesoDatos.TField("D", "Detalle_Accion"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))

            .Where(New AccesoDatos.TField("T", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "Emp_Id"))
            .Where(New AccesoDatos.TField("T", "CF_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "CF_Id"))
            .Where(New AccesoDatos.TField("T", "CF_Tarjeta_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("D", "CF_Tarjeta_Id"))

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
