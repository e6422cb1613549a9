' Sums ordered, cancelled and received quantities of local purchase orders in state "AP" for one
' company, for a chosen set of branches and a creation-date range. The sums appear beside the
' branch and provider columns. Generar_Query builds the joined query on Me._Query. LlenarDataSet
' stores a copy of the resulting table under the name "Efectividad".
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros

Public Class TRepCom_EfectividadxProveedor

    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As WELVAVEX.AccesoTablas.TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        With Me._Query

            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("P", "Prov_Id", "Prov_Id"))
            .Selected(New TField("P", "Prov_Nombre", "Prov_Nombre"))

            ' These three sums are reported beside branch and provider, so each row can compare
            ' ordered quantity with what was cancelled and received.
            .Selected(New TSum(New TField("OD", "Detalle_Cantidad"), "Detalle_Cantidad"))
            .Selected(New TSum(New TField("OD", "Detalle_Cancelado"), "Detalle_Cancelado"))
            .Selected(New TSum(New TField("OD", "Detalle_Recibido"), "Detalle_Recibido"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Proveedor", "P", True))
            .From(New TFrom("Orden_Local_Encabezado", "OE", True))
            .From(New TFrom("Orden_Local_Detalle", "OD", True))

            .Where(New TField("OE", "Orden_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            .Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            ' Keeps only orders whose branch is in the parameter's Sucursales set.
            .Where(New TField("OE", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))
            ' Creation date is turned into YYYYMMDD text and compared as a string. Fecha_Inicio
            ' and Fecha_Fin must be in the same eight-digit form, and both bounds are inclusive.
            .Where(New TDateTOString(New TField("OE", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("OE", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMDD), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))

            ' Joins on company as well as branch or provider id, since those ids are scoped by
            ' company.
            .Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("OE", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            .Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            .Where(New TField("OE", "Prov_Id"), OperadoresFiltros.Igual, New TField("P", "Prov_Id"))

            .Where(New TField("OD", "Emp_Id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            .Where(New TField("OD", "Suc_Id"), OperadoresFiltros.Igual, New TField("OE", "Suc_Id"))
            .Where(New TField("OD", "Orden_Id"), OperadoresFiltros.Igual, New TField("OE", "Orden_Id"))

            ' Rows are ordered by provider name first, then branch name within each provider.
            .OrdenBy("P", "Prov_Nombre", TipoOrden.Ascendente)
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)

        End With

    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)

        If Not IsNothing(Dt) Then
            ' Renamed before copying so the copy added to _Datos is named "Efectividad". A null
            ' table adds nothing.
            Dt.TableName = "Efectividad"
            Me._Datos.Tables.Add(GenerarEncabezado(Dt))
        End If

    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable

        Dim Dtx As New DataTable("Efectividad")

        ' Copy gives _Datos an independent table with the same schema and rows, since a DataTable
        ' can belong to only one DataSet.
        Dtx = Dt.Copy

        Return Dtx

    End Function

End Class
