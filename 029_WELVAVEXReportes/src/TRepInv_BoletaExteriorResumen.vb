Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos


Public Class TRepInv_BoletaExteriorResumen
    Inherits TReporteBase


#Region " Constructor "
    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub
#End Region

#Region " Metodos "
    'Sobrescribe el método que genera el Query, este reporte utiliza una función CASE
    Protected Overrides Sub Generar_Query()
        Dim Oscase As TCase

        'Nombre del estado
        Oscase = New TCase(New TField("A", "Boleta_Estado"), Nothing, "Boleta_Estado")
        ' Only these three state codes get a readable label, and the else branch is passed as
        ' Nothing.
        With Oscase
            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("CA"), New TValue("CALCULADO"))
        End With

        'Definición del query principal        
        With _Query
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            ' Calculo_Id is exposed under the name Orden_Id.
            .Selected(New TField("A", "Calculo_Id", "Orden_Id"))
            .Selected(New TField("A", "Boleta_Fecha"))
            .Selected(New TField("A", "Boleta_Subtotal"))
            .Selected(New TField("A", "Boleta_Descuento"))
            .Selected(New TField("A", "Boleta_Impuesto"))
            .Selected(New TField("A", "Boleta_Total"))
            .Selected(Oscase)
            ' Only the "GU" state reads the current table; every other state reads the history
            ' table, while the state filter below still applies to whichever table is chosen.
            If _Param.Estado.ToUpper = "GU" Then
                .From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
            Else
                .From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
            End If

            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Both dates are compared by day as year-month-day text, the form the date values
            ' take, so they sort in date order.
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

            ' A branch is keyed by company and branch; a warehouse also needs its own id, so all
            ' three are matched.
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            .OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

        End With
    End Sub


    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If IsNothing(Dt) Then Return
        ' The table is added under this name; when no table is returned, the dataset is left
        ' unchanged.
        Dt.TableName = "BoletaLocalResumen"
        _Datos.Tables.Add(Dt)
    End Sub

#End Region


End Class
