' Runs service-level operations on local orders and external orders, plus two order checks and one
' detail-line scan. Each one wraps a single call on a data-access object. Every public method
' follows the same path: ValidarConexion checks the connection string, and only if it returns True
' is a TOrdenLocal, TOrdenExterior, TPedido or TOrdenDetalle built on the shared
' _Transaccion.Conexion. Keys are then loaded into the object's Col record, or a DataSet into its
' Data, and one operation runs. Results come back as the object's Data, an error DataSet from
' GenereDSError, an error string that is empty on success, a Boolean, or a table of failed input
' rows for the bulk methods. Each method's Finally block closes _Transaccion.Conexion, so no
' data-access object outlives its call.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas

Imports WELVAVEX.Inventario

Imports WELVAVEX.Precio

Imports WELVAVEX.AccesoTablas.clsConstantes

Imports System.Data.Common

Imports WELVAVEX.ControlBussness.Reglas_Negocio
Imports WELVAVEX.ControlBussness.clsReportes

Partial Public Class TInventario
    Inherits TControlBusiness


#Region "Orden_Local Estandar"


    ''' <summary>
    ''' Lists local orders of one company and branch for one supplier and state. On success the
    ''' caller gets Inventario.Data. Otherwise it gets an error DataSet built from MSG_Error, the
    ''' invalid-connection text or the exception message, so every path assigns lDataSet.
    ''' </summary>
    Public Function Orden_Local_ListaXProveedorEstado(ByVal pConexion As String,
                                                      ByVal pEmp_Id As Integer,
                                                      ByVal pSuc_Id As Integer,
                                                      ByVal pProveedor As Integer,
                                                      ByVal pEstado As String) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                ' Company and branch reach the query only through Col, since ListaXProveedorEstado
                ' is passed the supplier and the state alone.
                Inventario.Col.Emp_Id = pEmp_Id
                Inventario.Col.Suc_Id = pSuc_Id

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.ListaXProveedorEstado(pProveedor, pEstado) = True) Then

                    lDataSet = Inventario.Data

                Else

                    ' MSG_Error is read only when the call reports False; on True, any text left
                    ' there is ignored.
                    lDataSet = GenereDSError(Inventario.MSG_Error)

                End If

            Else

                lDataSet = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception

            ' Exceptions never reach the caller; the message is turned into an error DataSet
            ' instead.
            lDataSet = GenereDSError(ex.Message)

        Finally

            ' Runs on every path, including an invalid connection and a thrown exception, so
            ' _Transaccion.Conexion is closed before the result is returned.
            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Asks TPedido.ValidarPedidos_CEDI to check what pParam describes and passes its Boolean
    ''' through. False covers three cases the caller cannot tell apart: an invalid connection, an
    ''' exception swallowed here, and a negative answer from the check itself.
    ''' </summary>
    Public Function ValidarPedidos_CEDI(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        ' Starts False, so the invalid-connection branch, which assigns nothing, returns False.
        Dim lDataSet As Boolean = False

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Realiza el proceso de recuperación.
                '
                Dim lOrden As New TPedido(_Transaccion.Conexion)

                lDataSet = lOrden.ValidarPedidos_CEDI(pParam)

            End If

        Catch ex As Exception

            ' The exception detail is dropped; the caller sees only False.
            lDataSet = False

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Same shape as ValidarPedidos_CEDI but delegates to TPedido.ValidaCadenaPedido. No error text
    ''' is kept, so a False result carries no reason.
    ''' </summary>
    Public Function ValidaCadenaPedido(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Dim lDataSet As Boolean = False

        Try
            If (ValidarConexion(pConexion) = True) Then

                Dim lOrden As New TPedido(_Transaccion.Conexion)

                lDataSet = lOrden.ValidaCadenaPedido(pParam)

            End If

        Catch ex As Exception

            lDataSet = False

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Lists suppliers that have local orders in state pEstado for one company and branch. The
    ''' state is passed as an argument, while company and branch go through Col. Failures come back
    ''' as error DataSets, as in Orden_Local_ListaXProveedorEstado.
    ''' </summary>
    Public Function Orden_Local_ListaProveedores(ByVal pConexion As String,
                                                 ByVal pEmp_Id As Integer,
                                                ByVal pSuc_Id As Integer,
                                                ByVal pEstado As String) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                Inventario.Col.Emp_Id = pEmp_Id
                Inventario.Col.Suc_Id = pSuc_Id

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.ListaProveedores(pEstado) = True) Then

                    lDataSet = Inventario.Data

                Else

                    lDataSet = GenereDSError(Inventario.MSG_Error)

                End If

            Else

                lDataSet = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Applies one local order whose content arrives as a whole DataSet assigned to Data, not as
    ''' keys in Col. It calls Aplicar(False), whereas the bulk path calls Aplicar(True) with keys
    ''' only. Returns an empty string on success and otherwise MSG_Error, the invalid-connection
    ''' text or the exception message, so callers test for an empty result.
    ''' </summary>
    Public Function Orden_Local_Aplicar(ByVal pConexion As String,
                      ByVal pDatos As DataSet) As String

        Dim lMSG_ERR As String = ""

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Data = pDatos

                '
                ' Realiza el proceso de actualización.
                '

                If (Inventario.Aplicar(False) = False) Then

                    ' The message is filled only when Aplicar returns False; a True result leaves
                    ' the empty string in place.
                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Applies many local orders in one call and returns the ones that failed. Each row of
    ''' pDatos.Tables(0) must supply Emp_Id, Suc_Id, Bodega_Id and Id. Those values are copied into
    ''' the single reused Inventario.Col, and then Aplicar(True) runs for that order. For example,
    ''' with rows for orders 10, 11 and 12 where only 11 fails, the returned table holds just the
    ''' row for 11. An empty table means no Aplicar call returned False.
    ''' </summary>
    Public Function Orden_Local_AplicarMasivamente(
                       ByVal pConexion As String,
                      ByVal pDatos As DataSet,
                      ByVal pUsuario_id As Integer) As DataSet


        ' Created before the Try body so that a DataSet exists whichever path runs.
        Dim lDataSet As DataSet = New DataSet

        Try

            '
            ' Realiza validación del conexión.
            '
            lDataSet.Tables.Add(pDatos.Tables(0).Clone)

            ' The failure table was cloned from the input's first table just before this check, so
            ' it has the same columns and no rows. If ValidarConexion returns False, the loop
            ' never runs and the caller receives that empty table. A pDatos that is Nothing or has
            ' no tables throws at the clone and yields the error DataSet instead.
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                For Each lRow As DataRow In pDatos.Tables(0).Rows

                    ' The same Inventario object serves every row, so each key is overwritten
                    ' before the next Aplicar. A row missing one of these columns throws and ends
                    ' the whole batch.
                    Inventario.Col.Emp_Id = lRow!Emp_Id
                    Inventario.Col.Suc_Id = lRow!Suc_Id
                    Inventario.Col.Bodega_Id = lRow!Bodega_Id
                    Inventario.Col.Orden_Id = lRow!Id
                    Inventario.Col.Usuario_Aplica = pUsuario_id
                    ' Usuario_Aplica carries the caller's user on every row, while the creator
                    ' field is written as 0 each time.
                    Inventario.Col.Usuario_Crea = 0

                    If (Inventario.Aplicar(True) = False) Then

                        ' ImportRow copies the failed row's values into the result table, whose
                        ' schema matches because it was cloned from the same source table.
                        lDataSet.Tables(0).ImportRow(lRow)

                    End If

                Next

            End If

        Catch ex As Exception

            ' An exception partway through replaces the whole result, so rows already recorded as
            ' failed are lost. The caller also cannot tell which earlier orders were applied.
            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Cancels many local orders and mirrors Orden_Local_AplicarMasivamente. The same four key
    ''' columns are read per row, Usuario_Anula takes the caller's user, and rows whose Anular
    ''' returns False come back in a table with the input's schema.
    ''' </summary>
    Public Function Orden_Local_AnularMasivamente(
                       ByVal pConexion As String,
                      ByVal pDatos As DataSet,
                      ByVal pUsuario_id As Integer) As DataSet


        Dim lDataSet As DataSet = New DataSet

        Try

            '
            ' Realiza validación del conexión.
            '
            lDataSet.Tables.Add(pDatos.Tables(0).Clone)

            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                For Each lRow As DataRow In pDatos.Tables(0).Rows

                    ' Keys are overwritten on the one reused object before each Anular, so each
                    ' call acts only on the current row's order.
                    Inventario.Col.Emp_Id = lRow!Emp_Id
                    Inventario.Col.Suc_Id = lRow!Suc_Id
                    Inventario.Col.Bodega_Id = lRow!Bodega_Id
                    Inventario.Col.Orden_Id = lRow!Id
                    Inventario.Col.Usuario_Anula = pUsuario_id


                    ' A False from Anular only records the row; no MSG_Error is kept, so the
                    ' reason for each failure is not returned.
                    If (Inventario.Anular = False) Then

                        lDataSet.Tables(0).ImportRow(lRow)

                    End If

                Next

            End If

        Catch ex As Exception

            ' As in the apply path, an exception drops every failed row gathered so far and
            ' returns only the error DataSet.
            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Cancels one local order identified by company, branch, warehouse and order id, recording
    ''' pUsuario_id as the canceller. Returns an empty string on success, otherwise MSG_Error, the
    ''' invalid-connection text or the exception message.
    ''' </summary>
    Public Function Orden_Local_Anular(ByVal pConexion As String,
                        ByVal pEmp_id As Integer,
                         ByVal pSuc_id As Integer,
                         ByVal pOrden_id As Long,
                         ByVal pBodega_id As Integer,
                         ByVal pUsuario_id As Long) As String

        Dim lMSG_ERR As String = ""

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Col.Emp_Id = pEmp_id
                Inventario.Col.Suc_Id = pSuc_id
                Inventario.Col.Bodega_Id = pBodega_id
                Inventario.Col.Orden_Id = pOrden_id
                Inventario.Col.Usuario_Anula = pUsuario_id

                '
                ' Realiza el proceso de actualización.
                '
                If (Inventario.Anular = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Runs a scan on one order detail line. The caller's TRegOrdenDetalle becomes the Col of a
    ''' TOrdenDetalle, Scanea(False) runs, and whatever Col holds afterwards is returned. No result
    ''' from Scanea is read here, so any outcome must be read from the returned record. Nothing is
    ''' returned when the connection is invalid or an exception is thrown.
    ''' </summary>
    Public Function Orden_Local_Scanea(
      ByVal pConexion As String,
      ByVal pRegDetalle As TRegOrdenDetalle) As TRegOrdenDetalle

        Dim lDataSet As TRegOrdenDetalle = Nothing

        Try
            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim lOrden As New TOrdenDetalle(_Transaccion.Conexion)

                lOrden.Col = pRegDetalle

                '
                ' Realiza el proceso de recuperación.
                '
                lOrden.Scanea(False)

                lDataSet = lOrden.Col

            End If

        Catch ex As Exception

            lDataSet = Nothing

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Returns suggested articles for the filter in pParam from TOrdenLocal.SugerirArticulos.
    ''' Unlike Orden_Local_ListaProveedores, there is no Else for an invalid connection, so that
    ''' case returns Nothing rather than an error DataSet. A False result or an exception gives an
    ''' error DataSet.
    ''' </summary>
    Public Function Orden_Local_SugerirArticulos(ByVal pConexion As String,
                      ByVal pParam As ParamFilter) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try
            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.SugerirArticulos(pParam) = True) Then

                    lDataSet = Inventario.Data

                Else

                    lDataSet = GenereDSError(Inventario.MSG_Error)

                End If

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Sends a local order: the DataSet goes into Data, and EnviarOrden runs with pParam and
    ''' Nothing as its second argument. Returns an empty string on success, otherwise the error
    ''' text.
    ''' </summary>
    Public Function Orden_Local_EnviarOrden(ByVal pConexion As String,
                     ByVal pParam As ParamFilter,
                     ByVal pDatos As DataSet) As String

        Dim lMSG_ERR As String = ""

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Data = pDatos

                '
                ' Realiza el proceso de actualización.
                '

                If (Inventario.EnviarOrden(pParam, Nothing) = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Generates a local order from a web pre-invoice for one company and branch. The return is
    ''' whatever MSG_Error holds after Generar_Orden_Pedido_Web, "Conexión inválida!" or the exception text.
    ''' </summary>
    Public Function Genera_Orden_Local_Pedido_Web(ByVal pConexion As String,
                        ByVal pEmp_id As Integer,
                         ByVal pSuc_id As Integer,
                         ByVal pPreFactura_id As Long,
                         ByVal pCliente_Id As Integer,
                         ByVal pRegInstruccionEnvio As TRegInstruccionDespacho,
                         ByVal pUsuario_id As Integer) As String

        Dim lMSG_ERR As String = ""

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenLocal(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Col.Emp_Id = pEmp_id
                ' Only company and branch go into Col; the pre-invoice, client, dispatch
                ' instruction and user are passed straight to the generation call.
                Inventario.Col.Suc_Id = pSuc_id

                '
                ' Realiza el proceso de actualización.
                '
                Inventario.Generar_Orden_Pedido_Web(pPreFactura_id, pCliente_Id, pRegInstruccionEnvio, pUsuario_id)

                ' Any value Generar_Orden_Pedido_Web returns is not read, so the outcome travels
                ' only through MSG_Error.
                lMSG_ERR = Inventario.MSG_Error

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Returns the pending quantities of one local order, keyed by company, branch, warehouse and
    ''' order id, as TOrdenLocal.Data. Every failure returns Nothing: an invalid connection, a False
    ''' from Devuelve_Cantidad_Pendiente, or an exception. Callers must therefore check for Nothing
    ''' rather than for an error DataSet.
    ''' </summary>
    Public Function Orden_Local_CantidadPendiente(
        ByVal pConexion As String,
        ByVal pEmp_Id As Integer,
        ByVal pSuc_Id As Integer,
        ByVal pBodega_Id As Integer,
        ByVal pOrden_Id As Integer) As DataSet

        Dim rDataSet As DataSet = Nothing

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim transaccion As New TOrdenLocal(_Transaccion.Conexion)

                transaccion.Col.Emp_Id = pEmp_Id
                transaccion.Col.Suc_Id = pSuc_Id
                transaccion.Col.Bodega_Id = pBodega_Id
                transaccion.Col.Orden_Id = pOrden_Id

                '
                ' Realiza el proceso de recuperación.
                '

                If (transaccion.Devuelve_Cantidad_Pendiente()) Then
                    rDataSet = transaccion.Data
                End If

            End If

        Catch ex As Exception

            rDataSet = Nothing

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return rDataSet

    End Function


#Region "Ordenes Externas"

    ''' <summary>
    ''' Inserts an external order from the DataSet placed in Data. Unlike the other string-returning
    ''' methods, success does not give an empty string; it returns the Orden_Id held in Col, so
    ''' callers must tell an id from an error message. For example, an insert that leaves 57 in
    ''' Col.Orden_Id returns "57", while a failed one returns MSG_Error.
    ''' </summary>
    Public Function Orden_Exterior_Insert(ByVal pConexion As String,
                         ByVal pDatos As DataSet) As String

        Dim lMSG_ERR As String = ""

        Try
            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Data = pDatos

                '
                ' Realiza el proceso de inserción.
                '
                If (Inventario.Insert() = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                Else

                    ' Col.Orden_Id is read after Insert and converted to text, so the result is
                    ' whatever value Insert leaves there.
                    lMSG_ERR = Inventario.Col.Orden_Id

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Saves changes to an external order from the DataSet in Data through Modify. Returns an empty
    ''' string on success, otherwise the error text.
    ''' </summary>
    Public Function Orden_Exterior_Update(ByVal pConexion As String,
                         ByVal pDatos As DataSet) As String

        Dim lMSG_ERR As String = ""

        Try
            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Data = pDatos

                '
                ' Realiza el proceso de actualización.
                '
                If (Inventario.Modify() = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function


    ''' <summary>
    ''' Deletes an external order keyed by company, branch and order id only. No warehouse is set,
    ''' unlike Orden_Exterior_Finalizar and Orden_Exterior_Anular.
    ''' </summary>
    Public Function Orden_Exterior_Delete(ByVal pConexion As String,
                            ByVal pEmp_Id As Integer,
                             ByVal pSuc_Id As Integer,
                             ByVal pOrden_Id As Integer) As String

        Dim lMSG_ERR As String = ""

        Try
            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                Inventario.Col.Emp_Id = pEmp_Id
                Inventario.Col.Suc_Id = pSuc_Id
                Inventario.Col.Orden_Id = pOrden_Id

                '
                ' Realiza el proceso de borrado.
                '
                If (Inventario.Remove() = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Reads one external order by company, branch and order id. A False from ListKey or an invalid
    ''' connection returns Nothing, while an exception returns an error DataSet, so callers need
    ''' both checks.
    ''' </summary>
    Public Function Orden_Exterior_ListKey(ByVal pConexion As String,
                         ByVal pEmp_Id As Integer,
                         ByVal pSuc_Id As Integer,
                         ByVal pOrden_Id As Integer) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try
            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Col.Emp_Id = pEmp_Id
                Inventario.Col.Suc_Id = pSuc_Id
                Inventario.Col.Orden_Id = pOrden_Id

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.ListKey() = True) Then

                    lDataSet = Inventario.Data

                End If

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Lists external orders that match pParam. Returns Data on success and an error DataSet on
    ''' each of the three failure paths.
    ''' </summary>
    Public Function Orden_Exterior_List(ByVal pConexion As String,
                        ByVal pParam As ParamFilter) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.List(pParam) = True) Then

                    lDataSet = Inventario.Data

                Else

                    lDataSet = GenereDSError(Inventario.MSG_Error)

                End If

            Else

                lDataSet = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Lists external orders of one company, branch and state within a date range defined by
    ''' pFecha_Inicial and pFecha_Final.
    ''' </summary>
    Public Function Orden_Exterior_ListXFechas(ByVal pConexion As String,
                                           ByVal pEmp_Id As Integer,
                                           ByVal pSuc_Id As Integer,
                                           ByVal pEstado As String,
                                           ByVal pFecha_Inicial As Date,
                                           ByVal pFecha_Final As Date) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                Inventario.Col.Emp_Id = pEmp_Id
                Inventario.Col.Suc_Id = pSuc_Id
                ' The state reaches ListXFechas only through Col, since that call receives only
                ' the two dates.
                Inventario.Col.Estado = pEstado

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.ListXFechas(pFecha_Inicial, pFecha_Final) = True) Then

                    lDataSet = Inventario.Data

                Else

                    lDataSet = GenereDSError(Inventario.MSG_Error)

                End If

            Else

                lDataSet = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Lists suppliers with external orders in pEstado for one company and branch. The state is
    ''' written into Col.Estado and also passed as the argument, so both carry the same value.
    ''' </summary>
    Public Function Orden_Exterior_ListaProveedores(ByVal pConexion As String,
                                                    ByVal pEmp_Id As Integer,
                                                ByVal pSuc_Id As Integer,
                                                ByVal pEstado As String) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                Inventario.Col.Emp_Id = pEmp_Id
                Inventario.Col.Suc_Id = pSuc_Id
                Inventario.Col.Estado = pEstado

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.ListaProveedores(pEstado) = True) Then

                    lDataSet = Inventario.Data

                Else

                    lDataSet = GenereDSError(Inventario.MSG_Error)

                End If

            Else

                lDataSet = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' External-order counterpart of Orden_Local_ListaXProveedorEstado. Here the state is also
    ''' copied into Col.Estado, besides being passed with the supplier id.
    ''' </summary>
    Public Function Orden_Exterior_ListaXProveedorEstado(ByVal pConexion As String,
                                                         ByVal pEmp_Id As Integer,
                                                         ByVal pSuc_Id As Integer,
                                                         ByVal pProveedor_Id As Integer,
                                                         ByVal pEstado As String) As DataSet

        Dim lDataSet As DataSet = Nothing

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                Inventario.Col.Emp_Id = pEmp_Id
                Inventario.Col.Suc_Id = pSuc_Id
                Inventario.Col.Estado = pEstado

                '
                ' Realiza el proceso de recuperación.
                '
                If (Inventario.ListaXProveedorEstado(pProveedor_Id, pEstado) = True) Then

                    lDataSet = Inventario.Data

                Else

                    lDataSet = GenereDSError(Inventario.MSG_Error)

                End If

            Else

                lDataSet = GenereDSError("Conexión inválida!")

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Applies one external order sent as a DataSet in Data, using Aplicar(False). Returns an empty
    ''' string on success, otherwise MSG_Error, the invalid-connection text or the exception
    ''' message.
    ''' </summary>
    Public Function Orden_Exterior_Aplicar(ByVal pConexion As String,
                          ByVal pDatos As DataSet, ByVal pUsuario_Id As Integer) As String

        Dim lMSG_ERR As String = ""

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                Inventario.Data = pDatos

                ' The applying user and the zero creator are written into Col after Data is
                ' assigned and before Aplicar runs.
                Inventario.Col.Usuario_Aplica = pUsuario_Id
                Inventario.Col.Usuario_Crea = 0

                '
                ' Realiza el proceso de actualización.
                '
                If (Inventario.Aplicar(False) = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Bulk apply for external orders, with the same contract as Orden_Local_AplicarMasivamente.
    ''' Each row of the first table needs Emp_Id, Suc_Id, Bodega_Id and Id, Aplicar(True) runs per
    ''' row on one reused TOrdenExterior, and failed rows come back in a table with the input's
    ''' columns.
    ''' </summary>
    Public Function Orden_Exterior_AplicarMasivamente(ByVal pConexion As String,
                          ByVal pDatos As DataSet,
                      ByVal pUsuario_id As Integer) As DataSet


        Dim lDataSet As DataSet = New DataSet

        Try

            '
            ' Realiza validación del conexión.
            '
            lDataSet.Tables.Add(pDatos.Tables(0).Clone)

            ' As in the local bulk methods, an invalid connection skips the loop, so the caller
            ' receives the cloned table with no rows.
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                For Each lRow As DataRow In pDatos.Tables(0).Rows

                    Inventario.Col.Emp_Id = lRow!Emp_Id
                    Inventario.Col.Suc_Id = lRow!Suc_Id
                    Inventario.Col.Bodega_Id = lRow!Bodega_Id
                    Inventario.Col.Orden_Id = lRow!Id
                    Inventario.Col.Usuario_Aplica = pUsuario_id
                    Inventario.Col.Usuario_Crea = 0

                    If (Inventario.Aplicar(True) = False) Then

                        lDataSet.Tables(0).ImportRow(lRow)

                    End If

                Next

            End If

        Catch ex As Exception

            ' An exception discards the failed rows collected so far and returns only the error
            ' DataSet.
            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Bulk cancel for external orders. For each row, the four keys and Usuario_Anula are set on
    ''' one reused TOrdenExterior and Anular runs. Rows it rejects are returned in a table cloned
    ''' from the input, without any error text.
    ''' </summary>
    Public Function Orden_Exterior_AnularMasivamente(
                       ByVal pConexion As String,
                      ByVal pDatos As DataSet,
                      ByVal pUsuario_id As Integer) As DataSet


        Dim lDataSet As DataSet = New DataSet

        Try

            '
            ' Realiza validación del conexión.
            '
            lDataSet.Tables.Add(pDatos.Tables(0).Clone)

            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                '
                ' Asigna valores a la tabla.
                '
                For Each lRow As DataRow In pDatos.Tables(0).Rows

                    Inventario.Col.Emp_Id = lRow!Emp_Id
                    Inventario.Col.Suc_Id = lRow!Suc_Id
                    Inventario.Col.Bodega_Id = lRow!Bodega_Id
                    Inventario.Col.Orden_Id = lRow!Id
                    Inventario.Col.Usuario_Anula = pUsuario_id

                    If (Inventario.Anular = False) Then

                        lDataSet.Tables(0).ImportRow(lRow)

                    End If

                Next

            End If

        Catch ex As Exception

            lDataSet = GenereDSError(ex.Message)

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lDataSet

    End Function

    ''' <summary>
    ''' Finalizes one external order keyed by company, branch, warehouse and order id. No user is
    ''' recorded, unlike Aplicar and Anular. Returns an empty string on success, otherwise the error
    ''' text.
    ''' </summary>
    Public Function Orden_Exterior_Finalizar(ByVal pConexion As String,
                   ByVal pEmp_Id As Integer,
                   ByVal pSuc_Id As Integer,
                   ByVal pBodega_Id As Integer,
                   ByVal pOrden_Id As Integer) As String

        Dim lMSG_ERR As String = ""

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                With Inventario.Col

                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Bodega_Id = pBodega_Id
                    .Orden_Id = pOrden_Id

                End With

                ' Finalizar_Orden takes no arguments, so the With block above must fill all four
                ' keys first.
                If (Inventario.Finalizar_Orden() = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

    ''' <summary>
    ''' Cancels one external order, setting the four keys and the cancelling user in one With block
    ''' before Anular. Returns an empty string on success, otherwise MSG_Error, the
    ''' invalid-connection text or the exception message.
    ''' </summary>
    Public Function Orden_Exterior_Anular(ByVal pConexion As String,
                       ByVal pEmp_Id As Integer,
                       ByVal pSuc_Id As Integer,
                       ByVal pBodega_Id As Integer,
                       ByVal pOrden_Id As Integer,
                       ByVal pUsuario_Id As Integer) As String

        Dim lMSG_ERR As String = ""

        Try

            '
            ' Realiza validación del conexión.
            '
            If (ValidarConexion(pConexion) = True) Then

                '
                ' Selecciona los datos.
                '
                Dim Inventario As New TOrdenExterior(_Transaccion.Conexion)

                With Inventario.Col

                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Bodega_Id = pBodega_Id
                    .Orden_Id = pOrden_Id
                    .Usuario_Anula = pUsuario_Id

                End With

                If (Inventario.Anular() = False) Then

                    lMSG_ERR = Inventario.MSG_Error

                End If

            Else

                lMSG_ERR = "Conexión inválida!"

            End If

        Catch ex As Exception

            lMSG_ERR = ex.Message

        Finally

            _Transaccion.Conexion.Close()

        End Try

        Return lMSG_ERR

    End Function

#End Region

#End Region

End Class
