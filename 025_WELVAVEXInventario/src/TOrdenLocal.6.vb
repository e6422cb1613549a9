' Builds and runs queries on the `_Transaccion` connection for a local order. They load entry
' counts and discounts into tables of `_Data`, create an order from a web pre-invoice, and check a
' directed purchase's state. They also copy a directed purchase into the local order tables inside
' one transaction. The methods share the key values in `_Cols` (`Emp_Id`, `Suc_Id`, `Orden_Id`,
' `Pedido_Id`, `Numero_Compra_Dirigida`), so those must be set before a query is built. On failure
' a method returns False, logs through `Save_Msg` and usually leaves the reason in `_MsgError`.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Imports System.Data.SqlClient

Partial Public Class TOrdenLocal
    Inherits TManagerTable

#Region "Atributos"

#End Region

#Region "Metodos"

    ''' <summary>
    ''' Loads the IDs of entry count headers for this company and branch that match the document,
    ''' are in state "AP", are of type `pTipo` and have `Documento_Aplica_Conteo` equal to 0. The
    ''' result is added to `_Data` as a table named "Conteos".
    ''' </summary>
    Public Function LlenarConteosEntrada(pTipo As Integer) As Boolean

        Try
            Dim Qy As TQuery

            Qy = New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Conteo_Id"))

            Qy.From(New TFrom("INV_Conteo_Entrada_Encabezado", "A", True))

            Qy.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' The pedido number wins over the order number when it is set. For example, with
            ' `Pedido_Id` = 120 and `Orden_Id` = 45 the filter is `Conteo_Documento` = 120; with
            ' `Pedido_Id` = 0 it becomes 45.
            If _Cols.Pedido_Id > 0 Then
                Qy.Where(New TField("A", "Conteo_Documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Else
                Qy.Where(New TField("A", "Conteo_Documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            End If
            Qy.Where(New TField("A", "Conteo_Estado"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue("AP"))
            Qy.Where(New TField("A", "Conteo_Tipo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pTipo))
            Qy.Where(New TField("A", "Documento_Aplica_Conteo "), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(0))
            ' A failed open is turned into an exception so that the single catch block both logs
            ' it and sets `_MsgError`.
            If Qy.Open Then
                Qy.Data.TableName = "Conteos"
                _Data.Tables.Add(Qy.Data)
            Else
                Throw New Exception(Qy.MSG_Error)
            End If
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, NameOf(LlenarConteosEntrada))
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the discounts stored on this order, with each discount's name taken from
    ''' `prov_def_Descuentos`. An empty `pArticulo_Id` returns the discounts of every article. The
    ''' table is named "Descuentos" but not added to `_Data` here; it is handed to
    ''' `Retorna_Desc_Faltantes`, whose result becomes this method's result.
    ''' </summary>
    Public Function LlenarDescuentosOrdenLocal(pArticulo_Id As String) As Boolean

        Try
            Dim Qy As TQuery

            Qy = New TQuery(_Transaccion.Conexion)

            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Suc_Id"))
            Qy.Selected(New TField("A", "Orden_Id"))
            Qy.Selected(New TField("A", "Detalle_Id"))
            Qy.Selected(New TField("A", "Articulo_Id"))
            ' `DefDesc_Id` and `DefDesc_Nombre` are aliased to "Id" and "Nombre", and
            ' `LlenarDescuentosOrdenLocal2` uses the same aliases so both produce tables with the
            ' same column names.
            Qy.Selected(New TField("A", "DefDesc_Id", "Id"))
            Qy.Selected(New TField("B", "DefDesc_Nombre", "Nombre"))
            Qy.Selected(New TField("A", "Detalle_Porcentaje"))
            Qy.Selected(New TField("A", "Detalle_Monto"))


            Qy.From(New TFrom("Orden_Local_Detalle_Desc", "A", True))
            Qy.From(New TFrom("prov_def_Descuentos", "B", True))

            Qy.Where(New TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                     New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                     New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("A", "Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                     New TValue(_Cols.Orden_Id))
            If pArticulo_Id <> "" Then
                Qy.Where(New TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                         New TValue(pArticulo_Id))
            End If
            ' Both tables are listed in FROM and joined through these two conditions. A stored
            ' discount whose definition has no row for the same company therefore drops out of the
            ' result.
            Qy.Where(New TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                     New TField("A", "Emp_Id"))
            Qy.Where(New TField("B", "DefDesc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                     New TField("A", "DefDesc_Id"))

            If Qy.Open Then
                Qy.Data.TableName = "Descuentos"
            Else
                Save_Msg(Me, Qy.MSG_Error, NameOf(LlenarDescuentosOrdenLocal))
                Return False
            End If

            Return Retorna_Desc_Faltantes(Qy.Data)
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns one row per discount definition of the company, in the same column layout as
    ''' `LlenarDescuentosOrdenLocal`. `Emp_Id`, `Suc_Id` and `Detalle_Id` are 0, the order and
    ''' article come from `_Cols` and the parameter, and the percentage and amount are zero.
    ''' `pArticulo_Id` only fills a column and does not filter rows. The table is added to `_Data`
    ''' as "Descuentos".
    ''' </summary>
    Public Function LlenarDescuentosOrdenLocal2(pArticulo_Id As String) As Boolean

        Try
            Dim Qy As TQuery

            Qy = New TQuery(_Transaccion.Conexion)

            Qy.Selected(New TValue(0, "Emp_Id"))
            Qy.Selected(New TValue(0, "Suc_Id"))
            Qy.Selected(New TValue(_Cols.Orden_Id, "Orden_Id"))
            Qy.Selected(New TValue(0, "Detalle_Id"))
            Qy.Selected(New TValue(pArticulo_Id, "Articulo_Id"))
            Qy.Selected(New TField("B", "DefDesc_Id", "Id"))
            Qy.Selected(New TField("B", "DefDesc_Nombre", "Nombre"))
            ' The literal 0 is cast to Float so these two columns come back with a floating type
            ' instead of the integer type of the constant.
            Qy.Selected(New TCast(New TValue(0, "Detalle_Porcentaje"), TypeField.Float, "Detalle_Porcentaje"))
            Qy.Selected(New TCast(New TValue(0, "Detalle_Monto"), TypeField.Float, "Detalle_Monto"))


            Qy.From(New TFrom("prov_def_Descuentos", "B", True))

            Qy.Where(New TField("B", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual,
                     New TValue(_Cols.Emp_Id))

            If Qy.Open Then
                Qy.Data.TableName = "Descuentos"
                _Data.Tables.Add(Qy.Data)
                Return True
            Else
                Save_Msg(Me, Qy.MSG_Error, NameOf(LlenarDescuentosOrdenLocal))
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up the client, price list, seller and client branch linked to the pre-invoice, creates
    ''' the order from them, then saves the dispatch instruction against the new order. If
    ''' `Cliente_Id` is still 0 after the lookup, `_MsgError` is set to "NA" and False is returned
    ''' without creating anything.
    ''' </summary>
    Public Function Generar_Orden_Pedido_Web(pPreFactura_id As Long, pCliente_Id As Integer, pRegInstruccionEnvio As TRegInstruccionDespacho, pUsuario_id As Integer) As Boolean
        Try
            Dim Cliente_Id As Integer = 0
            Dim Vendedor_Id As Integer = 0
            Dim Cliente_Sucursal_Id As Integer = 0
            Dim Listaprecio_Id As Integer = 0

            Prefacura_Asociada_PedidoWeb(pPreFactura_id, Cliente_Id, Listaprecio_Id, Vendedor_Id, Cliente_Sucursal_Id)
            If Cliente_Id > 0 Then
                ' `CInt` narrows the Long pre-invoice ID. A value outside the Integer range raises
                ' an overflow exception, which the catch turns into a False result.
                If Crear_Orden_Compra(Cliente_Id, Listaprecio_Id, Vendedor_Id, Cliente_Sucursal_Id,
                                      pUsuario_id, CInt(pPreFactura_id), pCliente_Id, pRegInstruccionEnvio) Then

                    ' The instruction gets its document number from `_Cols.Orden_Id` after the
                    ' order has been created, and only then is it saved.
                    pRegInstruccionEnvio.Numero_Documento = _Cols.Orden_Id
                    Guardar_Instruccion_Despacho(pRegInstruccionEnvio)
                    _MsgError = ""
                    Return True

                Else
                    Return False
                End If

            Else
                _MsgError = "NA"
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the company, branch and directed purchase number from the first row of `_Data`'s
    ''' "Encabezado" table into `_Cols`, then looks that purchase up. Returns True when no matching
    ''' purchase exists or its state is "AP". Returns False for any other state, a failed query, or
    ''' a missing or null header value, since `CInt` or the row access then throws.
    ''' </summary>
    Public Function Verifica_Compra_Dirigida() As Boolean
        Try
            Dim Qy As TQuery = New TQuery(_Transaccion.Conexion)

            With _Data.Tables("Encabezado").Rows(0)
                _Cols.Emp_Id = CInt(.Item("Emp_Id"))
                _Cols.Suc_Id = CInt(.Item("Suc_Id"))
                _Cols.Numero_Compra_Dirigida = CInt(.Item("Orden_Numero_Compra_Dirigida"))
            End With

            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Suc_Id"))
            Qy.Selected(New TField("A", "CDirigida_Id"))
            Qy.Selected(New TField("A", "CDirigida_Estado"))
            Qy.From(New TFrom("Inv_Compra_Dirigida_Encabezado", "A", True))
            Qy.From(New TFrom("Proveedor", "B", True))
            ' The purchase is inner-joined to `Proveedor`, so a purchase whose provider row is
            ' missing counts as not found and the method returns True.
            Qy.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Numero_Compra_Dirigida))

            If Qy.Open() Then
                _Eof = Qy.RowCount <= 0

                ' The state check below reads `_Data.Tables(0)`, which relies on `Clear` having
                ' emptied `_Data` before the lookup result is added.
                Clear()
                _Data.Tables.Add(Qy.Data)
                _MsgError = ""
                If Qy.RowCount = 0 Then
                    Return True
                Else
                    If _Data.Tables(0).Rows(0).Item("CDirigida_Estado") <> "AP" Then
                        Return False
                    End If

                    Return True
                End If
            Else
                Save_Msg(Me, Qy.MSG_Error, NameOf(List))
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, NameOf(List))
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies directed purchase `pCd_Id` into the local order in a fixed order: header, details,
    ''' discounts, taxes, then `Aplicar(True)`, all in one transaction. Each step reports failure
    ''' through `_MsgError`, which is rethrown so the catch rolls back everything already written.
    ''' The commit happens only after all five steps succeed.
    ''' </summary>
    Public Function Insert_Boleta_Local_Compra_Dirigida(pEmp_Id As Integer, pSuc_Id As Integer, pCd_Id As Integer) As Boolean

        Try
            _Transaccion.BeginTransaction()

            If Not Insertar_Encabezado_Boleta_Local_Compra_Dirigida(pEmp_Id, pSuc_Id, pCd_Id) Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Detalle_Boleta_Local_Compra_Dirigida(pCd_Id) Then
                Throw New Exception(_MsgError)
            End If

            ' The discount step filters and writes with `_Cols.Emp_Id`, `_Cols.Suc_Id` and
            ' `_Cols.Orden_Id`, not with `pEmp_Id` and `pSuc_Id`. Those `_Cols` values must
            ' therefore be in place by the time this step runs.
            If Not Insertar_Descuentos_Boleta_Local_Compra_Dirigida(pCd_Id) Then
                Throw New Exception(_MsgError)
            End If

            If Not Insertar_Impuestos_Boleta_Local_Compra_Dirigida(pCd_Id) Then
                Throw New Exception(_MsgError)
            End If

            If Not Aplicar(True) Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets `Orden_Estado_Interfaz` to `pEstado` on the order header identified by `_Cols.Emp_Id`,
    ''' `Suc_Id` and `Orden_Id`. It opens no transaction of its own and simply runs on the
    ''' `_Transaccion` connection.
    ''' </summary>
    Public Function Modificar_Estado_Interfaz(pEstado As String) As Boolean
        Try
            Dim Qy As TUpdate
            Qy = New TUpdate(_Transaccion.Conexion)
            Qy.Table = "Orden_Local_Encabezado"
            Qy.SetValue("Orden_Estado_Interfaz", New TValue(pEstado))
            Qy.Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("Orden_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            If Qy.Execute() Then

                Return True
            Else
                Save_Msg(Me, Qy.MSG_Error, "Modificar_Estado_Interfaz")
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Detalle_Boleta_Local_Compra_Dirigida")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies every discount line of directed purchase `pCd_Id` into `Orden_Local_Detalle_Desc`
    ''' under `_Cols.Orden_Id`, keeping each line's `Detalle_id`, article, discount definition,
    ''' percentage and amount. A purchase with no discount lines inserts nothing and returns True.
    ''' </summary>
    Private Function Insertar_Descuentos_Boleta_Local_Compra_Dirigida(pCd_Id As Integer) As Boolean

        Try
            Dim Qy As TQuery

            Qy = New TQuery(_Transaccion.Conexion)
            Qy.From(New TFrom("Inv_Compra_Dirigida_Detalle_Desc", "A", True))
            Qy.Selected(New TField("A", "Detalle_id"))
            Qy.Selected(New TField("A", "Articulo_id"))
            Qy.Selected(New TField("A", "DefDesc_Id"))
            Qy.Selected(New TField("A", "Detalle_Porcentaje"))
            Qy.Selected(New TField("A", "Detalle_Monto"))
            Qy.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qy.Where(New TField("A", "CDirigida_Id"), OperadoresFiltros.Igual, New TValue(pCd_Id))

            If Qy.Open() Then

                If Qy.Data.Rows.Count > 0 Then

                    For Each dtRow As DataRow In Qy.Data.Rows

                        Dim QyIns As TInsert = New TInsert(_Transaccion.Conexion)
                        QyIns.Table = "Orden_Local_Detalle_Desc"
                        QyIns.Into("Emp_id", New TValue(_Cols.Emp_Id))
                        QyIns.Into("Suc_id", New TValue(_Cols.Suc_Id))
                        QyIns.Into("Orden_Id", New TValue(_Cols.Orden_Id))
                        QyIns.Into("Detalle_id", New TValue(dtRow("Detalle_id")))
                        QyIns.Into("Articulo_id", New TValue(dtRow("Articulo_id")))
                        QyIns.Into("DefDesc_Id", New TValue(dtRow("DefDesc_Id")))
                        QyIns.Into("Detalle_Porcentaje", New TValue(dtRow("Detalle_Porcentaje")))
                        QyIns.Into("Detalle_Monto", New TValue(dtRow("Detalle_Monto")))

                        ' Stops at the first failed insert and returns False. Rows inserted before
                        ' it stay until the caller's transaction is rolled back.
                        If Not QyIns.Execute() Then
                            Save_Msg(Me, QyIns.MSG_Error, "Inv_Compra_Dirigida_Detalle_Desc")
                            _MsgError = QyIns.MSG_Error
                            Return False
                        End If

                    Next

                End If

                Return True

            Else
                Save_Msg(Me, Qy.MSG_Error, "Insertar_Descuentos_Boleta_Local_Compra_Dirigida")
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Descuentos_Boleta_Local_Compra_Dirigida")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
