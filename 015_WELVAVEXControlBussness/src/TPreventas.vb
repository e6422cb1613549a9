' Gives callers one entry point for pre-sale work: scanning and finding articles, listing
' pre-sales and invoices, saving, annulling, unlocking and reprinting pre-sales, and handling
' series and counters. Each public function first passes the connection string to the inherited
' ValidarConexion, then builds a data-layer object (TFacturaLinea, TPreventa, TFactura, TVideo or
' TPreventa_Barra_Opcion) on the shared _Transaccion.Conexion, writes key values into its Col
' record when the call needs them, calls one data-layer method and turns the outcome into a return
' value. Every function closes _Transaccion.Conexion in its Finally block, so the connection only
' stays open for one call and each call validates again. Exceptions raised inside each Try are
' caught and become Nothing, an error DataSet from GenereDSError, a message string, or a sentinel
' integer, depending on the function.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Indicadores
Imports WELVAVEX.Inventario
Imports WELVAVEX.EXPRESS
Imports WELVAVEX.Catalogos
Imports WELVAVEX.PlanLealtad
Imports WELVAVEX.SAP

''' <summary>
''' Declares no fields of its own; the _Transaccion object and its connection come from
''' TControlBusiness, so every call on one instance uses the same connection object.
''' </summary>
Public Class TPreventas
    Inherits TControlBusiness


    ''' <summary>
    ''' Hands GalvoVel.Prevendedor to the base constructor; what the base does with it is decided in
    ''' TControlBusiness.
    ''' </summary>
    Public Sub New()
        MyBase.New(GalvoVel.Prevendedor)
    End Sub


#Region "Preventa"


    ''' <summary>
    ''' Passes company, branch, warehouse, article, customer and quantity to
    ''' TFacturaLinea.ListScaneo, with the remaining arguments fixed to the same constants on every
    ''' call. The line record is read from mTransaccion.Col only when ListScaneo reports True, so an
    ''' article that is not found, an invalid connection and an exception all give Nothing, and the
    ''' caller cannot tell them apart.
    ''' </summary>
    Public Function Determinar_Articulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer, pCantidad As Integer) As TRegFacturaLinea
        Dim Result As TRegFacturaLinea = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                ' A new TFacturaLinea is built on the shared connection for each call and is
                ' dropped when the call returns.
                Dim mTransaccion As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                If mTransaccion.ListScaneo(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad, -1, -1, 0, 0, "0", 0, 0L) = True Then
                    Result = mTransaccion.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            ' Runs on every path, including when ValidarConexion returned False or the data call
            ' threw, which is why each function here starts by validating the connection again.
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns whatever Determina_Promocion yields for the article and quantity, with no separate
    ''' success flag; an invalid connection and an exception both leave Nothing.
    ''' </summary>
    Public Function Determinar_Articulo_Promocion(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pArt_id As String, pCantidad As Integer) As TRegFacturaPromocion
        Dim Result As TRegFacturaPromocion = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                Result = mTransaccion.Determina_Promocion(pEmp_id, pSuc_id, pArt_id, pCantidad)
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Forwards company, branch, date and the day text unchanged to TVideo.ListVideoActivo and
    ''' returns the record it gives; Nothing on an invalid connection or an exception.
    ''' </summary>
    Public Function GetVideoActivo(pConexion As String, pEmpID As Integer, pSucID As Integer, pFecha As Date, pDia As String) As TRegVideo
        Dim Result As TRegVideo = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TVideo = New TVideo(_Transaccion.Conexion)
                Result = mTransaccion.ListVideoActivo(pEmpID, pSucID, pFecha, pDia)
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Searches by article name and returns the DataSet from ListScaneoNombre as is. Unlike the
    ''' list functions below, an invalid connection gives Nothing rather than an error DataSet,
    ''' while an exception gives a GenereDSError DataSet carrying the message.
    ''' </summary>
    Public Function GetListScaneoNombre(pConexion As String, pEmpID As Integer, pSucID As Integer, pBodID As Integer, pArtNombre As String) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                Result = mTransaccion.ListScaneoNombre(pEmpID, pSucID, pBodID, pArtNombre)
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    Public Function Consulta_Precios(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String) As TRegFacturaLinea
        Dim Result As TRegFacturaLinea = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Sets the pattern the list functions below follow: when the data layer returns True its Data
    ''' property is handed back, otherwise its MSG_Error text is wrapped by GenereDSError. Every
    ''' path assigns a DataSet from Data or GenereDSError, so the caller must look inside the
    ''' returned DataSet to tell results from errors.
    ''' </summary>
    Public Function List_Preventas(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                ' The False given to the constructor is the same for every TPreventa and TFactura
                ' built in this file; what it controls is set by those classes.
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)
                If mTransaccion.List_Preventas(pParam) = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                ' The invalid-connection case is also reported as an error DataSet, so it reaches
                ' the caller in the same form as a data-layer failure.
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same flow as List_Preventas, passing the filter unchanged to List_PreventasXTipo; only the
    ''' data-layer query differs.
    ''' </summary>
    Public Function List_PreventasXTipo(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)
                If mTransaccion.List_PreventasXTipo(pParam) = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same flow as List_Preventas, passing the filter unchanged to List_Preventas_Tipificadas.
    ''' </summary>
    Public Function List_Preventas_Tipificadas(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)
                If mTransaccion.List_Preventas_Tipificadas(pParam) = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Starts with Result True and clears it on each failure path: an invalid connection,
    ''' Act_Estado_Preventa returning False, or an exception. The invoice header row supplies the
    ''' keys that are copied into the TPreventa record before the update, and pPreven is passed to
    ''' the update alongside them.
    ''' </summary>
    Public Function Act_Estado_Preventa(pConexion As String, pEncabezado_Fact As DataRow, pPreven As TRegFactura) As Boolean
        Dim Result As Boolean = True

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                'Modificación del Encabezado
                With mTransaccion.Col
                    ' CInt, CLng and CDate throw when a column is missing, is DBNull or cannot be
                    ' converted; the Catch turns that into False, so a malformed header row is
                    ' reported like any other failure.
                    .Emp_Id = CInt(pEncabezado_Fact("Emp_Id"))
                    .Suc_Id = CInt(pEncabezado_Fact("Suc_Id"))
                    .Caja_Id = CInt(pEncabezado_Fact("Caja_Id"))
                    .Factura_Id = CLng(pEncabezado_Fact("Factura_Id"))
                    .Factura_Fecha = CDate(pEncabezado_Fact("Factura_Fecha"))
                End With

                If mTransaccion.Act_Estado_Preventa(pPreven) = False Then
                    Result = False
                End If
            Else
                Result = False
            End If
        Catch ex As Exception
            Result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' ListKey_Monitor takes no arguments, so the four-part key of company, document type, branch
    ''' and pre-sale id must be in Col before the call.
    ''' </summary>
    Public Function Preventa_ListKey_Monitor(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Preventa_Id = pPreventa_Id
                End With

                If mTransaccion.ListKey_Monitor() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
                ' Dropping the reference does not touch the connection; the Finally block still
                ' closes it.
                mTransaccion = Nothing
            Else
                Result = GenereDSError("Conexión inválida.")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Only company and branch go into Col before List_Monitor, unlike the ListKey variants, which
    ''' also set document type and pre-sale id.
    ''' </summary>
    Public Function Preventa_List_Monitor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                End With

                If mTransaccion.List_Monitor() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
                mTransaccion = Nothing
            Else
                Result = GenereDSError("Conexión inválida.")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Takes the same four-part key as Preventa_ListKey_Monitor but calls ListKey_Monitor_Preventa,
    ''' so the two differ only in the data-layer query.
    ''' </summary>
    Public Function Preventa_ListKey_Monitor_Preventa(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Preventa_Id = pPreventa_Id
                End With

                If mTransaccion.ListKey_Monitor_Preventa() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
                mTransaccion = Nothing
            Else
                Result = GenereDSError("Conexión inválida.")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Finds a pre-sale by its Numero text within a company and branch instead of by numeric id;
    ''' the string is placed in Col unchanged before ListKey_Numero_Sucursal runs.
    ''' </summary>
    Public Function Preventa_ListKey_Numero_Sucursal(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pNumero As String) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Numero = pNumero
                End With

                If mTransaccion.ListKey_Numero_Sucursal() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
                mTransaccion = Nothing
            Else
                Result = GenereDSError("Conexión inválida.")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' The proforma id goes into Preventa_Id, the same field the monitor lookups use, and the flag
    ''' for branch legal information is passed to Imprimir_Proforma. When that call returns False or
    ''' the connection is invalid, the result stays Nothing with no error DataSet; only an exception
    ''' produces GenereDSError.
    ''' </summary>
    Public Function PrevenProforma_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProforma_Id As Integer, pInformacionJuridicaSucursal As Boolean) As DataSet
        Dim Result As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Preventa_Id = pProforma_Id
                End With

                If mTransaccion.Imprimir_Proforma(pInformacionJuridicaSucursal) = True Then
                    Result = mTransaccion.Data
                End If
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' An empty string means success. Any other value is a message from MSG_Error, the
    ''' invalid-connection text or an exception, so callers test for the empty string. The series
    ''' DataSet goes to TFactura.DevolverSeries as is.
    ''' </summary>
    Public Function DevolverSeries(pConexion As String, pSeries As DataSet) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mTransaccion.DevolverSeries(pSeries) = False Then
                    Result = mTransaccion.MSG_Error
                End If
            Else
                Result = "Conexión inválida!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Same empty-string-on-success contract as DevolverSeries, passing the series DataSet to
    ''' TFactura.CambiarSeries.
    ''' </summary>
    Public Function CambiarSeries(pConexion As String, pSeries As DataSet) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mTransaccion.CambiarSeries(pSeries) = False Then
                    Result = mTransaccion.MSG_Error
                End If
            Else
                Result = "Conexión inválida!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the DataSet built by TFactura.verificarSeries, with pEsCambio forwarded unchanged;
    ''' an invalid connection leaves Nothing, while an exception gives an error DataSet.
    ''' </summary>
    Public Function verificarSeries(pConexion As String, pSeries As DataSet, pEsCambio As Boolean) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)
                Result = mTransaccion.verificarSeries(pSeries, pEsCambio)
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Gets the next value of the per-branch counter named by LLave through
    ''' ContadorSucursal_Siguiente. The caller must tell three outcomes apart: a counter value, -1,
    ''' and 0 when an exception was caught.
    ''' </summary>
    Public Function Obtener_Preventa_ID(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, LLave As String) As Integer
        Dim Result As Integer = 0

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                ' -1 is the failure value of the counter call and is returned as is.
                Result = mTransaccion.ContadorSucursal_Siguiente(pEmp_Id, pSuc_Id, LLave)
            Else
                ' Uses the same -1 value as the counter call's own failure, so the caller sees
                ' both cases the same way.
                Result = -1
            End If
        Catch ex As Exception
            ' 0 differs from every -1 outcome and marks a caught exception.
            Result = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Works on a TPreventa and passes the four-part key to Anular as arguments instead of through
    ''' Col. The result is an empty string when the annulment succeeded, and otherwise MSG_Error,
    ''' the invalid-connection text or the exception message.
    ''' </summary>
    Public Function Factura_Anular(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                If mTransaccion.Anular(pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id) = False Then
                    Result = mTransaccion.MSG_Error
                Else
                    Result = ""
                End If
            Else
                Result = "Conexión inválida!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same contract as Factura_Anular, passing the key to TPreventa.Desbloquear as arguments; an
    ''' empty string means success.
    ''' </summary>
    Public Function Preventa_Desbloquear(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                If mTransaccion.Desbloquear(pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id) = False Then
                    Result = mTransaccion.MSG_Error
                Else
                    Result = ""
                End If
            Else
                Result = "Conexión inválida!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Unlike Anular and Desbloquear, the key goes into Col, and the value returned by
    ''' Cambiar_Estado becomes the result as is, so what success looks like is set by that method
    ''' rather than by this function.
    ''' </summary>
    Public Function Preveta_Cambiar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, pPreventa_Id As Long, pEstado As Integer) As String
        Dim Result As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_id
                    .Suc_Id = Suc_Id
                    .Preventa_Id = pPreventa_Id
                End With

                Result = mTransaccion.Cambiar_Estado(pEstado)

            Else
                Result = "Conexión inválida!"
            End If
        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Saves a whole pre-sale given as a DataSet. The data is attached to TPreventa.Data, and then
    ''' Exists decides between a fresh Insert and a Remove followed by Insert, so sending the same
    ''' pre-sale again replaces it instead of adding a second copy. On success the result is "ID:"
    ''' followed by Col.Preventa_Id, for example "ID:1523"; any other string is an error message.
    ''' </summary>
    Public Function Factura_Insert(pConexion As String, pDatos As DataSet) As String
        Dim Result As String = ""
        Dim mTransaccion As TPreventa

        Try
            Dim inv As New TInventario()
            If ValidarConexion(pConexion) = True Then

                mTransaccion = New TPreventa(_Transaccion.Conexion, False)
                ' Exists, Remove and Insert take no arguments, so the DataSet has to be attached
                ' here before any of them runs.
                mTransaccion.Data = pDatos

                If mTransaccion.Exists() = False Then
                    'Nueva
                    If mTransaccion.Insert() = False Then
                        Result = mTransaccion.MSG_Error
                    Else
                        ' The id in the message is read from Col after Insert has returned True.
                        Result = "ID:" & mTransaccion.Col.Preventa_Id
                    End If
                Else
                    'Remover y Reinsertarla
                    If mTransaccion.Remove() = False Then
                        ' A failed Remove stops here and returns its MSG_Error, and Insert is
                        ' never called.
                        Result = mTransaccion.MSG_Error
                    Else
                        ' Runs only after Remove succeeded; if Insert fails, its MSG_Error is
                        ' returned with no further step.
                        If mTransaccion.Insert() = False Then
                            Result = mTransaccion.MSG_Error
                        Else
                            Result = "ID:" & mTransaccion.Col.Preventa_Id
                        End If
                    End If
                End If
            Else
                Result = "Conexión inválida!"
            End If

        Catch ex As Exception
            Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Gets one invoice by company, branch, register and invoice id through TFactura.ListKey and
    ''' returns the filled Col record. Not found, an invalid connection and an exception all give
    ''' Nothing.
    ''' </summary>
    Public Function Factura_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As TRegFactura
        Dim Result As TRegFactura = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With

                If mTransaccion.ListKey() = True Then
                    Result = mTransaccion.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Lists invoices through List_Fact_For_Devolucion with the caller's filter, returning Data on
    ''' success and GenereDSError DataSets on the error paths, as in List_Preventas.
    ''' </summary>
    Public Function Factura_List_For_Dev(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mTransaccion.List_Fact_For_Devolucion(pParam) = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same as Factura_List_For_Dev but calls List_Fact_Devolucion.
    ''' </summary>
    Public Function Factura_List_Dev(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mTransaccion.List_Fact_Devolucion(pParam) = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Puts a five-part key, including document type and register Caja_Id, into the TFactura record
    ''' before List_Factura_Apartado, which takes no arguments.
    ''' </summary>
    Public Function Factura_Detalle_List_Apartado(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With

                If mTransaccion.List_Factura_Apartado() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Sets Factura_Id, not Preventa_Id, on the TPreventa record before List_Detail, so the id the
    ''' caller passes in pFactura_Id is what identifies the document.
    ''' </summary>
    Public Function Preventas_Detalle_List(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pFactura_Id As Long) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Factura_Id = pFactura_Id
                End With

                If mTransaccion.List_Detail() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Uses the same key fields as Preventas_Detalle_List, Factura_Id included, but loads the rows
    ''' through Carga_Detalle_Preventa_Facturar.
    ''' </summary>
    Public Function Preventas_Cargar_Detalle_Facturar(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pFactura_Id As Long) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Factura_Id = pFactura_Id
                End With

                If mTransaccion.Carga_Detalle_Preventa_Facturar() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Uses the same five-part key as Factura_Detalle_List_Apartado and reads the rows through
    ''' TFactura.List_Solo_Detail.
    ''' </summary>
    Public Function Factura_Solo_Detalle_List(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFactura = New TFactura(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With

                If mTransaccion.List_Solo_Detail() = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Takes the document type as a TTipoDoc value and returns the TPreventa record once ReImprimir
    ''' reports True; Nothing on any other outcome.
    ''' </summary>
    Public Function Preventa_Reimprimir(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As TTipoDoc, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa
        Dim Result As TRegPreventa = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Preventa_Id = pPreventa_Id
                End With

                If mTransaccion.ReImprimir() = True Then
                    Result = mTransaccion.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Fixes the document type to TTipoDoc.Credito and otherwise follows Preventa_Reimprimir.
    ''' </summary>
    Public Function Preventa_Credito_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa
        Dim Result As TRegPreventa = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = TTipoDoc.Credito
                    .Suc_Id = pSuc_Id
                    .Preventa_Id = pPreventa_Id
                End With

                If mTransaccion.ReImprimir() = True Then
                    Result = mTransaccion.Col
                End If
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Starts at -1 and keeps that value for an invalid connection or an exception, so -1 marks
    ''' failure here; any other value comes from Consulta_Estado.
    ''' </summary>
    Public Function Preventa_Consultar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, pPreventa_Id As Long) As Integer
        Dim Result As Integer = -1

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa = New TPreventa(_Transaccion.Conexion, False)

                With mTransaccion.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_id
                    .Suc_Id = Suc_Id
                    .Preventa_Id = pPreventa_Id
                End With

                Result = mTransaccion.Consulta_Estado()
            End If
        Catch ex As Exception
            Result = -1
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

#End Region

#Region "Buscar Articulos"

    ''' <summary>
    ''' Returns the TRegArticulo given by TFacturaLinea.BuscarArticulo for the company, branch,
    ''' warehouse and article; Nothing on an invalid connection or an exception.
    ''' </summary>
    Public Function BuscarArticulo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_id As String) As TRegArticulo
        Dim Result As TRegArticulo = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                Result = mTransaccion.BuscarArticulo(pEmp_id, pSuc_id, pBod_id, pArt_id)
            End If
        Catch ex As Exception
            Result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Tipo_Busqueda is passed to BuscarArticuloSucursales unchanged. Data is returned only when
    ''' that call reports True; a False result or an invalid connection leaves Nothing, and only an
    ''' exception gives an error DataSet.
    ''' </summary>
    Public Function BuscarArticulo_OtrasSucursales(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pArticulo_Id As String, Tipo_Busqueda As Integer) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                If mTransaccion.BuscarArticuloSucursales(pEmp_Id, pSuc_Id, pArticulo_Id, Tipo_Busqueda) = True Then
                    Result = mTransaccion.Data
                End If
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function
#End Region

#Region "PV_Preventa_Barra_Opcion"


    ''' <summary>
    ''' Lists entries through TPreventa_Barra_Opcion.List with the caller's filter and returns Data,
    ''' or a GenereDSError DataSet on an error, like the other list functions.
    ''' </summary>
    Public Function PV_Preventa_Barra_Opcion_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim mTransaccion As TPreventa_Barra_Opcion = New TPreventa_Barra_Opcion(_Transaccion.Conexion)
                If mTransaccion.List(pParam) = True Then
                    Result = mTransaccion.Data
                Else
                    Result = GenereDSError(mTransaccion.MSG_Error)
                End If
            Else
                Result = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Result
    End Function

#End Region

End Class
