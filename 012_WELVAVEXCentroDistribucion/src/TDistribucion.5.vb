' Reads the articles that a centre can distribute and returns them as a DataTable named
' "Articulos", built with the TQuery/TJoin query builder on the connection of the class's current
' transaction. One method lists the articles of a single receipt (boleta) that is not yet in the
' distribution monitor. The other loads one article from the distribution-centre warehouse. Both
' select the same columns in the same order, with the distribution and suggested quantities set to
' zero, so callers can treat either result alike. On any failure each method logs the message,
' stores it in _MsgError and returns Nothing.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Facturacion
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad
Imports Newtonsoft.Json

Partial Public Class TDistribucion
    Inherits TManagerTable

#Region "Consultas"

    ''' <summary>
    ''' Builds the article rows of the receipt given by pParam.Empresa, Sucursal, Bodega and DocId,
    ''' adding the stock, price and sales tax of the receipt's branch and warehouse.
    ''' </summary>
    Private Function Cargar_Articulos(ByVal pParam As ParamFilter) As DataTable
        Try

            Dim lTabla As String = String.Empty
            Dim lTablaDeta As String = String.Empty
            ' Live receipts awaiting provider distribution come from the current tables, and all
            ' others from the historical copies; the state filter further down changes to match.
            If pParam.Prov_Distribuye = True Then
                lTabla = "Boleta_Local_Encabezado"
                lTablaDeta = "Boleta_Local_Detalle"
            Else
                lTabla = "Boleta_Local_Encabezado_Hist"
                lTablaDeta = "Boleta_Local_Detalle_Hist"
            End If

            ' A is the receipt header and B its detail; the four keys tie each detail row to that
            ' header only.
            Dim JGenerico As New TJoin(TTipoJoin.Inner, lTablaDeta, "B", True)
            JGenerico.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            JGenerico.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            JGenerico.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("B", "Bodega_Id"))
            JGenerico.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TField("B", "Boleta_Id"))

            Dim JArticulo = New TJoin(TTipoJoin.Inner, "Articulo_Info", "C", True)
            JArticulo.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            JArticulo.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' This inner join and the one on Articulo_x_Sucursal drop any detail line whose
            ' article has no stock record in the receipt's warehouse or no record in its branch.
            Dim JAxB = New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "D", True)
            JAxB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            JAxB.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "Suc_Id"))
            JAxB.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("D", "Bodega_Id"))
            JAxB.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))

            Dim JAxS = New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "E", True)
            JAxS.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            JAxS.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))
            JAxS.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))

            ' Left joins keep articles that have no taxes; an article with several taxes yields
            ' several rows, which the grouping below folds back into one.
            Dim JImpuestoArticulo = New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "F", True)
            JImpuestoArticulo.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            JImpuestoArticulo.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("F", "Articulo_Id"))

            ' Only branch taxes flagged as applying to sales join; the branch comes from E, so the
            ' tax matches the receipt's branch.
            Dim JImpuestoSucursal = New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "G", True)
            JImpuestoSucursal.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            JImpuestoSucursal.Where(New TField("F", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("G", "Impuesto_Id"))
            JImpuestoSucursal.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("G", "Suc_Id"))
            JImpuestoSucursal.Where(New TField("G", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

            ' Excludes receipts already present in the distribution monitor, matching the header's
            ' branch against CEDI_Id. Inside this subquery D names the monitor table, not the
            ' outer Articulo_x_Bodega.
            Dim Sugerido As New TExists(Me._Transaccion.Conexion())
            Sugerido.NotExits = True
            Sugerido.From(New TFrom("Sugerido_Monitor_Distribucion", "D", True))
            Sugerido.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Sugerido.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("D", "CEDI_Id"))
            Sugerido.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TField("D", "Bodega_Id"))
            Sugerido.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TField("D", "Boleta_Id"))

            Dim SQL As New TQuery(Me._Transaccion.Conexion())
            SQL.Selected(New TField("B", "Articulo_Id"))
            SQL.Selected(New TField("B", "Detalle_Art_Nombre", "Articulo_Nombre"))
            ' The scanned quantity counts bonus units too, e.g. 10 received plus 2 bonus gives 12.
            SQL.Selected(New TExpOperation(New TField("B", "Detalle_Cantidad_Entrada"), OperacionExp.Suma, New TField("B", "Detalle_Bonificacion"), "Cantidad_Scaneo"))
            SQL.Selected(New TValue(0, "Cantidad_Distribuir"))
            SQL.Selected(New TField("C", "Articulo_Decimales", "Articulo_Decimales"))
            ' Available stock is existence less committed, e.g. 50 minus 8 gives 42.
            SQL.Selected(New TExpOperation(New TField("D", "AxB_Existencia"), OperacionExp.RESTA, New TField("D", "AxB_Comprometido"), "Cantidad_Disponible"))
            SQL.Selected(New TField("E", "AxS_Precio1", "Precio"))
            ' Adds every sales tax rate of the article, e.g. 13 and 2 give 15; with no tax rows
            ' the sum is null and becomes 0.
            SQL.Selected(New TIsNull(New TSum(New TField("G", "Impuesto_Porcentaje")), New TValue(0), "Impuesto"))
            ' Numbers the grouped rows 1, 2, 3 and so on by article name, the same order as the
            ' final sort.
            SQL.Selected(New TField("", "Row_Number() Over(Order By B.Detalle_Art_Nombre Asc)", "Indice"))
            SQL.Selected(New TValue(0, "Cantidad_Sugerida"))


            SQL.From(New TFrom(lTabla, "A", True))
            SQL.From(JGenerico)
            SQL.From(JArticulo)
            SQL.From(JAxB)
            SQL.From(JAxS)
            SQL.From(JImpuestoArticulo)
            SQL.From(JImpuestoSucursal)

            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            SQL.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            SQL.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.Bodega))
            SQL.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pParam.DocId))
            ' Current receipts must be in state PD and flagged for provider distribution;
            ' historical ones must be in state AP.
            If pParam.Prov_Distribuye = True Then
                SQL.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("PD"))
                SQL.Where(New TField("A", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(1))
            Else
                SQL.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue("AP"))
            End If

            SQL.AndExits(Sugerido)

            ' Every column that is not aggregated is grouped, so only the tax rows collapse; two
            ' detail lines of the same article with different quantities stay as separate rows.
            SQL.GroupBy("B", "Articulo_Id")
            SQL.GroupBy("B", "Detalle_Art_Nombre")
            SQL.GroupBy("B", "Detalle_Cantidad_Entrada")
            SQL.GroupBy("B", "Detalle_Bonificacion")
            SQL.GroupBy("C", "Articulo_Decimales")
            SQL.GroupBy("D", "AxB_Existencia")
            SQL.GroupBy("D", "AxB_Comprometido")
            SQL.GroupBy("E", "AxS_Precio1")

            SQL.OrdenBy("B", "Detalle_Art_Nombre", TipoOrden.Ascendente)

            ' A failed open is turned into an exception so that the single handler below deals
            ' with it.
            If SQL.Open() Then
                SQL.Data.TableName = "Articulos"
                Return SQL.Data
            Else
                Throw New Exception("Cargar_Articulos: " & SQL.MSG_Error)
            End If

        Catch ex As Exception
            ' Callers get Nothing instead of an exception and must read _MsgError for the reason.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the single article pParam.Articulo as stocked in the distribution-centre warehouse
    ''' pParam.BodegaCEDI of pParam.Sucursal, in the same shape as the rows of Cargar_Articulos.
    ''' </summary>
    Private Function Cargar_Distribucion_Articulos(ByVal pParam As ParamFilter) As DataTable
        Try
            ' Articulos que estan en la bodega de distribucion

            Dim JAxB = New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "AxB", True)
            JAxB.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxB", "Emp_Id"))
            ' The warehouse and branch come from the parameters rather than from a receipt; the
            ' inner join yields an empty table when the article has no stock record there.
            JAxB.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            JAxB.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pParam.BodegaCEDI))
            JAxB.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_Id"))

            Dim JAxS = New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS", True)
            JAxS.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.Igual, New TField("AxS", "Emp_Id"))
            JAxS.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TField("AxS", "Suc_Id"))
            JAxS.Where(New TField("AxB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AxS", "Articulo_Id"))

            Dim JISucu = New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "ISU", True)
            JISucu.Where(New TField("IA", "Emp_Id"), OperadoresFiltros.Igual, New TField("ISU", "Emp_Id"))
            JISucu.Where(New TField("IA", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("ISU", "Impuesto_Id"))
            JISucu.Where(New TField("ISU", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

            ' This subquery totals the sales tax rates of the article in the branch. Because ISU
            ' columns are filtered in its WHERE, only taxes with a sales-applicable
            ' Impuesto_Sucursal row for pParam.Sucursal count.
            Dim ImpuSQL = New TQuery(Me._Transaccion.Conexion)
            ImpuSQL.Selected(New TField("IA", "Emp_Id"))
            ImpuSQL.Selected(New TField("IA", "Articulo_Id"))
            ImpuSQL.Selected(New TSum(New TField("ISU", "Impuesto_Porcentaje"), "Impuesto_Porcentaje"))
            ImpuSQL.From(New TFrom("Impuesto_Articulo", "IA", True))
            ImpuSQL.From(JISucu)
            ImpuSQL.Where(New TField("ISU", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            ImpuSQL.Where(New TField("ISU", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            ImpuSQL.Where(New TField("IA", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))

            ' A left join, so an article without such taxes is still returned, and its tax becomes
            ' 0 below.
            Dim JImpu = New TJoin(TTipoJoin.Left, ImpuSQL, "IA")
            JImpu.Where(New TField("AxB", "Emp_Id"), OperadoresFiltros.Igual, New TField("IA", "Emp_Id"))
            JImpu.Where(New TField("AxB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("IA", "Articulo_Id"))

            Dim SQL = New TQuery(Me._Transaccion.Conexion())
            SQL.Selected(New TField("A", "Articulo_Id"))
            SQL.Selected(New TField("A", "Articulo_Nombre"))
            ' Without a receipt, the scanned quantity is the available warehouse stock, so both
            ' columns carry the same value, e.g. existence 50 and committed 8 give 42 in each.
            SQL.Selected(New TExpOperation(New TField("AxB", "AxB_Existencia"), OperacionExp.RESTA, New TField("AxB", "AxB_Comprometido"), "Cantidad_Scaneo"))
            SQL.Selected(New TValue(0, "Cantidad_Distribuir"))
            SQL.Selected(New TField("A", "Articulo_Decimales", "Articulo_Decimales"))
            SQL.Selected(New TExpOperation(New TField("AxB", "AxB_Existencia"), OperacionExp.RESTA, New TField("AxB", "AxB_Comprometido"), "Cantidad_Disponible"))
            SQL.Selected(New TField("AxS", "AxS_Precio1", "Precio"))
            SQL.Selected(New TIsNull(New TField("IA", "Impuesto_Porcentaje"), New TValue(0), "Impuesto"))
            ' A single article needs no row numbering, so the index is fixed at 1.
            SQL.Selected(New TValue(1, "Indice"))
            SQL.Selected(New TValue(0, "Cantidad_Sugerida"))

            SQL.From(New TFrom("Articulo", "A", True))
            SQL.From(JAxB)
            SQL.From(JAxS)
            SQL.From(JImpu)


            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            SQL.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pParam.Articulo))
            ' Articles that are not active for sale in the branch are left out, which gives an
            ' empty table.
            SQL.Where(New TField("AxS", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(True))

            SQL.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            If SQL.Open() Then
                SQL.Data.TableName = "Articulos"
                Return SQL.Data
            Else
                Throw New Exception("Cargar_Articulo: " & SQL.MSG_Error)
            End If

        Catch ex As Exception
            ' Same error handling as Cargar_Articulos: log the message, keep it in _MsgError and
            ' return Nothing.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

End Class
