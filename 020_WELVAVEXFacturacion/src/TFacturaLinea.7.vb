' Builds and runs queries on `_Transaccion.Conexion` for four jobs: stock by storage position,
' loading one article for mobile pre-sale through a stored procedure, moving a user's web
' pre-invoice rows to another client, and listing an article's variants. Read results are added as
' tables to the inherited `_Data` DataSet, and errors go through Save_Msg with the methods
' returning False or Nothing. The methods share no state beyond `_Data`, `_MsgError`, `_Eof` and
' `_Cols`, and they need no particular call order.
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.ASIENTOSLDCOM

Partial Public Class TFacturaLinea
    Inherits TManagerTable



    ''' <summary>
    ''' Returns True whenever the query opens, even with zero rows, so callers must inspect the
    ''' "UbicacionYExistencia" table to know whether the article is stocked in that warehouse.
    ''' </summary>
    Public Function DeterminaUbicacionYExistencia(pEmp_Id As Integer, pSuc_Id As Integer, pBod_Id As Integer, pArt_ID As String) As Boolean

        DeterminaUbicacionYExistencia = True
        Try

            ' Available stock is existence minus committed, e.g. Axb_Existencia 10 and
            ' Axb_Comprometido 3 give Disponible 7; a negative result passes through unchanged.
            Dim Disponible As New TExpOperation(New TField("AxB", "Axb_Existencia"), OperacionExp.Resta,
                                              New TField("AxB", "Axb_Comprometido"), "Disponible")

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Suc_id", "ID"))
            Query.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            Query.Selected(New TField("AxB", "Axb_Existencia", "Existencia"))
            Query.Selected(New TField("AxB", "AXB_Existencia_Firme", "Existencia_Firme"))
            Query.Selected(Disponible)
            Query.Selected(New TField("AxB", "Bodega_ID", "Bodega"))
            Query.Selected(New TField("AxB", "AxB_Posicion_A1_Id", "Posicion_X"))
            Query.Selected(New TField("X", "Posicion_X_Nombre", "Posicion_X_Dsc"))

            Query.Selected(New TField("AxB", "AxB_Posicion_A2_Id", "Posicion_Y"))
            Query.Selected(New TField("Y", "Posicion_Y_Nombre", "Posicion_Y_Dsc"))

            Query.Selected(New TField("AxB", "AxB_Posicion_A3_Id", "Posicion_Z"))
            Query.Selected(New TField("Z", "Posicion_Z_Nombre", "Posicion_Z_Dsc"))


            ' Every table is joined only through the Where conditions below, so an
            ' Articulo_X_Bodega row whose A1, A2 or A3 id has no matching position row yields no
            ' result at all.
            Query.From(New TFrom("Sucursal", "A", True))
            Query.From(New TFrom("Articulo_X_Bodega", "AXB", True))
            Query.From(New TFrom("Inv_Posicion_X", "X", True))
            Query.From(New TFrom("Inv_Posicion_Y", "Y", True))
            Query.From(New TFrom("Inv_Posicion_Z", "Z", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))

            ' Ties the stock row to the branch row filtered just above, which supplies the branch
            ' name.
            Query.Where(New TField("AxB", "Emp_ID"), OperadoresFiltros.Igual, New TField("A", "Emp_ID"))
            Query.Where(New TField("AxB", "Suc_ID"), OperadoresFiltros.Igual, New TField("A", "Suc_ID"))
            Query.Where(New TField("AxB", "Bodega_ID"), OperadoresFiltros.Igual, New TValue(pBod_Id))
            Query.Where(New TField("AxB", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(pArt_ID))


            ' Positions form a hierarchy: X is keyed by company, branch, warehouse and its own id,
            ' Y also by its parent X, and Z by both X and Y, so each level repeats all parent
            ' keys.
            Query.Where(New TField("AxB", "Emp_ID"), OperadoresFiltros.Igual, New TField("X", "Emp_ID"))
            Query.Where(New TField("AxB", "Suc_Id"), OperadoresFiltros.Igual, New TField("X", "Suc_Id"))
            Query.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TField("X", "Bodega_Id"))
            Query.Where(New TField("AxB", "AxB_Posicion_A1_Id"), OperadoresFiltros.Igual, New TField("X", "Posicion_X_Id"))

            Query.Where(New TField("X", "Emp_ID"), OperadoresFiltros.Igual, New TField("Y", "Emp_ID"))
            Query.Where(New TField("X", "Suc_Id"), OperadoresFiltros.Igual, New TField("Y", "Suc_Id"))
            Query.Where(New TField("X", "Bodega_Id"), OperadoresFiltros.Igual, New TField("Y", "Bodega_Id"))
            Query.Where(New TField("X", "Posicion_X_Id"), OperadoresFiltros.Igual, New TField("Y", "Posicion_X_Id"))
            Query.Where(New TField("AxB", "AxB_Posicion_A2_Id"), OperadoresFiltros.Igual, New TField("Y", "Posicion_Y_Id"))

            Query.Where(New TField("Y", "Emp_ID"), OperadoresFiltros.Igual, New TField("Z", "Emp_ID"))
            Query.Where(New TField("Y", "Suc_Id"), OperadoresFiltros.Igual, New TField("Z", "Suc_Id"))
            Query.Where(New TField("Y", "Bodega_Id"), OperadoresFiltros.Igual, New TField("Z", "Bodega_Id"))
            Query.Where(New TField("Y", "Posicion_X_Id"), OperadoresFiltros.Igual, New TField("Z", "Posicion_X_Id"))
            Query.Where(New TField("Y", "Posicion_Y_Id"), OperadoresFiltros.Igual, New TField("Z", "Posicion_Y_Id"))
            Query.Where(New TField("AxB", "AxB_Posicion_A3_Id"), OperadoresFiltros.Igual, New TField("Z", "Posicion_Z_Id"))

            If Query.Open Then

                ' Clear() runs only after a successful open, so a failed query leaves earlier
                ' contents of `_Data` untouched.
                Clear()

                Query.Data.TableName = "UbicacionYExistencia"
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                Return True
            Else
                ' Throwing sends the error through the same Catch that logs it and returns False.
                Throw New Exception(Query.MSG_Error)
            End If



        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs INV_Prefactura_CargarArticulo and appends its rowset to `_Data`; it returns False when
    ''' the procedure reports an error or an exception occurs.
    ''' </summary>
    Public Function Cargar_Articulo_Preventa_Movil(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt As String, pCliente_id As Integer, pCategoria_Id As Integer) As Boolean

        Try
            Dim SP As New TStoreProcedure(_Transaccion.Conexion)
            SP.SpName = "INV_Prefactura_CargarArticulo"

            ' Asks the wrapper to return the procedure's result set in SP.Data.
            SP.ResultData = True

            ' Parameters are positional, and the client id goes before the article, which differs
            ' from this method's own argument order; keep this order matched to the procedure's
            ' parameter list.
            SP.Param(New TValue(pEmp_id), TTipoParamSP.Input)
            SP.Param(New TValue(pSuc_id), TTipoParamSP.Input)
            SP.Param(New TValue(pBod_id), TTipoParamSP.Input)
            SP.Param(New TValue(pCliente_id), TTipoParamSP.Input)
            SP.Param(New TValue(pArt), TTipoParamSP.Input)
            SP.Param(New TValue(pCategoria_Id), TTipoParamSP.Input)

            If SP.Execute Then
                ' Unlike the other readers here, this neither calls Clear() nor sets a table name,
                ' so earlier tables in `_Data` remain and the new one keeps whatever name SP.Data
                ' has.
                _Data.Tables.Add(SP.Data)
                Return True
            Else
                Save_Msg(Me, SP.MSG_Error, "Cargar_Articulo_Preventa_Movil")
                _MsgError = SP.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces the destination client's pending web pre-invoice with the source client's for one
    ''' company, branch and user. Example: user 5 has rows for clients 10 and 20; moving 10 to 20
    ''' deletes the client 20 rows, then relabels the client 10 rows as 20.
    ''' </summary>
    Public Function Trasladar_Pedido_Cliente(Emp_Id As Integer, Suc_Id As Integer, Usuario_Id As Integer, Cliente_Id As Integer, Cliente_Nuevo_Id As Integer) As Boolean

        Try
            ' Moving an order onto the same client is a no-op that still reports success.
            If Cliente_Id = Cliente_Nuevo_Id Then
                Return True
            End If

            ' Deleting the destination rows first keeps the user with a single order per client
            ' after the move.
            Dim Query As New TDelete(_Transaccion.Conexion)
            Query.Table = "Pv_Prefactura_Web"

            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp_Id))
            Query.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Suc_Id))
            Query.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Usuario_Id))
            Query.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Cliente_Nuevo_Id))

            ' Both ids differ here, so this delete never removes the order being moved.
            If Query.Execute Then
                ' If this update fails, the delete above has already been executed, and the method
                ' returns False with the update's error.
                Dim QueryModif As New TUpdate(_Transaccion.Conexion)

                QueryModif.Table = "Pv_Prefactura_Web"
                QueryModif.SetValue("Cliente_Id", New TValue(Cliente_Nuevo_Id))
                ' Stamps the moved rows with the local server time from Now().
                QueryModif.SetValue("Fecha_Actualizacion", New TValue(Now()))

                QueryModif.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Emp_Id))
                QueryModif.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Suc_Id))
                QueryModif.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(Usuario_Id))
                QueryModif.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(Cliente_Id))

                If Not QueryModif.Execute Then
                    Throw New Exception(QueryModif.MSG_Error)
                End If

                Return True
            Else

                Save_Msg(Me, Query.MSG_Error, "Trasladar_Pedido_Cliente")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Trasladar_Pedido_Cliente")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns `_Data` with an "Articulos" table of the variants of pArt_id_Principal that are
    ''' active for sale and visible for sales, with price, available stock and the summed sale tax.
    ''' It returns Nothing both when none match and on error, so callers tell these apart through
    ''' `_Eof` and `_MsgError`.
    ''' </summary>
    Public Function Buscar_Articulos_Variaciones(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id_Principal As String) As DataSet

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            ' Left joins keep articles that have no tax rows; their tax then comes out as 0
            ' through the IsNull below.
            Dim JImp As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "D", True)
            With JImp


                .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
                .Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("D", "Articulo_Id"))
            End With
            Dim JImp1 As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "E", True)

            With JImp1

                .Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
                .Where(New TField("D", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("E", "Impuesto_Id"))

                .Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
                .Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TField("E", "Suc_Id"))


                ' Because the sale-only condition sits in the join, a tax that does not apply to
                ' sales only blanks E and does not drop the article.
                .Where(New TField("E", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(True))
            End With

            Dim Disponible As New TExpOperation(New TField("C", "AxB_Existencia"), OperacionExp.Resta,
                                              New TField("C", "AxB_Comprometido"), "Disponible")
            Query.Selected(New TField("A", "Articulo_Id", "Id"))
            Query.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Articulo_Decimales", "Decimales"))
            Query.Selected(New TField("A", "Articulo_Codigo_Interno", "CodigoInterno"))
            Query.Selected(Disponible)
            Query.Selected(New TField("B", "AxS_Precio1", "Precio"))
            ' Adds all sale-tax percentages matched for the article, e.g. 13 and 2 give Impuesto
            ' 15; unmatched taxes count as 0.
            Query.Selected(New TSum(New TIsNull(New TField("E", "Impuesto_Porcentaje"), New TValue(0)), "Impuesto"))

            Query.From(New TFrom("Articulo_Info", "A", True))
            Query.From(New TFrom("Articulo_X_Sucursal", "B", True))
            Query.From(New TFrom("Articulo_X_Bodega", "C", True))
            Query.From(JImp)

            Query.From(JImp1)

            Query.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("B", "Emp_ID"))
            Query.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TField("B", "Articulo_ID"))
            Query.Where(New TField("B", "Emp_ID"), OperadoresFiltros.Igual, New TField("C", "Emp_ID"))
            Query.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TField("C", "Articulo_ID"))
            ' Variants point to their parent through Articulo_Variable_Conjunto; this excludes the
            ' parent, whose value equals its own id.
            Query.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Diferente, New TField("A", "Articulo_Variable_Conjunto"))


            ' Price and stock must come from the same branch, which is fixed to pSuc_id through C
            ' below.
            Query.Where(New TField("B", "Suc_ID"), OperadoresFiltros.Igual, New TField("C", "Suc_ID"))


            Query.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Query.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            Query.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))

            Query.Where(New TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(pArt_id_Principal))

            Query.Where(New TField("B", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(True))

            ' The set literal is built from the enum names in quotes, so the stored visibility
            ' values must match those names exactly.
            Query.Where(New TField("A", "Articulo_Visibilidad"), OperadoresFiltros.En, New TConjunto("'" + TArticuloVisibilidad.VentasYcompras.ToString + "','" + TArticuloVisibilidad.SoloVentas.ToString + "'"))

            Query.OrdenBy("A", "Articulo_Nombre")

            If Not IsNothing(Query) Then
                If Query.Open Then
                    ' No matching rows resets the cursor state: `_Eof` is set, the error text is
                    ' cleared and `_Cols` is reinitialised before Nothing is returned.
                    If Query.RowCount > 0 Then
                        _Eof = False

                        Clear()
                        Query.Data.TableName = "Articulos"
                        _Data.Tables.Add(Query.Data)

                        Return _Data
                    Else
                        _Eof = True
                        _MsgError = ""
                        _Cols.Initialize()
                        Return Nothing
                    End If
                Else
                    ' An open failure is logged under this method's name and returns Nothing, the
                    ' same as the no-rows case, leaving `_Eof` as it was.
                    Save_Msg(Me, Query.MSG_Error, "Buscar_Articulos_Variaciones")
                    Return Nothing
                End If
            End If

            Return _Data
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
