' Lists invoice headers from the chosen branches and dates that are linked to any selected
' discount in Factura_Detalle_Descuento. Each row carries a type name from the general parameters,
' a composed document number, gross sales, discount percentage and net sales. The query is built
' directly in _Query. LlenarDataSet copies the result into _Datos as VentasTicketsConDesc.
Imports System
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports System.Data

Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES


Imports Welvavex.Parametros
Public Class TRepFact_VentasxTicketsConDesc
    Inherits TReporteBase


    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")

    End Sub


#Region "métodos"

    Protected Overrides Sub Generar_Query()
        With _Query


            ' CASE on Tipo_Id with no default. Its WHEN branches for types 1 to 4 are added only
            ' when Param.Load returns True.
            Dim FacturaTipo As New TCase(New TField("F", "Tipo_Id"), Nothing, "Tipo_Nombre")
            Dim Param As New TParametrosGeneral(_Transaccion.Conexion)
            If Param.Load Then
                With FacturaTipo
                    .AddWhen(New TValue(1), New TValue(Param.Param.Factura_Tipo1))
                    .AddWhen(New TValue(2), New TValue(Param.Param.Factura_Tipo2))
                    .AddWhen(New TValue(3), New TValue(Param.Param.Factura_Tipo3))
                    .AddWhen(New TValue(4), New TValue(Param.Param.Factura_Tipo4))
                End With

            End If

            ' Net sales build up step by step. Exp2 is impuesto + (exento + gravado); Exp6 adds
            ' gasto, Exp7 adds servicios, and Exp8 subtracts descuento. With exento 100, gravado
            ' 200, impuesto 39, gasto 10, servicios 5 and descuento 30, that gives 339, 349, 354,
            ' then 324.
            Dim Exp1 As New TExpOperation(New TField("F", "Factura_Exento_Bruto"), OperacionExp.Suma, New TField("F", "Factura_Gravado_Bruto"))
            Dim Exp2 As New TExpOperation(New TField("F", "Factura_Impuesto"), OperacionExp.Suma, Exp1)
            Dim Exp3 As New TExpOperation(New TField("F", "Factura_Descuento"), OperacionExp.Mult, New TValue(100))
            Dim Exp4 As New TExpOperation(New TField("F", "Factura_Exento_Bruto"), OperacionExp.Suma, New TField("F", "Factura_Gravado_Bruto"))
            ' Porcentaje is descuento*100 / (exento + gravado), so descuento 30 on a gross of 300
            ' gives 10.
            Dim Exp5 As New TExpOperation(Exp3, OperacionExp.Div, Exp4, "Porcentaje")
            Dim Exp6 As New TExpOperation(Exp2, OperacionExp.Suma, New TField("F", "Factura_Gasto"), "Ventas_Gastos")
            Dim Exp7 As New TExpOperation(Exp6, OperacionExp.Suma, New TField("F", "Factura_Servicios"), "Ventas_Servicios")
            Dim Exp8 As New TExpOperation(Exp7, OperacionExp.Resta, New TField("F", "Factura_Descuento"), "Ventas_Netas")
            ' Venta_Bruta is exento + gravado, before tax, expenses and discount.
            Dim Exp9 As New TExpOperation(New TField("F", "Factura_Exento_Bruto", "Venta_Bruta"), OperacionExp.Suma, New TField("F", "Factura_Gravado_Bruto", ""), "Venta_Bruta")

            ' The table prefix holds the word Distinct, which ends up ahead of the first column.
            ' This collapses repeats when one header matches several discount rows.
            .Selected(New TField("Distinct F", "Tipo_Id", "Tipo_Id"))
            .Selected(FacturaTipo)
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("F", "Cliente_Id", "Cliente_Id"))
            .Selected(New TField("F", "Factura_Cliente", "Factura_Cliente"))
            .Selected(New TField("F", "Caja_Id", "Caja_Id"))
           ' Document label: the Tipo_Id as text, then " - ", then the number TNumDocumento builds
           ' from the branch, till and invoice ids.
           .Selected(New TConcat(New TConvertToString(New TField("F", "Tipo_Id", "Tipo_Id")), New TNumDocumento("F", "Suc_ID", "F", "Caja_Id", "F", "Factura_Id", "Factura_id"), "Factura_id", " - "))
            .Selected(New TField("F", "Factura_Fecha", "Factura_Fecha"))
            .Selected(New TField("F", "Factura_Costo", "Factura_Costo"))
            .Selected(Exp9)
            .Selected(New TField("F", "Factura_Descuento", "Factura_Descuento"))
            .Selected(Exp5)
            .Selected(Exp8)
            .Selected(New TField("F", "Factura_Impuesto", "Impuesto"))
            .Selected(New TField("F", "Factura_Gasto", "Factura_Gasto"))
            .Selected(New TField("F", "Factura_Servicios", "Factura_Servicio"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Factura_Encabezado", "F", True))
            .From(New TFrom("Factura_Detalle_Descuento", "D", True))

            .Where(New TField("S", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("F", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            ' Only document types 1, 4 and 2 are included.
            .Where(New TField("F", "TipoDoc_id"), OperadoresFiltros.En, New TConjunto(1 & "," & 4 & "," & 2))
            .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Factura_Fecha is turned into YYYYMMdd text before comparison, which drops the time
            ' part. Both bounds are inclusive.
            .Where(New TDateTOString(New TField("F", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("F", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' The discount detail joins on the full header key: company, document type, branch,
            ' till and invoice id.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            .Where(New TField("D", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("F", "TipoDoc_id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
            .Where(New TField("D", "Caja_Id"), OperadoresFiltros.Igual, New TField("F", "Caja_Id"))
            .Where(New TField("D", "Factura_Id"), OperadoresFiltros.Igual, New TField("F", "Factura_Id"))

            ' Keeps only headers carrying one of the selected discount ids.
            .Where(New TField("D", "Descuento_Id"), OperadoresFiltros.En, New TConjunto(_Param.Descuentos))

            .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)

        End With
    End Sub

    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            _Datos.Tables.Add(GenerarEncabezado(Dt))

        End If
    End Sub

    ''' <summary>
    ''' Dt is renamed before Dt.Copy, so the returned copy is named VentasTicketsConDesc.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As Data.DataTable) As Data.DataTable
        Dim TDest As New Data.DataTable("VentasTicketsConDesc")
        Dt.TableName = "VentasTicketsConDesc"

        TDest = Dt.Copy
        Return TDest
    End Function
#End Region


End Class
