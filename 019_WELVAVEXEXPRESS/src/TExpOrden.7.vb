' Splits the current order among supplying stores and gives each resulting line a billing store,
' and separately writes the order's lines into the e-commerce detail table.
' Generar_Distribucion_Pedido_Facturadora calls the distribution procedure and the zone
' billing-store query. It builds a map from chain to billing store and fills a new table row by
' row, asking the per-chain lookup for any chain the map lacks. Every query runs on the connection
' of the shared _Transaccion and reads the order from _Cols. The helpers report failure by setting
' _MsgError and returning Nothing, which is zero for the integer lookup, and the main method turns
' that into an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports WELVAVEX.INVENTARIO
Imports WELVAVEX.CATALOGOS
Imports WELVAVEX.Parametros

Partial Public Class TExpOrden
    Inherits TManagerTable

#Region "Genera distribución de pedidos entre sucursales"
    ''' <summary>
    ''' Returns one row per distributed article, with the supplying store in Suc_Id and the billing
    ''' store in Suc_Factura. Every failure throws an exception instead of returning Nothing.
    ''' </summary>
    Private Function Generar_Distribucion_Pedido_Facturadora(pCadena_Id As Integer) As DataTable

        ' Maps Cadena_Id to the billing Suc_Id. The first store added for a chain wins, so the
        ' order of the steps below decides which store bills.
        Dim Facturadora As New Dictionary(Of Integer, Integer)
        Dim Facturadoras As DataTable = Nothing
        Dim Distribucion As New DataTable
        Dim Detalle_Facturacion As DataTable
        Dim LLaves_Facturadoras() As DataRow

        Distribucion.Columns.Add(New DataColumn("Suc_Id", GetType(Integer)))
        Distribucion.Columns.Add(New DataColumn("Articulo_Id", GetType(String)))
        Distribucion.Columns.Add(New DataColumn("Cantidad", GetType(Decimal)))
        Distribucion.Columns.Add(New DataColumn("Precio_Unitario", GetType(Decimal)))
        Distribucion.Columns.Add(New DataColumn("Suc_Factura", GetType(Integer)))

        ' Eco_Venta_Id is passed as the order number. A failure inside the helper comes back as
        ' Nothing, so it surfaces as the exception below, while the original message stays in
        ' _MsgError.
        Detalle_Facturacion = Obtener_Distribucion_Pedido_Sucursales(_Cols.Emp_Id, _Cols.Suc_Id,
                                                                     _Cols.Eco_Venta_Id, _Cols.CallCenter_Id,
                                                                     _Cols.Ubicacion.Zona_Id, pCadena_Id,
                                                                     _Cols.Orden_Suc_Factura)

        If IsNothing(Detalle_Facturacion) OrElse Detalle_Facturacion.Rows.Count = 0 Then
            Throw New Exception("No se realizó la distribución del pedido.")
        End If

        Facturadoras = Obtener_Sucursales_Facturadoras_Zona(_Cols.Emp_Id, _Cols.CallCenter_Id, _Cols.Ubicacion.Zona_Id)

        If IsNothing(Facturadoras) OrElse Facturadoras.Rows.Count = 0 Then
            Throw New Exception("No se encontraron sucursales para facturar.")
        End If

        ' Totals quantity per supplying store, largest first. The key is read as Short, so the
        ' procedure's Suc_id column must come back with that type. Rows with Suc_id 0 form their
        ' own group, but no configured store matches them.
        Dim Grupo_Detalle_Facturacion = From row In Detalle_Facturacion
                                        Group row By Name = row.Field(Of Short)("Suc_id") Into d = Group
                                        Select Suc_id = Name, Cantidad = d.Sum(Function(r) r.Field(Of Decimal)("Cantidad"))
                                        Order By Cantidad Descending

        'Checamos sucursales que NO son express, pasan a ser facturadoras:
        If _Cols.Orden_Tipo_Entrega = "PU" Then
            ' For "PU" orders, the order's own billing store is claimed for the given chain before
            ' any other store. The map is still empty here, so this Add cannot collide.
            Facturadora.Add(pCadena_Id, _Cols.Orden_Suc_Factura)
        End If

        ' Because the groups are sorted by quantity, the store supplying the most units claims its
        ' chain first. Example: stores 5 (10 units) and 7 (4 units) in chain 3, both with Facturar
        ' = 1, means chain 3 bills from store 5.
        For Each Sucursal In Grupo_Detalle_Facturacion

            ' Facturar is the sum of two express flags in the zone query, so Facturar = 1 matches
            ' stores with exactly one of those flags set.
            Dim Suc_Facturadora = Facturadoras.Select("Suc_Id = " & Sucursal.Suc_id & " AND Facturar = 1").FirstOrDefault

            If Not IsNothing(Suc_Facturadora) Then
                If Not Facturadora.ContainsKey(Suc_Facturadora("Cadena_Id")) Then
                    Facturadora.Add(Suc_Facturadora("Cadena_Id"), Suc_Facturadora("Suc_Id"))
                End If
            End If
        Next

        'Buscamos sucursales que esten configuradas como facturadoras, pero que no están en la distribución
        LLaves_Facturadoras = Facturadoras.Select("Facturar = 1")

        ' Chains that no supplying store claimed take the first Facturar = 1 store the zone query
        ' returned for them.
        If Not IsNothing(LLaves_Facturadoras) AndAlso LLaves_Facturadoras.Length > 0 Then
            For Each Suc_Facturadora In LLaves_Facturadoras
                If Not Facturadora.ContainsKey(Suc_Facturadora("Cadena_Id")) Then
                    Facturadora.Add(Suc_Facturadora("Cadena_Id"), Suc_Facturadora("Suc_Id"))
                End If
            Next
        End If

        If Facturadora.Count = 0 Then
            Throw New Exception("No se encontró una sucursal facturadora para el pedido.")
        End If

        Dim Sin_Suc_Id As Boolean = False

        ' Rows with Suc_id of zero or less are not copied in this pass. They only raise
        ' Sin_Suc_Id, and only the rows equal to zero are placed later.
        For Fila As Integer = 0 To Detalle_Facturacion.Rows.Count - 1

            Dim Suc_Id_Fact As Integer = Detalle_Facturacion.Rows(Fila)("Suc_id")

            If Suc_Id_Fact > 0 Then

                Dim Cadena_Id As Integer
                Dim Suc_Facturadora As Integer = 0
                ' Looks up the supplying store's chain among the zone stores, so every supplying
                ' store is expected to appear in that result.
                Dim Cadena_Sucursal = Facturadoras.Select("Suc_Id = " & Suc_Id_Fact).FirstOrDefault

                Cadena_Id = Cadena_Sucursal("Cadena_Id")

                If Facturadora.TryGetValue(Cadena_Id, Suc_Facturadora) = False Then
                    ' This fallback searches all of the call center's zones for a store with both
                    ' express flags set. It returns 0 when none is found, which the > 0 check
                    ' turns into an exception naming the chain.
                    Suc_Facturadora = Obtener_Sucursal_Facturadora_Cadena(_Cols.Emp_Id, _Cols.CallCenter_Id, Cadena_Id)

                    If Not IsNothing(Suc_Facturadora) AndAlso Suc_Facturadora > 0 Then
                        Facturadora.Add(Cadena_Id, Suc_Facturadora)
                    Else
                        Throw New Exception(
                            String.Format("No se encontró una sucursal facturadora para la cadena con id: {0}.", Cadena_Id))
                    End If
                End If

                Dim Linea As DataRow = Distribucion.NewRow()
                Linea("Suc_Id") = Detalle_Facturacion.Rows(Fila)("Suc_id")
                Linea("Articulo_Id") = Detalle_Facturacion.Rows(Fila)("Articulo_Id")
                Linea("Cantidad") = Detalle_Facturacion.Rows(Fila)("Cantidad")
                Linea("Precio_Unitario") = Detalle_Facturacion.Rows(Fila)("Precio_Unitario")
                Linea("Suc_Factura") = Suc_Facturadora

                Distribucion.Rows.Add(Linea)
            Else
                Sin_Suc_Id = True
            End If
        Next

        If Sin_Suc_Id Then

            ' This needs at least one line with a supplying store; if every line had Suc_id 0,
            ' no billing store is found. Unassigned items go to the billing store of the first line.
            If Distribucion.Rows.Count = 0 Then
                Throw New Exception("No se encontró una sucursal facturadora para el pedido.")
            End If

            ' Every unassigned item is billed by the billing store of the first distributed row.
            Dim Suc_Factura_Id As Integer = Distribucion.Rows(0)("Suc_Factura")

            For Each Detalle In Detalle_Facturacion.Select("Suc_id = 0")

                Dim Facturado As Boolean = False

                For Fila As Integer = 0 To Distribucion.Rows.Count - 1

                    ' This compares the row's supplying store with the chosen billing store. An
                    ' unassigned item merges only into a line that the billing store itself
                    ' supplies with the same article.
                    If Detalle("Articulo_Id") = Distribucion.Rows(Fila)("Articulo_Id") AndAlso
                        Distribucion.Rows(Fila)("Suc_Id") = Suc_Factura_Id Then

                        ' Example: a row of article A with Suc_Id 12 and quantity 3, plus an
                        ' unassigned A of 2 when Suc_Factura_Id is 12, becomes a single row of
                        ' quantity 5.
                        Distribucion.Rows(Fila)("Cantidad") = Decimal.Parse(Distribucion.Rows(Fila)("Cantidad")) +
                                                              Decimal.Parse(Detalle("Cantidad"))
                        Facturado = True
                        Exit For
                    End If
                Next

                If Not Facturado Then
                    ' With no matching line, the billing store is recorded as both supplier and
                    ' biller of the item.
                    Dim Linea As DataRow = Distribucion.NewRow()
                    Linea("Suc_Id") = Suc_Factura_Id
                    Linea("Articulo_Id") = Detalle("Articulo_Id")
                    Linea("Cantidad") = Detalle("Cantidad")
                    Linea("Precio_Unitario") = Detalle("Precio_Unitario")
                    Linea("Suc_Factura") = Suc_Factura_Id

                    Distribucion.Rows.Add(Linea)
                End If
            Next
        End If

        Return Distribucion

    End Function

    ''' <summary>
    ''' Inserts one Exp_Detalle_Pedido_Eco row per order line, all under the order's company and
    ''' store and the given order number. On the first failure it stops, sets _MsgError prefixed
    ''' with "Detalle " and returns False. Rows inserted before the failure are not removed here.
    ''' </summary>
    Private Function Insertar_Detalle_Pedido_Eco(pNumeroOrdenEcommerce As Long) As Boolean
        Try
            Dim Insert As New TInsert(_Transaccion.Conexion)

            For Each Detalle In _Cols.DetalleOrden

                ' The same TInsert is reused, so Clear must run first to drop the previous line's
                ' values.
                Insert.Clear()
                Insert.Table = "Exp_Detalle_Pedido_Eco"
                Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                Insert.Into("NumeroOrden", New TValue(pNumeroOrdenEcommerce))
                Insert.Into("Articulo_Id", New TValue(Detalle.Articulo_Id))
                Insert.Into("Detalle_Pedido", New TValue(Detalle.Cantidad))
                Insert.Into("Detalle_Precio_Unit", New TValue(Detalle.Precio_Unitario))

                If Not Insert.Execute Then
                    Throw New Exception(Insert.MSG_Error)
                End If
            Next

            Return True
        Catch ex As Exception
            _MsgError = "Detalle " + ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Runs Exp_Distribucion_Pedido_Sucursales and returns its result set, named "Distribucion".
    ''' The seven parameters are added without names, in this fixed order. On failure it logs
    ''' through MENSAJES, sets _MsgError and returns Nothing.
    ''' </summary>
    Private Function Obtener_Distribucion_Pedido_Sucursales(pEmpresa_Id As Integer,
                                                            pSuc_Id As Integer,
                                                            pNumeroOrden As Long,
                                                            pCallCenter_Id As Integer,
                                                            pZona_Id As Integer,
                                                            pCadena_Id As Integer,
                                                            pSuc_Factura_Id As Integer) As DataTable

        Try
            Dim Sp As New TStoreProcedure(_Transaccion.Conexion)
            Sp.ResultData = True
            Sp.SpName = "Exp_Distribucion_Pedido_Sucursales"
            Sp.Param(New TValue(pEmpresa_Id), TTipoParamSP.Input)
            Sp.Param(New TValue(pSuc_Id), TTipoParamSP.Input)
            Sp.Param(New TValue(pNumeroOrden), TTipoParamSP.Input)
            Sp.Param(New TValue(pCallCenter_Id), TTipoParamSP.Input)
            Sp.Param(New TValue(pZona_Id), TTipoParamSP.Input)
            Sp.Param(New TValue(pCadena_Id), TTipoParamSP.Input)
            Sp.Param(New TValue(pSuc_Factura_Id), TTipoParamSP.Input)

            If Not Sp.Execute Then
                Throw New Exception(Sp.MSG_Error)
            End If
            Sp.Data.TableName = "Distribucion"
            Return Sp.Data
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the distinct stores of one zone for a company and call center, with each store's chain
    ''' and a Facturar value. Facturar is the sum of Suc_Express_Reparto and
    ''' Suc_Express_Factura_Domicilio. It returns Nothing when the query fails to open or throws.
    ''' </summary>
    Private Function Obtener_Sucursales_Facturadoras_Zona(pEmp_Id As Integer,
                                                          pCallCenter_Id As Integer,
                                                          pZona_Id As Integer) As DataTable
        Try
            ' Store rows are joined on company and store id, and inactive stores are filtered out
            ' in the join condition.
            Dim Join As New TJoin(TTipoJoin.Right, "Sucursal", "B", True)

            Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Join.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
            Join.Where(New TField("B", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Distinct = True
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("B", "Cadena_Id"))
            Query.Selected(New TExpOperation(New TField("B", "Suc_Express_Reparto"), OperacionExp.Suma, New TField("B", "Suc_Express_Factura_Domicilio"), "Facturar"))
            Query.From(New TFrom("Exp_Sucursal_x_Zona", "A", True))
            Query.From(Join)
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Query.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCallCenter_Id))
            Query.Where(New TField("A", "Zona_id"), OperadoresFiltros.Igual, New TValue(pZona_Id))

            If Query.Open Then
                Return Query.Data
            End If

            Return Nothing

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the first Suc_id of the call center's stores in the given chain that are active and
    ''' have both express flags set, with no zone filter. When no row qualifies, or an error occurs,
    ''' Return Nothing yields 0 in this Integer function, which callers must treat as not found.
    ''' </summary>
    Private Function Obtener_Sucursal_Facturadora_Cadena(pEmp_Id As Integer,
                                                 pCallCenter_Id As Integer,
                                                 pCadena_Id As Integer) As Integer
        Try
            Dim Join As New TJoin(TTipoJoin.Right, "Sucursal", "B", True)

            Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            Join.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Distinct = True
            Query.Selected(New TField("A", "Suc_id"))
            Query.From(New TFrom("Exp_Sucursal_x_Zona", "A", True))
            Query.From(Join)
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Query.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCallCenter_Id))
            Query.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
            Query.Where(New TField("B", "Suc_Express_Reparto"), OperadoresFiltros.Igual, New TValue(1))
            Query.Where(New TField("B", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))
            Query.Where(New TField("B", "Suc_Express_Factura_Domicilio"), OperadoresFiltros.Igual, New TValue(1))
            If Query.Open AndAlso Query.RowCount > 0 Then
                Return Query.Data.Rows(0)("Suc_id")
            End If

            Return Nothing

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
#End Region

End Class
