' Bridges the program's own tables and an outside accounting system, in both directions. Each
' public method takes a key string, goes on only when the inherited ValidarConexion accepts it,
' builds a table or catalog object on the shared _Transaccion.Conexion, and closes that connection
' in its Finally block. Listar methods fill a ParamFilter with company, chain and sometimes a
' TipoDoc and return the table's Col, while AsignarNumero methods hand a caller's list to
' Actualizar_Referencia_SAP and return an error text, empty meaning success. The _ActualizaDS
' methods walk table 0 of a DataSet, sometimes run an inactivation step first, write row by row
' and stop at the first failure; several return a DataSet that maps new local ids to the incoming
' ID codes. The Proceso methods read, list and modify interface process records and their shared
' parameters.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.SAP

''' <summary>
''' Declares no fields of its own, so the only state shared between calls is the inherited
''' _Transaccion connection, which every method closes before it returns.
''' </summary>
Public Class TSAP
    Inherits TControlBusiness
    'Inicializar la clase
    Sub New()
        ' Hands the GalvoVel.SAP value to the TControlBusiness constructor, so every method below
        ' works through the base class set up this way.
        MyBase.New(GalvoVel.SAP)
    End Sub

#Region "Facturas"
    ''' <summary>
    ''' Returns an empty list when the key is rejected or the table's List call reports False, and
    ''' Nothing only when an exception is thrown, so callers must handle both an empty result and
    ''' Nothing.
    ''' </summary>
    Public Function ListarFacturasCredito(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPFacturaEncabezado)
        Dim Col As New List(Of TRegSAPFacturaEncabezado)
        Try
            ' Every later step depends on this check; when it returns False, nothing is read and
            ' the empty list made above is returned.
            If ValidarConexion(pLlave) Then
                Dim NTable As New TFacturas(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                ' TipoDoc 4 is the only thing that separates this query from ListarNotasCredito,
                ' which uses 3 on the same TFacturas table.
                Param.TipoDoc = 4
                ' On success the method returns the table object's own Col list rather than the
                ' list created at the start.
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            ' Nothing marks an exception, so callers can tell it apart from an ordinary empty
            ' result.
            Col = Nothing
        Finally
            ' Runs on every path, including a rejected key and an exception, so no call leaves the
            ' connection open.
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Same flow as ListarFacturasCredito on TFacturas, with TipoDoc 3 as the filter.
    ''' </summary>
    Public Function ListarNotasCredito(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPFacturaEncabezado)
        Dim Col As New List(Of TRegSAPFacturaEncabezado)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TFacturas(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                Param.TipoDoc = 3
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Result text: empty when Actualizar_Referencia_SAP succeeds, the table's MSG_Error when it
    ''' returns False, "Conexión inválida" for a rejected key, or the exception message.
    ''' </summary>
    Public Function AsignarNumeroFactura(pLlave As String, pDatos As List(Of TRegSAPFacturaEncabezado)) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TFacturas(_Transaccion.Conexion)
                ' The table works on the caller's list as given, so the rows to update come
                ' entirely from pDatos.
                NTable.Col = pDatos
                If Not NTable.Actualizar_Referencia_SAP() Then
                    Res = NTable.MSG_Error
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Nota de crédito x cliente"
    ''' <summary>
    ''' Unlike the invoice listings, no TipoDoc is set; TNotasCxC is filtered by company and chain
    ''' only.
    ''' </summary>
    Public Function ListarNotasCxC(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPNotasCxC)
        Dim Col As New List(Of TRegSAPNotasCxC)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TNotasCxC(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Same result convention as AsignarNumeroFactura, applied through TNotasCxC.
    ''' </summary>
    Public Function AsignarNumeroNotaCxC(pLlave As String, pDatos As List(Of TRegSAPNotasCxC)) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TNotasCxC(_Transaccion.Conexion)
                NTable.Col = pDatos
                If Not NTable.Actualizar_Referencia_SAP() Then
                    Res = NTable.MSG_Error
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Compras"
    ''' <summary>
    ''' The three purchase listings share SAP.TCompras and differ only in TipoDoc: 1 here, 4 in
    ''' ListarNotasDevolucion and 3 in ListarNotasDebito.
    ''' </summary>
    Public Function ListarCompras(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado)
        Dim Col As New List(Of TRegSAPCompraEncabezado)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New SAP.TCompras(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                Param.TipoDoc = 1
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' TipoDoc 4 on TCompras; otherwise the same as ListarCompras.
    ''' </summary>
    Public Function ListarNotasDevolucion(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado)
        Dim Col As New List(Of TRegSAPCompraEncabezado)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New SAP.TCompras(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                Param.TipoDoc = 4
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' TipoDoc 3 on TCompras; otherwise the same as ListarCompras.
    ''' </summary>
    Public Function ListarNotasDebito(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado)
        Dim Col As New List(Of TRegSAPCompraEncabezado)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New SAP.TCompras(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                Param.TipoDoc = 3
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Result text follows the AsignarNumeroFactura convention, with the update done by TCompras.
    ''' </summary>
    Public Function AsignarNumeroCompra(pLlave As String, pDatos As List(Of TRegSAPCompraEncabezado)) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New SAP.TCompras(_Transaccion.Conexion)
                NTable.Col = pDatos
                If Not NTable.Actualizar_Referencia_SAP() Then
                    Res = NTable.MSG_Error
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Asientos de diario"
    ''' <summary>
    ''' The name is fully qualified as WELVAVEX.SAP.TAsientos. No TipoDoc is set, so the filter is
    ''' company and chain only.
    ''' </summary>
    Public Function ListarAsientosPendientes(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPAsientoEncabezado)
        Dim Col As New List(Of TRegSAPAsientoEncabezado)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New WELVAVEX.SAP.TAsientos(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Empty text on success; otherwise the TAsientos error, the invalid-connection text or the
    ''' exception message.
    ''' </summary>
    Public Function AsignarNumeroAsiento(pLlave As String, pDatos As List(Of TRegSAPAsientoEncabezado)) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New WELVAVEX.SAP.TAsientos(_Transaccion.Conexion)
                NTable.Col = pDatos
                If Not NTable.Actualizar_Referencia_SAP() Then
                    Res = NTable.MSG_Error
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Recibo x cliente"
    ''' <summary>
    ''' The filter is company and chain only; the result convention matches the other Listar
    ''' methods.
    ''' </summary>
    Public Function ListarRecibosCredito(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPRecibo)
        Dim Col As New List(Of TRegSAPRecibo)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TRecibos(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Sends the caller's receipts to TRecibos.Actualizar_Referencia_SAP and returns an empty
    ''' string on success.
    ''' </summary>
    Public Function AsignarNumeroRecibo(pLlave As String, pDatos As List(Of TRegSAPRecibo)) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TRecibos(_Transaccion.Conexion)
                NTable.Col = pDatos
                If Not NTable.Actualizar_Referencia_SAP() Then
                    Res = NTable.MSG_Error
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Depositos"
    ''' <summary>
    ''' Company and chain filter on TDeposito; empty list when rejected, Nothing on exception.
    ''' </summary>
    Public Function ListarDepositos(pLlave As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPDeposito)
        Dim Col As New List(Of TRegSAPDeposito)
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TDeposito(_Transaccion.Conexion)
                Dim Param As New ParamFilter
                Param.Empresa = pEmpresa
                Param.Cadena = pCadena
                If NTable.List(Param) Then
                    Col = NTable.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Same assignment flow as the other AsignarNumero methods, through TDeposito.
    ''' </summary>
    Public Function AsignarNumeroDeposito(pLlave As String, pDatos As List(Of TRegSAPDeposito)) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim NTable As New TDeposito(_Transaccion.Conexion)
                NTable.Col = pDatos
                If Not NTable.Actualizar_Referencia_SAP() Then
                    Res = NTable.MSG_Error
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region

#Region "Actualizaciones de catálogos"
#Region "Bancos"
    ''' <summary>
    ''' Returns an empty string on success or when table 0 has no rows. Otherwise it returns the
    ''' first error met: a catalog message turned into an exception, or "Conexión inválida".
    ''' </summary>
    Public Function Banco_ActualizaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                ' An empty table 0 skips all writes and still returns an empty string, so an empty
                ' batch looks like success.
                If pDatos.Tables(0).Rows.Count > 0 Then
                    Dim tP As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                    ' Company parameters are loaded once, from the first row's Emp_id, and that
                    ' company's Moneda_Local is passed for every row, so the batch is assumed to
                    ' belong to one company.
                    tP.Load(pDatos.Tables(0).Rows(0)("Emp_id"))

                    ' Compute counts the rows whose Activo equals 2. With Activo values 1, 2, 1
                    ' the count is 1, so Banco_Inactiva runs once for the first row's company
                    ' before any row is written; with 1, 1, 1 it is skipped.
                    If pDatos.Tables(0).Compute("Count(Emp_id)", "Activo = 2") > 0 Then
                        Catalogo.Banco_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"))
                    End If
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.Banco_Actualiza(Dr("Emp_id"), Dr("ID"), Dr("Nombre"), Dr("Activo"), tP.Param.Moneda_Local) Then
                            ' Throwing ends the loop at the first failing row and the catch turns
                            ' the message into the result. Rows written before it are not
                            ' revisited here.
                            Throw New Exception(Catalogo.MSG_Error)
                        Else
                            Res = ""
                        End If
                    Next
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "CuentasBancarias"
    ''' <summary>
    ''' Same flow as Banco_ActualizaDS, but the inactivation step is keyed by both Emp_id and Cadena
    ''' of the first row, and no company parameters are loaded.
    ''' </summary>
    Public Function CuentaBancaria_ActualizaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    If pDatos.Tables(0).Compute("Count(Emp_id)", "Activo = 2") > 0 Then
                        Catalogo.CuentaBancaria_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    End If
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.CuentaBancaria_Actualiza(Dr("Emp_id"), Dr("Cadena"), Dr("ID"), Dr("Pais"), Dr("CodigoBanco"), Dr("NumCuenta"), Dr("CuentaContable"), Dr("Moneda_id"), Dr("Activo")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        Else
                            Res = ""
                        End If
                    Next
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Clientes"
    ''' <summary>
    ''' Returns a DataSet with one table, Cliente, that holds one row per processed client (new
    ''' Cliente_id, incoming ID). Any failure instead returns the DataSet built by GenereDSError.
    ''' </summary>
    Public Function Cliente_ActualizaDS(pLlave As String, pDatos As DataSet) As DataSet
        Dim F As New DataSet
        Try
            ' The result table is built before the key is checked, so a rejected key returns an
            ' empty Cliente table and not an error DataSet.
            Dim dTR As New DataTable
            dTR.TableName = "Cliente"
            dTR.Columns.Add(New DataColumn("Cliente_id", Type.GetType("System.Int32")))
            dTR.Columns.Add(New DataColumn("Codigo_Interfaz", Type.GetType("System.String")))
            F.Tables.Add(dTR)

            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    If pDatos.Tables(0).Compute("Count(Emp_id)", "Activo = 2") > 0 Then
                        Catalogo.Cliente_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    End If
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        ' The Nombre column feeds two consecutive arguments of Cliente_Actualiza.
                        If Not Catalogo.Cliente_Actualiza(Dr("Emp_Id"), Dr("Cadena"), Dr("ID"), Dr("Nombre"), Dr("Nombre"), Dr("CedulaJuridica"), Dr("Email"), Dr("Celular"), Dr("Fax"), Dr("Telefono"), Dr("LimiteCredito"), Dr("Saldo"), Dr("Plazo"), Dr("Descuento"), Dr("Activo")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        End If

                        ' Reads Cliente_Id from Catalogo.ColCliente, which the Cliente_Actualiza
                        ' call just above leaves behind, so these two calls must stay in this
                        ' order for each row.
                        If Not Catalogo.SocioNegocio_ClaseContableActualiza(Dr("Emp_Id"), Dr("Cadena"), "C", Catalogo.ColCliente.Cliente_Id, Dr("ClaseContable")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        End If

                        'Acumular los documentos
                        Catalogo.Documento_x_Cliente_Elimina(Dr("Emp_Id"), Dr("Cadena"), Dr("ID"))
                        ' The client's documents are deleted first and then rebuilt from table 1,
                        ' so table 1 must hold the full set for each client. Apostrophes are
                        ' doubled to keep the filter valid: ID O'Neil becomes Cliente_id =
                        ' 'O''Neil'.
                        For Each F_Dr As DataRow In pDatos.Tables(1).Select("Cliente_id = '" & Dr("ID").ToString.Replace("'", "''") & "'")
                            If Not Catalogo.Documento_x_Cliente_Agrega(F_Dr("Emp_Id"), F_Dr("Cadena"), F_Dr("Tipo_id"), F_Dr("Documento_id"), F_Dr("Cliente_id"),
                                            F_Dr("Numero"), F_Dr("Monto"), F_Dr("Saldo"), F_Dr("Fecha"), F_Dr("Vencimiento"), F_Dr("Moneda"), F_Dr("Concepto"), F_Dr("PoseeNC"), F_Dr("Mora"), F_Dr("Tramite"), F_Dr("Abono"), F_Dr("Modificada")) Then
                                Throw New Exception(Catalogo.MSG_Error)
                            End If
                        Next

                        ' Records the local id against the incoming code so the caller can match
                        ' its own rows to the ids assigned here.
                        Dim Dr_N As DataRow
                        Dr_N = dTR.NewRow
                        Dr_N("Cliente_id") = Catalogo.ColCliente.Cliente_Id
                        Dr_N("Codigo_Interfaz") = Dr("ID")
                        dTR.Rows.Add(Dr_N)
                    Next
                End If
            End If
        Catch ex As Exception
            ' On any exception the partly filled result is dropped and replaced by the error
            ' DataSet, so the caller never gets the pairs written before the failure.
            F = GenereDSError(ex.Message.ToString)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return F
    End Function
#End Region
#Region "Catálogos del sistema"
    ''' <summary>
    ''' Writes account catalog rows and, only when every row succeeds, ends with
    ''' Catalogo_EliminaParametrosInactivo for the first row's company and chain.
    ''' </summary>
    Public Function Catalogo_ActualizaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    If pDatos.Tables(0).Compute("Count(Emp_id)", "Activo = 2") > 0 Then
                        Catalogo.Catalogo_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    End If
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        ' The success branch comes first here, but the outcome matches the other
                        ' loops: the first failure throws.
                        If Catalogo.Catalogo_Actualiza(Dr("Emp_Id"), Dr("Cadena"), Dr.Item("ID"), Dr.Item("Cuenta"), Dr.Item("Nombre"), Dr.Item("Padres"), Dr.Item("Nivel"), Dr("Activo")) Then
                            Res = ""
                        Else
                            ' The error names the failing account; MSG_Error "X" with Cuenta 1101
                            ' gives "X- Cuenta: 1101".
                            Throw New Exception(CType(Catalogo.MSG_Error & "- Cuenta: " & Dr("Cuenta"), String))
                        End If
                    Next
                    ' Reached only if no row threw, so a failed batch skips this cleanup.
                    Catalogo.Catalogo_EliminaParametrosInactivo(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            ' Unlike the other catalog methods, the error text is prefixed with the method name
            ' and followed by the stack trace.
            Res = "TSAP.Catalogo_ActualizaDS: " & ex.Message & ex.StackTrace
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Tarjetas"
    ''' <summary>
    ''' Same result layout as Cliente_ActualizaDS, with a Tarjeta table of Tarjeta_id and
    ''' Codigo_Interfaz. There is no inactivation step and no Cadena column is used.
    ''' </summary>
    Public Function Tarjeta_ActualizaDS(pLlave As String, pDatos As DataSet) As DataSet
        Dim F As New DataSet
        Try
            Dim dTR As New DataTable
            dTR.TableName = "Tarjeta"
            dTR.Columns.Add(New DataColumn("Tarjeta_id", Type.GetType("System.Int32")))
            dTR.Columns.Add(New DataColumn("Codigo_Interfaz", Type.GetType("System.String")))
            F.Tables.Add(dTR)

            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        ' After a successful call, Catalogo.ColTarjeta.Tarjeta_Id is read below
                        ' for the mapping row, so the call has to come first.
                        If Not Catalogo.Tarjeta_Actualiza(Dr.Item("Emp_Id"), Dr.Item("ID"), Dr.Item("Nombre")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        End If
                        Dim Dr_N As DataRow
                        Dr_N = dTR.NewRow
                        Dr_N("Tarjeta_id") = Catalogo.ColTarjeta.Tarjeta_Id
                        Dr_N("Codigo_Interfaz") = Dr("ID")
                        dTR.Rows.Add(Dr_N)
                    Next
                End If
            End If
        Catch ex As Exception
            F = GenereDSError(ex.Message.ToString)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return F
    End Function
#End Region
#Region "Monedas"
    ''' <summary>
    ''' The inactivation step uses the first row's Emp_id and Cadena, while Moneda_Actualiza gets no
    ''' Cadena, only Emp_id, ID, Nombre, Local and Activo.
    ''' </summary>
    Public Function Moneda_ActualizaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    If pDatos.Tables(0).Compute("Count(Emp_id)", "Activo = 2") > 0 Then
                        Catalogo.Moneda_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    End If
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.Moneda_Actualiza(Dr("Emp_id"), Dr("ID"), Dr("Nombre"), Dr("Local"), Dr("Activo")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        Else
                            Res = ""
                        End If
                    Next
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Tipo de Asientos de diario"
    ''' <summary>
    ''' Inactivation here does not depend on Activo = 2 rows and runs for any non-empty batch before
    ''' the rows are written.
    ''' </summary>
    Public Function TipoAsiento_ActualizaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    ' Runs once per batch, before the loop, with the first row's company and
                    ' chain.
                    Catalogo.TipoAsiento_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.TipoAsiento_Actualiza(Dr("Emp_id"), Dr("Cadena"), Dr("Id"), Dr("Nombre")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        Else
                            Res = ""
                        End If
                    Next
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Proveedores"
    ''' <summary>
    ''' Returns a table named Cliente whose columns are Prov_id and Codigo_Interfaz, one row per
    ''' written supplier.
    ''' </summary>
    Public Function Proveedor_ActualizaDS(pLlave As String, pDatos As DataSet) As DataSet
        Dim F As New DataSet
        Try
            Dim dTR As New DataTable
            dTR.TableName = "Cliente"
            dTR.Columns.Add(New DataColumn("Prov_id", Type.GetType("System.Int32")))
            dTR.Columns.Add(New DataColumn("Codigo_Interfaz", Type.GetType("System.String")))
            F.Tables.Add(dTR)

            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    If pDatos.Tables(0).Compute("Count(Emp_id)", "Activo = 2") > 0 Then
                        Catalogo.Proveedor_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    End If
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.Proveedor_Actualiza(Dr("Emp_Id"), Dr("Cadena"), Dr("ID"), Dr("Nombre"), Dr("Cedula"), Dr("Direccion"), Dr("Email"), Dr("Fax"), Dr("Telefono"), Dr("RazonSocial"), Dr("Activo")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        End If
                        ' Same order rule as for clients: Prov_Id comes from ColProveedor as left
                        ' by Proveedor_Actualiza, and the tag "P" is used here in place of "C".
                        If Not Catalogo.SocioNegocio_ClaseContableActualiza(Dr("Emp_Id"), Dr("Cadena"), "P", Catalogo.ColProveedor.Prov_Id, Dr("ClaseContable")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        End If
                        Dim Dr_N As DataRow
                        Dr_N = dTR.NewRow
                        Dr_N("Prov_id") = Catalogo.ColProveedor.Prov_Id
                        Dr_N("Codigo_Interfaz") = Dr("ID")
                        dTR.Rows.Add(Dr_N)
                    Next
                End If
            End If
        Catch ex As Exception
            F = GenereDSError(ex.Message.ToString)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return F
    End Function
#End Region
#Region "Vendedores"
    ''' <summary>
    ''' Writes sellers, inactivating first when any row has Activo = 2, and returns a Vendedor table
    ''' pairing each new Vendedor_id with its incoming ID.
    ''' </summary>
    Public Function Vendedor_ActualizaDS(pLlave As String, pDatos As DataSet) As DataSet
        Dim F As New DataSet
        Try
            Dim dTR As New DataTable
            dTR.TableName = "Vendedor"
            dTR.Columns.Add(New DataColumn("Vendedor_id", Type.GetType("System.Int32")))
            dTR.Columns.Add(New DataColumn("Codigo_Interfaz", Type.GetType("System.String")))
            F.Tables.Add(dTR)

            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    If pDatos.Tables(0).Compute("Count(Emp_id)", "Activo = 2") > 0 Then
                        Catalogo.Vendedor_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    End If
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.Vendedor_Actualiza(Dr.Item("Emp_id"), Dr.Item("Cadena"), Dr.Item("ID"), Dr.Item("Nombre"), Dr.Item("Apellido1"), Dr.Item("Apellido2"), Dr.Item("Activo")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        End If
                        Dim Dr_N As DataRow
                        Dr_N = dTR.NewRow
                        Dr_N("Vendedor_id") = Catalogo.ColVendedor.Vendedor_Id
                        Dr_N("Codigo_Interfaz") = Dr("ID")
                        dTR.Rows.Add(Dr_N)
                    Next
                End If
            End If
        Catch ex As Exception
            F = GenereDSError(ex.Message.ToString)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return F
    End Function
#End Region
#Region "Centros de costo"
    ''' <summary>
    ''' Runs three batch steps around the row loop: CentroCosto_Utiliza with the first row's
    ''' Utiliza_CC, an unconditional CentroCosto_Inactiva, and after the loop
    ''' CentroCosto_EliminaParametrosInactivo.
    ''' </summary>
    Public Function CentroCosto_ActualizaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    ' Only the first row's Utiliza_CC counts; the values in later rows are not
                    ' read.
                    Catalogo.CentroCosto_Utiliza(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"), pDatos.Tables(0).Rows(0)("Utiliza_CC"))
                    Catalogo.CentroCosto_Inactiva(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.CentroCosto_Actualiza(Dr.Item("Emp_id"), Dr.Item("Cadena"), Dr.Item("ID"), Dr.Item("CentroCosto"), Dr.Item("Nombre"), Dr.Item("Padres"), Dr.Item("Nivel"), Dr.Item("Activo"), Dr.Item("Dimension_ID"), Dr.Item("Dimension_Nombre")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        Else
                            Res = ""
                        End If
                    Next
                    ' Skipped when any row throws, as in Catalogo_ActualizaDS.
                    Catalogo.CentroCosto_EliminaParametrosInactivo(pDatos.Tables(0).Rows(0)("Emp_id"), pDatos.Tables(0).Rows(0)("Cadena"))
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
#Region "Moneda Cambio"
    ''' <summary>
    ''' Writes one exchange value per row (currency, date, amount) with no inactivation step; empty
    ''' text means every row succeeded or there were none.
    ''' </summary>
    Public Function MonedaCambio_ActualizaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim Catalogo As New SAP.TCatalogo(_Transaccion.Conexion)
                If pDatos.Tables(0).Rows.Count > 0 Then
                    For Each Dr As DataRow In pDatos.Tables(0).Rows
                        If Not Catalogo.MonedaCambio_Actualiza(Dr("Emp_id"), Dr("Cadena"), Dr("Moneda_id"), Dr("Fecha"), Dr("Monto")) Then
                            Throw New Exception(Catalogo.MSG_Error)
                        Else
                            Res = ""
                        End If
                    Next
                End If
            Else
                Res = "Conexión inválida"
            End If
        Catch ex As Exception
            Res = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Validates the key and closes the connection. The result is an empty string unless validation
    ''' throws, and pDatos is not read here.
    ''' </summary>
    Public Function Documento_x_Cliente_AgregaDS(pLlave As String, pDatos As DataSet) As String
        Dim Res As String = ""
        Try
            ValidarConexion(pLlave)
        Catch ex As Exception
            Res = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region

#End Region
#Region "Proceso de actualización"
    ''' <summary>
    ''' Proceso de actualización de un proceso de interfaz.
    ''' </summary>
    ''' <param name="pConexion">Conexión de la base de datos.</param>
    ''' <param name="pDatos">Datos del proceso.</param>
    ''' <returns>String vacio - Confirmación; String con contenido - Mensaje de error.</returns>
    ''' <history>MM/06/2014</history>
    Public Function Proceso_Update(pConexion As String, pDatos As TRegProcesos) As String
        ' The result follows the documented convention, and a rejected key gives "Conexión
        ' inválida!" with an exclamation mark, unlike the methods above.
        Dim Res As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim NTProcesos As New TProceso(_Transaccion.Conexion)
                Dim NTParam As New TParametrosProcesos(_Transaccion.Conexion)
                ' The process parameters are loaded so the assembly file names below can be copied
                ' into the record before it is saved.
                NTParam.Load()

                NTProcesos.Col = pDatos
                ' The source type picks the direction: "InterfacesSAP" sets ArchivoSAP as origin
                ' and ArchivoLDCOM as destination, and any other value swaps the two.
                If NTProcesos.Col.Tipo_Origen = "InterfacesSAP" Then
                    NTProcesos.Col.Assembly_Origen = NTParam.Param.ArchivoSAP
                    NTProcesos.Col.Assembly_Destino = NTParam.Param.ArchivoLDCOM
                Else
                    NTProcesos.Col.Assembly_Origen = NTParam.Param.ArchivoLDCOM
                    NTProcesos.Col.Assembly_Destino = NTParam.Param.ArchivoSAP
                End If

                ' Modify writes the record as changed above, so the caller's TRegProcesos is saved
                ' with the assembly names taken from the parameters.
                If Not NTProcesos.Modify Then
                    Res = NTProcesos.MSG_Error
                End If
            Else
                Res = "Conexión inválida!"
            End If
        Catch ex As Exception
            Res = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Returns the process record with ID pProceso_id. Nothing is returned when the key is
    ''' rejected, ListKey finds no match, or an exception occurs.
    ''' </summary>
    Public Function Proceso_Consultar(pConexion As String, pProceso_id As Long) As TRegProcesos
        Dim Col As TRegProcesos = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim NTProcesos As New TProceso(_Transaccion.Conexion)
                ' Relies on the TProceso constructor leaving a Col record to fill; ListKey then
                ' loads by this ID into the same Col.
                NTProcesos.Col.ID = pProceso_id
                If NTProcesos.ListKey Then
                    Col = NTProcesos.Col
                End If
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Col
    End Function

    ''' <summary>
    ''' Proceso para listar los procesos.
    ''' </summary>
    ''' <param name="pConexion">Conexión de la base de datos.</param>
    ''' <param name="pParam">Parámetros de filtro y orden.</param>
    ''' <returns>DataSet - Datos; DataSet de error - Mensaje de error.</returns>
    ''' <effect>Lista todos los procesos.</effect>
    Public Function Proceso_List(pConexion As String, pParam As ParamFilter) As DataSet
        ' Unlike the Listar methods, every failure path returns a DataSet from GenereDSError, so
        ' the caller always gets a DataSet.
        Dim DS As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                'Ejecutar el proceso
                Dim NTProcesos As New TProceso(_Transaccion.Conexion)
                ' The filter is passed through unchanged, so sorting and filtering depend only on
                ' the caller's ParamFilter.
                If NTProcesos.List(pParam) Then
                    DS = NTProcesos.Data
                Else
                    DS = GenereDSError(NTProcesos.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function
#End Region
#Region "Parametros"
    ''' <summary>
    ''' Returns only the loaded Param record. Any failure (rejected key, Load returning False, or an
    ''' exception) gives Nothing, with no error text.
    ''' </summary>
    Public Function Procesos_Parametros(pConexion As String) As TRegParamProcesos
        Dim NTParam As TParametrosProcesos = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim P As New TParametrosProcesos(_Transaccion.Conexion)
                ' The loader is kept only when Load reports success, so a half-filled Param is
                ' never returned.
                If P.Load Then
                    NTParam = P
                Else
                    NTParam = Nothing
                End If
            Else
                NTParam = Nothing
            End If
        Catch ex As Exception
            NTParam = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        ' Unwraps Param only when a loader was kept, so Nothing passes straight through.
        Return If(IsNothing(NTParam), Nothing, NTParam.Param)
    End Function

    ''' <summary>
    ''' Saves the given parameter record and returns Save's result. A rejected key or an exception
    ''' also gives False, so False does not say which step failed.
    ''' </summary>
    Public Function Procesos_Parametros_Save(pConexion As String, pDatos As TRegParamProcesos) As Boolean
        Dim Res As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim P As New TParametrosProcesos(_Transaccion.Conexion)
                P.Param = pDatos
                ' The caller's record replaces P.Param as a whole before saving, so fields it
                ' leaves unset are saved as they are.
                Res = P.Save
            Else
                Res = False
            End If
        Catch ex As Exception
            Res = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Res
    End Function
#End Region
End Class
