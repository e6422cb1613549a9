Imports Tablas = WELVAVEX.AccesoDatos

Public Class TRepFact_ClientesPuntos
    Inherits WELVAVEX.Reportes.TReporteBase
    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
    Protected Overrides Sub Generar_Query()

        ' This is the current balance, earned minus redeemed. For example, 150 earned and 40
        ' redeemed gives 110.
        Dim _DifPuntos As New Tablas.TExpOperation(New Tablas.TField("C", "Cliente_Punto_Gl_Ganado"), Tablas.OperacionExp._menos, New Tablas.TField("C", "Cliente_Punto_Gl_Canjeado"))

        With _Query
            .Selected(New Tablas.TField("C", "Tipo_id", "Tipo_id"))
            .Selected(New Tablas.TField("T", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(New Tablas.TField("C", "Cliente_Id", "Cliente_Id"))
            .Selected(New Tablas.TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New Tablas.TField("C", "Cliente_Punto_Gl_Canjeado", "Cliente_Punto_Gl_Canjeado"))
            .Selected(New Tablas.TField("C", "Cliente_Punto_Gl_Ganado", "Cliente_Punto_Gl_Ganado"))

            .From(New Tablas.TFrom("Tipo_Cliente", "T", True))
            .From(New Tablas.TFrom("Cliente", "C", True))

            .Where(New Tablas.TField("C", "Emp_id"), Tablas.OperadoresFiltros._Igual, New Tablas.TValue(_Param.Empresa))
            ' Customer ids are bounded inclusively by Valor_Minimo and Valor_Maximo, which are
            ' passed as text.
            .Where(New Tablas.TField("C", "Cliente_ID"), Tablas.OperadoresFiltros._Mayor_Igual, New Tablas.TConjunto(CStr(_Param.Valor_Minimo)))
            .Where(New Tablas.TField("C", "Cliente_ID"), Tablas.OperadoresFiltros._Menor_Igual, New Tablas.TConjunto(CStr(_Param.Valor_Maximo)))

            .Where(New Tablas.TField("C", "Tipo_id"), Tablas.OperadoresFiltros._In, New Tablas.TConjunto(_Param.TiposDeCliente))
            .Where(New Tablas.TField("C", "Tipo_id"), Tablas.OperadoresFiltros._In, New Tablas.TConjunto(_Param.TiposDeCliente))
            .Where(New Tablas.TField("C", "Emp_id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("T", "Emp_id"))
            .Where(New Tablas.TField("C", "Tipo_id"), Tablas.OperadoresFiltros._Igual, New Tablas.TField("T", "Tipo_id"))
            ' Customers whose balance is exactly zero are dropped. A negative balance, from
            ' redeeming more than was earned, still appears.
            .Where(_DifPuntos, Tablas.OperadoresFiltros._Distinto, New Tablas.TValue(0))

            ' Rows are sorted by customer type name, then by customer name within each type.
            .OrdenBy(New Tablas.TField("T", "Tipo_Nombre"), Tablas.TipoOrden._ASC)
            .OrdenBy(New Tablas.TField("C", "Cliente_Nombre"), Tablas.TipoOrden._ASC)
        End With

    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)

        If Not IsNothing(Dt) Then

            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim _Ds As New DataTable("ClientePuntos")
        ' Dt.Copy keeps Dt's name, so Dt is renamed before copying.
        Dt.TableName = "ClientePuntos"
        _Ds = Dt.Copy
        Return _Ds

    End Function

End Class
