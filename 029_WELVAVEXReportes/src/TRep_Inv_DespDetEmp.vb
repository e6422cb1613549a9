' Builds a list of finished dispatches prepared by one user, written through the query-builder
' objects with no stored procedure. The query selects an order label, the dispatched line count,
' the start time, the finish time and the total preparation time. It reads the dispatch header (A)
' and the time records (B), which are joined by equality filters on five key columns. The rows are
' sorted by the time-record date. LlenarDataSet adds the result to the data set as PedidosXEmp.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRep_Inv_DespDetEmp
    Inherits TReporteBase
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "Ds_Despacho")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            ' The label is built from two nested concatenations joined by " - ". For example,
            ' Suc_Id 3, Pedido_ID 120 and SubPedido_ID 2 give an inner "120 - 2" (NumDoc) and an
            ' outer "3 - 120 - 2", returned as Pedido.
            .Selected(New TConcat(New TConvertToString(New TField("A", "Suc_Id", "Suc_Id")),
                                  New TConcat(New TConvertToString(New TField("A", "Pedido_ID", "Pedido_ID")),
                                              New TConvertToString(New TField("A", "SubPedido_ID", "SubPedido_ID")),
                                              "NumDoc", " - "), "Pedido", " - "))

            .Selected(New TField("A", "Desp_Original_Lineas", "Lineas_Desp"))
            .Selected(New TField("B", "Detalle_Fecha", "Fecha_Inicio"))
            .Selected(New TField("A", "Desp_Fecha_Fin_Preparado", "Fecha_Fin"))
            .Selected(New TField("A", "Desp_Tiempo_Preparacion", "Tiempo_Total"))

            ' The two sources are listed separately, and their join is expressed only through the
            ' B-to-A Where equalities further down.
            .From(New TFrom("Inv_despacho_Encabezado", "A", True))
            .From(New TFrom("Inv_despacho_Tiempo", "B", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Param.CEDI))

            ' The finish date is turned into yyyyMMdd text so that only the day counts and the
            ' time of day is ignored. The text comparison orders by date only if the parameter is
            ' in the same format. Both this bound and the next one compare against Fecha_Inicio,
            ' so only that single day passes.
            .Where(New TDateTOString(New TField("A", "Desp_Fecha_Fin_Preparado"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Desp_Fecha_Fin_Preparado"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Inicio))

            ' Only headers in state "FI" are included.
            .Where(New TField("A", "Desp_Estado_Despacho"), OperadoresFiltros.Igual, New TValue("FI"))

            .Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Param.CEDI))

            ' These five equalities pair each time record with its own header through the company,
            ' CEDI, branch, order and sub-order keys.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            .Where(New TField("B", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("B", "Pedido_Id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))
            .Where(New TField("B", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("A", "SubPedido_Id"))

            ' Keeping only records with state "IN" and Detalle_Id 1 leaves one time record per
            ' dispatch, and its Detalle_Fecha is reported as Fecha_Inicio.
            .Where(New TField("B", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("IN"))
            .Where(New TField("B", "Detalle_Id"), OperadoresFiltros.Igual, New TValue(1))

            ' Rows are limited to time records belonging to the user given in the parameters.
            .Where(New TField("B", "Detalle_Usuario_ID"), OperadoresFiltros.Igual, New TValue(_Param.Usuario))

            .OrdenBy(New TField("B", "Detalle_Fecha"), TipoOrden.Ascendente)

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "PedidosXEmp"
            ' The table itself is added, not a copy.
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
