' Builds a query of apartados whose due date falls in a requested range, and hands the result back
' as a table named Apartado. Generar_Query fills the inherited _Query with columns, tables, join
' conditions and filters taken from _Param. LlenarDataSet takes a result table and, through
' GenerarEncabezado, adds a renamed copy of it to _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data

Public Class TRepFact_ApartadosAVencer
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("E", "Emp_Nombre", "Emp_Nombre"))
            .Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre", "Cliente_Nombre"))
            .Selected(New TField("A", "Caja_Id", "Caja_Id"))
            ' Factura_Id is exposed under the alias Apartado_Id, and the total and balance as
            ' Monto and Saldo; these aliases are the column names the result table carries.
            .Selected(New TField("A", "Factura_Id", "Apartado_Id"))
            .Selected(New TField("A", "Apdo_Total", "Monto"))
            .Selected(New TField("A", "Apdo_Saldo", "Saldo"))
            .Selected(New TField("A", "Apdo_Fecha", "Fecha"))
            .Selected(New TNumDocumento("A", "Suc_ID", "A", "Caja_Id", "A", "Factura_Id", "Documento"))
            .Selected(New TField("A", "Apdo_Vencimiento", "Vencimiento"))
            ' This is a constant column, so every row carries the same report title.
            .Selected(New TValue("Apartados próximos a vencer", "Nombre_Reporte"))

            .From(New TFrom("Empresa", "E", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Apartado", "A", True))
            .From(New TFrom("Cliente", "C", True))

            ' The tables are related only through these equality conditions between aliases, and
            ' the company itself comes from _Param.Empresa.
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("S", "Emp_ID"))
            ' Rows whose TipoDoc_id is 0 are left out.
            .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("A", "Suc_ID"), OperadoresFiltros.Igual, New TField("S", "Suc_ID"))
            ' Only rows whose Apdo_Estado is exactly "PE" are kept.
            .Where(New TField("A", "Apdo_Estado"), OperadoresFiltros.Igual, New TValue("PE"))
            ' The due date is turned into a year-month-day digit string and compared as text with
            ' Fecha_Inicio and Fecha_Fin, so those parameters must use the same format; both
            ' bounds are inclusive.
            .Where(New TDateTOString(New TField("A", "Apdo_Vencimiento"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Apdo_Vencimiento"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("C", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            ' The client id is bounded by Valor_Minimo and Valor_Maximo, both ends inclusive;
            ' these are passed as TField text rather than TValue.
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.MayorOIgual, New TField(CStr(_Param.Valor_Minimo)))
            .Where(New TField("C", "Cliente_Id"), OperadoresFiltros.MenorOIgual, New TField(CStr(_Param.Valor_Maximo)))

            .OrdenBy("A", "Apdo_Fecha", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' A null table adds nothing to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Renames the incoming table to "Apartado" and returns a copy, so the caller's table also
    ''' keeps the new name; the copy can be added to _Datos because a DataTable may belong to only
    ''' one DataSet.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim Table As New DataTable("Apartado")
        Dt.TableName = "Apartado"
        Table = Dt.Copy
        Return Table
    End Function

End Class
