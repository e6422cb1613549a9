' Builds a per-customer report for one company. It counts the orders whose Estatus_Id is 'T' and
' that were registered within a date range, and sums their totals, next to each customer's id,
' name and Cliente_Ultima_Orden value. Generar_Query fills the inherited _Query with columns,
' tables and filters. LlenarDataSet then stores a renamed copy of the resulting table in the
' inherited _Datos.
Imports WELVAVEX.AccesoDatos

Public Class TRepExp_ClienteFrecuente
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("C", "Cliente_Id"))
            .Selected(New TField("C", "Cliente_Nombre"))
            .Selected(New TField("X", "Cliente_Ultima_Orden"))

            .Selected(New TCount(New TField("*"), "Pedidos"))
            .Selected(New TSum(New TField("O", "Orden_Total"), "Total"))

            .From(New TFrom("Exp_Orden_Encabezado", "O", True))
            .From(New TFrom("Cliente", "C", True))
            .From(New TFrom("Exp_Cliente", "X", True))
            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("O", "Estatus_Id"), OperadoresFiltros.Igual, New TValue("'T'"))
            ' Both date bounds are inclusive, so orders registered exactly on Fecha_Inicio or
            ' Fecha_Fin are counted.
            .Where(New TField("O", "Orden_Inicio_Registro"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("O", "Orden_Inicio_Registro"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' Every join pairs on Emp_Id as well as Cliente_Id, so a customer of another company
            ' with the same id never matches.
            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("O", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("X", "Emp_Id"))
            .Where(New TField("O", "Cliente_Id"), OperadoresFiltros.Igual, New TField("X", "Cliente_Id"))

        End With
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As Data.DataTable)
        If Not IsNothing(Dt) Then
            ' The name is set before copying so the copy returned by GenerarEncabezado carries it;
            ' when Dt is Nothing no table is added.
            Dt.TableName = "ClienteFrecuente"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim Tabla As New Data.DataTable("ClienteFrecuente")
        Tabla = Dt.Copy()

        Return Tabla
    End Function
End Class
