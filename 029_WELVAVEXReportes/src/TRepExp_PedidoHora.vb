' Counts orders with status 'T' and sums their totals for each call center and each hour in which
' order registration started, within a date range. The query is built in the inherited _Query, and
' LlenarDataSet stores a copy of the result in _Datos as PedidoHora.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepExp_PedidoHora
    Inherits TReporteBase
#Region "Constructor"
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub
#End Region

#Region "Query"
    Protected Overrides Sub Generar_Query()
        With _Query
            .Selected(New TField("O", "CC_Id"))
            .Selected(New TField("C", "CC_Nombre"))
            ' Hora is the hour part of the registration start, so an order registered at 14:35 is
            ' counted in hour 14.
            .Selected(New TDatePart(New TField("O", "Orden_Inicio_Registro"), PartOfDate.HH, "Hora"))
            ' Pedidos counts rows per group and Venta adds up Orden_Total.
            .Selected(New TCount(New TField("*"), "Pedidos"))
            .Selected(New TSum(New TField("O", "Orden_Total"), "Venta"))


            .From(New TFrom("Exp_Orden_Encabezado", "O", True))
            .From(New TFrom("Exp_CallCenter", "C", True))
            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("O", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Param.CallCenter))
            ' The inclusive range applies to the registration start time, not the completion date
            ' used by the location report.
            .Where(New TField("O", "Orden_Inicio_Registro"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TField("O", "Orden_Inicio_Registro"), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("O", "Estatus_Id"), OperadoresFiltros.Igual, New TValue("'T'"))

            .Where(New TField("O", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("O", "CC_Id"), OperadoresFiltros.Igual, New TField("C", "CC_Id"))

            ' Rows are ordered by call center id and then by the Hora alias, with an empty prefix
            ' because Hora is an output column.
            .OrdenBy("O", "CC_Id")
            .OrdenBy("", "Hora")

        End With

    End Sub
#End Region

#Region "DataSet"
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "PedidoHora"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Resultado As New DataTable("PedidoHora")
        Resultado = Dt.Copy
        Return Resultado
    End Function
#End Region
End Class
