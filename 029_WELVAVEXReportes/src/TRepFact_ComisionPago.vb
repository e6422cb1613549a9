' Builds the commission payment report for one company, one year and month and a chosen set of
' commissions, and hands the fetched rows on as a table named ComisionPago. The constructor passes
' the parameters and the name DsReportes to TReporteBase. Generar_Query fills the inherited _Query
' from _Param, and LlenarDataSet takes the resulting DataTable and adds a copy of it to the
' inherited _Datos. Each payment row in A is joined through Where equalities to its commission in
' C, its branch in S and its salesperson in V.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Public Class TRepFact_ComisionPago
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Turns the numeric Comision_Calculo code of C into a label, where 1 reads Agente and 2
        ' reads Distribuido. The column keeps the name Comision_Calculo and is added to the select
        ' list further down.
        Dim Comision_Calculo As New TCase(New TField("C", "Comision_Calculo"), Nothing, "Comision_Calculo")

        With Comision_Calculo
            .AddWhen(New TValue(1), New TValue("Agente"))
            .AddWhen(New TValue(2), New TValue("Distribuido"))
        End With


        With _Query
            .Selected(New TField("A", "Emp_Id", "Emp_Id"))
            .Selected(New TField("A", "Comision_Id", "Comision_Id"))
            .Selected(New TField("A", "ComPago_Vend_Principal", "Vend_Principal"))
            .Selected(New TField("A", "ComPago_Monto_Vendido_Tot", "Total_Vendido"))
            .Selected(New TField("A", "ComPago_Porc_Sucursal", "Porc_Sucursal"))
            .Selected(New TField("A", "ComPago_Monto_Vendido", "Monto_Vendido"))
            .Selected(New TField("A", "ComPago_Monto_Comisionable", "Monto_Comisionable"))
            .Selected(New TField("A", "ComPago_Porc_Comision", "Porc_Comision"))
            .Selected(New TField("A", "ComPago_Monto_Comision", "Monto_Comision"))
            .Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("A", "ComPago_Fecha_Crea", "Fecha_Crea"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("V", "Vendedor_Nombre_Completo", "Vendedor_Nombre"))
            .Selected(New TField("C", "Comision_Nombre", "Comision_Nombre"))
            .Selected(Comision_Calculo)
            .Selected(New TField("A", "ComPago_Ano", "Ano"))
            .Selected(New TField("A", "ComPago_Mes", "Mes"))

            .From(New TFrom("COMI_Comision_Pago", "A", True))
            .From(New TFrom("COMI_Comision", "C", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Vendedor", "V", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            ' Example: if Comisiones holds 3 and 5, only payments of those two commissions remain,
            ' and the year and month filters below narrow them to one period.
            .Where(New TField("A", "Comision_Id"), OperadoresFiltros.En, New TConjunto(_Param.Comisiones))
            .Where(New TField("A", "ComPago_Ano"), OperadoresFiltros.Igual, New TField(_Param.Numero_Ano))
            .Where(New TField("A", "ComPago_Mes"), OperadoresFiltros.Igual, New TField(_Param.Numero_Mes))

            .Where(New TField("C", "Comision_Id"), OperadoresFiltros.Igual, New TField("A", "Comision_Id"))

            ' Sucursal and Vendedor are also matched on their own Emp_Id, so a branch or
            ' salesperson id joins only to the record of the requested company.
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("V", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("V", "Vendedor_Id"))

            ' Rows come out sorted by commission, so the payments of one commission sit together.
            .OrdenBy("A", "Comision_Id")
        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)

        ' If Dt is Nothing, no ComisionPago table is added to _Datos.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt1 As New DataTable("ComisionPago")

        ' Copy carries the table name over, so renaming Dt first is what gives the returned table
        ' the name ComisionPago.
        Dt.TableName = "ComisionPago"

        ' Adding the copy rather than Dt keeps Dt out of _Datos, since a DataTable can belong to
        ' only one DataSet.
        Dt1 = Dt.Copy

        Return Dt1
    End Function
End Class
