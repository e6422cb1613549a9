#Region "Importaciones"
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
#End Region

''' <summary>
''' Report of closed shifts per branch, register and cashier, with sales, payment and withdrawal
''' totals, optionally filtered by the cash difference.
''' </summary>
Public Class TRepFact_CierreXCajero_FaltanteSobrante

    Inherits TReporteBase
#Region "Atributos"
    Private _TQueryDetalle As TQuery
    Private _Tipo As Integer
#End Region

#Region "Constructores"
    ''' <summary>
    ''' Permite la inicializacion de los parametros de reportes
    ''' </summary>
    ''' <param name="pParamRep">Parametros de reportes a inicializar</param>
    ''' <remarks></remarks>
    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
        Me._TQueryDetalle = New TQuery(Me._Transaccion.Conexion)
    End Sub
#End Region

#Region "Metodos Generador"
    ''' <summary>
    ''' Builds an inner query with totals and the optional cash difference filter, then an outer
    ''' query that sums and orders its rows.
    ''' </summary>
    Protected Overrides Sub Generar_Query()


        'SUBSELECT OTRAS FORMAS DE PAGO
        Dim FormasPagoOtros As New TExpOperation(
                 New TSum(New TField("CI", "Cierre_FP_Efectivo")),
                 OperacionExp.Suma,
                 New TSum(New TField("CI", "Cierre_FP_Tarjeta"))
                 )

        FormasPagoOtros = New TExpOperation(
              FormasPagoOtros,
              OperacionExp.Suma,
              New TSum(New TField("CI", "Cierre_FP_Cheque"))
              )

        FormasPagoOtros = New TExpOperation(
              FormasPagoOtros,
              OperacionExp.Suma,
              New TSum(New TField("CI", "Cierre_FP_Cupon"))
              )

        FormasPagoOtros = New TExpOperation(
              FormasPagoOtros,
              OperacionExp.Suma,
              New TSum(New TField("CI", "Cierre_FP_Monedero"))
              )

        ' The opening cash is added to the payment total so it is subtracted in the difference,
        ' since it is in the drawer without being a sale.
        FormasPagoOtros = New TExpOperation(
              FormasPagoOtros,
              OperacionExp.Suma,
              New TSum(New TField("CI", "Cierre_Monto_Apertura_Efect"))
        )

        FormasPagoOtros = New TExpOperation(
              FormasPagoOtros,
              OperacionExp.Suma,
              New TSum(New TField("CI", "Cierre_FP_NotaCredito"))
              )

        'SUBSELECT RETIROS OTRAS FORMAS DE PAGO
        Dim RetOtrosFP As New TExpOperation(
                 New TSum(New TField("CI", "Cierre_Ret_Efectivo")),
                 OperacionExp.Suma,
                 New TSum(New TField("CI", "Cierre_Ret_Tarjeta"))
                 )

        RetOtrosFP = New TExpOperation(
                 RetOtrosFP,
                 OperacionExp.Suma,
                 New TSum(New TField("CI", "Cierre_Ret_Cheque"))
                 )

        RetOtrosFP = New TExpOperation(
                 RetOtrosFP,
                 OperacionExp.Suma,
                 New TSum(New TField("CI", "Cierre_Ret_Cupon"))
                 )

        RetOtrosFP = New TExpOperation(
                 RetOtrosFP,
                 OperacionExp.Suma,
                 New TSum(New TField("CI", "Cierre_Ret_Monedero"))
                 )

        RetOtrosFP = New TExpOperation(
                 RetOtrosFP,
                 OperacionExp.Suma,
                 New TSum(New TField("CI", "Cierre_Ret_NotaCredito"))
                 )

        'SUBSELECT FALTANTES SOBRANTES
        Dim vFaltanteSobrante As New TExpOperation(
                 RetOtrosFP,
                 OperacionExp.Resta,
                    FormasPagoOtros
                 )

        Dim CantMontoNC As TQuery = New TQuery(Me._Transaccion.Conexion)

        With CantMontoNC

            ' Every alias in this subquery must match a name the outer query reads through "A". A
            ' renamed alias leaves the outer field without a source.
            .Selected(New TField("S", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("C", "Caja_Id", "Caja_Id"))
            .Selected(New TField("C", "Caja_Nombre", "Caja_Nombre"))
            .Selected(New TField("U", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("U", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("CI", "Cierre_Id", "Cierre_Id"))
            .Selected(New TField("CI", "Cierre_Fecha_Cierre", "Cierre_Fecha_Cierre"))
            .Selected(New TSum(New TField("CI", "Cierre_Articulos"), "Cierre_Articulos"))
            .Selected(New TSum(New TField("CI", "Cierre_Costo"), "Cierre_Costo"))
            .Selected(New TSum(New TField("CI", "Cierre_Exento"), "Cierre_Exento"))
            .Selected(New TSum(New TField("CI", "Cierre_Exento_Bruto"), "Cierre_Exento_Bruto"))
            .Selected(New TSum(New TField("CI", "Cierre_Gravado"), "Cierre_Gravado"))
            .Selected(New TSum(New TField("CI", "Cierre_Gravado_Bruto"), "Cierre_Gravado_Bruto"))
            .Selected(New TSum(New TField("CI", "Cierre_Subtotal"), "Cierre_Subtotal"))
            .Selected(New TSum(New TField("CI", "Cierre_Descuento"), "Cierre_Descuento"))
            .Selected(New TSum(New TField("CI", "Cierre_Impuesto"), "Cierre_Impuesto"))
            .Selected(New TSum(New TField("CI", "Cierre_Gasto"), "Cierre_Gasto"))
            .Selected(New TSum(New TField("CI", "Cierre_Total_Sin_Redondeo"), "Cierre_Total_Sin_Redondeo"))
            .Selected(New TSum(New TField("CI", "Cierre_Total"), "Cierre_Total"))
            .Selected(New TSum(New TField("CI", "Cierre_FP_Efectivo"), "Cierre_FP_Efectivo"))
            .Selected(New TSum(New TField("CI", "Cierre_FP_Tarjeta"), "Cierre_FP_Tarjeta"))
            .Selected(New TSum(New TField("CI", "Cierre_FP_Cheque"), "Cierre_FP_Cheque"))
            .Selected(New TSum(New TField("CI", "Cierre_FP_Cupon"), "Cierre_FP_Cupon"))
            .Selected(New TSum(New TField("CI", "Cierre_FP_Monedero"), "Cierre_FP_Monedero"))
            .Selected(New TSum(New TField("CI", "Cierre_FP_NotaCredito"), "Cierre_FP_NotaCredito"))
            .Selected(New TSum(New TField("CI", "Cierre_Ret_Efectivo"), "Cierre_Ret_Efectivo"))
            .Selected(New TSum(New TField("CI", "Cierre_Ret_Tarjeta"), "Cierre_Ret_Tarjeta"))
            .Selected(New TSum(New TField("CI", "Cierre_Ret_Cheque"), "Cierre_Ret_Cheque"))
            .Selected(New TSum(New TField("CI", "Cierre_Ret_Cupon"), "Cierre_Ret_Cupon"))
            .Selected(New TSum(New TField("CI", "Cierre_Ret_Monedero"), "Cierre_Ret_Monedero"))
            .Selected(New TSum(New TField("CI", "Cierre_Ret_NotaCredito"), "Cierre_Ret_NotaCredito"))
            .Selected(New TSum(New TField("CI", "Cierre_Devoluciones"), "Cierre_Devoluciones"))
            .Selected(New TSum(New TField("CI", "Cierre_Redondeo"), "Cierre_Redondeo"))
            ' The alias here is Monto_Apertura, not the column name, and the outer query sums it
            ' by that alias, so both must change together.
            .Selected(New TSum(New TField("CI", "Cierre_Monto_Apertura_Efect"), "Monto_Apertura"))
            ' This is a constant 0 for every row, so the outer sum of Recibos is always 0 in this
            ' report. The column is still selected so it exists under that name.
            .Selected(New TValue(0, "Recibos"))
            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Caja", "C", True))
            .From(New TFrom("Seg_Usuario", "U", True))
            .From(New TFrom("Caja_Cierre", "CI", True))
            ' Only branches are filtered by company. Registers and shifts follow through the
            ' equalities below.
            .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Cierre"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("CI", "Cierre_Fecha_Cierre"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' The tables are only listed in From, and they are joined by these equalities.
            ' Dropping any of them multiplies rows across companies, branches or registers and
            ' inflates every sum.
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("CI", "Usuario_Id"), OperadoresFiltros.Igual, New TField("U", "Usuario_Id"))
            .Where(New TField("CI", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            .Where(New TField("CI", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            .Where(New TField("CI", "Caja_Id"), OperadoresFiltros.Igual, New TField("C", "Caja_Id"))
            ' Only shifts in state CLOSE are counted, so shifts still open never enter the totals.
            .Where(New TField("CI", "Cierre_Estado"), OperadoresFiltros.Igual, New TValue("CLOSE"))

            ' The difference is withdrawals minus payments plus opening cash. For example, cash
            ' 800 + card 200 + opening 100 = 1100, and withdrawn cash 850 + card 200 = 1050, so
            ' 1050 - 1100 = -50. Value 1 keeps shifts where this is not zero, value 2 keeps those
            ' below zero, and any other value adds no filter, so every shift is kept.
            If _Param.FaltanteSobrante = 1 Then
                .Having(vFaltanteSobrante, OperadoresFiltros.Diferente, New TValue(0))
            ElseIf _Param.FaltanteSobrante = 2 Then
                .Having(vFaltanteSobrante, OperadoresFiltros.Menor, New TValue(0))
            End If

        End With

        ' The outer query re-sums the subquery columns under the same names.
        With _Query
            .Selected(New TField("A", "Suc_Id", "Suc_Id"))
            .Selected(New TField("A", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("A", "Caja_Id", "Caja_Id"))
            .Selected(New TField("A", "Caja_Nombre", "Caja_Nombre"))
            .Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            .Selected(New TField("A", "Usuario_Nombre", "Usuario_Nombre"))
            .Selected(New TField("A", "Cierre_Id", "Cierre_Id"))
            .Selected(New TField("A", "Cierre_Fecha_Cierre", "Cierre_Fecha_Cierre"))
            .Selected(New TSum(New TField("A", "Cierre_Articulos"), "Cierre_Articulos"))
            .Selected(New TSum(New TField("A", "Cierre_Costo"), "Cierre_Costo"))
            .Selected(New TSum(New TField("A", "Cierre_Exento"), "Cierre_Exento"))
            .Selected(New TSum(New TField("A", "Cierre_Exento_Bruto"), "Cierre_Exento_Bruto"))
            .Selected(New TSum(New TField("A", "Cierre_Gravado"), "Cierre_Gravado"))
            .Selected(New TSum(New TField("A", "Cierre_Gravado_Bruto"), "Cierre_Gravado_Bruto"))
            .Selected(New TSum(New TField("A", "Cierre_Subtotal"), "Cierre_Subtotal"))
            .Selected(New TSum(New TField("A", "Cierre_Descuento"), "Cierre_Descuento"))
            .Selected(New TSum(New TField("A", "Cierre_Impuesto"), "Cierre_Impuesto"))
            .Selected(New TSum(New TField("A", "Cierre_Gasto"), "Cierre_Gasto"))
            .Selected(New TSum(New TField("A", "Cierre_Total_Sin_Redondeo"), "Cierre_Total_Sin_Redondeo"))
            .Selected(New TSum(New TField("A", "Cierre_Total"), "Cierre_Total"))
            .Selected(New TSum(New TField("A", "Cierre_Redondeo"), "Cierre_Redondeo"))
            .Selected(New TSum(New TField("A", "Cierre_FP_Efectivo"), "Cierre_FP_Efectivo"))
            .Selected(New TSum(New TField("A", "Cierre_FP_Tarjeta"), "Cierre_FP_Tarjeta"))
            .Selected(New TSum(New TField("A", "Cierre_FP_Cheque"), "Cierre_FP_Cheque"))
            .Selected(New TSum(New TField("A", "Cierre_FP_Cupon"), "Cierre_FP_Cupon"))
            .Selected(New TSum(New TField("A", "Cierre_FP_Monedero"), "Cierre_FP_Monedero"))
            .Selected(New TSum(New TField("A", "Cierre_FP_NotaCredito"), "Cierre_FP_NotaCredito"))
            .Selected(New TSum(New TField("A", "Cierre_Ret_Efectivo"), "Cierre_Ret_Efectivo"))
            .Selected(New TSum(New TField("A", "Cierre_Ret_Tarjeta"), "Cierre_Ret_Tarjeta"))
            .Selected(New TSum(New TField("A", "Cierre_Ret_Cheque"), "Cierre_Ret_Cheque"))
            .Selected(New TSum(New TField("A", "Cierre_Ret_Cupon"), "Cierre_Ret_Cupon"))
            .Selected(New TSum(New TField("A", "Cierre_Ret_Monedero"), "Cierre_Ret_Monedero"))
            .Selected(New TSum(New TField("A", "Cierre_Ret_NotaCredito"), "Cierre_Ret_NotaCredito"))
            .Selected(New TSum(New TField("A", "Cierre_Devoluciones"), "Cierre_Devoluciones"))
            .Selected(New TSum(New TField("A", "Monto_Apertura"), "Monto_Apertura"))
            .Selected(New TSum(New TField("A", "Recibos"), "Recibos"))

            ' The outer query reads the filtered subquery as "A", so the HAVING filter is already
            ' applied before these sums.
            .From(New TFrom(CantMontoNC, "A"))

            ' Rows are ordered by branch name, register, user and shift.
            .OrdenBy("A", "Suc_Nombre", TipoOrden.Ascendente)
            .OrdenBy("A", "Caja_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "Usuario_Id", TipoOrden.Ascendente)
            .OrdenBy("A", "Cierre_Id", TipoOrden.Ascendente)

        End With
    End Sub
#End Region

#Region "Metodos Generador"
    Protected Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        ' With no result table, nothing is added to the dataset.
        If Not IsNothing(Dt) Then
            _Datos.Tables.Add(Me.GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim DtEncabezado As New DataTable("CIERRES")
        ' The name is set before copying so the copy is also called CIERRES.
        Dt.TableName = "CIERRES"
        ' A copy is added because a DataTable can belong to only one DataSet. The copy has no
        ' owner yet, while Dt may already have one.
        DtEncabezado = Dt.Copy
        Return DtEncabezado
    End Function
#End Region

End Class
