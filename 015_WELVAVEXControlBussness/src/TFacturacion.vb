' Exposes invoicing, returns, layaways, receipts, till opening and closing, withdrawals, bonuses,
' point-of-sale toolbar options, card vouchers, external-service reconciliation, dashboard lists
' and a value monitor, with one public function per operation over the data-access table classes.
' Most functions pass the caller's connection string to the inherited ValidarConexion, build one
' table object on the shared _Transaccion.Conexion, load keys into its Col record or a DataSet
' into its Data, call a single method, and turn that method's Boolean, MSG_Error, Col or Data into
' the return value. Every function closes the shared connection in its Finally, whichever path was
' taken. Return conventions differ by family: status strings are empty or start with "ID:" on
' success; dataset queries return Data, a GenereDSError dataset or Nothing; record lookups return
' Col or Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Facturacion
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Catalogos
Imports System.Data.SqlClient

''' <summary>
''' This is the billing facade. Each public method checks the connection string with
''' ValidarConexion, builds one data-access object on _Transaccion.Conexion, fills its key on Col,
''' runs one operation, and closes the connection in Finally. String results mean success when empty
''' or when they start with "ID:". Dataset results may be Nothing or an error dataset from
''' GenereDSError.
''' </summary>
Public Class TFacturacion
    Inherits TControlBusiness

    ''' <summary>
    ''' All methods of one instance share the connection object held by _Transaccion, and each
    ''' closes it in its Finally, so overlapping calls on the same instance would use and close the
    ''' same connection.
    ''' </summary>
    Sub New()
        ' LD_Facturacion is passed to the base so the base can supply ValidarConexion and
        ' _Transaccion for every method below.
        MyBase.New(GalvoVel.LD_Facturacion)
    End Sub

    ''' <summary>
    ''' This returns the best discount known for the article in the given company and branch. A
    ''' result of 0 means both "no discount" and "the lookup failed", because the Catch also yields
    ''' 0.
    ''' </summary>
    Public Function Articulo_Obtener_Mejor_Descuento(ByVal pConexion As String,
                                                      ByVal pEmp_Id As Integer,
                                                      ByVal pSuc_Id As Integer,
                                                      ByVal pArticulo As String) As Double

        ' Because the start value is 0 and the If has no Else, an invalid connection also returns
        ' 0. The value 0 therefore stands for no discount, a failed lookup and an unusable
        ' connection alike.
        Dim mMejor_Descuento As Double = 0

        Try
            ' When ValidarConexion returns False nothing else in the Try runs, and the Finally
            ' below still closes the connection.
            If (ValidarConexion(pConexion)) Then
                Dim mArtXSuc As TArticuloXSucursal
                ' The article-by-branch table class is used here, not the invoice-line class. Its
                ' company and branch key lives on Col and must be filled before the lookup runs.
                mArtXSuc = New TArticuloXSucursal(_Transaccion.Conexion)
                ' The company and branch go on Col before the call. The article is the only
                ' argument the lookup takes directly.
                mArtXSuc.Col.Emp_Id = pEmp_Id
                mArtXSuc.Col.Suc_Id = pSuc_Id
                ' The lookup's Double comes back unchanged: if it reports 12.5 for the article,
                ' the caller receives 12.5, with no rounding or capping in this method.
                mMejor_Descuento = mArtXSuc.Articulo_Obtener_Mejor_Descuento(pArticulo)
            End If
        Catch ex As Exception
            ' Any exception from building the table object or from the lookup is swallowed here,
            ' so the caller never sees its message.
            mMejor_Descuento = 0
        Finally
            ' Closing runs on every path, including the invalid-connection path where no table
            ' object was built.
            _Transaccion.Conexion.Close()
        End Try
        Return mMejor_Descuento

    End Function

    ''' <summary>
    ''' Errors share the return channel with results: on exception the returned text is ex.Message,
    ''' and with an invalid connection it is "Conexión inválida!". Callers cannot tell a result from an
    ''' error by type alone.
    ''' </summary>
    Public Function Buscar_Articulo_Regalia(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSucId As Integer, ByVal pArticulo_Id As String) As String

        ' Whatever Buscar_Articulo_Regalia returns replaces this empty start value as is, so an
        ' empty result from that lookup reaches the caller unchanged.
        Dim mRespuesta As String = ""
        Try
            If (ValidarConexion(pConexion)) Then
                ' Company, branch and article are passed as arguments; nothing is set on the line
                ' object's Col first.
                Dim mFactLin = New TFacturaLinea(_Transaccion.Conexion)
                mRespuesta = mFactLin.Buscar_Articulo_Regalia(pEmpId, pSucId, pArticulo_Id)
            Else
                ' This text, with accents and an exclamation mark, is one of several
                ' invalid-connection texts in this class. Others read "Conexion invalid!",
                ' "Conexión inválida" and "Conexión Inválida", so a caller matching on text must
                ' allow for each one.
                mRespuesta = "Conexión inválida!"
            End If
        Catch ex As Exception
            ' Only the message is kept; the exception type and stack trace are dropped.
            mRespuesta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mRespuesta

    End Function

    ''' <summary>
    ''' This returns Nothing when the connection is invalid. Otherwise it returns either the alert
    ''' data or an error dataset built from MSG_Error or from the exception message.
    ''' </summary>
    Public Function Alerta_Escaneo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, pArt_id As String) As System.Data.DataSet
        ' Nothing stays as the result when ValidarConexion fails, because that branch has no Else.
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' Data is only handed back when Determinar_Alertas reports success. Otherwise
                ' its message is wrapped with GenereDSError.
                If mFact.Determinar_Alertas(pEmp_id, pSuc_id, pArt_id) Then
                    ' Data is the dataset that Determinar_Alertas filled on this line object.
                    mDs = mFact.Data
                Else
                    ' MSG_Error is wrapped even when it is empty, so a reported failure without
                    ' text still yields an error dataset rather than Nothing.
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            End If
        Catch ex As Exception
            ' Exceptions go through the same GenereDSError route as reported failures, so callers
            ' see one error shape for both.
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This resolves a scanned article into a full invoice line for this branch, warehouse, client,
    ''' payment-method discount, card and wallet card. Unlike most methods here it throws on an
    ''' invalid connection or any failure instead of returning an error value.
    ''' </summary>
    Public Function Determinar_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer,
                                        ByVal pCantidad As Double, ByVal pForma_Pago_Descuento As Integer, ByVal pForma_Pago_Tarjeta_Id As Integer, ByVal pTarjeta_Id As Integer,
                                        ByVal pMonederoTarj_Id As String, ByVal pFactura_Clase As Integer, ByVal pFactura_Clase_Llave As Long, ByVal pFactura_Tipo As Long) As WELVAVEX.AccesoTablas.TRegFacturaLinea
        ' Nothing remains the result only when ListScaneo returns False with an empty MSG_Error.
        Dim mReg As WELVAVEX.AccesoTablas.TRegFacturaLinea = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                ' A new line object is created for each call, so no state from an earlier scan
                ' carries into ListScaneo.
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' There are three outcomes. Success returns the filled line. A failure with a
                ' message returns a fresh record carrying only Msg_Error. A failure with an empty
                ' MSG_Error returns Nothing, so callers must handle all three.
                If mFact.ListScaneo(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, 0, pTarjeta_Id, pMonederoTarj_Id, pFactura_Clase, pFactura_Clase_Llave) Then
                    ' Col is the line record that ListScaneo filled. The literal 0 passed to
                    ' ListScaneo just after pForma_Pago_Tarjeta_Id fills a position for which this
                    ' method takes no parameter.
                    mReg = mFact.Col
                Else
                    If mFact.MSG_Error <> "" Then
                        ' A fresh record is built, so the caller gets the error text with no
                        ' fields copied from mFact.Col.
                        mReg = New TRegFacturaLinea()
                        mReg.Msg_Error = mFact.MSG_Error
                    End If
                End If
            Else
                ' An invalid connection is raised as an exception here, not returned as Nothing or
                ' as an error text.
                Throw New System.Exception("Conexión Inválida")
            End If
        Catch ex As Exception
            ' The connection is closed before the new exception is thrown, and the Finally below
            ' closes it again on the way out.
            _Transaccion.Conexion.Close()
            ' The rethrow keeps only the message text. Callers receive a plain Exception with no
            ' inner exception or original type, so they can match on the text but not on the type.
            Throw New Exception(ex.Message.ToString())
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' This is the scan variant that also receives the loyalty URL and loyalty card type and
    ''' number. It follows the same contract as Determinar_Articulo: throw on an invalid connection
    ''' or an error, Nothing or a Msg_Error record on a soft failure.
    ''' </summary>
    Public Function Articulo_Scaneo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, pBod_id As Integer, pUrl_Lealtad As String,
                                        pArt_id As String, pCliente_id As Integer, ByVal pCantidad As Double, ByVal pForma_Pago_Descuento As Integer, ByVal pForma_Pago_Tarjeta_Id As Integer,
                                        ByVal pTipo_Tarjeta_Lealtad As Integer, ByVal pTarjeta_Lealtad As String, ByVal pFactura_Clase As Integer, ByVal pFactura_Clase_Llave As Long, pFacturaTipo As Integer) As WELVAVEX.AccesoTablas.TRegFacturaLinea
        ' As in Determinar_Articulo, Nothing survives only for a soft failure that carries no
        ' message.
        Dim mReg As WELVAVEX.AccesoTablas.TRegFacturaLinea = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                ' The line object is built on the connection held by _Transaccion, and the same
                ' connection string also travels as text in the call below.
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' pConexion is passed down again as text, along with the open connection, because
                ' the line object takes both.
                If mFact.Articulo_Scaneo(pConexion, pEmp_id, pSuc_id, pBod_id, pUrl_Lealtad, pArt_id, pCliente_id, pCantidad, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, pTipo_Tarjeta_Lealtad, pTarjeta_Lealtad, pFactura_Clase, pFactura_Clase_Llave, pFacturaTipo) Then
                    ' On success, Col carries the line that Articulo_Scaneo built for the given
                    ' loyalty card, payment form and invoice class.
                    mReg = mFact.Col
                Else
                    ' A soft failure with an empty MSG_Error leaves mReg as Nothing. A record is
                    ' only created when there is a message to carry.
                    If mFact.MSG_Error <> "" Then
                        mReg = New TRegFacturaLinea()
                        mReg.Msg_Error = mFact.MSG_Error
                    End If
                End If
            Else
                Throw New System.Exception("Conexión Inválida")
            End If
        Catch ex As Exception
            ' The connection is closed here before the rethrow, and again by the Finally.
            _Transaccion.Conexion.Close()
            ' As in Determinar_Articulo, only the message survives the rethrow.
            Throw New Exception(ex.Message.ToString())
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' An exception from ValidarConexion or Determina_Promocion is not caught here and reaches
    ''' the caller directly. pCantidad is an Integer here, while the scan methods take a Double
    ''' quantity, so fractional quantities cannot be passed.
    ''' </summary>
    Public Function Determinar_Articulo_Promocion(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCantidad As Integer) As WELVAVEX.AccesoTablas.TRegFacturaPromocion
        ' An invalid connection returns Nothing, because there is no Else branch. A promotion
        ' record only ever comes from Determina_Promocion.
        Dim mReg As WELVAVEX.AccesoTablas.TRegFacturaPromocion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFLin As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' Whatever Determina_Promocion returns, including Nothing, is passed back without
                ' a check.
                mReg = mFLin.Determina_Promocion(pEmp_id, pSuc_id, pArt_id, pCantidad)
            End If
        Finally
            ' With no Catch, this Finally still closes the connection before any exception
            ' continues to the caller.
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' Nothing covers no sponsor promotion and any failure.
    ''' </summary>
    Public Function Determina_Promocion_Patrocinador_XML(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String) As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador
        Dim mReg As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFLin As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' The sponsor promotion record is returned as Determina_Promocion_Patrocinador_XML
                ' gives it. No success flag is read.
                mReg = mFLin.Determina_Promocion_Patrocinador_XML(pEmp_id, pSuc_id, pArt_id)
            End If
        Catch ex As Exception
            ' Failures are flattened to Nothing, and no message survives.
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mReg
    End Function

    ''' <summary>
    ''' Nothing means no active video, an invalid connection or an exception.
    ''' </summary>
    Public Function GetVideoActivo(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, ByVal pFecha As Date, ByVal pDia As String) As WELVAVEX.AccesoTablas.TRegVideo
        Dim mReg As WELVAVEX.AccesoTablas.TRegVideo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mVideo As TVideo = New TVideo(_Transaccion.Conexion)
                ' Both the date and the day text are forwarded; neither is derived from the other
                ' in this method.
                mReg = mVideo.ListVideoActivo(pEmpID, pSucID, pFecha, pDia)
            End If
        Catch ex As Exception
            ' The exception is neither rethrown nor wrapped, so an error looks the same as having
            ' no active video.
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mReg
    End Function

    ''' <summary>
    ''' Results come directly from ListScaneoNombre, with no success flag to check. Exceptions
    ''' become an error dataset, and an invalid connection gives Nothing.
    ''' </summary>
    Public Function GetListScaneoNombre(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, pBodID As Integer, pArtNombre As String) As System.Data.DataSet
        ' Nothing stays only when the connection is invalid. Every other path returns either the
        ' lookup's dataset or an error dataset.
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' The article text is passed as a name filter together with company, branch and
                ' warehouse, and the dataset comes back without a success flag.
                mDs = mFact.ListScaneoNombre(pEmpID, pSucID, pBodID, pArtNombre)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Searches articles by name for a client through ListBuscarArtNombre_ImpCliente_Activo_Venta.
    ''' It returns the lookup's dataset directly, an error dataset on exception, and Nothing on an
    ''' invalid connection.
    ''' </summary>
    Public Function GetListArtNombre_ImpCliente_Activo_Venta(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer,
                                                pBodID As Integer, pArtNombre As String, pCliente_id As Integer) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' The client id is forwarded with the name filter. No Boolean is read, so the
                ' result is whatever dataset the lookup returns.
                mDs = mFact.ListBuscarArtNombre_ImpCliente_Activo_Venta(pEmpID, pSucID, pBodID, pArtNombre, pCliente_id)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' pVer_Incentivos is forwarded unchanged to the line lookup.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Basica(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer,
                                                    pBodID As Integer, pArtNombre As String, pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' The lookup's dataset is returned directly, with no Boolean to check first.
                mDs = mFact.Buscar_Articulo_Info_Basica(pEmpID, pSucID, pBodID, pArtNombre, pCliente_id, pVer_Incentivos)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Looks up an article by id rather than by name, together with client and incentive flag, and
    ''' returns the dataset from Buscar_Articulo_Info_Sustituto_Sugerido. It gives Nothing on an
    ''' invalid connection and an error dataset on exception.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sustituto_Sugerido(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer,
                                                    pBodID As Integer, ByVal pArticulo_Id As String, pCliente_id As Integer,
                                                    ByVal pVer_Incentivos As Boolean) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                mDs = mFact.Buscar_Articulo_Info_Sustituto_Sugerido(pEmpID, pSucID, pBodID, pArticulo_Id, pCliente_id, pVer_Incentivos)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Searches articles by name for a client through ListBuscarArtNombre_ImpCliente. The outcomes
    ''' are the lookup's dataset, an error dataset on exception, and Nothing when the connection is
    ''' invalid.
    ''' </summary>
    Public Function GetListArtNombre_ImpCliente(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, pBodID As Integer, pArtNombre As String, pCliente_id As Integer) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                mDs = mFact.ListBuscarArtNombre_ImpCliente(pEmpID, pSucID, pBodID, pArtNombre, pCliente_id)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Lists sponsor-promotion articles for a user and client through the line object. pClienteId
    ''' is a String here, while most other methods in this class take the client id as an Integer.
    ''' </summary>
    Public Function PrefacProforma_Lista_Articulo_Promocion_Patrocinador(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, pUsuarioID As Integer, ByVal pClienteId As String) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' The dataset is returned as the call gives it; no success flag is read.
                mDs = mFact.PrefacProforma_Lista_Articulo_Promocion_Patrocinador(pEmpID, pSucID, pUsuarioID, pClienteId)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Nothing covers "no price found", an invalid connection and an exception.
    ''' </summary>
    Public Function Consulta_Precios(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaLinea
        Dim mReg As WELVAVEX.AccesoTablas.TRegFacturaLinea = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFacturaLinea As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' True copies Col, the line record the price query filled. False leaves Nothing,
                ' which the caller cannot tell apart from a failure.
                If mFacturaLinea.Consulta_Precios(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id) Then
                    mReg = mFacturaLinea.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' Same shape as Consulta_Precios, but calls Consulta_Detalle_PrecioXArticulo. Nothing covers
    ''' no detail found, an invalid connection and an exception.
    ''' </summary>
    Public Function Consulta_Detalle_PrecioXArticulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, pBod_id As Integer, pArt_id As String, pCliente_id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaLinea
        Dim mReg As WELVAVEX.AccesoTablas.TRegFacturaLinea = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFacturaLinea As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' Only a True from the detail query copies Col into the result.
                If mFacturaLinea.Consulta_Detalle_PrecioXArticulo(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id) Then
                    mReg = mFacturaLinea.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function


    ''' <summary>
    ''' Returns the Data that DeterminaUbicacionYExistencia fills for the company, branch, warehouse
    ''' and article.
    ''' </summary>
    Public Function Consulta_UbicacionYExistencia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBod_Id As Integer, ByVal pArt_Id As String) As System.Data.DataSet
        ' Nothing covers both an invalid connection and a False from the lookup.
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' A False from DeterminaUbicacionYExistencia returns Nothing. Only exceptions
                ' produce an error dataset.
                If mFact.DeterminaUbicacionYExistencia(pEmp_Id, pSuc_Id, pBod_Id, pArt_Id) Then
                    mDs = mFact.Data
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Passes the main article id to Buscar_Articulos_Variaciones and returns its dataset directly.
    ''' It gives Nothing on an invalid connection and an error dataset on exception.
    ''' </summary>
    Public Function Buscar_Articulos_Variaciones(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pBod_Id As Integer, ByVal pArt_Id_Principal As String) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                mDs = mFact.Buscar_Articulos_Variaciones(pEmp_Id, pSuc_Id, pBod_Id, pArt_Id_Principal)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' The substitute group is identified by a Long pSustituto_Id, not by an article code. The
    ''' client and incentive flag are forwarded with it.
    ''' </summary>
    Public Function Buscar_GrupoSustitutoEquiv_Articulo(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer, pBodID As Integer, pSustituto_Id As Long, pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' A False returns Nothing; exceptions return an error dataset.
                If mFact.Buscar_GrupoSustitutoEquiv_Articulo(pEmpID, pSucID, pBodID, pSustituto_Id, pCliente_id, pVer_Incentivos) Then
                    mDs = mFact.Data
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Counterpart of Buscar_Articulo_Info_Sustituto_Sugerido with the same arguments, calling
    ''' Buscar_Articulo_Info_Sugerido. The lookup's dataset is returned without a success flag.
    ''' </summary>
    Public Function Buscar_Articulo_Info_Sugerido(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer,
                                                    pBodID As Integer, ByVal pArticulo_Id As String, pCliente_id As Integer, ByVal pVer_Incentivos As Boolean) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                mDs = mFact.Buscar_Articulo_Info_Sugerido(pEmpID, pSucID, pBodID, pArticulo_Id, pCliente_id, pVer_Incentivos)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function


    ''' <summary>
    ''' An empty string means the log entry was written.
    ''' </summary>
    Public Function BitacoraGeneral_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegBitacoraGeneral) As String
        ' Assigning to the function name sets the return value. Later branches overwrite it only
        ' on failure, so reaching the end untouched means success.
        BitacoraGeneral_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mBit As TBitacoraGeneral = New TBitacoraGeneral(_Transaccion.Conexion)
                ' The caller's record becomes Col as a whole, so every field the insert needs must
                ' already be filled in pDatos.
                mBit.Col = pDatos
                If Not mBit.Insert Then
                    BitacoraGeneral_Insert = mBit.MSG_Error
                End If
            Else
                ' This invalid-connection text is spelled differently from the "Conexión
                ' inválida!" used by most string methods here.
                BitacoraGeneral_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            BitacoraGeneral_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Liquida la orden express de acuerdo a los datos pasados
    ''' </summary>
    ''' <param name="pConexion">conexion</param>
    ''' <param name="pDatos">datos serializados</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Liquidar_Orden_Express(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        ' The returned text is whatever Express_Liquidar_Orden produces, "Conexión inválida!" or the exception message.
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' Every TFactura built in this class passes False as the second constructor
                ' argument.
                Dim mFactura As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The order dataset is handed in through Data; Express_Liquidar_Orden receives no
                ' arguments from this method.
                mFactura.Data = pDatos
                ' The call's own string is returned directly; MSG_Error is not read here.
                mRes = mFactura.Express_Liquidar_Orden
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Eliminar orden express completo
    ''' </summary>
    ''' <param name="pConexion">conexion</param>
    ''' <param name="pEmpresa">id empresa</param>
    ''' <param name="pCallCenter">id callcenter</param>
    ''' <param name="pOrden_Id">idn orden</param>
    ''' <param name="pUsuario">usaurio que elimina</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Eliminar_Orden_Express(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, ByVal pOrden_Id As Long, ByVal pUsuario As String) As String
        ' Usuario_Borrado stores who deleted the order. The whole order is removed by
        ' Eliminar_Orden_Completo.
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' This is the one method that uses the express order-header class. Its key is
                ' company, call center and order number, not an invoice key.
                Dim mFactura As WELVAVEX.EXPRESS.TExp_Orden_Encabezado_Par = New WELVAVEX.EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                mFactura.Col.Emp_Id = pEmpresa
                mFactura.Col.CC_Id = pCallCenter
                mFactura.Col.Orden_Id = pOrden_Id
                mFactura.Col.Usuario_Borrado = pUsuario
                ' A False returns MSG_Error. True leaves the empty string, which is the success
                ' value.
                If Not mFactura.Eliminar_Orden_Completo() Then
                    mRes = mFactura.MSG_Error
                End If
            Else
                ' This invalid-connection text uses the unaccented "Conexion invalid!" spelling.
                mRes = "Conexion invalid!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' An empty string means the return was stored; otherwise the text is MSG_Error, "Conexión
    ''' inválida!" or the exception message.
    ''' </summary>
    Public Function Devolucion_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Devolucion_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' The return document arrives as a full DataSet on Data; Insert receives nothing
                ' else from this method.
                Dim mFac As TDevolucion = New TDevolucion(_Transaccion.Conexion)
                mFac.Data = pDatos
                If Not mFac.Insert Then
                    Devolucion_Insert = mFac.MSG_Error
                End If
            Else
                Devolucion_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            Devolucion_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the credit note for an invoice key through List_Devolucion_Nota and returns the return
    ''' record from Col. It gives Nothing when the note is not found, the connection is invalid, or
    ''' an exception occurs.
    ''' </summary>
    Public Function Devolucion_List_Nota(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, pFactura_id As Long) As WELVAVEX.AccesoTablas.TRegDevolucion
        Dim mReg As WELVAVEX.AccesoTablas.TRegDevolucion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mDevoluciones As TDevolucion = New TDevolucion(_Transaccion.Conexion)
                ' The key goes in as arguments here, not on Col as in Devolucion_Reimprimir below.
                If mDevoluciones.List_Devolucion_Nota(pEmp_id, pSuc_id, pCaja_id, pFactura_id) Then
                    mReg = mDevoluciones.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function

    ''' <summary>
    ''' Reprints a return. The key, including the document type, goes on Col; ReImprimir runs; and
    ''' RegFactura is returned, or Nothing on any failure.
    ''' </summary>
    Public Function Devolucion_Reimprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mDevoluciones As TDevolucion = New TDevolucion(_Transaccion.Conexion)
                mDevoluciones.Col.Emp_Id = pEmp_Id
                ' The document type is taken from the caller here, while Factura_Reimprimir fixes
                ' it.
                mDevoluciones.Col.TipoDoc_id = pTipoDoc_Id
                mDevoluciones.Col.Suc_Id = pSuc_Id
                mDevoluciones.Col.Caja_Id = pCaja_Id
                mDevoluciones.Col.Factura_Id = pFactura_Id
                If mDevoluciones.ReImprimir Then
                    ' The printable result comes from RegFactura, not Col, so the caller gets an
                    ' invoice-shaped record for the credit note.
                    mReg = mDevoluciones.RegFactura
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function

    ''' <summary>
    ''' The layaway return follows the same empty-string-is-success convention as Devolucion_Insert.
    ''' </summary>
    Public Function Devolucion_Apartado_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Devolucion_Apartado_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' TDevolucionApartado is the layaway counterpart of TDevolucion and follows the
                ' same Data-then-Insert sequence.
                Dim mFac As TDevolucionApartado = New TDevolucionApartado(_Transaccion.Conexion)
                mFac.Data = pDatos
                If Not mFac.Insert Then
                    Devolucion_Apartado_Insert = mFac.MSG_Error
                End If
            Else
                Devolucion_Apartado_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            Devolucion_Apartado_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Layaway counterpart of Devolucion_List_Nota. It returns a TRegDevolucion from
    ''' TDevolucionApartado.Col, or Nothing.
    ''' </summary>
    Public Function Devolucion_Apartado_List_Nota(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, pFactura_id As Long) As WELVAVEX.AccesoTablas.TRegDevolucion
        Dim mReg As WELVAVEX.AccesoTablas.TRegDevolucion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mDevoluciones As TDevolucionApartado = New TDevolucionApartado(_Transaccion.Conexion)
                If mDevoluciones.List_Devolucion_Nota(pEmp_id, pSuc_id, pCaja_id, pFactura_id) Then
                    mReg = mDevoluciones.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function

    ''' <summary>
    ''' The parameter order differs from Devolucion_Reimprimir: here the document type comes after
    ''' the till, but both methods fill the same Col fields.
    ''' </summary>
    Public Function Devolucion_Apartado_Reimprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pTipoDocumento As Integer, ByVal pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mDevoluciones As TDevolucionApartado = New TDevolucionApartado(_Transaccion.Conexion)
                mDevoluciones.Col.Emp_Id = pEmp_Id
                mDevoluciones.Col.TipoDoc_id = pTipoDocumento
                mDevoluciones.Col.Suc_Id = pSuc_Id
                mDevoluciones.Col.Caja_Id = pCaja_Id
                mDevoluciones.Col.Factura_Id = pFactura_Id
                If mDevoluciones.ReImprimir Then
                    ' The same RegFactura rule applies to layaway returns.
                    mReg = mDevoluciones.RegFactura
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function

    ''' <summary>
    ''' An empty string means the serial numbers were returned. The DataSet goes straight to
    ''' DevolverSeries.
    ''' </summary>
    Public Function DevolverSeries(ByVal pConexion As String, ByVal pSeries As System.Data.DataSet) As String
        DevolverSeries = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The serial numbers are passed as an argument, not through Data.
                If Not mFac.DevolverSeries(pSeries) Then
                    DevolverSeries = mFac.MSG_Error
                End If
            Else
                DevolverSeries = "Conexión inválida!"
            End If
        Catch ex As Exception
            DevolverSeries = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Exchanges serial numbers with the same pattern as DevolverSeries: the DataSet goes straight
    ''' to CambiarSeries. An empty string means success; otherwise the text is MSG_Error, "Conexión
    ''' inválida!" or the exception message.
    ''' </summary>
    Public Function CambiarSeries(ByVal pConexion As String, ByVal pSeries As System.Data.DataSet) As String
        CambiarSeries = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                If Not mFac.CambiarSeries(pSeries) Then
                    CambiarSeries = mFac.MSG_Error
                End If
            Else
                CambiarSeries = "Conexión inválida!"
            End If
        Catch ex As Exception
            CambiarSeries = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' pEsCambio is forwarded unchanged. An exception gives an error dataset, and an invalid
    ''' connection gives Nothing.
    ''' </summary>
    Public Function verificarSeries(ByVal pConexion As String, ByVal pSeries As System.Data.DataSet, ByVal pEsCambio As Boolean) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' No success flag is read; the dataset is whatever verificarSeries returns.
                mDs = mFact.verificarSeries(pSeries, pEsCambio)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function
    ''' <summary>
    ''' An empty string means the invoice was stored. Any other text is the message from TFactura or
    ''' from the exception.
    ''' </summary>
    Public Function Factura_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Factura_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The whole invoice arrives as one DataSet on Data, and Insert takes no arguments.
                mFac.Data = pDatos
                ' Only a False is turned into text; True keeps the empty start value.
                If Not mFac.Insert Then
                    Factura_Insert = mFac.MSG_Error
                End If
            Else
                Factura_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            Factura_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' pPreventa_Id is passed to Insertar_Regalia alongside the dataset; it is not part of pDatos.
    ''' </summary>
    Public Function Regalia_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pPreventa_Id As Long) As String
        Regalia_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFac.Data = pDatos
                If Not mFac.Insertar_Regalia(pPreventa_Id) Then
                    Regalia_Insert = mFac.MSG_Error
                Else
                    ' Success is reported as "ID:" followed by the new gift number, for example
                    ' "ID:1203". Any other text is an error.
                    Regalia_Insert = "ID:" & mFac.Regalia_Id
                End If
            Else
                ' Because success starts with "ID:", this error text and the exception message
                ' below are the only other forms a caller sees.
                Regalia_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            Regalia_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Adds a sales voucher through TFactura.Agregar_Vale_Venta, passing the DataSet as an argument
    ''' rather than through Data. It returns an empty string on success; otherwise MSG_Error,
    ''' "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function Factura_Agregar_Vale_Venta(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Factura_Agregar_Vale_Venta = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                If Not mFac.Agregar_Vale_Venta(pDatos) Then
                    Factura_Agregar_Vale_Venta = mFac.MSG_Error
                End If
            Else
                Factura_Agregar_Vale_Venta = "Conexión inválida!"
            End If
        Catch ex As Exception
            Factura_Agregar_Vale_Venta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as Factura_Agregar_Vale_Venta, calling Agregar_Servicio_Domicilio with the
    ''' DataSet as its argument.
    ''' </summary>
    Public Function Factura_Agregar_Servicio_Domicilio(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Factura_Agregar_Servicio_Domicilio = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                If Not mFac.Agregar_Servicio_Domicilio(pDatos) Then
                    Factura_Agregar_Servicio_Domicilio = mFac.MSG_Error
                End If
            Else
                Factura_Agregar_Servicio_Domicilio = "Conexión inválida!"
            End If
        Catch ex As Exception
            Factura_Agregar_Servicio_Domicilio = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lista la factura de acuerdo a la llave pasada
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    ''' <param name="pEmp_Id">Empresa</param>
    ''' <param name="pSuc_Id">Sucursal</param>
    ''' <param name="pCaja_Id">Caja</param>
    ''' <param name="pFactura_Id">Numero de factura</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Factura_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        ' Nothing covers a missing invoice, an invalid connection and an exception.
        Dim mReg As TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The key is company, branch, till and number. TipoDoc_id is not set here, unlike
                ' the reprint methods.
                mFac.Col.Emp_Id = pEmp_Id
                mFac.Col.Suc_Id = pSuc_Id
                mFac.Col.Caja_Id = pCaja_Id
                mFac.Col.Factura_Id = pFactura_Id
                If mFac.ListKey Then
                    mReg = mFac.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' This never returns Nothing: an invalid connection, a failed query and an exception each give
    ''' a GenereDSError dataset.
    ''' </summary>
    Public Function Factura_List_Consumo(pConexion As String, pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFct As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' Data is returned only when List_Factura_Consumo reports True. The filter object
                ' is passed through unchanged.
                If mFct.List_Factura_Consumo(pParam) Then
                    mDs = mFct.Data
                Else
                    mDs = GenereDSError(mFct.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Runs List_Fact_For_Devolucion with the caller's filter. Every failure, including an invalid
    ''' connection, becomes an error dataset, so Nothing is not returned.
    ''' </summary>
    Public Function Factura_List_For_Dev(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mFact.List_Fact_For_Devolucion(pParam) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Variant of Factura_List_For_Dev that calls List_Fact_For_Devolucion_CR. Error handling is
    ''' the same, so Nothing is not returned.
    ''' </summary>
    Public Function Factura_List_For_Dev_CR(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mFact.List_Fact_For_Devolucion_CR(pParam) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This never returns Nothing. An invalid connection, a failed search and an exception each
    ''' come back as a GenereDSError dataset.
    ''' </summary>
    Public Function Factura_List_For_Busqueda(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                ' The document type picks the table class that can search it. Layaways and layaway
                ' receipts go to TApartadoEncabezado, account receipts and client payments to
                ' TCXCRecibo, and gifts and every other type to TFactura.
                Select Case pParam.TipoDocumento
                    ' Each Case declares its own mFact. A Dim inside a Case block is scoped to
                    ' that block, so the same name can hold a different table class in each
                    ' branch.
                    Case WELVAVEX.AccesoTablas.TTipoDoc.APARTADO
                        Dim mFact As TApartadoEncabezado
                        mFact = New TApartadoEncabezado(_Transaccion.Conexion)
                        If mFact.List_Fact_Para_Busqueda(pParam) Then
                            mDs = mFact.Data
                        Else
                            mDs = GenereDSError(mFact.MSG_Error)
                        End If
                    Case WELVAVEX.AccesoTablas.TTipoDoc.RECIBO
                        ' A receipt is searched in the layaway tables only when Tipo_Recibo is
                        ' RECIBO_APARTADO. Every other receipt type is searched through
                        ' TCXCRecibo.
                        If pParam.Tipo_Recibo = WELVAVEX.AccesoTablas.TTipoRecibo.RECIBO_APARTADO Then
                            Dim mFact As TApartadoEncabezado
                            mFact = New TApartadoEncabezado(_Transaccion.Conexion)
                            ' Layaway receipts use List_Recibo_Para_Busqueda on the layaway
                            ' header, while layaways themselves use List_Fact_Para_Busqueda on the
                            ' same class.
                            If mFact.List_Recibo_Para_Busqueda(pParam) Then
                                mDs = mFact.Data
                            Else
                                mDs = GenereDSError(mFact.MSG_Error)
                            End If
                        Else
                            Dim mFact As TCXCRecibo
                            mFact = New TCXCRecibo(_Transaccion.Conexion)
                            If mFact.List_Recibo_Para_Busqueda(pParam) Then
                                mDs = mFact.Data
                            Else
                                mDs = GenereDSError(mFact.MSG_Error)
                            End If
                        End If

                    ' Gifts are searched through TFactura, but with List_Regalia_Para_Busqueda
                    ' rather than the invoice search used in Case Else.
                    Case WELVAVEX.AccesoTablas.TTipoDoc.REGALIA
                        Dim mFact As TFactura
                        mFact = New TFactura(_Transaccion.Conexion, False)
                        If mFact.List_Regalia_Para_Busqueda(pParam) Then
                            mDs = mFact.Data
                        Else
                            mDs = GenereDSError(mFact.MSG_Error)
                        End If
                    ' Client payments use CxCReciboList_Busqueda, a different TCXCRecibo method
                    ' from the one used for non-layaway receipts above.
                    Case WELVAVEX.AccesoTablas.TTipoDoc.PAGO_CLIENTE
                        Dim mFact As TCXCRecibo
                        mFact = New TCXCRecibo(_Transaccion.Conexion)
                        If mFact.CxCReciboList_Busqueda(pParam) Then
                            mDs = mFact.Data
                        Else
                            mDs = GenereDSError(mFact.MSG_Error)
                        End If
                    ' Any TipoDocumento not listed above, including plain invoices, is searched
                    ' with TFactura.List_Fact_Para_Busqueda.
                    Case Else
                        Dim mFact As TFactura
                        mFact = New TFactura(_Transaccion.Conexion, False)
                        If mFact.List_Fact_Para_Busqueda(pParam) Then
                            mDs = mFact.Data
                        Else
                            mDs = GenereDSError(mFact.MSG_Error)
                        End If


                End Select
            Else
                ' An invalid connection is wrapped like any other failure, so every path of this
                ' method ends with a dataset.
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This calls the same List_Fact_For_Devolucion as Factura_List_For_Dev and
    ''' Factura_Credito_List. The filter in pParam alone decides what is returned.
    ''' </summary>
    Public Function Factura_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mFact.List_Fact_For_Devolucion(pParam) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                ' As in the other list methods, the invalid-connection text is wrapped rather than
                ' returned as Nothing.
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This uses the same query as Factura_List and Factura_List_For_Dev; the credit-invoice
    ''' selection must come from pParam.
    ''' </summary>
    Public Function Factura_Credito_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mFact.List_Fact_For_Devolucion(pParam) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' The courier list is keyed by company, call center, courier and service. Every failure comes
    ''' back as an error dataset.
    ''' </summary>
    Public Function Factura_List_Orden_Repartidor(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pRepartidor_Id As Integer, pServicio_id As Integer) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The four ids are passed as arguments; nothing is set on Col.
                If mFact.List_Orden_Repartidor(pEmp_Id, pCC_Id, pRepartidor_Id, pServicio_id) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Calls List_Fact_Devolucion, a different method from the List_Fact_For_Devolucion used by
    ''' Factura_List_For_Dev, Factura_List and Factura_Credito_List. Every failure comes back as an
    ''' error dataset.
    ''' </summary>
    Public Function Factura_List_Dev(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mFact.List_Fact_Devolucion(pParam) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Lists invoices through List_Factura_Express with the caller's filter. An invalid connection,
    ''' a failed query and an exception all give an error dataset.
    ''' </summary>
    Public Function Factura_List_Express(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                If mFact.List_Factura_Express(pParam) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function


    ''' <summary>
    ''' The layaway detail is read through TFactura here. Factura_Detalle_List_ApartadoEncabezado
    ''' reads it through TApartadoEncabezado.
    ''' </summary>
    Public Function Factura_Detalle_List_Apartado(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The full five-part key, including the document type, is set on Col before
                ' List_Factura_Apartado, which takes no arguments.
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.TipoDoc_id = pTipoDoc_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.List_Factura_Apartado() Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function


    ''' <summary>
    ''' Returns the invoice data read by List_Detail for the full key, including the document type.
    ''' Every failure gives an error dataset.
    ''' </summary>
    Public Function Factura_Detalle_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.TipoDoc_id = pTipoDoc_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.List_Detail() Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This is keyed like Factura_Detalle_List but calls List_Solo_Detail, so only the detail part
    ''' is returned.
    ''' </summary>
    Public Function Factura_Solo_Detalle_List(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.TipoDoc_id = pTipoDoc_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                ' List_Solo_Detail reads its key from Col exactly as List_Detail does in
                ' Factura_Detalle_List.
                If mFact.List_Solo_Detail() Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' The caller chooses the document type, unlike Factura_Reimprimir and
    ''' Factura_Credito_Reimprimir, which fix it.
    ''' </summary>
    Public Function Factura_Reimprimir_Con_Tipo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Tipo As WELVAVEX.AccesoTablas.TTipoDoc, ByVal pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                ' pFactura_Tipo is a TTipoDoc enumeration stored into TipoDoc_id, so whatever
                ' enumeration value the caller passes is used as is.
                mFact.Col.TipoDoc_id = pFactura_Tipo
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.ReImprimir Then
                    ' Col, now filled by ReImprimir, is returned; a False leaves Nothing.
                    mReg = mFact.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function
    ''' <summary>
    ''' Reprints a cash invoice by company, branch, till and number. Col is returned after
    ''' ReImprimir succeeds; otherwise Nothing, which also covers an invalid connection and an
    ''' exception.
    ''' </summary>
    Public Function Factura_Reimprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                ' The type is forced to FACTURA, so this cannot reprint any other document type
                ' even when the number matches.
                mFact.Col.TipoDoc_id = WELVAVEX.AccesoTablas.TTipoDoc.FACTURA
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.ReImprimir Then
                    mReg = mFact.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function
    ''' <summary>
    ''' A gift is reprinted through the invoice record. Factura_Id carries the gift number and
    ''' TipoDoc_id is not set.
    ''' </summary>
    Public Function Factura_Reimprimir_Regalia(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pRegalia_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                ' The gift number travels in the Factura_Id field; Reimprimir_Regalia reads it
                ' from there.
                mFact.Col.Factura_Id = pRegalia_Id
                If mFact.Reimprimir_Regalia Then
                    ' The reprinted gift comes back in the same invoice record type that
                    ' Factura_Reimprimir returns.
                    mReg = mFact.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function
    ''' <summary>
    ''' Credit-invoice counterpart of Factura_Reimprimir. Apart from the fixed type, the key and the
    ''' Nothing-on-failure rule are the same.
    ''' </summary>
    Public Function Factura_Credito_Reimprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                ' The type is forced to FACTURA_CREDITO; cash invoices with the same number are
                ' not reached.
                mFact.Col.TipoDoc_id = WELVAVEX.AccesoTablas.TTipoDoc.FACTURA_CREDITO
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.ReImprimir Then
                    mReg = mFact.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function

    ''' <summary>
    ''' Bodega_Id is part of the key only in this lookup among the invoice queries.
    ''' </summary>
    Public Function Consultar_Datos_Despacho_Facturacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pBodega_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.TipoDoc_id = pTipoDoc_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Bodega_Id = pBodega_Id
                mFact.Col.Factura_Id = pFactura_Id
                ' All six key parts, including the warehouse, are on Col; the call itself takes no
                ' arguments.
                If mFact.Consultar_Datos_Despacho_Facturacion() Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs

    End Function

    ''' <summary>
    ''' False covers "no voucher", an invalid connection and an exception alike. A caller cannot
    ''' tell an unchecked invoice from one without a voucher.
    ''' </summary>
    Public Function Consultar_Factura_Si_TieneVale(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As Boolean
        Consultar_Factura_Si_TieneVale = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                ' The Boolean from the table call is returned directly. No TipoDoc_id is set on
                ' the key.
                Consultar_Factura_Si_TieneVale = mFact.Consultar_Factura_Si_TieneVale()
            End If
        Catch ex As Exception
            Consultar_Factura_Si_TieneVale = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' An invalid connection, a failed query and an exception each give an error dataset, never
    ''' Nothing.
    ''' </summary>
    Public Function Consultar_Factura_Para_ValeDomicilio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' As in the voucher check above, the key has no document type.
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.Consultar_Factura_Para_ValeDomicilio() Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs

    End Function

    ''' <summary>
    ''' Returns the Data of ImprimirValeEntrega for the invoice key, without a document type. Every
    ''' failure gives an error dataset.
    ''' </summary>
    Public Function ImprimirValeEntrega(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.ImprimirValeEntrega() Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs

    End Function

    ''' <summary>
    ''' The delivery-service print is keyed by company, call center and order, not by an invoice
    ''' key.
    ''' </summary>
    Public Function ImprimirServicioDomicilio(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, pOrden_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The three ids are arguments; nothing is placed on Col.
                If mFact.ImprimirServicioDomicilio(pEmp_Id, pCC_Id, pOrden_Id) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function


    Public Function Obtiene_FechaServer(ByVal pConexion As String) As Date
        ' The 1900-01-01 start value is never returned. Every branch below, including the Catch,
        ' overwrites it with either the server date or the local clock.
        Dim mRes As Date = CDate("1900-01-01")
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' The call's result goes through CBool before the test. The date itself is read
                ' from Data, not from that result.
                If CBool(mFac.Obtiene_FechaServer()) Then
                    ' Rows(0) assumes the query returned at least one row. An empty table throws
                    ' inside the Try, and the Catch then returns Now, so an empty result looks the
                    ' same as a failure.
                    mRes = CDate(mFac.Data.Tables(0).Rows(0).Item("FechaServer"))
                Else
                    ' This falls back to this machine's clock, not the server's. The caller cannot
                    ' tell which of the two sources the returned date came from.
                    mRes = Now
                End If
            Else
                ' An invalid connection also falls back to this machine's clock.
                mRes = Now
            End If
        Catch ex As Exception
            mRes = Now
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Passes the DataTable straight to Insertar_Bitacora_Local_Recarga. An empty string means
    ''' success; otherwise the text is MSG_Error, "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function Insertar_Bitacora_Local_Recarga(ByVal pConexion As String, ByVal pDatosBitacoraLocal As DataTable) As String
        Insertar_Bitacora_Local_Recarga = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFactura As TFactura = New TFactura(_Transaccion.Conexion, False)
                If Not mFactura.Insertar_Bitacora_Local_Recarga(pDatosBitacoraLocal) Then
                    Insertar_Bitacora_Local_Recarga = mFactura.MSG_Error
                End If
            Else
                Insertar_Bitacora_Local_Recarga = "Conexión inválida!"
            End If
        Catch ex As Exception
            Insertar_Bitacora_Local_Recarga = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' pFactura_Id is an Integer here, while most invoice keys in this class are Long. Numbers
    ''' above 2,147,483,647 cannot be passed.
    ''' </summary>
    Public Function Obtiene_Estado_Bitacora_Local_Linea(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer,
                                                            ByVal pCaja_Id As Integer, ByVal pFactura_Id As Integer) As String
        Obtiene_Estado_Bitacora_Local_Linea = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFactura As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFactura.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    ' The Integer number goes into the same Factura_Id field that other methods
                    ' fill with a Long.
                    .Factura_Id = pFactura_Id
                End With

                ' On success the state is the Estado text of the first row. An empty table throws
                ' inside the Try, and the returned text is then the exception message.
                If mFactura.Obtiene_Estado_Bitacora_Local_Linea() Then
                    Obtiene_Estado_Bitacora_Local_Linea = mFactura.Data.Tables(0).Rows(0).Item("Estado").ToString
                Else
                    ' Failures reported by the query and an invalid connection are prefixed with
                    ' "Error: ".
                    Obtiene_Estado_Bitacora_Local_Linea = "Error: " & mFactura.MSG_Error
                End If
            Else
                ' This invalid-connection text carries the "Error: " prefix, matching query
                ' failures but not exceptions.
                Obtiene_Estado_Bitacora_Local_Linea = "Error: Conexión inválida!"
            End If
        Catch ex As Exception
            ' Exceptions return ex.Message without the "Error: " prefix.
            Obtiene_Estado_Bitacora_Local_Linea = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table of external-service data for a company, authorizer, service and
    ''' branch. All ids are arguments and nothing is placed on Col.
    ''' </summary>
    Public Function Obtiene_Datos_ServExterno_Bitacora_Local(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer,
                                                             ByVal pServicio_Id As Integer, ByVal pSuc_Id As Integer) As DataTable
        Obtiene_Datos_ServExterno_Bitacora_Local = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFactura As TFactura = New TFactura(_Transaccion.Conexion, False)
                ' Only the first table of the result is returned. Nothing means either no data or
                ' a failure.
                If mFactura.Obtiene_Datos_ServExterno_Bitacora_Local(pEmp_Id, pAutorizador_Id, pServicio_Id, pSuc_Id) Then
                    Obtiene_Datos_ServExterno_Bitacora_Local = mFactura.Data.Tables(0)
                End If
            End If
        Catch ex As Exception
            Obtiene_Datos_ServExterno_Bitacora_Local = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads an invoice through ListKey_Union by company, branch, till and number and returns Col.
    ''' It gives Nothing for a missing record, an invalid connection or an exception.
    ''' </summary>
    Public Function Factura_ListKey_Union(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                If mFact.ListKey_Union() Then
                    mReg = mFact.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' Same key as Factura_ListKey_Union, but returns the Data of ListKey_OnLine as a dataset
    ''' instead of the Col record.
    ''' </summary>
    Public Function Factura_ListKey_OnLine(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                ' A False returns Nothing; only exceptions give an error dataset.
                If mFact.ListKey_OnLine() Then
                    mDs = mFact.Data
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Lists external-service transactions for a company, document type and branch. The date range,
    ''' number, free-text filter and authorizer are passed as arguments, while the first three
    ''' values go on Col.
    ''' </summary>
    Public Function Obtiene_Transacciones_ServicioExterno(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer,
                                                               ByVal pFechaDesde As Date, ByVal pFechaHasta As Date, ByVal pNumero As String,
                                                               ByVal pFiltroBusqueda As String, ByVal pAutorizador_Id As Integer) As DataTable
        Obtiene_Transacciones_ServicioExterno = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                End With
                ' Only the first table is kept. Nothing covers an invalid connection, a False from
                ' the query, and an exception.
                If mFact.Obtiene_Transacciones_ServicioExterno(pFechaDesde, pFechaHasta, pNumero, pFiltroBusqueda, pAutorizador_Id) Then
                    Obtiene_Transacciones_ServicioExterno = mFact.Data.Tables(0)
                End If
                ' Setting mFact to Nothing drops this method's reference before the Finally; the
                ' returned DataTable was already taken from it.
                mFact = Nothing
            End If
        Catch ex As Exception
            Obtiene_Transacciones_ServicioExterno = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table of print data for one external-service transaction, keyed by
    ''' company, type, branch, till and number. It gives Nothing on any failure.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_Alo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer,
                                                 ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As DataTable
        Imprimir_ServicioExterno_Alo = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                If mFact.Imprimir_ServicioExterno_Alo() Then
                    Imprimir_ServicioExterno_Alo = mFact.Data.Tables(0)
                End If
                mFact = Nothing
            End If
        Catch ex As Exception
            Imprimir_ServicioExterno_Alo = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same key and result rules as Imprimir_ServicioExterno_Alo, plus the reprint flag.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_BN(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer,
                                                 ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long, ByVal pReimpresion As Boolean) As DataTable
        Imprimir_ServicioExterno_BN = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                ' pReimpresion is passed only to this print variant; the other external-service
                ' print methods have no reprint flag.
                If mFact.Imprimir_ServicioExterno_BN(pReimpresion) Then
                    Imprimir_ServicioExterno_BN = mFact.Data.Tables(0)
                End If
                mFact = Nothing
            End If
        Catch ex As Exception
            Imprimir_ServicioExterno_BN = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the other external-service prints, calling Imprimir_ServicioExterno_TeleDolar.
    ''' The result is the first table or Nothing.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_TeleDolar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer,
                                                       ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As DataTable
        Imprimir_ServicioExterno_TeleDolar = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                If mFact.Imprimir_ServicioExterno_TeleDolar() Then
                    Imprimir_ServicioExterno_TeleDolar = mFact.Data.Tables(0)
                End If
                mFact = Nothing
            End If
        Catch ex As Exception
            Imprimir_ServicioExterno_TeleDolar = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape again, calling Imprimir_ServicioExterno_Local. Only table 0 of Data is returned,
    ''' and Nothing covers every failure.
    ''' </summary>
    Public Function Imprimir_ServicioExterno_Local(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer,
                                                    ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As DataTable
        Imprimir_ServicioExterno_Local = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                If mFact.Imprimir_ServicioExterno_Local() Then
                    Imprimir_ServicioExterno_Local = mFact.Data.Tables(0)
                End If
                mFact = Nothing
            End If
        Catch ex As Exception
            Imprimir_ServicioExterno_Local = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' pFactura_Id is an Integer here. A False from ServExterno_ListKey returns Nothing, and only
    ''' exceptions produce an error dataset.
    ''' </summary>
    Public Function Factura_ServExterno_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                                ByVal pCaja_Id As Integer, ByVal pFactura_Id As Integer) As DataSet
        Factura_ServExterno_ListKey = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    ' No document type is set; the key is company, branch, till and number.
                    .Factura_Id = pFactura_Id
                End With
                If mFact.ServExterno_ListKey Then
                    Factura_ServExterno_ListKey = mFact.Data
                End If
            End If
        Catch ex As Exception
            Factura_ServExterno_ListKey = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The document type is fixed to FACTURA. True is returned only when
    ''' Actualiza_Factura_ServExterno succeeds; every other path gives False.
    ''' </summary>
    Public Function Actualiza_Factura_ServExterno_OnLine(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                                         ByVal pCaja_Id As Integer, ByVal pFactura_ServExterno As Integer) As Boolean
        Actualiza_Factura_ServExterno_OnLine = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = TTipoDoc.FACTURA
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    ' pFactura_ServExterno is the invoice number that becomes Factura_Id.
                    .Factura_Id = pFactura_ServExterno
                End With
                If mFact.Actualiza_Factura_ServExterno() Then
                    Actualiza_Factura_ServExterno_OnLine = True
                End If
            End If
        Catch ex As Exception
            Actualiza_Factura_ServExterno_OnLine = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The type is fixed to FACTURA as in the online update above. A False returns Nothing, and an
    ''' exception returns an error dataset.
    ''' </summary>
    Public Function Factura_ServExterno_Impresion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer,
                                                  ByVal pCaja_Id As Integer, ByVal pFactura_ServExterno As Integer) As DataSet
        Factura_ServExterno_Impresion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = TTipoDoc.FACTURA
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_ServExterno
                End With
                ' Data is returned only on True. A False leaves Nothing, which differs from the
                ' error dataset given for exceptions.
                If mFact.ServExterno_Impresion() Then
                    Factura_ServExterno_Impresion = mFact.Data
                End If
                mFact = Nothing
            End If
        Catch ex As Exception
            Factura_ServExterno_Impresion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only the company goes on Col; the authorizer and chain are passed as arguments.
    ''' </summary>
    Public Function Obtiene_Transacciones_Cadena(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pCadena_Id As Integer) As Integer
        ' 0 is the start value. It stays for an invalid connection, for a False from the query and
        ' for an exception.
        Obtiene_Transacciones_Cadena = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim mFact As New TFactura(_Transaccion.Conexion, False)
                mFact.Col.Emp_Id = pEmp_Id
                If mFact.Obtiene_Transacciones_Cadena(pAutorizador_Id, pCadena_Id) Then
                    ' Only the first row's Transacciones is read. An empty table throws inside the
                    ' Try and yields 0, the same as a real count of zero.
                    Obtiene_Transacciones_Cadena = CInt(mFact.Data.Tables(0).Rows(0).Item("Transacciones"))
                End If
                mFact = Nothing
            End If
        Catch ex As Exception
            Obtiene_Transacciones_Cadena = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs ListKey_Devolucion for the invoice key, without a document type, and returns its Data.
    ''' A False or an invalid connection gives Nothing.
    ''' </summary>
    Public Function Factura_ListKey_Devolucion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                ' A False returns Nothing; exceptions give an error dataset.
                If mFact.ListKey_Devolucion() Then
                    mDs = mFact.Data
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Close, operation and date are all set on Col because the count is scoped to one till
    ''' session, not just to the till.
    ''' </summary>
    Public Function Obtiene_Transacciones_EnLinea_SinAnular(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer,
                                                 ByVal pCierre_Id As Integer, ByVal pOperacion_Id As Integer, pFecha As Date) As Integer
        ' An invalid connection also returns 0, since that path has no Else.
        Obtiene_Transacciones_EnLinea_SinAnular = 0
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFct As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFct.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Cierre_id = pCierre_Id
                    .Operacion_id = pOperacion_Id
                    .Fecha = pFecha
                End With
                If mFct.Obtiene_Transacciones_EnLinea_SinAnular() Then
                    ' Compute sums the Facturas column over every returned row; rows holding 3 and
                    ' 5 give 8. With no rows, Sum yields DBNull, CInt throws, and the Catch
                    ' returns 0. So "no rows", "query failed" and "zero transactions" all read as
                    ' 0.
                    Obtiene_Transacciones_EnLinea_SinAnular = CInt(mFct.Data.Tables(0).Compute("Sum(Facturas)", ""))
                End If
                mFct = Nothing
            End If
        Catch ex As Exception
            Obtiene_Transacciones_EnLinea_SinAnular = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Col record filled by Consultar_FacturaDetalle for the full key, or Nothing. No
    ''' error text reaches the caller.
    ''' </summary>
    Public Function Factura_ConsultarDetalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFct As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFct.Col.Emp_Id = pEmp_Id
                mFct.Col.TipoDoc_id = pTipoDoc_Id
                mFct.Col.Suc_Id = pSuc_Id
                mFct.Col.Caja_Id = pCaja_Id
                mFct.Col.Factura_Id = pFactura_Id
                If mFct.Consultar_FacturaDetalle() Then
                    mReg = mFct.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mReg

    End Function

    ''' <summary>
    ''' Only the first table is returned. Nothing covers a False, an invalid connection and an
    ''' exception.
    ''' </summary>
    Public Function Verificar_FacturaTieneDevolucion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As DataTable
        Verificar_FacturaTieneDevolucion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFct As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFct.Col.Emp_Id = pEmp_Id
                mFct.Col.TipoDoc_id = pTipoDoc_Id
                mFct.Col.Suc_Id = pSuc_Id
                mFct.Col.Caja_Id = pCaja_Id
                mFct.Col.Factura_Id = pFactura_Id
                ' The check's result is the first table of Data; its rows, not a Boolean, tell the
                ' caller what was found.
                If mFct.List_FacturaTieneDevolucion Then
                    Verificar_FacturaTieneDevolucion = mFct.Data.Tables(0)
                End If
            End If
        Catch ex As Exception
            Verificar_FacturaTieneDevolucion = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same key and first-table rule as Verificar_FacturaTieneDevolucion, calling
    ''' List_FacturaTieneDevolucionNotaReconocimiento.
    ''' </summary>
    Public Function Verificar_FacturaTieneDevolucionNotaReconocimiento(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As DataTable
        Verificar_FacturaTieneDevolucionNotaReconocimiento = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFct As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFct.Col.Emp_Id = pEmp_Id
                mFct.Col.TipoDoc_id = pTipoDoc_Id
                mFct.Col.Suc_Id = pSuc_Id
                mFct.Col.Caja_Id = pCaja_Id
                mFct.Col.Factura_Id = pFactura_Id
                If mFct.List_FacturaTieneDevolucionNotaReconocimiento Then
                    Verificar_FacturaTieneDevolucionNotaReconocimiento = mFct.Data.Tables(0)
                End If
            End If
        Catch ex As Exception
            Verificar_FacturaTieneDevolucionNotaReconocimiento = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' A False returns Nothing; only exceptions give an error dataset.
    ''' </summary>
    Public Function Obtiene_FormasPago_Tarjeta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As DataSet
        Obtiene_FormasPago_Tarjeta = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFct As New TFactura(_Transaccion.Conexion, False)
                With mFct.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                ' The whole Data is returned on True, not only the first table.
                If mFct.Obtiene_FormasPago_Tarjeta Then
                    Obtiene_FormasPago_Tarjeta = mFct.Data
                End If
                mFct = Nothing
            End If
        Catch ex As Exception
            Obtiene_FormasPago_Tarjeta = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' pPago_Aprovacion is passed to the cancellation; Tipo_Id goes on Col with the invoice key.
    ''' </summary>
    Public Function Anulacion_FormaPago_Tarjeta(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long, ByVal pTipo_Id As Integer, ByVal pPago_Aprovacion As String) As String

        ' String.Empty is the success value; it is replaced only on failure.
        Anulacion_FormaPago_Tarjeta = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TFactura = New TFactura(_Transaccion.Conexion, False)
                With mFact.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                    .Tipo_Id = pTipo_Id
                End With
                ' The approval text is the only argument; Tipo_Id and the invoice key are read
                ' from Col.
                If Not mFact.Anulacion_FormaPago_Tarjeta(pPago_Aprovacion) Then
                    Anulacion_FormaPago_Tarjeta = mFact.MSG_Error
                End If
                mFact = Nothing
            Else
                Anulacion_FormaPago_Tarjeta = "Conexión inválida!"
            End If
        Catch ex As Exception
            Anulacion_FormaPago_Tarjeta = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs Insertar_Relacion_Factura_Express with pDatos on Data. It returns an empty string on
    ''' success; otherwise MSG_Error, "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function Factura_Relacion_Express(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pUsuario_Id As Integer) As String
        Factura_Relacion_Express = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TFactura = New TFactura(_Transaccion.Conexion, False)
                mFac.Data = pDatos
                ' The user id is passed as an argument, while the invoice-to-order links come in
                ' pDatos.
                If Not mFac.Insertar_Relacion_Factura_Express(pUsuario_Id) Then
                    Factura_Relacion_Express = mFac.MSG_Error
                End If
            Else
                Factura_Relacion_Express = "Conexión inválida!"
            End If
        Catch ex As Exception
            Factura_Relacion_Express = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads a layaway header by company, branch, till and number and returns its TRegApartado, or
    ''' Nothing on any failure.
    ''' </summary>
    Public Function Apartado_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As WELVAVEX.AccesoTablas.TRegApartado
        Dim mReg As TRegApartado = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TApartadoEncabezado
                mFact = New TApartadoEncabezado(_Transaccion.Conexion)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                If mFact.ListKey Then
                    mReg = mFact.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' The result is the table from Existen_Vencidos, or Nothing on an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function Apartado_List_Vencidos(ByVal pConexion As String) As DataTable
        Dim mDs As DataTable = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TApartadoEncabezado = New TApartadoEncabezado(_Transaccion.Conexion)
                ' Existen_Vencidos takes no key, and this method sets nothing on Col before
                ' calling it.
                mDs = mFact.Existen_Vencidos()
            End If
        Catch ex As Exception
            mDs = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs

    End Function
    ''' <summary>
    ''' pEsModuloPV is forwarded to Modify_Vencimiento unchanged.
    ''' </summary>
    Public Function Apartado_Update_Vence(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer,
                                          ByVal pFactura_Id As Long, ByVal pEsModuloPV As Boolean) As String
        Apartado_Update_Vence = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TApartadoEncabezado
                mFact = New TApartadoEncabezado(_Transaccion.Conexion)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id

                ' The layaway key is on Col; the flag is the only argument.
                If Not mFact.Modify_Vencimiento(pEsModuloPV) Then
                    Apartado_Update_Vence = mFact.MSG_Error
                End If

            Else
                Apartado_Update_Vence = "Conexión inválida!"
            End If
        Catch ex As Exception
            Apartado_Update_Vence = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves a new layaway from the DataSet placed on Data. It returns an empty string on success;
    ''' otherwise MSG_Error, "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function Apartado_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Apartado_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFac As TApartadoEncabezado = New TApartadoEncabezado(_Transaccion.Conexion)
                mFac.Data = pDatos
                If Not mFac.Insert Then
                    Apartado_Insert = mFac.MSG_Error
                End If
            Else
                Apartado_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            Apartado_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Recibo_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Recibo_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                ' TRecibo is built with True here, while Recibo_ListaAbono uses the one-argument
                ' constructor.
                Dim mFac As TRecibo = New TRecibo(_Transaccion.Conexion, True)
                mFac.Data = pDatos
                If Not mFac.Insert Then
                    Recibo_Insert = mFac.MSG_Error
                End If
            Else
                Recibo_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            Recibo_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Receipts are reprinted through the layaway header class. The receipt number is stored in
    ''' Factura_Id, and RegFactura is returned, or Nothing.
    ''' </summary>
    Public Function Recibo_Reimprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pRecibo_Id As Long, ByVal pTipoDocumento As Integer) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mRecs As TApartadoEncabezado = New TApartadoEncabezado(_Transaccion.Conexion)
                mRecs.Col.Emp_Id = pEmp_Id
                mRecs.Col.TipoDoc_id = pTipoDocumento
                mRecs.Col.Suc_Id = pSuc_Id
                mRecs.Col.Caja_Id = pCaja_Id
                mRecs.Col.Factura_Id = pRecibo_Id
                ' The document type is both stored on Col and passed to ReImprimir_Recibo; the two
                ' must agree.
                If mRecs.ReImprimir_Recibo(pTipoDocumento) Then
                    mReg = mRecs.RegFactura
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' The parameter order puts the number before the document type, unlike
    ''' Devolucion_Apartado_Reimprimir. RegFactura is returned after ReImprimir; otherwise Nothing.
    ''' </summary>
    Public Function Apartado_Reimprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long, pTipoDocumento As Integer) As WELVAVEX.AccesoTablas.TRegFactura
        Dim mReg As WELVAVEX.AccesoTablas.TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mRecs As TApartadoEncabezado = New TApartadoEncabezado(_Transaccion.Conexion)
                mRecs.Col.Emp_Id = pEmp_Id
                mRecs.Col.TipoDoc_id = pTipoDocumento
                mRecs.Col.Suc_Id = pSuc_Id
                mRecs.Col.Caja_Id = pCaja_Id
                mRecs.Col.Factura_Id = pFactura_Id
                ' As with receipts, pTipoDocumento goes on Col and as the argument.
                If mRecs.ReImprimir(pTipoDocumento) Then
                    mReg = mRecs.RegFactura
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function
    Public Function Buscar_Apartado(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTipo_Busqueda As String, pFiltro As String) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TApartadoEncabezado = New TApartadoEncabezado(_Transaccion.Conexion)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                ' Estado is fixed to "PE" before the search; callers cannot choose another state.
                mFact.Col.Estado = "PE"
                ' The search kind, chain and filter text are arguments, while company, branch and
                ' the fixed state are on Col.
                If mFact.Buscar_Apartados(pTipo_Busqueda, pCadena_Id, pFiltro) Then
                    mDs = mFact.Data
                Else
                    mDs = GenereDSError(mFact.MSG_Error)
                End If
            Else
                ' This invalid-connection text has no exclamation mark, unlike most others here.
                mDs = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Estado is set to "PE" and the document type is taken from tipo_doc_id. The user and the
    ''' pDatos rows are passed straight to Anular.
    ''' </summary>
    Public Function Apartado_Anular(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal tipo_doc_id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer,
                                    ByVal pFactura_id As Long, ByVal pUsuario As Long, ByVal pDatos As System.Data.DataSet) As String
        Dim mRes As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mAp As TApartadoEncabezado = New TApartadoEncabezado(_Transaccion.Conexion)
                mAp.Col.Emp_Id = pEmp_Id
                mAp.Col.Suc_Id = pSuc_Id
                mAp.Col.Caja_Id = pCaja_Id
                mAp.Col.Factura_Id = pFactura_id
                ' The layaway is keyed by company, branch, till and number plus this Estado.
                ' Anular receives the record in that shape.
                mAp.Col.Estado = "PE"
                mAp.Col.TipoDoc_id = tipo_doc_id
                ' pUsuario is a Long here and is passed together with the rows of pDatos.
                If Not mAp.Anular(pUsuario, pDatos) Then
                    mRes = mAp.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mRes

    End Function

    ''' <summary>
    ''' This is the layaway-header variant of Factura_Detalle_List_Apartado, keyed the same way.
    ''' </summary>
    Public Function Factura_Detalle_List_ApartadoEncabezado(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mAp As TApartadoEncabezado = New TApartadoEncabezado(_Transaccion.Conexion)
                mAp.Col.Emp_Id = pEmp_Id
                mAp.Col.TipoDoc_id = pTipoDoc_Id
                mAp.Col.Suc_Id = pSuc_Id
                mAp.Col.Caja_Id = pCaja_Id
                mAp.Col.Factura_Id = pFactura_Id
                If mAp.List_Factura_Apartado() Then
                    mDs = mAp.Data
                Else
                    mDs = GenereDSError(mAp.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Only the first table is returned. Nothing covers every failure path.
    ''' </summary>
    Public Function Verificar_FactTieneApartadoEnCola(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As DataTable
        Verificar_FactTieneApartadoEnCola = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mApartEnc As New TApartadoEncabezado(_Transaccion.Conexion)
                With mApartEnc.Col
                    .Emp_Id = pEmp_Id
                    .TipoDoc_id = pTipoDoc_Id
                    .Suc_Id = pSuc_Id
                    .Caja_Id = pCaja_Id
                    .Factura_Id = pFactura_Id
                End With
                ' Only table 0 is returned on True; every other outcome leaves Nothing.
                If mApartEnc.List_FactTieneApartadoEnCola Then
                    Verificar_FactTieneApartadoEnCola = mApartEnc.Data.Tables(0)
                End If
            End If
        Catch ex As Exception
            Verificar_FactTieneApartadoEnCola = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Apartado_Obtiene_Articulos(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mApar As TApartado
                mApar = New TApartado(_Transaccion.Conexion)
                mApar.Col.Emp_Id = pEmp_Id
                ' The document type is fixed to APARTADO, so only layaway lines are returned even
                ' if the number matches another document.
                mApar.Col.TipoDoc_id = WELVAVEX.AccesoTablas.TTipoDoc.APARTADO
                mApar.Col.Suc_Id = pSuc_Id
                mApar.Col.Caja_Id = pCaja_Id
                mApar.Col.Factura_Id = pFactura_Id
                If mApar.Obtiene_Articulos Then
                    mDs = mApar.Data
                Else
                    mDs = GenereDSError(mApar.MSG_Error)
                End If
                ' The reference is dropped after Data has already been taken into mDs.
                mApar = Nothing
            Else
                ' As in Buscar_Apartado, this text has no exclamation mark.
                mDs = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs

    End Function

    Public Function Recibo_ListaAbono(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, pFactura_Id As Long) As System.Data.DataTable
        Dim mDt As System.Data.DataTable = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFact As TRecibo
                mFact = New TRecibo(_Transaccion.Conexion)
                mFact.Col.Emp_Id = pEmp_Id
                mFact.Col.Suc_Id = pSuc_Id
                mFact.Col.Caja_Id = pCaja_Id
                mFact.Col.Factura_Id = pFactura_Id
                ' Only the first table of the receipt list is returned. Nothing covers an invalid
                ' connection, an empty or failed query, and an exception.
                If mFact.Lista_Recibo() Then
                    mDt = mFact.Data.Tables(0)
                End If
            End If
        Catch ex As Exception
            mDt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDt
    End Function

    ''' <summary>
    ''' Returns the article record BuscarArticulo gives for company, branch, warehouse and article,
    ''' or Nothing on an invalid connection or exception. A Nothing from the lookup itself passes
    ''' through unchanged.
    ''' </summary>
    Public Function BuscarArticulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, pBod_id As Integer, pArt_id As String) As AccesoTablas.TRegArticulo
        Dim mArt As AccesoTablas.TRegArticulo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mFLin As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                mArt = mFLin.BuscarArticulo(pEmp_id, pSuc_id, pBod_id, pArt_id)
            End If
        Catch ex As Exception
            mArt = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mArt
    End Function

    ''' <summary>
    ''' The warehouse is not part of this lookup, only company, branch and article.
    ''' </summary>
    Public Function BuscarArticulo_OtrasSucursales(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String, ByVal Tipo_Busqueda As Integer) As DataSet
        Dim mDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mArtXSuc As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' Tipo_Busqueda is passed as given. A False returns Nothing, and an exception
                ' returns an error dataset.
                If mArtXSuc.BuscarArticuloSucursales(pEmp_Id, pSuc_Id, pArticulo_Id, Tipo_Busqueda) Then
                    mDs = mArtXSuc.Data
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function
    ''' <summary>
    ''' Like BuscarArticulo_OtrasSucursales without a search type: Data on True, Nothing on False or
    ''' an invalid connection, and an error dataset on exception.
    ''' </summary>
    Public Function BuscarArticulo_X_Relacion_Ubicacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String) As DataSet
        Dim mDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mArtXSuc As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                If mArtXSuc.BuscarArticulo_X_Relacion_Ubicacion(pEmp_Id, pSuc_Id, pArticulo_Id) Then
                    mDs = mArtXSuc.Data
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Nothing covers no discount record, an invalid connection and an exception.
    ''' </summary>
    Public Function Obtiene_Descuentos_Articulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pArticulo_Id As String, ByVal pCliente_Id As Integer, ByVal pForma_Pago_Descuento As Integer, ByVal pForma_Pago_Tarjeta_Id As Integer) As WELVAVEX.AccesoTablas.TRegFacturaDescuento
        Dim mReg As WELVAVEX.AccesoTablas.TRegFacturaDescuento = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mFLin As TFacturaLinea = New TFacturaLinea(_Transaccion.Conexion)
                ' Client, payment-form discount and card payment form go to the lookup together,
                ' and the record comes back unchecked.
                mReg = mFLin.Obtiene_Descuentos_Articulo(pEmp_Id, pSuc_Id, pArticulo_Id, pCliente_Id, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id)
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' Nothing means no open branch operation was found or the lookup failed. Callers cannot tell
    ''' the two apart.
    ''' </summary>
    Public Function OperacionSucursal_Abierta(ByVal pConexion As String, ByVal pEmpID As Integer, ByVal pSucID As Integer) As TRegOperacionSucursal
        Dim operacionSucursal As TRegOperacionSucursal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionSucursal

                mTabla = New TOperacionSucursal(_Transaccion.Conexion)

                ' Company and branch are arguments. On True, Col holds the open operation that was
                ' found.
                If mTabla.OperacionSucursalAbierta(pEmpID, pSucID) Then

                    operacionSucursal = mTabla.Col
                End If
            End If

        Catch ex As Exception
            operacionSucursal = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return operacionSucursal
    End Function

    ''' <summary>
    ''' An empty string means the till was opened. Otherwise the text is MSG_Error, "Conexión
    ''' inválida!" or the exception message.
    ''' </summary>
    Public Function OperacionCaja_Apertura(ByVal pConexion As String, ByVal pCajaCierre As TRegCajaCierre) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mCajCie As TOperacionCaja
                mCajCie = New TOperacionCaja(_Transaccion.Conexion)
                ' The caller's close record is the whole input to Apertura; no field is changed
                ' here.
                mCajCie.Col = pCajaCierre
                If Not mCajCie.Apertura() Then
                    mRes = mCajCie.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes

    End Function

    ''' <summary>
    ''' Inserts the till close record as given. It returns an empty string on success; otherwise
    ''' MSG_Error, "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function OperacionCaja_Insertar(ByVal pConexion As String, ByVal pCajaCierre As TRegCajaCierre) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mCajCie As TOperacionCaja
                mCajCie = New TOperacionCaja(_Transaccion.Conexion)
                mCajCie.Col = pCajaCierre
                If Not mCajCie.Insert() Then
                    mRes = mCajCie.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Nothing covers a missing close, an invalid connection and an exception.
    ''' </summary>
    Public Function OperacionCaja_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pCierre_id As Integer) As WELVAVEX.AccesoTablas.TRegCajaCierre
        Dim mReg As WELVAVEX.AccesoTablas.TRegCajaCierre = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oTabla As TOperacionCaja = New TOperacionCaja(_Transaccion.Conexion)
                ' This record type spells the key fields Emp_id and Suc_id, and the close number
                ' is part of the key.
                oTabla.Col.Emp_id = pEmp_id
                oTabla.Col.Suc_id = pSuc_id
                oTabla.Col.Caja_id = pCaja_id
                oTabla.Col.Cierre_id = pCierre_id
                If oTabla.ListKey() Then
                    mReg = oTabla.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' The result is the insert's own Boolean, and False on exception.
    ''' </summary>
    Public Function Insertar_Caja_Cierre_Bitacora(ByVal pConexion As String, ByVal pCajaCierre As TRegCajaCierre) As Boolean
        Insertar_Caja_Cierre_Bitacora = False
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja

                mTabla = New TOperacionCaja(_Transaccion.Conexion)

                mTabla.Col = pCajaCierre

                ' The Boolean from InsertCaja_Cierre_Bitacora is the result. An invalid connection
                ' keeps the False start value.
                Insertar_Caja_Cierre_Bitacora = mTabla.InsertCaja_Cierre_Bitacora()
            End If

        Catch ex As Exception
            Insertar_Caja_Cierre_Bitacora = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' This reports only True or False; no failure message is returned.
    ''' </summary>
    Public Function OperacionCaja_Cerrar(ByVal pConexion As String, ByVal pCajaCierre As TRegCajaCierre) As Boolean
        Dim mRes As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim mCajCie As TOperacionCaja
                mCajCie = New TOperacionCaja(_Transaccion.Conexion)
                mCajCie.Col = pCajaCierre
                ' CerrarOperacion's Boolean is returned as is, and its MSG_Error is not read.
                mRes = mCajCie.CerrarOperacion
            End If
        Catch ex As Exception
            mRes = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes

    End Function
    ''' <summary>
    ''' The shortage and the permitted shortage are passed as values, separate from the close
    ''' record.
    ''' </summary>
    Public Function OperacionCaja_Almacenar_Caja_Faltante(ByVal pConexion As String, ByVal pCajaCierre As TRegCajaCierre, ByVal pFaltante As Double, ByVal pFaltante_Permitido As Double) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mCajCie As TOperacionCaja
                mCajCie = New TOperacionCaja(_Transaccion.Conexion)
                mCajCie.Col = pCajaCierre
                ' The record goes on Col, and the two amounts travel as arguments.
                If Not mCajCie.Almacenar_Cierre_Faltante(pFaltante, pFaltante_Permitido) Then
                    mRes = mCajCie.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function


    ''' <summary>
    ''' The dataset comes directly from obtenerDocumentosDeCierre. Exceptions give an error dataset,
    ''' and an invalid connection gives Nothing.
    ''' </summary>
    Public Function obtenerDocumentosDeCierre(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCadena_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, pCierre_id As Integer) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                ' The chain id is one of the arguments here, unlike the Z-close lookups, which key
                ' only on company, branch and till through Col.
                mDs = mTabla.obtenerDocumentosDeCierre(pEmp_id, pCadena_Id, pSuc_id, pCaja_Id, pCierre_id)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    Public Function ObtenerCierres_Caja(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer,
                                        pCierre_Id As Integer, pFecg_Desde As DateTime, pFech_Hasta As DateTime, pTipo_Busqueda As Boolean) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mOperaCaja As TOperacionCaja
                mOperaCaja = New TOperacionCaja(_Transaccion.Conexion)
                ' pTipo_Busqueda chooses how the close number and date range are applied inside
                ' ObtenerCierres_Caja. A False returns Nothing.
                If mOperaCaja.ObtenerCierres_Caja(pEmp_id, pSuc_id, pCaja_Id, pCierre_Id, pFecg_Desde, pFech_Hasta, pTipo_Busqueda) Then
                    mDs = mOperaCaja.Data
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' pDatos is ByRef because the new withdrawal number is written back into the caller's record.
    ''' The returned text carries the same number. Any other text is an error.
    ''' </summary>
    Public Function OperacionCaja_Retiro(ByVal pConexion As String, ByRef pDatos As TRegCajaRetiro) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mRetCaj As TRetiroCaja
                ' Every TRetiroCaja built in this class passes 2 as the second constructor
                ' argument. Keep new uses consistent with that.
                mRetCaj = New TRetiroCaja(_Transaccion.Conexion, 2)
                mRetCaj.Col = pDatos
                ' On success Retiro_id in pDatos gets the consecutive the insert produced, and the
                ' return is "ID:" followed by it, for example "ID:57". Callers parse the number
                ' after the "ID:" prefix.
                If mRetCaj.Insert() Then
                    'Insercion exitosa, devuelvo el consecutivo
                    pDatos.Retiro_id = mRetCaj.Col.Retiro_id
                    ' The number is read back from Col after Insert, which is where the insert
                    ' leaves it.
                    mRes = "ID:" & mRetCaj.Col.Retiro_id
                Else
                    ' On failure Retiro_id is reset to 0, so a caller that only reads the record
                    ' still sees that no withdrawal was stored.
                    pDatos.Retiro_id = 0
                    mRes = mRetCaj.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function


    Public Function OperacionCaja_ActEstado(ByVal pConexion As String, ByVal pCajaCierre As TRegCajaCierre) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mCajCie As TOperacionCaja
                mCajCie = New TOperacionCaja(_Transaccion.Conexion)
                mCajCie.Col = pCajaCierre
                ' Actualiza_Estado works from the full close record. An empty string means the
                ' state was updated.
                If Not mCajCie.Actualiza_Estado() Then
                    mRes = mCajCie.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    Public Function RetiroCaja_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mRets As TRetiroCaja
                mRets = New TRetiroCaja(_Transaccion.Conexion, 2)
                If mRets.List(pParam) Then
                    mDs = mRets.Data
                Else
                    mDs = GenereDSError(mRets.MSG_Error)
                End If
            Else
                ' Failures of every kind become an error dataset, and this one uses the unaccented
                ' invalid-connection text.
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Nothing covers a missing withdrawal, an invalid connection and an exception.
    ''' </summary>
    Public Function RetiroCaja_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pCierre_id As Integer,
                                       pRetiro_id As Integer) As WELVAVEX.AccesoTablas.TRegCajaRetiro
        Dim mReg As WELVAVEX.AccesoTablas.TRegCajaRetiro = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mAjustes As TRetiroCaja = New TRetiroCaja(_Transaccion.Conexion, 2)
                mAjustes.Col.Emp_id = pEmp_id
                mAjustes.Col.Suc_id = pSuc_id
                mAjustes.Col.Caja_id = pCaja_id
                mAjustes.Col.Cierre_id = pCierre_id
                ' The withdrawal number, together with company, branch, till and close, forms the
                ' key.
                mAjustes.Col.Retiro_id = pRetiro_id
                If mAjustes.ListKey Then
                    mReg = mAjustes.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' An empty string means the withdrawal passed the check. Otherwise the text is MSG_Error or
    ''' the exception message.
    ''' </summary>
    Public Function OperacionCaja_Validar_Retiro_Diversificado(ByVal pConexion As String, ByVal pDatos As TRegCajaRetiro) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mRetCaj As TRetiroCaja
                mRetCaj = New TRetiroCaja(_Transaccion.Conexion, 2)
                mRetCaj.Col = pDatos
                ' The whole withdrawal record is checked. Only a False produces text.
                If Not (mRetCaj.Validar_Retiro_Diversificado_Adic()) Then
                    mRes = mRetCaj.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Same arguments and result rules as obtenerDocumentosDeCierre, calling the _X variant.
    ''' </summary>
    Public Function obtenerDocumentosDeCierre_X(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCadena_Id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, pCierre_id As Integer) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                mDs = mTabla.obtenerDocumentosDeCierre_X(pEmp_id, pCadena_Id, pSuc_id, pCaja_Id, pCierre_id)
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    Public Function OperacionCajaCierreZ_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, pCierre_id As Integer) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Suc_id = pSuc_id
                mTabla.Col.Caja_id = pCaja_Id

                ' A close number of 0 switches the lookup from Cierre_id to the current date, and
                ' Cierre_id is not set in that branch. The round trip through a yyyy/MM/dd string
                ' drops the time of day, so a call at 15:40 filters on midnight of that day, taken
                ' from this machine's clock.
                If pCierre_id = 0 Then
                    'Si es 0, envio la fecha de hoy a filtrar
                    mTabla.Col.Fecha_Cierre = CDate(Now.ToString("yyyy/MM/dd"))
                Else
                    'Filtro por el numero de cierre
                    mTabla.Col.Cierre_id = pCierre_id
                End If

                ' When ListKey_CierreZ returns False the result is Nothing, not an error dataset.
                ' Only exceptions go through GenereDSError, so callers must test for Nothing as
                ' well as for an error table.
                If mTabla.ListKey_CierreZ Then
                    mDs = mTabla.Data
                Else
                    mDs = Nothing
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    Public Function OperacionCajaCierreZMensual_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, pCierre_id As Integer) As Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Suc_id = pSuc_id
                mTabla.Col.Caja_id = pCaja_Id

                ' This uses the same rule as the daily Z lookup: 0 filters on today's date at
                ' midnight, and any other value filters on that close number.
                If pCierre_id = 0 Then
                    'Si es 0, envio la fecha de hoy a filtrar
                    mTabla.Col.Fecha_Cierre = CDate(Now.ToString("yyyy/MM/dd"))
                Else
                    'Filtro por el numero de cierre
                    mTabla.Col.Cierre_id = pCierre_id
                End If

                ' A False from the monthly lookup yields Nothing, not an error dataset; only
                ' exceptions produce GenereDSError.
                If mTabla.ListKey_CierreZMensual Then
                    mDs = mTabla.Data
                Else
                    mDs = Nothing
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    Public Function OperacionCaja_Cerrar_CierreZ(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, ByVal pUsuario_id As Integer, ByVal pFechaCierre As DateTime) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)

                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Suc_id = pSuc_id
                mTabla.Col.Caja_id = pCaja_Id
                ' The user id goes on Col together with the till key.
                mTabla.Col.Usuario_id = pUsuario_id
                ' The close date comes from the caller, not from the local clock.
                mTabla.Col.Fecha_Cierre = pFechaCierre

                ' An empty string means the Z close was stored; otherwise the text is MSG_Error.
                If Not mTabla.CerrarCaja_CierreZ Then
                    mRes = mTabla.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' pDatos is assigned to Data before the check. An empty return means no temporary closes were
    ''' reported.
    ''' </summary>
    Public Function OperacionCaja_Validar_Cierres(ByVal pConexion As String, ByVal pDatos As DataSet) As String

        'Descripcion: Verifica sin existen cierres temporales para poder continuar con la facturacion
        'Fecha: 04-Mayo-2016 

        Dim mRes As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                mTabla.Data = pDatos

                ' A False returns MSG_Error, which carries the reason the check did not pass.
                If Not mTabla.OperacionCaja_Validar_Cierres Then
                    mRes = mTabla.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mRes

    End Function

    Public Function OperacionCaja_Cerrar_CierreZMensual(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, ByVal pUsuario_id As Integer, ByVal pAnio As Integer, ByVal pMes As Integer) As String
        Dim mRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)

                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Suc_id = pSuc_id
                mTabla.Col.Caja_id = pCaja_Id
                ' The user id and till key go on Col, while year and month are arguments.
                mTabla.Col.Usuario_id = pUsuario_id

                ' The month is given as year and month numbers, and Fecha_Cierre is not set.
                If Not mTabla.CerrarCaja_CierreZMensual(pAnio, pMes) Then
                    mRes = mTabla.MSG_Error
                End If
            Else
                mRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mRes
    End Function

    ''' <summary>
    ''' Returns the Data of ListTarjeta_CierreZMensual for a company, branch, till and close number.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Tarjeta(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, pCierre_id As Integer) As Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Suc_id = pSuc_id
                mTabla.Col.Caja_id = pCaja_Id
                mTabla.Col.Cierre_id = pCierre_id

                ' A False yields Nothing; only exceptions produce an error dataset. Cierre_id is
                ' always set here, so there is no zero-means-today rule.
                If mTabla.ListTarjeta_CierreZMensual Then
                    mDs = mTabla.Data
                Else
                    mDs = Nothing
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Returns the Data of ListBanco_CierreZMensual for a company, branch, till and close number.
    ''' </summary>
    Public Function OperacionCajaCierreZMensual_Banco(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, pCierre_id As Integer) As Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Suc_id = pSuc_id
                mTabla.Col.Caja_id = pCaja_Id
                mTabla.Col.Cierre_id = pCierre_id

                ' This has the same Nothing-on-False contract as the card listing above. Cierre_id
                ' is taken as given, with no special meaning for 0.
                If mTabla.ListBanco_CierreZMensual Then
                    mDs = mTabla.Data
                Else
                    mDs = Nothing
                End If
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Retorna True si esta pendiente generar cierre z
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pEmp_id"></param>
    ''' <param name="pSuc_id"></param>
    ''' <param name="pCaja_Id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OperacionCaja_PendienteCierreZ(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer) As Boolean
        ' The result starts as True, so an invalid connection or an exception reports a Z close as
        ' pending. Only an explicit False from PendienteCierreZ clears it, which means an unknown
        ' state reads as "pending".
        OperacionCaja_PendienteCierreZ = True
        Try
            If ValidarConexion(pConexion) Then
                Dim mTabla As TOperacionCaja
                mTabla = New TOperacionCaja(_Transaccion.Conexion)
                mTabla.Col.Emp_id = pEmp_id
                mTabla.Col.Suc_id = pSuc_id
                mTabla.Col.Caja_id = pCaja_Id
                ' Only a False here clears the pending flag, and the table call takes no
                ' arguments.
                If Not mTabla.PendienteCierreZ() Then
                    OperacionCaja_PendienteCierreZ = False
                End If
            End If
        Catch ex As Exception
            ' The exception path keeps the pessimistic default, matching the invalid-connection
            ' path above.
            OperacionCaja_PendienteCierreZ = True
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return OperacionCaja_PendienteCierreZ
    End Function

    Public Function OperacionCaja_ObtenerMinimaFechaAperturaCierres(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Date
        ' 1900/01/01 is the "unknown" sentinel. It stays as the result when the connection is
        ' invalid, when the query returns False, on exception, and when the column is null.
        OperacionCaja_ObtenerMinimaFechaAperturaCierres = CDate("1900/01/01")
        Try
            If ValidarConexion(pConexion) Then
                Dim mObjt As TOperacionCaja = New TOperacionCaja(_Transaccion.Conexion)
                ' A False from the query leaves the sentinel date in place.
                If mObjt.ObtenerMinimaFechaAperturaCierres(pParam) Then
                    ' IIf is an ordinary function, so both branches are evaluated before one is
                    ' picked; here both only read the row. A DBNull Fecha_Apertura maps to the
                    ' same 1900/01/01 sentinel used for failures, so that date always means "no
                    ' opening date found".
                    OperacionCaja_ObtenerMinimaFechaAperturaCierres = IIf(IsDBNull(mObjt.Data.Tables(0).Rows(0).Item("Fecha_Apertura")), CDate("1900/01/01"), mObjt.Data.Tables(0).Rows(0).Item("Fecha_Apertura"))
                End If
                mObjt = Nothing
            End If
        Catch ex As Exception
            OperacionCaja_ObtenerMinimaFechaAperturaCierres = CDate("1900/01/01")
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return OperacionCaja_ObtenerMinimaFechaAperturaCierres
    End Function

    Public Function Monedero_Tarjeta_Verificar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pUser_id As Integer, ByVal pMonederoTarj_id As String) As WELVAVEX.AccesoTablas.TRegMonederoTarjeta
        Dim mReg As WELVAVEX.AccesoTablas.TRegMonederoTarjeta = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                ' The catalog's wallet-card class is used, built on the same shared connection.
                Dim mMoned As WELVAVEX.Catalogos.TMonederoTarjeta = New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                ' The value returned by Verificar_Tarjeta is not checked, and Col is returned
                ' whatever it reports. The caller must read the verification result from the
                ' record's own fields.
                mMoned.Verificar_Tarjeta(pEmp_id, pSuc_id, pCaja_id, pUser_id, pMonederoTarj_id)
                ' Col is returned whatever the verification reported, and Nothing appears only for
                ' an invalid connection or an exception.
                mReg = mMoned.Col
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function

    ''' <summary>
    ''' Variant of Monedero_Tarjeta_Verificar that calls Verificar_TarjetaDigitadoPantallaFP with
    ''' the same arguments. Col is returned, or Nothing on an invalid connection or exception.
    ''' </summary>
    Public Function Monedero_Tarjeta_VerificarPantallaFP(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pUser_id As Integer, ByVal pMonederoTarj_id As String) As WELVAVEX.AccesoTablas.TRegMonederoTarjeta
        Dim mReg As WELVAVEX.AccesoTablas.TRegMonederoTarjeta = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMoned As WELVAVEX.Catalogos.TMonederoTarjeta = New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                ' As in Monedero_Tarjeta_Verificar, Col is returned without checking the
                ' verification call.
                mMoned.Verificar_TarjetaDigitadoPantallaFP(pEmp_id, pSuc_id, pCaja_id, pUser_id, pMonederoTarj_id)
                mReg = mMoned.Col
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg

    End Function

    Public Function Monedero_Tarjeta_Obtiene_MontoAcumulado_24Horas(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMonederoTarj_Id As String) As DataSet
        ' Nothing is returned on an invalid connection, since that path has no Else.
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMoned As WELVAVEX.Catalogos.TMonederoTarjeta = New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                mMoned.Col.Emp_id = pEmp_Id
                ' The card key is placed on Col before Obtiene_MontoAcumulado_24Horas, which takes
                ' no arguments.
                mMoned.Col.MonederoTarj_id = pMonederoTarj_Id
                ' The card's amount of the last 24 hours, in GenereDSMonedero's Acumulado.
                mDs = GenereDSMonedero(pMonederoTarj_Id)
                ' The amount goes into row 0 of table 0 in the GenereDSMonedero dataset. If that
                ' dataset had no row, the assignment would throw and the Catch would return an
                ' error dataset.
                mDs.Tables(0).Rows(0)("Acumulado") = mMoned.Obtiene_MontoAcumulado_24Horas
                mMoned = Nothing
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    Public Function Monedero_Tarjeta_Verificar_MonederoTieneMov(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pMonederoTarj_Id As String) As Boolean
        ' Nothing assigned to a Boolean is False. The result is therefore False on an invalid
        ' connection, on exception, and when the card has no movements.
        Monedero_Tarjeta_Verificar_MonederoTieneMov = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMoned As WELVAVEX.Catalogos.TMonederoTarjeta = New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                mMoned.Col.Emp_id = pEmp_Id
                mMoned.Col.MonederoTarj_id = pMonederoTarj_Id
                ' The card key is on Col, and the Boolean of Verificar_MonederoTieneMov is
                ' returned as is.
                Monedero_Tarjeta_Verificar_MonederoTieneMov = mMoned.Verificar_MonederoTieneMov
            End If
        Catch ex As Exception
            Monedero_Tarjeta_Verificar_MonederoTieneMov = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Bonificacion_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegBonificacion) As String
        Bonificacion_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBonificacion
                mTabla = New Facturacion.TBonificacion(_Transaccion.Conexion)
                ' The whole bonus record becomes Col before Insert runs.
                mTabla.Col = pDatos
                If Not mTabla.Insert Then
                    Bonificacion_Insert = mTabla.MSG_Error
                Else
                    ' Success returns "ID:" and the new bonus number, the same convention as
                    ' Regalia_Insert. An empty string never means success here.
                    Bonificacion_Insert = "ID:" & mTabla.Col.Bonificacion_id
                End If
            Else
                ' A failed connection check returns the unaccented text, which does not start with
                ' "ID:".
                Bonificacion_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Bonificacion_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifies a bonus from the full record. It returns an empty string on success; otherwise
    ''' MSG_Error, "Conexion invalid!" or the exception message.
    ''' </summary>
    Public Function Bonificacion_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegBonificacion) As String
        Bonificacion_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBonificacion
                mTabla = New Facturacion.TBonificacion(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    Bonificacion_Update = mTabla.MSG_Error
                End If
            Else
                Bonificacion_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Bonificacion_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Bonificacion_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pBonificacion_id As Integer) As String
        Bonificacion_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBonificacion
                mTabla = New Facturacion.TBonificacion(_Transaccion.Conexion)
                mTabla.Col.Emp_id = pEmp_id
                ' Only company and bonus number are set; Remove works from that key.
                mTabla.Col.Bonificacion_id = pBonificacion_id
                If Not mTabla.Remove Then
                    Bonificacion_Delete = mTabla.MSG_Error
                End If
            Else
                Bonificacion_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Bonificacion_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Nothing covers a missing bonus, an invalid connection and an exception.
    ''' </summary>
    Public Function Bonificacion_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pBonificacion_id As Integer) As AccesoTablas.TRegBonificacion
        Dim mReg As AccesoTablas.TRegBonificacion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim lTabla As Facturacion.TBonificacion = New Facturacion.TBonificacion(_Transaccion.Conexion)
                lTabla.Col.Emp_id = pEmp_id
                lTabla.Col.Bonificacion_id = pBonificacion_id
                ' Col is returned only when ListKey finds the bonus.
                If lTabla.ListKey() Then
                    mReg = lTabla.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' Nothing means an invalid connection or an exception. An empty list is a real "no bonuses"
    ''' answer.
    ''' </summary>
    Public Function Bonificacion_Lista(ByVal pConexion As String, ByVal pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegBonificacion)
        Dim mDs As List(Of AccesoTablas.TRegBonificacion) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mCategoria As Facturacion.TBonificacion = New Facturacion.TBonificacion(_Transaccion.Conexion)
                ' The list comes straight from Lista with the caller's filter.
                mDs = mCategoria.Lista(pParam)
            End If
        Catch ex As Exception
            mDs = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Returns the clients linked to a bonus, as read by Consultar_Clientes. Every failure gives an
    ''' error dataset.
    ''' </summary>
    Public Function Bonificacion_Lista_Clientes(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBonificacion_Id As Integer) As DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMoned As Facturacion.TBonificacion = New Facturacion.TBonificacion(_Transaccion.Conexion)
                mMoned.Col.Emp_id = pEmp_Id
                mMoned.Col.Bonificacion_id = pBonificacion_Id
                If mMoned.Consultar_Clientes() Then
                    mDs = mMoned.Data
                Else
                    mDs = GenereDSError(mMoned.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    Public Function Bonificacion_Asociar_Clientes(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pBonificacion_Id As Integer, ByVal pClientes As DataSet) As String
        Bonificacion_Asociar_Clientes = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMoned As Facturacion.TBonificacion = New Facturacion.TBonificacion(_Transaccion.Conexion)
                mMoned.Col.Emp_id = pEmp_Id
                mMoned.Col.Bonificacion_id = pBonificacion_Id
                ' The client set replaces Data before Guardar_Clientes. The company and bonus go
                ' on Col.
                mMoned.Data = pClientes
                If Not mMoned.Guardar_Clientes() Then
                    Bonificacion_Asociar_Clientes = mMoned.MSG_Error
                End If
            Else
                Bonificacion_Asociar_Clientes = "Conexion invalid!"
            End If
        Catch ex As Exception
            Bonificacion_Asociar_Clientes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        ' The Return repeats the function-name value, so it is the same text set above.
        Return Bonificacion_Asociar_Clientes
    End Function

    ''' <summary>
    ''' Returns the bonus-client list from Lista with the caller's filter. An invalid connection or
    ''' an exception gives Nothing.
    ''' </summary>
    Public Function Bonificacion_Cliente_Lista(ByVal pConexion As String, ByVal pParam As AccesoTablas.ParamFilter) As List(Of AccesoTablas.TRegBonificacionCliente)
        Dim mLista As List(Of AccesoTablas.TRegBonificacionCliente) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mCategoria As Facturacion.TBonificacionCliente = New Facturacion.TBonificacionCliente(_Transaccion.Conexion)
                mLista = mCategoria.Lista(pParam)
            End If
        Catch ex As Exception
            mLista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mLista
    End Function

    Public Function Bonificacion_Cliente_Asociar_Clientes_Wizard(ByVal pConexion As String, ByVal pParam As AccesoTablas.ParamFilter) As String
        Bonificacion_Cliente_Asociar_Clientes_Wizard = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMoned As Facturacion.TBonificacionCliente = New Facturacion.TBonificacionCliente(_Transaccion.Conexion)
                ' Empresa maps to Emp_id and Id to Bonificacion_id. The same pParam is also passed
                ' to the wizard call.
                mMoned.Col.Emp_id = pParam.Empresa
                mMoned.Col.Bonificacion_id = pParam.Id
                ' A False returns MSG_Error; True keeps the empty success value.
                If Not mMoned.Asociar_Clientes_Wizard(pParam) Then
                    Bonificacion_Cliente_Asociar_Clientes_Wizard = mMoned.MSG_Error
                End If
            Else
                Bonificacion_Cliente_Asociar_Clientes_Wizard = "Conexion invalid!"
            End If
        Catch ex As Exception
            Bonificacion_Cliente_Asociar_Clientes_Wizard = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Bonificacion_Cliente_Asociar_Clientes_Wizard
    End Function


    ''' <summary>
    ''' Inserts a toolbar option from the full record. It returns an empty string on success;
    ''' otherwise MSG_Error, "Conexion invalid!" or the exception message.
    ''' </summary>
    Public Function PV_Barra_Opcion_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegBarra_Opcion) As String
        PV_Barra_Opcion_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion
                mTabla = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Insert Then
                    PV_Barra_Opcion_Insert = mTabla.MSG_Error
                End If
            Else
                PV_Barra_Opcion_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            PV_Barra_Opcion_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as PV_Barra_Opcion_Insert, calling Modify on the full record.
    ''' </summary>
    Public Function PV_Barra_Opcion_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegBarra_Opcion) As String
        PV_Barra_Opcion_Update = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion
                mTabla = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    PV_Barra_Opcion_Update = mTabla.MSG_Error
                End If
            Else
                PV_Barra_Opcion_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            PV_Barra_Opcion_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The option is removed by name alone.
    ''' </summary>
    Public Function PV_Barra_Opcion_Delete(ByVal pConexion As String, ByVal pNombre As String) As String
        PV_Barra_Opcion_Delete = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion
                mTabla = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                ' The name is the only key field set before Remove.
                mTabla.Col.Nombre = pNombre
                If Not mTabla.Remove Then
                    PV_Barra_Opcion_Delete = mTabla.MSG_Error
                End If
            Else
                PV_Barra_Opcion_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            PV_Barra_Opcion_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The toolbar option is keyed only by its name, with no company or branch.
    ''' </summary>
    Public Function PV_Barra_Opcion_ListKey(ByVal pConexion As String, ByVal pNombre As String) As AccesoTablas.TRegBarra_Opcion
        Dim mReg As AccesoTablas.TRegBarra_Opcion = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                mTabla.Col.Nombre = pNombre
                ' Col is returned only when ListKey finds the named option.
                If mTabla.ListKey() Then
                    mReg = mTabla.Col
                End If
            End If
        Catch ex As Exception
            mReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mReg
    End Function

    ''' <summary>
    ''' Lists toolbar options with the caller's filter. Every failure gives an error dataset.
    ''' </summary>
    Public Function PV_Barra_Opcion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                If mTabla.List(pParam) Then
                    mDs = mTabla.Data
                Else
                    mDs = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Returns the options that ListaDependencia reads for the given name. Every failure gives an
    ''' error dataset.
    ''' </summary>
    Public Function PV_Barra_Opcion_ListaDependencia(ByVal pConexion As String, ByVal pNombre As String) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                If mTabla.ListaDependencia(pNombre) Then
                    mDs = mTabla.Data
                Else
                    mDs = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This returns an empty string on success and message text otherwise. The Nothing start value
    ''' is overwritten on every path.
    ''' </summary>
    Public Function PV_Barra_Opcion_OrdenarDependencia(ByVal pConexion As String, ByVal pPadre As String, ByVal pNombre As String, ByVal pAccion As String) As String
        PV_Barra_Opcion_OrdenarDependencia = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                ' The callee takes the option name before the parent, the reverse of this method's
                ' own parameter order.
                If mTabla.OrdenarDependencia(pNombre, pPadre, pAccion) Then
                    PV_Barra_Opcion_OrdenarDependencia = ""
                Else
                    PV_Barra_Opcion_OrdenarDependencia = mTabla.MSG_Error
                End If
            Else
                PV_Barra_Opcion_OrdenarDependencia = "Conexion invalid!"
            End If
        Catch ex As Exception
            PV_Barra_Opcion_OrdenarDependencia = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return PV_Barra_Opcion_OrdenarDependencia
    End Function

    Public Function PV_Preventa_Barra_Opcion_OrdenarDependencia(ByVal pConexion As String, ByVal pPadre As String, ByVal pNombre As String, ByVal pAccion As String) As String
        PV_Preventa_Barra_Opcion_OrdenarDependencia = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                ' The preventa variant takes the same name-then-parent order as
                ' OrdenarDependencia.
                If mTabla.OrdenarDependenciaPreventa(pNombre, pPadre, pAccion) Then
                    PV_Preventa_Barra_Opcion_OrdenarDependencia = ""
                Else
                    PV_Preventa_Barra_Opcion_OrdenarDependencia = mTabla.MSG_Error
                End If
            Else
                PV_Preventa_Barra_Opcion_OrdenarDependencia = "Conexion invalid!"
            End If
        Catch ex As Exception
            PV_Preventa_Barra_Opcion_OrdenarDependencia = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return PV_Preventa_Barra_Opcion_OrdenarDependencia
    End Function

    ''' <summary>
    ''' Preventa counterpart of PV_Barra_Opcion_ListaDependencia, calling ListaDependencia_Preventa
    ''' with the same error handling.
    ''' </summary>
    Public Function PV_Preventa_Barra_Opcion_ListaDependencia(ByVal pConexion As String, ByVal pNombre As String) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                If mTabla.ListaDependencia_Preventa(pNombre) Then
                    mDs = mTabla.Data
                Else
                    mDs = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Stores toolbar positions from a DataSet placed on Data. An empty string means success.
    ''' </summary>
    Public Function PV_Barra_Actualizar_Posiciones(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        PV_Barra_Actualizar_Posiciones = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion
                mTabla = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                mTabla.Data = pDatos
                If Not mTabla.Actualizar_Posiciones_Barra Then
                    PV_Barra_Actualizar_Posiciones = mTabla.MSG_Error
                End If
            Else
                PV_Barra_Actualizar_Posiciones = "Conexion invalid!"
            End If
        Catch ex As Exception
            PV_Barra_Actualizar_Posiciones = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload takes the positions as a typed list. The DataSet overload above assigns the
    ''' rows to Data instead.
    ''' </summary>
    Public Function PV_Barra_Actualizar_Posiciones(ByVal pConexion As String, ByVal pDatos As List(Of AccesoTablas.TRegBarra_Opcion)) As String
        ' The list is passed as an argument, not placed on Data.
        PV_Barra_Actualizar_Posiciones = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion
                mTabla = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                If Not mTabla.Actualizar_Posiciones_Barra(pDatos) Then
                    PV_Barra_Actualizar_Posiciones = mTabla.MSG_Error
                End If
            Else
                PV_Barra_Actualizar_Posiciones = "Conexion invalid!"
            End If
        Catch ex As Exception
            PV_Barra_Actualizar_Posiciones = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists preventa toolbar options through Lista_Preventa. Every failure gives an error dataset.
    ''' </summary>
    Public Function Preventa_Barra_Opcion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet
        Dim mDs As System.Data.DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                If mTabla.Lista_Preventa(pParam) Then
                    mDs = mTabla.Data
                Else
                    mDs = GenereDSError(mTabla.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' This is the DataSet form for the preventa bar; Actualizar_Posiciones_Barra_Preventa below is
    ''' the typed-list form.
    ''' </summary>
    Public Function Preventa_Barra_Actualizar_Posiciones(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String
        Preventa_Barra_Actualizar_Posiciones = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion
                mTabla = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                mTabla.Data = pDatos
                If Not mTabla.Actualizar_Posiciones_Barra_Preventa Then
                    Preventa_Barra_Actualizar_Posiciones = mTabla.MSG_Error
                End If
            Else
                Preventa_Barra_Actualizar_Posiciones = "Conexion invalid!"
            End If
        Catch ex As Exception
            Preventa_Barra_Actualizar_Posiciones = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Typed-list form of the preventa position update. The list goes as an argument, and an empty
    ''' string means success.
    ''' </summary>
    Public Function Actualizar_Posiciones_Barra_Preventa(ByVal pConexion As String, ByVal pDatos As List(Of AccesoTablas.TRegBarra_Opcion)) As String
        Actualizar_Posiciones_Barra_Preventa = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Facturacion.TBarra_Opcion
                mTabla = New Facturacion.TBarra_Opcion(_Transaccion.Conexion)
                If Not mTabla.Actualizar_Posiciones_Barra_Preventa(pDatos) Then
                    Actualizar_Posiciones_Barra_Preventa = mTabla.MSG_Error
                End If
            Else
                Actualizar_Posiciones_Barra_Preventa = "Conexion invalid!"
            End If
        Catch ex As Exception
            Actualizar_Posiciones_Barra_Preventa = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts an authorized-card record from the full TRegsckTarjeta_Autorizada.
    ''' </summary>
    Public Function sckTarjeta_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegsckTarjeta_Autorizada) As String
        sckTarjeta_Insert = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mdato As Catalogos.TsckTarjeta_Autorizada
                mdato = New Catalogos.TsckTarjeta_Autorizada(_Transaccion.Conexion)
                mdato.Col = pDatos
                If Not mdato.Insert Then
                    sckTarjeta_Insert = mdato.MSG_Error
                Else
                    ' Success returns "ID:" and Detalle_Id. Any other text is the error from the
                    ' insert or the exception.
                    sckTarjeta_Insert = "ID:" & mdato.Col.Detalle_Id
                End If
            Else
                sckTarjeta_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            sckTarjeta_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifies an authorized-card record from the full record. It returns String.Empty on success;
    ''' otherwise MSG_Error, "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function sckTarjeta_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegsckTarjeta_Autorizada) As String
        sckTarjeta_Update = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Catalogos.TsckTarjeta_Autorizada
                mTabla = New Catalogos.TsckTarjeta_Autorizada(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    sckTarjeta_Update = mTabla.MSG_Error
                End If
            Else
                sckTarjeta_Update = "Conexión inválida!"
            End If
        Catch ex As Exception
            sckTarjeta_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as sckTarjeta_Update, but calls Modifica_Estado.
    ''' </summary>
    Public Function sckTarjeta_Modifica_Estado(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegsckTarjeta_Autorizada) As String
        sckTarjeta_Modifica_Estado = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As Catalogos.TsckTarjeta_Autorizada
                mTabla = New Catalogos.TsckTarjeta_Autorizada(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modifica_Estado Then
                    sckTarjeta_Modifica_Estado = mTabla.MSG_Error
                End If
            Else
                sckTarjeta_Modifica_Estado = "Conexión inválida!"
            End If
        Catch ex As Exception
            sckTarjeta_Modifica_Estado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function sckListaVoucher(ByVal pConexion As String, ByVal pEmp_Id As Int32, ByVal pSucursal As Int32, ByVal pCaja_Id As Integer, ByVal pBusqueda As Integer, ByVal pFactura As Integer,
                                    ByVal pReferencia As String, ByVal pFechaDesde As String, ByVal pFechaHasta As String) As DataSet
        ' Every path assigns an error dataset or the voucher Data, so Nothing stays only if no
        ' branch runs.
        sckListaVoucher = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mdato As Catalogos.TsckTarjeta_Autorizada = New Catalogos.TsckTarjeta_Autorizada(_Transaccion.Conexion)
                ' The dates are passed as strings without parsing, and pConexion is passed again
                ' as text.
                If mdato.Lista_Voucher(pConexion, pEmp_Id, pSucursal, pCaja_Id, pBusqueda, pFactura, pReferencia, pFechaDesde, pFechaHasta) Then
                    sckListaVoucher = mdato.Data
                Else
                    sckListaVoucher = GenereDSError(mdato.MSG_Error)
                End If
            Else
                sckListaVoucher = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            sckListaVoucher = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Conciliacion_Autorizador_Servicio_Externo(pConexion As String, pDtServicioExterno As DataTable, pParam As ParamFilter) As String
        ' String.Empty is the success value; it is replaced only on failure.
        Conciliacion_Autorizador_Servicio_Externo = String.Empty

        Try

            If ValidarConexion(pConexion) Then

                Dim mConciliacion As TServicioExternoConciliacion = New TServicioExternoConciliacion(_Transaccion.Conexion)

                ' The external-service rows are passed as given. An empty return means the
                ' reconciliation succeeded.
                If Not mConciliacion.ConciliarDia(pDtServicioExterno, pParam) Then

                    Conciliacion_Autorizador_Servicio_Externo = mConciliacion.MSG_Error

                End If

            Else
                Conciliacion_Autorizador_Servicio_Externo = "Conexión inválida!"
            End If

        Catch ex As Exception
            Conciliacion_Autorizador_Servicio_Externo = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Lists invoices for reconciliation with the caller's filter and returns only table 0.
    ''' </summary>
    Public Function Facturas_List_Conciliacion(pConexion As String, pParam As ParamFilter) As DataTable
        Dim mFacturas As DataTable = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim mTabla As TServicioExternoConciliacion = New TServicioExternoConciliacion(_Transaccion.Conexion)

                ' Only the first table is returned. Nothing covers a failed query, an invalid
                ' connection and an exception.
                If mTabla.Facturas_List_Conciliacion(pParam) Then
                    mFacturas = mTabla.Data.Tables(0)
                End If

            End If

        Catch ex As Exception
            mFacturas = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return mFacturas
    End Function

    ''' <summary>
    ''' Nothing means an invalid connection or an exception, and no error text is kept. An empty
    ''' list is a real result.
    ''' </summary>
    Public Function Consultar_Ventas_Dashboard(pConexion As String) As List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        Dim mDatos As List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTablaDashboard As TDashboardFacturacion = New TDashboardFacturacion(_Transaccion.Conexion)
                mDatos = mTablaDashboard.Lista_Ventas()
            End If
        Catch ex As Exception
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDatos
    End Function

    ''' <summary>
    ''' Returns the goals list from TDashboardFacturacion. Nothing means an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function Consultar_Metas_Dashboard(pConexion As String) As List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)
        Dim mDatos As List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTablaDashboard As TDashboardFacturacion = New TDashboardFacturacion(_Transaccion.Conexion)
                mDatos = mTablaDashboard.Lista_Metas()
            End If
        Catch ex As Exception
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDatos
    End Function

    ''' <summary>
    ''' Returns the shrinkage list from Lista_Mermas. Nothing means an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function Consultar_Mermas_Dashboard(pConexion As String) As List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)
        Dim mDatos As List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTablaDashboard As TDashboardFacturacion = New TDashboardFacturacion(_Transaccion.Conexion)
                mDatos = mTablaDashboard.Lista_Mermas()
            End If
        Catch ex As Exception
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDatos
    End Function

    ''' <summary>
    ''' Returns the average-ticket list from Lista_Ticket_Promedio. Nothing means an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Consultar_Ticket_Promedio_Dashboard(pConexion As String) As List(Of WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard)
        Dim mDatos As List(Of WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTablaDashboard As TDashboardFacturacion = New TDashboardFacturacion(_Transaccion.Conexion)
                mDatos = mTablaDashboard.Lista_Ticket_Promedio()
            End If
        Catch ex As Exception
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDatos
    End Function

    ''' <summary>
    ''' Returns the daily list from Lista_Diario. Nothing means an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function Consultar_Lista_Diario(pConexion As String) As List(Of WELVAVEX.AccesoTablas.TRegDiarioDashboard)
        Dim mDatos As List(Of WELVAVEX.AccesoTablas.TRegDiarioDashboard) = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTablaDashboard As TDashboardFacturacion = New TDashboardFacturacion(_Transaccion.Conexion)
                mDatos = mTablaDashboard.Lista_Diario()
            End If
        Catch ex As Exception
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDatos
    End Function

    ''' <summary>
    ''' The consolidation reads as WCFDashboard calls them, with no key: as the *_ListaDashboard
    ''' lists, they run on the façade's own connection without ValidarConexion. Nothing on failure.
    ''' </summary>
    Public Function Consultar_Ventas_Dashboard() As List(Of WELVAVEX.AccesoTablas.TRegVentasDashboard)
        Try
            ' The Return sits inside the Try: Lista_Ventas runs first, then the Finally closes the
            ' connection before control reaches the caller.
            Return New TDashboardFacturacion(_Transaccion.Conexion).Lista_Ventas()
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Consultar_Metas_Dashboard() As List(Of WELVAVEX.AccesoTablas.TRegMetasDashboard)
        Try
            ' Parameterless counterpart of the goals query. It uses the same Return-inside-Try
            ' pattern.
            Return New TDashboardFacturacion(_Transaccion.Conexion).Lista_Metas()
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Consultar_Mermas_Dashboard() As List(Of WELVAVEX.AccesoTablas.TRegMermasDashboard)
        Try
            ' Parameterless counterpart of the shrinkage query. An exception gives Nothing.
            Return New TDashboardFacturacion(_Transaccion.Conexion).Lista_Mermas()
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Consultar_Ticket_Promedio_Dashboard() As List(Of WELVAVEX.AccesoTablas.TRegTicketPromedioDashboard)
        Try
            ' Parameterless counterpart of the average-ticket query. An exception gives Nothing.
            Return New TDashboardFacturacion(_Transaccion.Conexion).Lista_Ticket_Promedio()
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Consultar_Lista_Diario() As List(Of WELVAVEX.AccesoTablas.TRegDiarioDashboard)
        Try
            ' Parameterless counterpart of the daily list. The Finally still closes the connection
            ' after the Return value is built.
            Return New TDashboardFacturacion(_Transaccion.Conexion).Lista_Diario()
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores a till-close authorization from the full record. It returns String.Empty on success;
    ''' otherwise MSG_Error, "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function CajaCierreAutorizadorCierre_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCajaCierreAutorizadorCierre) As String
        CajaCierreAutorizadorCierre_Insert = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As TCajaCierreAutorizadorCierre
                mTabla = New TCajaCierreAutorizadorCierre(_Transaccion.Conexion)
                mTabla.Col = pDatos
                ' An empty string means the authorization was stored.
                If Not mTabla.Insert Then
                    CajaCierreAutorizadorCierre_Insert = mTabla.MSG_Error
                End If
                ' The reference is dropped after the outcome has been recorded.
                mTabla = Nothing
            Else
                CajaCierreAutorizadorCierre_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            CajaCierreAutorizadorCierre_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as CajaCierreAutorizadorCierre_Insert, calling Modify.
    ''' </summary>
    Public Function CajaCierreAutorizadorCierre_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegCajaCierreAutorizadorCierre) As String
        CajaCierreAutorizadorCierre_Update = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mTabla As TCajaCierreAutorizadorCierre
                mTabla = New TCajaCierreAutorizadorCierre(_Transaccion.Conexion)
                mTabla.Col = pDatos
                If Not mTabla.Modify Then
                    CajaCierreAutorizadorCierre_Update = mTabla.MSG_Error
                End If
                mTabla = Nothing
            Else
                CajaCierreAutorizadorCierre_Update = "Conexión inválida!"
            End If
        Catch ex As Exception
            CajaCierreAutorizadorCierre_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the summary view of Consulta_Resumida for a company, start date and user.
    ''' </summary>
    Public Function Monitor_Valores_Consulta_Resumida(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pFecha_Inicial As Date,
                                                      ByVal pUsuario_Id As Integer) As DataSet
        Dim mDs As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMonitorValores As TMonitorValores = New TMonitorValores(_Transaccion.Conexion)
                ' Every failure comes back as an error dataset; this never returns Nothing.
                If mMonitorValores.Consulta_Resumida(pEmp_Id, pFecha_Inicial, pUsuario_Id) Then
                    mDs = mMonitorValores.Data
                Else
                    mDs = GenereDSError(mMonitorValores.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' Detailed counterpart of the summary view, adding the branch, with the same error-dataset
    ''' handling.
    ''' </summary>
    Public Function Monitor_Valores_Consulta_Detallada(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pFecha_Inicial As Date,
                                                       ByVal pUsuario_Id As Integer) As DataSet
        Dim mDs As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMonitorValores As TMonitorValores = New TMonitorValores(_Transaccion.Conexion)
                ' The four values are passed as arguments, and nothing is set on Col.
                If mMonitorValores.Consulta_Detallada(pEmp_Id, pSuc_Id, pFecha_Inicial, pUsuario_Id) Then
                    mDs = mMonitorValores.Data
                Else
                    mDs = GenereDSError(mMonitorValores.MSG_Error)
                End If
            Else
                mDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            mDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return mDs
    End Function

    ''' <summary>
    ''' The initial empty string is always replaced, either by the symbol or by an "ERROR:" text.
    ''' </summary>
    Public Function Monitor_Moneda_Local_Simbolo(ByVal pConexion As String, ByVal pEmp_Id As Integer) As String
        Monitor_Moneda_Local_Simbolo = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim mMonitorValores As TMonitorValores = New TMonitorValores(_Transaccion.Conexion)
                ' The symbol is returned as Moneda_Local_Simbolo gives it. Every failure text
                ' starts with "ERROR:", so callers can tell an error from a symbol.
                Monitor_Moneda_Local_Simbolo = mMonitorValores.Moneda_Local_Simbolo(pEmp_Id)
            Else
                ' The "ERROR:" prefix marks this invalid-connection text as an error.
                Monitor_Moneda_Local_Simbolo = "ERROR:Conexion invalid!"
            End If
        Catch ex As Exception
            Monitor_Moneda_Local_Simbolo = "ERROR:" & ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Monitor_Moneda_Local_Simbolo
    End Function

End Class
