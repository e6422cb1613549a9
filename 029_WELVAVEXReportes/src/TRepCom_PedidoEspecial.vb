Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

''' <summary>
''' Special orders report. Each row is one detail line of an order, with its branch name and the
''' order's creation date.
''' </summary>
Public Class TRepCom_PedidoEspecial
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With _Query
            'Seleccionando los Campos del Reporte de Pedidos Especiales
            .Selected(New TField("C", "Emp_Id", "Emp_Id"))
            .Selected(New TField("C", "Suc_Id", "Suc_Id"))
            .Selected(New TField("C", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("A", "Pedido_Fecha_Crea", "Pedido_Fecha_Crea"))
            .Selected(New TField("B", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("B", "Articulo_Nombre", "Articulo_Nombre"))
            .Selected(New TField("B", "Detalle_Cantidad", "Detalle_Cantidad"))

            .From(New TFrom("INV_Pedidos_Esp_Encabezado", "A", True))
            .From(New TFrom("INV_Pedidos_Esp_Detalle", "B", True))
            .From(New TFrom("Sucursal", "C", True))

            ' All three columns must match, so an order id is only paired with detail lines of
            ' the same company and branch.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            .Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TField("B", "Pedido_Id"))

            ' The branch is joined on the header's company and branch, which supplies
            ' Suc_Nombre.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Each upper bound is applied, so a row must be on or before the day of Fecha_Fin (the
            ' date alone, as yyyymmdd text, so any time of that day passes) and also before the
            ' day after it.
            .Where(New TField("A", "Pedido_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Pedido_Fecha_Crea")), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("A", "Pedido_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.AddDays(1)))

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        ' When no table comes back, nothing is added to _Datos.
        If (Not IsNothing(Dt)) Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim Dt_Enc As New DataTable

        ' This is the name the table carries in _Datos.
        Dt.TableName = "Retiro_Diversificado"
        ' The copy has no owning DataSet, so adding it to _Datos works even if Dt already
        ' belongs to one.
        Dt_Enc = Dt.Copy()
        Dt_Enc.TableName = "Retiro_Diversificado"

        'Retornando Informacion 
        Return Dt_Enc

    End Function

End Class
