' Builds the summary local-order report, with one row per order header giving branch and supplier
' names, the order's dates, cost totals and state, and no article or line data. Generar_Query
' fills the inherited _Query from the inherited _Param. It uses the same company, branch, state
' and state-driven date filters as the detail report, but adds no article filter. LlenarDataSet
' names the result table Orden_Local_RE and adds it to the inherited _Datos.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos.Contable
Imports WELVAVEX.Catalogos
Public Class TRepInv_OrdenLocalResumen
    Inherits TReporteBase

    ''' <summary>
    ''' Passes the report parameters and the name "DsReportes" to the base constructor; the class
    ''' holds no fields.
    ''' </summary>
    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' With only the header and its two lookup tables, each order yields a single row, as long as
    ''' one branch and one supplier match each header's key pair.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        With _Query

            .Selected(New TField("OrdLoc", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("OrdLoc", "Prov_Id", "Prov_Id"))
            .Selected(New TField("P", "Prov_Nombre", "Prov_Nombre"))
            .Selected(New TField("OrdLoc", "Orden_Id", "Orden_Id"))
            .Selected(New TField("OrdLoc", "Orden_Fecha_Crea", "Orden_Fecha_Crea"))
            .Selected(New TField("OrdLoc", "Orden_Fecha_Aplica", "Orden_Fecha_Aplica"))
            .Selected(New TField("OrdLoc", "Orden_Fecha_Anula", "Orden_Fecha_Anula"))
            .Selected(New TField("OrdLoc", "Orden_Costo_Bruto", "Orden_Costo_Bruto"))
            .Selected(New TField("OrdLoc", "Orden_Descuento", "Orden_Descuento"))
            .Selected(New TField("OrdLoc", "Orden_ProntoPago", "Orden_ProntoPago"))
            .Selected(New TField("OrdLoc", "Orden_Impuesto", "Orden_Impuesto"))
            .Selected(New TField("OrdLoc", "Orden_Gasto", "Orden_Gasto"))
            .Selected(New TField("OrdLoc", "Orden_Costo_Neto", "Orden_Costo_Neto"))
            .Selected(New TField("OrdLoc", "Orden_Estado", "Orden_Estado"))

            ' These three tables are linked only by the key equalities in the Where calls below.
            .From(New TFrom("Orden_Local_Encabezado", "OrdLoc", True))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Proveedor", "P", True))

            ' Company and branch set scope the headers, and the branch and supplier rows are then
            ' matched on company plus their own key.
            .Where(New TField("OrdLoc", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("OrdLoc", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TField("S", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdLoc", "Emp_ID"))
            .Where(New TField("S", "Suc_ID"), OperadoresFiltros.Igual, New TField("OrdLoc", "Suc_ID"))

            .Where(New TField("P", "Emp_ID"), OperadoresFiltros.Igual, New TField("OrdLoc", "Emp_ID"))
            .Where(New TField("P", "Prov_Id"), OperadoresFiltros.Igual, New TField("OrdLoc", "Prov_Id"))

            ' Only the requested state is kept. RE and AP bound the apply date, GU the creation
            ' date and AN the cancellation date, and any other code adds no date range. The case
            ' match is upper-cased, while this equality uses the value as given.
            .Where(New TField("OrdLoc", "Orden_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
            Select Case _Param.Estado.ToUpper()
                Case "RE"
                    ' Bounds are inclusive and compared as fixed-width year-month-day text, so
                    ' Fecha_Inicio and Fecha_Fin must be in that text form.
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "GU"
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AP"
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Aplica"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
                Case "AN"
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
                    .Where(New TDateTOString(New TField("OrdLoc", "Orden_Fecha_Anula"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            End Select

            ' The sort uses branch name, not branch key, so two branches with the same name
            ' interleave by order number.
            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("OrdLoc", "Orden_Id", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A Nothing table adds nothing. Dt itself, renamed to Orden_Local_RE, goes into _Datos rather
    ''' than a copy, so it must not already belong to another DataSet.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Orden_Local_RE"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class
