' Builds a log report of web pre-invoice activity. Generar_Query fills the inherited _Query with
' log columns, joined to user and seller names and filtered by company, the seller list and a
' start-date range. The result comes back through LlenarDataSet, which adds a renamed copy of it
' to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRepBitacoraAgenteWeb
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query
            .Selected(New TField("A", "Fecha_Inicia", "Fecha_Inicia"))
            .Selected(New TField("A", "Fecha_Finaliza", "Fecha_Finaliza"))
            .Selected(New TField("A", "Prefactura_Id", "Prefactura_Id"))
            .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("A", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("A", "Vendedor_Id", "Vendedor_Id"))
            .Selected(New TField("A", "Comentario", "Comentario"))
            .Selected(New TField("B", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("C", "Vendedor_Nombre", "Vendedor_Nombre"))
            .Selected(New TField("C", "Vendedor_Apellido1", "Vendedor_Apellido1"))
            .Selected(New TField("C", "Vendedor_Apellido2", "Vendedor_Apellido2"))

            .From(New TFrom("Pv_Prefactura_Web_Bitacora", "A", True))
            .From(New TFrom("Seg_Usuario", "B", True))
            .From(New TFrom("Vendedor", "C", True))


            ' The three tables are joined through these WHERE equalities rather than explicit
            ' joins, so a log row whose user or seller has no match is left out. The seller is
            ' matched on company as well as on id.
            .Where(New TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New TField("B", "Usuario_Id"))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("C", "Vendedor_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.En, New TConjunto(_Param.Vendedores))

            ' Fecha_Inicia is cut to its yyyyMMdd text before comparing, so the time of day is
            ' ignored and both ends cover whole days. That text sorts in the same order as the
            ' dates it comes from.
            .Where(New TDateTOString(New TField("A", "Fecha_Inicia"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Fecha_Inicia"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))


        End With

    End Sub


    Protected Overrides Sub LlenarDataSet(Dt As System.Data.DataTable)

        ' A Nothing table adds nothing, leaving _Datos unchanged.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable

        Dim NuevoDt As New DataTable
        ' DataTable.Copy keeps the source table's name, so the copy is named "BitacoraAgenteWeb"
        ' whether the name is set before or after copying.
        Dt.TableName = "BitacoraAgenteWeb"
        NuevoDt = Dt.Copy
        NuevoDt.TableName = "BitacoraAgenteWeb"

        Return NuevoDt
    End Function


End Class
