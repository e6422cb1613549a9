' Exposes the prefactura and proforma operations of TInventario as public entry points that each
' follow one pattern. The connection string is checked with ValidarConexion, and only after it
' passes is a TPrefacProforma, TFacturaLinea or TEmpresa built over the shared
' _Transaccion.Conexion. Key fields are then loaded into its Col record or a DataSet into its
' Data, one operation is called, and its outcome is turned into a return value. String methods
' return an empty string on success, or MSG_Error, "Conexión inválida!" or the exception message;
' the inserts instead return "ID:" plus the new Prefactura_Id. DataSet methods return the helper's
' Data or a DataSet from GenereDSError. The promotion, company and amount lookups swallow errors
' into Nothing or 0, and every method closes _Transaccion.Conexion in its Finally block.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.ASIENTOSLDCOM


Partial Public Class TInventario
    Inherits TControlBusiness

#Region " Facturacion "

    ''' <summary>
    ''' Looks up the taxes that apply to one article for a given company, branch and client, using
    ''' TFacturaLinea instead of TPrefacProforma. The result is a DataSet that holds the single
    ''' table returned by Determina_Impuestos_Articulo, or an error DataSet when the connection is
    ''' rejected or any step throws.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Impuesto_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer) As DataSet
        Dim mDatos As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.Facturacion.TFacturaLinea(_Transaccion.Conexion)
                mDatos = New DataSet
                ' DataTables.Add throws if the returned table already belongs to another DataSet
                ' or is Nothing; the Catch below turns that into an error DataSet rather than
                ' letting it escape.
                mDatos.Tables.Add(miTCol.Determina_Impuestos_Articulo(pEmp_id, pSuc_id, pArt_id, pCliente_id))

            Else
                mDatos = Me.GenereDSError("Conexión inválida!")

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)
        Finally
            ' The close runs on every path, including the rejected-connection branch, so each call
            ' leaves the shared connection closed and the next call must validate again.
            _Transaccion.Conexion.Close()
        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Creates a new prefactura or proforma from the caller's DataSet, with pTipo deciding which
    ''' kind TPrefacProforma.Insert writes. Success is signalled by a string that starts with "ID:",
    ''' and anything else is an error text.
    ''' </summary>
    Public Function PrefacProforma_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                ' Both Data and Col.Tipo must be assigned before Insert, because Insert reads them
                ' from the helper rather than taking arguments.
                miTCol.Data = pDatos
                miTCol.Col.Tipo = pTipo

                If Not miTCol.Insert() Then
                    mRtn = miTCol.MSG_Error
                Else
                    ' The new key is read from Col after Insert has filled it; for example, a
                    ' Prefactura_Id of 1052 yields "ID:1052", so callers strip the first three
                    ' characters to get the number.
                    mRtn = "ID:" & miTCol.Col.Prefactura_Id
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Records a client visit by handing the given bitácora record straight to
    ''' Insertar_Bitacora_Visita; no Data or Col fields are set first.
    ''' </summary>
    Public Function GuardaVisitaCliente(ByVal pConexion As String, ByVal pRegPrefactura_Web_Bitacora As WELVAVEX.AccesoTablas.TRegPrefactura_Web_Bitacora) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)


                If Not miTCol.Insertar_Bitacora_Visita(pRegPrefactura_Web_Bitacora) Then
                    mRtn = miTCol.MSG_Error
                Else
                    ' An empty string is the success signal here, so a failing insert that leaves
                    ' MSG_Error empty cannot be told apart from success by the caller.
                    mRtn = ""
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Web variant of PrefacProforma_Insert, with the same Data and Tipo setup and the same "ID:"
    ''' success format.
    ''' </summary>
    Public Function PrefacProformaWeb_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura, ByVal pFechaInicio As Date, ByVal pComentario As String) As String
        Dim mRtn As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Data = pDatos
                miTCol.Col.Tipo = pTipo

                ' The start date and comment travel only as arguments to InsertWeb and are not
                ' stored in Col before the call.
                If Not miTCol.InsertWeb(pFechaInicio, pComentario) Then
                    mRtn = miTCol.MSG_Error
                Else
                    mRtn = "ID:" & miTCol.Col.Prefactura_Id
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Asks TPrefacProforma whether a web prefactura exists for the given company, branch, user and
    ''' client, and returns the DataSet it produced.
    ''' </summary>
    Public Function PrefacProformaWeb_Verifica(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pCliente_Id As Integer) As DataSet
        Dim mDatos As New DataSet

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                ' The four keys are loaded into Col because PrefacProformaWeb_Verifica takes no
                ' arguments and reads them from there.
                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Suc_Id = pSuc_Id
                miTCol.Col.Usuario_Id = pUsuario_Id
                miTCol.Col.Cliente_Id = pCliente_Id

                If Not miTCol.PrefacProformaWeb_Verifica() Then
                    mDatos = Me.GenereDSError(miTCol.MSG_Error)
                Else
                    ' The helper's own Data object is returned as-is, not a copy built here.
                    mDatos = miTCol.Data
                End If

            Else
                mDatos = Me.GenereDSError("Conexión inválida!")

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Same flow as PrefacProformaWeb_Verifica, with Bodega_Id added to Col so the stock check is
    ''' made against one warehouse.
    ''' </summary>
    Public Function PrefacProformaWeb_VerificaExistencias(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pBodega_Id As Integer, ByVal pCliente_Id As Integer) As DataSet
        Dim mDatos As New DataSet

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Suc_Id = pSuc_Id
                miTCol.Col.Usuario_Id = pUsuario_Id
                miTCol.Col.Cliente_Id = pCliente_Id
                miTCol.Col.Bodega_Id = pBodega_Id

                If Not miTCol.PrefacProformaWeb_VerificaExistencias() Then
                    mDatos = Me.GenereDSError(miTCol.MSG_Error)
                Else
                    mDatos = miTCol.Data
                End If

            Else
                mDatos = Me.GenereDSError("Conexión inválida!")

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Credit check that needs only the company and client in Col; branch, user and warehouse are
    ''' left at their defaults.
    ''' </summary>
    Public Function PrefacProformaWeb_VerificaCreditoCliente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Integer) As DataSet
        Dim mDatos As New DataSet

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Cliente_Id = pCliente_Id

                If Not miTCol.PrefacProformaWeb_VerificaCreditoCliente() Then
                    mDatos = Me.GenereDSError(miTCol.MSG_Error)
                Else
                    mDatos = miTCol.Data
                End If

            Else
                mDatos = Me.GenereDSError("Conexión inválida!")

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Updates a web prefactura from a TRegPrefactura_Web record passed whole to
    ''' Update_PrefacturaWeb, and returns an empty string on success.
    ''' </summary>
    Public Function PrefacturaWeb_Update(ByVal pConexion As String, ByVal pPrefactura_Web As WELVAVEX.AccesoTablas.TRegPrefactura_Web) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                If Not miTCol.Update_PrefacturaWeb(pPrefactura_Web) Then
                    mRtn = miTCol.MSG_Error
                Else
                    mRtn = ""

                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Inserts a web prefactura header from the record. Unlike PrefacProformaWeb_Insert it returns
    ''' an empty string on success, not an "ID:" value, so any generated key must be read from the
    ''' record or fetched separately.
    ''' </summary>
    Public Function PrefacturaWeb_Insert(ByVal pConexion As String, ByVal pPrefactura_Web As WELVAVEX.AccesoTablas.TRegPrefactura_Web) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                If Not miTCol.Insert_PrefacturaWeb(pPrefactura_Web) Then
                    mRtn = miTCol.MSG_Error
                Else
                    mRtn = ""

                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Removes the detail lines of a web prefactura, identified by the fields of the given record,
    ''' through Delete_PrefacturaWeb_Detalle.
    ''' </summary>
    Public Function PrefacturaWeb_Delete_Detalle(ByVal pConexion As String, ByVal pPrefactura_Web As WELVAVEX.AccesoTablas.TRegPrefactura_Web) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                If Not miTCol.Delete_PrefacturaWeb_Detalle(pPrefactura_Web) Then
                    mRtn = miTCol.MSG_Error
                Else
                    mRtn = ""

                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Saves changes to an existing prefactura or proforma held in pDatos. Success returns the
    ''' initial empty string, since only the failure branch assigns mRtn.
    ''' </summary>
    Public Function PrefacProforma_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Data = pDatos
                miTCol.Col.Tipo = pTipo

                If Not miTCol.Modify() Then
                    mRtn = miTCol.MSG_Error
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Runs picking for the prefactura rows in pDatos against warehouse pBodega_Id; Col.Tipo is not
    ''' set here, so Picking works from Data and the warehouse argument alone.
    ''' </summary>
    Public Function PrefacProforma_Picking(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pBodega_Id As Integer) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Data = pDatos

                If Not miTCol.Picking(pBodega_Id) Then
                    mRtn = miTCol.MSG_Error
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Turns the prefactura in pDatos into an invoice from warehouse pBodega_Id.
    ''' pDescomprometer_Repuestos is passed to Facturar, which decides whether committed parts are
    ''' released; an empty result means success.
    ''' </summary>
    Public Function PrefacProforma_Facturar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pBodega_Id As Integer, ByVal pDescomprometer_Repuestos As Boolean) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Data = pDatos

                If Not miTCol.Facturar(pBodega_Id, pDescomprometer_Repuestos) Then
                    mRtn = miTCol.MSG_Error
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function


    ''' <summary>
    ''' Deletes a prefactura or proforma identified entirely by Col fields, since Remove takes no
    ''' arguments.
    ''' </summary>
    Public Function PrefacProforma_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura, ByVal pProforma_Id As Integer) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Suc_Id = pSuc_Id
                miTCol.Col.Prefactura_Id = pPrefactura_Id
                miTCol.Col.Tipo = pTipo
                ' Both Prefactura_Id and Proforma_Id are set, so Remove has the key it needs for
                ' whichever kind pTipo selects.
                miTCol.Col.Proforma_Id = pProforma_Id

                If Not miTCol.Remove() Then
                    mRtn = miTCol.MSG_Error
                End If
            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Loads one prefactura or proforma by company, branch, id and type.
    ''' </summary>
    Public Function PrefacProforma_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As DataSet
        Dim mDatos As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Suc_Id = pSuc_Id
                miTCol.Col.Prefactura_Id = pPrefactura_Id
                miTCol.Col.Tipo = pTipo
                ' There is no else branch here or for a rejected connection, so the result stays
                ' Nothing in those cases. Callers must test for Nothing as well as for an error
                ' DataSet, which is returned only when an exception occurs.
                If miTCol.ListKey Then
                    mDatos = miTCol.Data
                End If

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Lists prefacturas or proformas matching pParam; the filter travels as an argument and only
    ''' the type is placed in Col.
    ''' </summary>
    Public Function PrefacProforma_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura) As DataSet
        Dim mDatos As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Col.Tipo = pTipo
                If miTCol.List(pParam) Then
                    mDatos = miTCol.Data
                Else
                    mDatos = Me.GenereDSError(miTCol.MSG_Error)

                End If

            Else
                mDatos = Me.GenereDSError("Conexión inválida!")

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Checks availability for the items described by pParam and returns the resulting DataSet or
    ''' an error DataSet; no type or keys are set in Col.
    ''' </summary>
    Public Function PrefacProforma_Verifica_Disponibles(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim mDatos As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                If miTCol.VerificarDisponible(pParam) Then
                    mDatos = miTCol.Data
                Else
                    mDatos = Me.GenereDSError(miTCol.MSG_Error)

                End If

            Else
                mDatos = Me.GenereDSError("Conexión inválida!")

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Finds the promotion that applies to an article for a quantity through
    ''' TFacturaLinea.Determina_Promocion.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulo_Promocion(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCantidad As Integer) As WELVAVEX.AccesoTablas.TRegFacturaPromocion
        Dim mDatos As TRegFacturaPromocion = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.Facturacion.TFacturaLinea(_Transaccion.Conexion)
                mDatos = miTCol.Determina_Promocion(pEmp_id, pSuc_id, pArt_id, pCantidad)
            End If
        Catch ex As Exception
            ' Any exception becomes Nothing, so a caller gets the same result for "no promotion",
            ' a rejected connection and a failure.
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Loads one company record by Emp_Id and returns the TEmpresa helper's own Col object once
    ''' ListKey succeeds; otherwise the result is Nothing.
    ''' </summary>
    Public Function PrefacProforma_Empresa_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer) As WELVAVEX.AccesoTablas.TRegEmpresa
        Dim mDatos As WELVAVEX.AccesoTablas.TRegEmpresa = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTTabla As New WELVAVEX.Catalogos.TEmpresa(_Transaccion.Conexion)
                miTTabla.Col.Emp_Id = pEmp_Id

                If miTTabla.ListKey Then
                    mDatos = miTTabla.Col
                End If
            End If

        Catch ex As Exception
            mDatos = Nothing

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Computes the total amount to invoice for a prefactura, returning 0 when the connection is
    ''' rejected, the calculation reports false or an exception occurs.
    ''' </summary>
    Public Function PrefacProforma_Monto_Total_Facturar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pPrefactura_id As Integer, ByVal pSuc_id As Integer, ByVal pPedido_Id As Integer) As Double
        Dim mMonto As Double = 0

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                miTCol.Col.Emp_Id = pEmp_id
                ' Col.Suc_Id is filled from pCedi_id, while pSuc_id reaches the calculation only
                ' as an argument. For example, with Cedi 3 and Suc 7, Col holds 3 and the call
                ' receives both 3 and 7.
                miTCol.Col.Suc_Id = pCedi_id
                miTCol.Col.Prefactura_Id = pPrefactura_id
                If miTCol.Monto_Total_Facturar(pEmp_id, pCedi_id, pPrefactura_id, pSuc_id, pPedido_Id) Then
                    ' The amount is not the return value of Monto_Total_Facturar; that call
                    ' returns a Boolean and leaves the figure in Col.Monto_Facturar.
                    mMonto = miTCol.Col.Monto_Facturar
                End If
            End If
        Catch ex As Exception
            mMonto = 0
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mMonto

    End Function
    ''' <summary>
    ''' Fetches the data used to print a proforma and returns the helper's DataSet, or Nothing when
    ''' the connection is rejected or Imprimir reports false.
    ''' </summary>
    Public Function PrefacProforma_Imprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pProforma_Id As Integer) As DataSet
        Dim mDatos As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Suc_Id = pSuc_Id
                ' The proforma id is stored in Col.Prefactura_Id, because that is the field
                ' Imprimir is given to identify the document.
                miTCol.Col.Prefactura_Id = pProforma_Id

                If miTCol.Imprimir() Then
                    mDatos = miTCol.Data
                End If

            End If
        Catch ex As Exception
            mDatos = Me.GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Same steps and the same Nothing-on-error result as
    ''' PrefacProforma_Determinar_Articulo_Promocion, offered under a name without the prefix.
    ''' </summary>
    Public Function Determinar_Articulo_Promocion(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String, ByVal pCantidad As Integer) As WELVAVEX.AccesoTablas.TRegFacturaPromocion
        Dim mDatos As TRegFacturaPromocion = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.Facturacion.TFacturaLinea(_Transaccion.Conexion)
                mDatos = miTCol.Determina_Promocion(pEmp_id, pSuc_id, pArt_id, pCantidad)
            End If
        Catch ex As Exception
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Finds sponsor-promotion data for an article through Determina_Promocion_Patrocinar, without
    ''' any quantity. Errors and a rejected connection both yield Nothing.
    ''' </summary>
    Public Function Determinar_Articulo_Promocion_Patrocinador(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pArt_id As String) As WELVAVEX.AccesoTablas.TRegPromocionPatrocinador
        Dim mDatos As TRegPromocionPatrocinador = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.Facturacion.TFacturaLinea(_Transaccion.Conexion)
                mDatos = miTCol.Determina_Promocion_Patrocinar(pEmp_id, pSuc_id, pArt_id)
            End If
        Catch ex As Exception
            mDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mDatos

    End Function

    ''' <summary>
    ''' Same steps as PrefacProforma_Monto_Total_Facturar: Col.Suc_Id takes pCedi_id, the result is
    ''' read from Col.Monto_Facturar, and every failure gives 0.
    ''' </summary>
    Public Function Monto_Total_Facturar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pPrefactura_id As Integer, ByVal pSuc_id As Integer, ByVal pPedido_Id As Integer) As Double
        Dim mMonto As Double = 0

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                miTCol.Col.Emp_Id = pEmp_id
                miTCol.Col.Suc_Id = pCedi_id
                miTCol.Col.Prefactura_Id = pPrefactura_id
                If miTCol.Monto_Total_Facturar(pEmp_id, pCedi_id, pPrefactura_id, pSuc_id, pPedido_Id) Then
                    mMonto = miTCol.Col.Monto_Facturar
                End If
            End If
        Catch ex As Exception
            mMonto = 0
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mMonto

    End Function

    ''' <summary>
    ''' Applies an existing proforma, identified by company, branch and Proforma_Id in Col, and
    ''' returns an empty string on success.
    ''' </summary>
    Public Function PrefacProforma_Aplicar_Proforma(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pProforma_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Suc_Id = pSuc_Id
                miTCol.Col.Proforma_Id = pProforma_Id

                ' The acting user goes in as an argument rather than through Col.Usuario_Id.
                If Not miTCol.Aplicar_Proforma(pUsuario_Id) Then
                    mRtn = miTCol.MSG_Error
                End If
            Else
                mRtn = "Conexión inválida!"
            End If
        Catch ex As Exception
            mRtn = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function
    ''' <summary>
    ''' Creates a prefactura from pDatos on behalf of a web order, passing the order, branch, line
    ''' count, supplier, agency and user as arguments. It returns "ID:" plus the new Prefactura_Id
    ''' on success, the same format as PrefacProforma_Insert.
    ''' </summary>
    Public Function PrefacProforma_Insertar_Para_PedidoWeb(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pTipo As WELVAVEX.AccesoTablas.tipoFactura, ByVal pPedidoweb_Id As Integer, ByVal pPedidoSuc_Id As Integer, ByVal pCantidad_Lineas As Integer, ByVal pProv_Id As Integer, ByVal pAgencia_Id As Integer, ByVal pUsuario_Id As Integer) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Data = pDatos
                miTCol.Col.Tipo = pTipo

                If Not miTCol.Insertar_para_PedidoWeb(pPedidoweb_Id, pPedidoSuc_Id, pCantidad_Lineas, pProv_Id, pAgencia_Id, pUsuario_Id) Then
                    mRtn = miTCol.MSG_Error
                Else
                    mRtn = "ID:" & miTCol.Col.Prefactura_Id
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Sends the prefactura in pDatos by email, with pParam passed to Enviar_Prefactura; an empty
    ''' string means the send reported success.
    ''' </summary>
    Public Function PrefacProforma_Enviar_Email(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pParam As ParamFilter) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Data = pDatos

                If Not miTCol.Enviar_Prefactura(pParam) Then
                    mRtn = miTCol.MSG_Error
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

    ''' <summary>
    ''' Reports whether a prefactura is linked to a web order. Only company and branch go into Col,
    ''' and the prefactura id goes in as an argument.
    ''' </summary>
    Public Function PrefacProforma_Tiene_Pedido_Web_Asociado(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer) As String
        Dim mRtn As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim miTCol As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)

                miTCol.Col.Emp_Id = pEmp_Id
                miTCol.Col.Suc_Id = pSuc_Id

                ' An empty result means Tiene_Pedido_Web_Asociado returned True, while False
                ' yields whatever MSG_Error holds. The answer therefore rests on the string's
                ' content, and an empty MSG_Error on False would look the same as True.
                If Not miTCol.Tiene_Pedido_Web_Asociado(pPrefactura_Id) Then
                    mRtn = miTCol.MSG_Error
                End If

            Else
                mRtn = "Conexión inválida!"

            End If
        Catch ex As Exception
            mRtn = ex.Message

        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return mRtn

    End Function

#End Region 'Prefacturas

End Class
