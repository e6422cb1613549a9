' Lists one company's customers, within a Cliente_ID range and the chosen customer types, whose
' earned and redeemed global points differ, sorted by type name and then customer name.
' Generar_Query describes the query through the inherited _Query builder using _Param values, and
' LlenarDataSet adds a copy of the result table, renamed ClientePuntos, to the inherited _Datos
' set.
Imports AccesoDatos = WELVAVEX.AccesoDatos

Public Class TRepFact_ClientesPuntos
    Inherits WELVAVEX.Reportes.TReporteBase
    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()

        ' Earned minus redeemed points. For 150 earned and 150 redeemed it is 0, and the filter
        ' below drops the customer, while 150 and 100 give 50, so the customer is kept.
        Dim _DifPuntos As New AccesoDatos.TExpOperation(New AccesoDatos.TField("C", "Cliente_Punto_Gl_Ganado"), AccesoDatos.OperacionExp.Resta, New AccesoDatos.TField("C", "Cliente_Punto_Gl_Canjeado"))

        With _Query
            .Selected(New AccesoDatos.TField("C", "Tipo_id", "Tipo_id"))
            .Selected(New AccesoDatos.TField("T", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(New AccesoDatos.TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New AccesoDatos.TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New AccesoDatos.TField("C", "Cliente_Punto_Gl_Canjeado", "Cliente_Punto_Gl_Canjeado"))
            .Selected(New AccesoDatos.TField("C", "Cliente_Punto_Gl_Ganado", "Cliente_Punto_Gl_Ganado"))

            .From(New AccesoDatos.TFrom("Tipo_Cliente", "T", True))
            .From(New AccesoDatos.TFrom("Cliente", "C", True))

            .Where(New AccesoDatos.TField("C", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Param.Empresa))
            ' Valor_Minimo and Valor_Maximo bound Cliente_ID inclusively and are passed as text
            ' through CStr.
            .Where(New AccesoDatos.TField("C", "Cliente_ID"), AccesoDatos.OperadoresFiltros.MayorOIgual, New AccesoDatos.TConjunto(CStr(_Param.Valor_Minimo)))
            .Where(New AccesoDatos.TField("C", "Cliente_ID"), AccesoDatos.OperadoresFiltros.MenorOIgual, New AccesoDatos.TConjunto(CStr(_Param.Valor_Maximo)))

            .Where(New AccesoDatos.TField("C", "Tipo_id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.TiposDeCliente))
            .Where(New AccesoDatos.TField("C", "Tipo_id"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto(_Param.TiposDeCliente))
            ' Joins each customer to its type row on both company and type id.
            .Where(New AccesoDatos.TField("C", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("T", "Emp_id"))
            .Where(New AccesoDatos.TField("C", "Tipo_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("T", "Tipo_id"))
            .Where(_DifPuntos, AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TValue(0))

            .OrdenBy(New AccesoDatos.TField("T", "Tipo_Nombre"), AccesoDatos.TipoOrden.Ascendente)
            .OrdenBy(New AccesoDatos.TField("C", "Cliente_Nombre"), AccesoDatos.TipoOrden.Ascendente)
        End With

    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then

            ' A Nothing result adds no table, and a second table named ClientePuntos in _Datos
            ' would make Tables.Add throw.
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Ds As New DataTable("ClientePuntos")
        Dt.TableName = "ClientePuntos"
        _Ds = Dt.Copy
        Return _Ds

    End Function

End Class
