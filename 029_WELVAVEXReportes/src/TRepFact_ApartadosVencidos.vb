' Builds the query for `Apartado` rows whose due date has passed. They belong to one company and
' its chosen branches, have `Apdo_Estado` "PE" and a `TipoDoc_id` other than 0, and fall in a
' client id range. Each row carries company, branch and client names, a combined document number,
' amounts and dates, ordered by `Apdo_Fecha`. The query is built with the base class's `_Query`
' builder. `LlenarDataSet` then takes the result table, renames it "Apartado" and adds a copy to
' `_Datos`. It differs from the "con saldo" query only in the due-date filter and the report name.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Public Class TRepFact_ApartadosVencidos
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub
    Protected Overrides Sub Generar_Query()

        With _Query

            ' Inside `With _Query`, the `_Query.` prefix and the bare `.` prefix reach the same
            ' object, so both forms add to one query.
            _Query.Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            _Query.Selected(New TField("E", "Emp_Nombre", "Emp_Nombre"))

            _Query.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            _Query.Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))

            ' "Documento" combines `A`'s `Suc_ID`, `Caja_Id` and `Factura_Id` into one value
            ' through `TNumDocumento`.
            .Selected(New TNumDocumento("A", "Suc_ID", "A", "Caja_Id", "A", "Factura_Id", "Documento"))
            _Query.Selected(New TField("A", "Caja_Id", "Caja_Id"))
            _Query.Selected(New TField("A", "Factura_Id", "Apartado_Id"))


            _Query.Selected(New TField("A", "Apdo_Total", "Monto"))
            _Query.Selected(New TField("A", "Apdo_Saldo", "Saldo"))
            _Query.Selected(New TField("A", "Apdo_Fecha", "Fecha"))
            _Query.Selected(New TField("A", "Apdo_Vencimiento", "Vencimiento"))

            ' Every row gets the same `Nombre_Reporte` text.
            _Query.Selected(New TValue("Apartados Vencidos", "Nombre_Reporte"))

            ' These tables are joined by the equality conditions in `Where`, not here.
            _Query.From(New TFrom("Empresa", "E", True))
            _Query.From(New TFrom("Sucursal", "S", True))
            _Query.From(New TFrom("Apartado", "A", True))
            _Query.From(New TFrom("Cliente", "C", True))

            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' These conditions tie `A` to its company and branch. The branch filter on `S` then
            ' also limits `A`.
            .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Only rows with `Apdo_Estado` "PE" are listed.
            .Where(New TField("A", "Apdo_Estado"), OperadoresFiltros.Igual, New TValue("PE"))

            ' The due date is turned into text with FormatoFechas.YYYYMMdd and compared as
            ' text. Fecha_Inicio must use that same format for the order to hold. A due date equal
            ' to Fecha_Inicio is not listed.
            .Where(New TDateTOString(New TField("A", "Apdo_Vencimiento"), FormatoFechas.YYYYMMdd), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Inicio))


            ' The client is matched on both company and id, so a client id reused in another
            ' company does not join.
            .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

            ' Both ends of the range are inclusive. For example, a minimum of 5 and a maximum of 5
            ' list only client 5.
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Valor_Minimo))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Valor_Maximo))


            .OrdenBy("A", "Apdo_Fecha")

        End With

    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)

        ' A Nothing table leaves `_Datos` without an "Apartado" table.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If

    End Sub

    ''' <summary>
    ''' Renames `Dt` itself to "Apartado" before copying it, so both the caller's table and the
    ''' returned copy carry that name. The empty table created on the next line is discarded.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Encabezado As New DataTable("Apartado")

        Dt.TableName = "Apartado"
        Dt_Encabezado = Dt.Copy

        Return Dt_Encabezado

    End Function

End Class
