' Exposes the inventory operations for the picking queue, the printer assignments of that queue,
' invoice calculations and special orders. Every method follows the same pattern: check the
' connection string with ValidarConexion, build a record-access object over the shared
' _Transaccion.Conexion, load keys, a record or a DataSet into it, and run one operation. Results
' go back through one of three channels: a String that is empty on success, a record that is
' Nothing on failure, or a DataSet that GenereDSError builds to carry error text. Exceptions are
' caught and turned into those same channels. The Finally block closes the shared connection, so
' each call is a self-contained unit, and closing it also ends any other work that is using that
' instance's connection.
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoTablas

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Cola Picking"

    ''' <summary>
    ''' Returns an empty string when the insert succeeds. Otherwise it returns the record object's
    ''' MSG_Error, the fixed invalid-connection text, or an exception message, so callers decide on
    ''' success by testing for an empty string.
    ''' </summary>
    Public Function INV_Cola_Picking_Insert(ByVal pConexion As String, ByVal pDatos As TRegCola_Picking) As String

        Dim vError As String = ""
        Try

            ' The record object is created only after ValidarConexion returns True. When the check
            ' fails, no database operation runs and only the fixed message comes back.
            If ValidarConexion(pConexion) Then

                Dim Obj As New TCola_Picking(_Transaccion.Conexion)

                ' Insert works on whatever the caller put in pDatos. This method neither validates
                ' nor defaults any field before handing it over.
                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            ' This line runs on every path, including a failed validation and a caught exception.
            ' The shared connection is therefore closed whenever any of these methods returns.
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function

    ''' <summary>
    ''' Has the same return contract as INV_Cola_Picking_Insert, but calls Modify on the supplied
    ''' record instead of Insert.
    ''' </summary>
    Public Function INV_Cola_Picking_Update(ByVal pConexion As String, ByVal pDatos As TRegCola_Picking) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCola_Picking(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function


    ''' <summary>
    ''' The seven arguments are the key that identifies one picking-queue row. Only these fields are
    ''' set before Remove, and every other field of Obj.Col keeps whatever the new object gave it.
    ''' </summary>
    Public Function INV_Cola_Picking_Delete(ByVal pConexion As String,
                                                  ByVal pEmp_id As Integer,
                                                  ByVal pCedi_id As Integer,
                                                  ByVal pSuc_id As Integer,
                                                  ByVal pCaja_id As Integer,
                                                  ByVal pCola_TipoDoc As Integer,
                                                 ByVal pCola_Origen As Integer,
                                              ByVal pPedido_id As Long) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCola_Picking(_Transaccion.Conexion)

                ' The key values are written into the record the object already holds, not into a
                ' new record. Remove therefore sees them through Obj.Col.
                With Obj.Col

                    .Emp_id = pEmp_id
                    .Cedi_id = pCedi_id
                    .Suc_id = pSuc_id
                    .Caja_id = pCaja_id
                    .TipoDoc = pCola_TipoDoc
                    .Origen = pCola_Origen
                    .Pedido_id = pPedido_id
                End With

                If Not Obj.Remove() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function


    ''' <summary>
    ''' Returns the stored queue record, or Nothing. Nothing covers four cases the caller cannot
    ''' tell apart: a failed connection check, ListKey returning False, a row that does not match,
    ''' and an exception, because no error text is kept.
    ''' </summary>
    Public Function INV_Cola_Picking_ListKey(ByVal pConexion As String,
                                                  ByVal pEmp_id As Integer,
                                                  ByVal pCedi_id As Integer,
                                                  ByVal pSuc_id As Integer,
                                                  ByVal pCaja_id As Integer,
                                                  ByVal pCola_TipoDoc As Integer,
                                                 ByVal pCola_Origen As Integer,
                                                 ByVal pPedido_id As Long) As TRegCola_Picking

        Dim vTabla As TRegCola_Picking = Nothing
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCola_Picking(_Transaccion.Conexion)

                With Obj.Col

                    .Emp_id = pEmp_id
                    .Cedi_id = pCedi_id
                    .Suc_id = pSuc_id
                    .Caja_id = pCaja_id
                    .TipoDoc = pCola_TipoDoc
                    .Origen = pCola_Origen
                    .Pedido_id = pPedido_id

                End With

                ' On success the method returns the same Obj.Col whose key fields were set above,
                ' in whatever state ListKey leaves it.
                If Obj.ListKey() Then
                    vTabla = Obj.Col
                End If

            End If
        Catch ex As System.Exception
            ' The exception message is dropped here, unlike in the String- and DataSet-returning
            ' methods.
            vTabla = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vTabla

    End Function

    ''' <summary>
    ''' Always returns a DataSet, even on failure. Errors arrive as a DataSet from GenereDSError, so
    ''' callers must inspect its contents rather than test it for Nothing.
    ''' </summary>
    Public Function INV_Cola_Picking_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet

        Dim vData As System.Data.DataSet
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TCola_Picking(_Transaccion.Conexion)
                ' List filters on the record's keys: they come from the filter.
                With Obj.Col
                    .Emp_id = pParam.Empresa
                    .Cedi_id = pParam.CEDI
                    .Suc_id = pParam.Sucursal
                    .Caja_id = pParam.Caja
                    .TipoDoc = pParam.TipoDoc
                    ' The Origen key is taken from the filter's TipoElemento property, not from a
                    ' property of the same name. A caller filtering by origin must therefore set
                    ' TipoElemento.
                    .Origen = pParam.TipoElemento
                    .Pedido_id = pParam.Pedido
                End With

                ' List receives both the filter and the key values already loaded into Obj.Col.
                ' The rows left in Obj.Data depend on how List combines the two.
                If Obj.List(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData
    End Function

#End Region

#Region "Cola Picking Impresor"

    ''' <summary>
    ''' Has the same contract as the queue Insert: an empty string on success, error text otherwise.
    ''' Here it applies to a TRegCola_Picking_Impresor record.
    ''' </summary>
    Public Function INV_Cola_Picking_Impresor_Insert(ByVal pConexion As String, ByVal pDatos As TRegCola_Picking_Impresor) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCola_Picking_Impresor(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function

    ''' <summary>
    ''' Calls Modify with the caller's record. An empty string still means success.
    ''' </summary>
    Public Function INV_Cola_Picking_Impresor_Update(ByVal pConexion As String, ByVal pDatos As TRegCola_Picking_Impresor) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCola_Picking_Impresor(_Transaccion.Conexion)
                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function


    ''' <summary>
    ''' The key here is the seven queue key values plus Impresor_id. A call therefore removes the
    ''' entry for the one printer given by pImpresor_id under that queue row.
    ''' </summary>
    Public Function INV_Cola_Picking_Impresor_Delete(ByVal pConexion As String,
                                                    ByVal pEmp_id As Integer,
                                                    ByVal pCedi_id As Integer,
                                                    ByVal pSuc_id As Integer,
                                                    ByVal pCaja_id As Integer,
                                                    ByVal pCola_TipoDoc As Integer,
                                                    ByVal pCola_Origen As Integer,
                                                    ByVal pPedido_id As Long,
                                                    ByVal pImpresor_id As Integer) As String

        Dim vError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TCola_Picking_Impresor(_Transaccion.Conexion)
                ' The queue key is copied field by field, just as in the queue Delete, with
                ' Impresor_id added as the eighth value.
                With Obj.Col
                    .Emp_id = pEmp_id
                    .Cedi_id = pCedi_id
                    .Suc_id = pSuc_id
                    .Caja_id = pCaja_id
                    .TipoDoc = pCola_TipoDoc
                    .Origen = pCola_Origen
                    .Pedido_id = pPedido_id
                    .Impresor_id = pImpresor_id
                End With

                If Not Obj.Remove() Then
                    vError = Obj.MSG_Error
                End If
            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function


    ''' <summary>
    ''' Returns the printer-assignment record, or Nothing. As with the queue ListKey, Nothing does
    ''' not say whether the row was missing, the connection check failed or an exception occurred.
    ''' </summary>
    Public Function INV_Cola_Picking_Impresor_ListKey(ByVal pConexion As String,
                                                    ByVal pEmp_id As Integer,
                                                    ByVal pCedi_id As Integer,
                                                    ByVal pSuc_id As Integer,
                                                    ByVal pCaja_id As Integer,
                                                    ByVal pCola_TipoDoc As Integer,
                                                    ByVal pCola_Origen As Integer,
                                                    ByVal pPedido_id As Long,
                                                    ByVal pImpresor_id As Integer) As TRegCola_Picking_Impresor

        Dim vTabla As TRegCola_Picking_Impresor = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TCola_Picking_Impresor(_Transaccion.Conexion)

                With Obj.Col

                    .Emp_id = pEmp_id
                    .Cedi_id = pCedi_id
                    .Suc_id = pSuc_id
                    .Caja_id = pCaja_id
                    .TipoDoc = pCola_TipoDoc
                    .Origen = pCola_Origen
                    .Pedido_id = pPedido_id
                    .Impresor_id = pImpresor_id

                End With

                If Obj.ListKey() Then
                    vTabla = Obj.Col
                End If

            End If
        Catch ex As System.Exception
            vTabla = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vTabla
    End Function

    ''' <summary>
    ''' Builds the same key filter as INV_Cola_Picking_List and adds the printer id. Failures come
    ''' back inside a GenereDSError DataSet.
    ''' </summary>
    Public Function INV_Cola_Picking_Impresor_List(ByVal pConexion As String,
                                                   ByVal pParam As ParamFilter) As System.Data.DataSet

        Dim vData As System.Data.DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TCola_Picking_Impresor(_Transaccion.Conexion)
                With Obj.Col
                    .Emp_id = pParam.Empresa
                    .Cedi_id = pParam.CEDI
                    .Suc_id = pParam.Sucursal
                    .Caja_id = pParam.Caja
                    .TipoDoc = pParam.TipoDoc
                    .Origen = pParam.TipoElemento
                    .Pedido_id = pParam.Pedido
                    ' The filter's Id goes through CInt, because Impresor_id is Integer. If Id
                    ' cannot be converted or does not fit in an Integer, CInt throws, and the
                    ' Catch below returns that message as an error DataSet.
                    .Impresor_id = CInt(pParam.Id)
                End With
                If Obj.List(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData

    End Function


    ''' <summary>
    ''' Never returns Nothing: a new TRegListaPickingOf is created up front and filled on every
    ''' path. On success Lista and Tipo are set. On failure only msgError is set, so callers should
    ''' check msgError before reading Lista.
    ''' </summary>
    Public Function Impresor_Automatico_Picking_List(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCedi_id As Integer, ByVal pSuc_id As Integer, ByVal pCola_Origen As Integer, ByVal pImpresor_id As Integer) As TRegListaPickingOf

        Dim vLista As New TRegListaPickingOf
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New TCola_Picking_Impresor(_Transaccion.Conexion)

                ' The five identifiers go to Impresor_Automatico_Picking_List as arguments rather
                ' than through Obj.Col. The result is then read from the object's
                ' SubPedidosXImprimir.
                If Obj.Impresor_Automatico_Picking_List(pEmp_id, pCedi_id, pSuc_id, pCola_Origen, pImpresor_id) Then
                    vLista.Lista = Obj.SubPedidosXImprimir
                    ' Tipo is assigned only on the success path, as the literal name of the record
                    ' type. It stays unset whenever msgError is filled.
                    vLista.Tipo = "TRegCola_Picking_Impresor"
                Else
                    vLista.msgError = Obj.MSG_Error
                End If
            Else
                ' The text here differs from the "Conexion invalid!" string used by the other
                ' methods. A caller that matches on the message has to account for both spellings.
                vLista.msgError = "Conexión inválida!"
            End If

        Catch ex As System.Exception
            vLista.msgError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vLista
    End Function

#End Region

#Region "Calculo_Factura_id"

    ''' <summary>
    ''' Has the same empty-string-on-success contract, for a TRegCalculoFactura record passed whole
    ''' to Insert.
    ''' </summary>
    Public Function Calculo_Factura_Insert(ByVal pConexion As String, ByVal pDatos As TRegCalculoFactura) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCalculoFactura(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function

    ''' <summary>
    ''' Calls Modify on the caller's TRegCalculoFactura. Error text comes from MSG_Error or from the
    ''' exception.
    ''' </summary>
    Public Function Calculo_Factura_Update(ByVal pConexion As String, ByVal pDatos As TRegCalculoFactura) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCalculoFactura(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function


    ''' <summary>
    ''' The key has four parts: company, branch, the Long calculation id and a String invoice id.
    ''' Unlike the picking keys, there is no CEDI or register.
    ''' </summary>
    Public Function Calculo_Factura_Delete(ByVal pConexion As String,
                                                  ByVal pEmp_id As Integer,
                                                  ByVal pSuc_id As Integer,
                                                ByVal pCalculo_id As Long,
                                                ByVal pFactura_id As String) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCalculoFactura(_Transaccion.Conexion)

                ' Only the four key fields are set before Remove. Any other field of the record
                ' keeps its initial state.
                With Obj.Col

                    .Emp_id = pEmp_id
                    .Suc_id = pSuc_id
                    .Calculo_id = pCalculo_id
                    .Factura_id = pFactura_id

                End With

                If Not Obj.Remove() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function


    ''' <summary>
    ''' Returns the invoice-calculation record when ListKey succeeds. It returns Nothing on a failed
    ''' check, a miss or an exception, without any error text.
    ''' </summary>
    Public Function Calculo_Factura_ListKey(ByVal pConexion As String,
                                                  ByVal pEmp_id As Integer,
                                                  ByVal pSuc_id As Integer,
                                                ByVal pCalculo_id As Long,
                                                ByVal pFactura_id As String) As TRegCalculoFactura

        Dim vTabla As TRegCalculoFactura = Nothing
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TCalculoFactura(_Transaccion.Conexion)

                With Obj.Col

                    .Emp_id = pEmp_id
                    .Suc_id = pSuc_id
                    .Calculo_id = pCalculo_id
                    .Factura_id = pFactura_id

                End With

                If Obj.ListKey() Then
                    vTabla = Obj.Col
                End If

            End If
        Catch ex As System.Exception
            vTabla = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vTabla

    End Function

    ''' <summary>
    ''' Unlike the picking lists, this copies no key values into Obj.Col. The result depends only on
    ''' what TCalculoFactura.List does with pParam.
    ''' </summary>
    Public Function Calculo_Factura_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet

        Dim vData As System.Data.DataSet
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TCalculoFactura(_Transaccion.Conexion)

                If Obj.List(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData
    End Function

    ''' <summary>
    ''' Has the same shape as Calculo_Factura_List, but reads through TCalculoFactura_Locales.
    ''' Errors are again wrapped by GenereDSError.
    ''' </summary>
    Public Function Calculo_Factura_Locales_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet

        Dim vData As System.Data.DataSet
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TCalculoFactura_Locales(_Transaccion.Conexion)

                If Obj.List(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData
    End Function

    ''' <summary>
    ''' guardaFacturas takes no arguments. The header keys and the DataSet set below are therefore
    ''' the only input this method gives it, and both must be assigned before the call. pCalc_id is
    ''' an Integer widened into Calculo_id, so 15 becomes 15 as a Long.
    ''' </summary>
    Public Function Calculo_guardarFacturas(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCalc_id As Integer, ByVal pDatos As System.Data.DataSet) As String

        Dim vError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TCalculoFactura(_Transaccion.Conexion)
                With Obj.Col

                    .Emp_id = pEmp_id
                    .Suc_id = pSuc_id
                    .Calculo_id = pCalc_id
                End With
                ' The caller's whole DataSet is handed over as Obj.Data. No rows are checked or
                ' filtered here.
                Obj.Data = pDatos

                If Not Obj.guardaFacturas() Then
                    vError = Obj.MSG_Error
                End If
            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function

    ''' <summary>
    ''' Mirrors Calculo_guardarFacturas for the Locales variant. The third key is Boleta_id instead
    ''' of Calculo_id, and the work is done by GuardaFacturas on the DataSet assigned below.
    ''' </summary>
    Public Function Calculo_GuardarFacturas_Locales(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBoleta_id As Integer, ByVal pDatos As System.Data.DataSet) As String

        Dim vError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TCalculoFactura_Locales(_Transaccion.Conexion)
                With Obj.Col

                    .Emp_id = pEmp_id
                    .Suc_id = pSuc_id
                    .Boleta_id = pBoleta_id
                End With
                Obj.Data = pDatos

                If Not Obj.GuardaFacturas() Then
                    vError = Obj.MSG_Error
                End If
            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function

    ''' <summary>
    ''' Uses TCalculoFactura_Locales for an external-expense calculation driven by pParam. The
    ''' computed rows are read back from Obj.Data, and failures become a GenereDSError DataSet.
    ''' </summary>
    Public Function CalculoGasto_Externo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim vData As System.Data.DataSet
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TCalculoFactura_Locales(_Transaccion.Conexion)

                If Obj.CalculoGasto_Externo(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData
    End Function

#End Region

#Region "Pedidos Especiales"

    ''' <summary>
    ''' No key fields are set. Anular works only from the DataSet assigned to Obj.Data, so that
    ''' DataSet must identify the special order itself.
    ''' </summary>
    Public Function Pedido_Esp_Anular(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String

        Dim vError As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New WELVAVEX.Inventario.TPedidoEspecial(_Transaccion.Conexion)

                Obj.Data = pDatos

                If Not Obj.Anular() Then
                    vError = Obj.MSG_Error
                End If
            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function

    ''' <summary>
    ''' Like Pedido_Esp_Anular, this passes only the caller's DataSet. Aplicar reports failure
    ''' through MSG_Error.
    ''' </summary>
    Public Function Pedido_Esp_Aplicar(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String

        Dim vError As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New WELVAVEX.Inventario.TPedidoEspecial(_Transaccion.Conexion)

                Obj.Data = pDatos

                If Not Obj.Aplicar() Then
                    vError = Obj.MSG_Error
                End If
            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function
    'Insert Pedidos_Esp
    Public Function Pedidos_Esp_Insert(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String

        Dim vError As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New TPedidoEspecial(_Transaccion.Conexion)

                Obj.Data = pDatos

                If Not Obj.Insert() Then
                    vError = Obj.MSG_Error
                Else
                    ' Here success does not return an empty string. It returns "ID:" followed by
                    ' the Pedido_Id found in Obj.Col after Insert, so a new order 1234 gives
                    ' "ID:1234". Callers must check for the "ID:" prefix rather than for an empty
                    ' string.
                    vError = "ID:" & Obj.Col.Pedido_Id
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function


    ''' <summary>
    ''' Update takes the whole DataSet, as Insert does. Unlike Insert, it returns an empty string on
    ''' success.
    ''' </summary>
    Public Function Pedidos_Esp_Update(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet) As String

        Dim vError As String = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TPedidoEspecial(_Transaccion.Conexion)
                Obj.Data = pDatos
                If Not Obj.Modify() Then
                    vError = Obj.MSG_Error
                End If
            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function

    ''' <summary>
    ''' A special order is identified by company, branch and order id alone. These three values are
    ''' written into Obj.Col before Remove.
    ''' </summary>
    Public Function Pedidos_Esp_Delete(ByVal pConexion As String,
                                       ByVal pEmp_Id As Integer,
                                       ByVal pSuc_Id As Integer,
                                       ByVal pPedido_Id As Long) As String

        Dim vError As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New TPedidoEspecial(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Pedido_Id = pPedido_Id

                If Not Obj.Remove() Then
                    vError = Obj.MSG_Error
                End If

            Else
                vError = "Conexion invalid!"
            End If

        Catch ex As System.Exception
            vError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vError

    End Function
    ''' <summary>
    ''' Returns a DataSet with the order data, or an error DataSet when ListKey fails or an
    ''' exception occurs. When ValidarConexion fails there is no Else branch, so the method returns
    ''' Nothing, and callers must handle both Nothing and error DataSets.
    ''' </summary>
    Public Function Pedidos_Esp_ListKey(ByVal pConexion As String, _
                                        ByVal pEmp_Id As Integer, _
                                        ByVal pSuc_Id As Integer, _
                                        ByVal pPedido_Id As Long) As DataSet

        Dim vData As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPedidoEspecial(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Pedido_Id = pPedido_Id
                If Obj.ListKey() Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData
    End Function


    ''' <summary>
    ''' Copies the filter's Empresa, Sucursal and Pedido into Obj.Col before List. These are the
    ''' same three fields that form the special-order key.
    ''' </summary>
    Public Function Pedidos_Esp_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet

        Dim vData As System.Data.DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPedidoEspecial(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pParam.Empresa
                Obj.Col.Suc_Id = pParam.Sucursal
                Obj.Col.Pedido_Id = pParam.Pedido

                If Obj.List(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData
    End Function

    ''' <summary>
    ''' Lists special orders by supplier from pParam alone. No key fields are set on the record.
    ''' </summary>
    Public Function Pedidos_Esp_ListXProveedor(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet

        Dim vData As System.Data.DataSet
        Try

            If ValidarConexion(pConexion) Then
                Dim Obj As New TPedidoEspecial(_Transaccion.Conexion)

                If Obj.ListXProveedor(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData
    End Function

    ''' <summary>
    ''' Queries special orders by date through ConsultarPedidosEsp_X_Fechas with the filter as
    ''' given. The Nothing initialiser is always replaced, because every branch assigns either
    ''' Obj.Data or an error DataSet.
    ''' </summary>
    Public Function PedidoEsp_Consultar_X_Fechas(ByVal pConexion As String, ByVal pParam As ParamFilter) As System.Data.DataSet

        Dim vData As System.Data.DataSet = Nothing
        Try

            If ValidarConexion(pConexion) Then

                Dim Obj As New TPedidoEspecial(_Transaccion.Conexion)

                If Obj.ConsultarPedidosEsp_X_Fechas(pParam) Then
                    vData = Obj.Data
                Else
                    vData = GenereDSError(Obj.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexion invalid!")
            End If

        Catch ex As System.Exception
            vData = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vData

    End Function

#End Region

End Class
