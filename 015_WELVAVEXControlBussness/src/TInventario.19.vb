' Exposes inventory, directed-purchase and cash-register operations as public calls that each
' validate the caller's connection string, build one data-access object on the shared transaction
' connection and delegate a single operation to it. Control always runs ValidarConexion first,
' then the object call, then a Finally block that closes Me._Transaccion.Conexion, so no
' connection stays open between calls. Outcomes are turned into return values by type: DataSet
' methods mostly wrap failures with GenereDSError, String methods return an empty string on
' success or the error text, and record or list methods fall back to Nothing. Some inserts report
' the new key as text prefixed with "ID:" or "ID=".
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion

Partial Public Class TInventario
    Inherits TControlBusiness

    ''' <summary>
    ''' Runs the print query for a transport-guide header. Each path assigns either the object's
    ''' Data or a GenereDSError result: business failure (MSG_Error), invalid connection and
    ''' exceptions all go through GenereDSError. Callers therefore receive error text inside a
    ''' DataSet rather than a thrown exception.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_Imprimir(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                ' The object is built from Me._Transaccion.Conexion only after ValidarConexion
                ' returns True, so it works on the connection that validation accepted.
                Dim iGuiaE As New TGuiaTransportistaEncabezado(Me._Transaccion.Conexion)
                If iGuiaE.Imprimir(pParam) Then
                    iDts = iGuiaE.Data
                Else
                    iDts = Me.GenereDSError(iGuiaE.MSG_Error)
                End If
            Else
                iDts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            iDts = Me.GenereDSError(ex.Message)
        Finally
            ' Runs on every exit, including a rejected connection and a caught exception, so each
            ' public method in this class releases the connection itself at the end of its call.
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDts
    End Function
    ''' <summary>
    ''' Returns an empty string when DesAplicar succeeds. Otherwise it returns the object's
    ''' MSG_Error, a fixed invalid-connection message or the exception text.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_DesAplicar(ByVal pConexion As String, ByVal pDatos As TRegGuiaTransportistaEncabezado) As String
        Dim iMSG As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oGuia As New TGuiaTransportistaEncabezado(Me._Transaccion.Conexion)
                ' Col is set from the caller's record before DesAplicar so that the operation acts
                ' on that record.
                oGuia.Col = pDatos
                If Not oGuia.DesAplicar() Then
                    iMSG = oGuia.MSG_Error
                End If
            Else
                iMSG = "Conexion invalid!"
            End If
        Catch ex As Exception
            iMSG = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iMSG
    End Function
    ''' <summary>
    ''' Follows the same DataSet contract as the print method, but runs the by-client query with the
    ''' caller's filter.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_ConsultarXCliente(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim iGuiaE As New TGuiaTransportistaEncabezado(Me._Transaccion.Conexion)
                If iGuiaE.ConsultarXCliente(pParam) Then
                    iDts = iGuiaE.Data
                Else
                    iDts = Me.GenereDSError(iGuiaE.MSG_Error)
                End If
            Else
                iDts = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            iDts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDts
    End Function

    ''' <summary>
    ''' Returns Nothing when the connection is rejected and also when an exception occurs, so the
    ''' caller gets no error text. A non-Nothing result is whatever List_Fact_PendientesEntrega
    ''' returned.
    ''' </summary>
    Public Function Inv_List_FactPendientes(ByVal pConexion As String, ByVal pParam As ParamFilter) As TRegDataSet
        Dim iRes As TRegDataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oPend As New TFacturaPendiente(_Transaccion.Conexion)
                iRes = oPend.List_Fact_PendientesEntrega(pParam)
            End If
        Catch ex As Exception
            ' The exception is discarded here, and only the Nothing result reaches the caller.
            iRes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return iRes
    End Function

    ''' <summary>
    ''' On success it returns "ID:" followed by the Pendiente value found in Col after Insert. For
    ''' example, if Insert leaves Pendiente at 42, the result is "ID:42". Failures return plain
    ''' error text without that prefix, so callers can tell the two apart by the prefix.
    ''' </summary>
    Public Function Inv_Insert_FactPendientes(ByVal pConexion As String, ByVal pDatos As TRegFacturaPendiente) As String
        Dim iRes As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oPend As New TFacturaPendiente(_Transaccion.Conexion)
                oPend.Col = pDatos
                If oPend.Insert Then
                    ' Pendiente is read only after Insert, because the new key is taken from the
                    ' state Insert leaves in Col.
                    iRes = "ID:" & oPend.Col.Pendiente.ToString
                Else
                    iRes = oPend.MSG_Error
                End If
            Else
                iRes = "Conexión inválida!"
            End If
        Catch ex As Exception
            iRes = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return iRes
    End Function


    ''' <summary>
    ''' This record-based overload returns an empty string on success and reports no ID, unlike the
    ''' DataSet overload below.
    ''' </summary>
    Public Function CompraDirigida_Insert(ByVal pConexion As String, ByVal pDatos As TRegCompraDirigida) As String
        Dim imsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Col = pDatos
                If Not oCDirigida.Insert() Then
                    imsg = oCDirigida.MSG_Error
                End If
            Else
                imsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            imsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return imsg
    End Function
    ''' <summary>
    ''' The DataSet overload loads the caller's data into the object and runs CDirigida_Insert. On
    ''' success it returns "ID:" plus the CDirigida_Id read back from Col, for example "ID:15" when
    ''' that field holds 15.
    ''' </summary>
    Public Function CompraDirigida_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim imsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Data = pDatos
                If Not oCDirigida.CDirigida_Insert() Then
                    imsg = oCDirigida.MSG_Error
                Else
                    ' CDirigida_Id is read after the insert, so the result shows the value
                    ' CDirigida_Insert left in Col.
                    imsg = "ID:" & oCDirigida.Col.CDirigida_Id
                End If
            Else
                imsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            imsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return imsg
    End Function
    ''' <summary>
    ''' Passes the whole DataSet to Modify. It returns an empty string on success, otherwise the
    ''' error text.
    ''' </summary>
    Public Function CompraDirigida_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim imsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Data = pDatos
                If Not oCDirigida.Modify() Then
                    imsg = oCDirigida.MSG_Error
                End If
            Else
                imsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            imsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return imsg
    End Function
    ''' <summary>
    ''' The three-part key of Emp_Id, Suc_Id and CDirigida_Id is written onto Col before Remove,
    ''' because Remove receives no arguments and works from Col.
    ''' </summary>
    Public Function CompraDirigida_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCDirigida_Id As Long) As String
        Dim imsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Col.Emp_Id = pEmp_Id
                oCDirigida.Col.Suc_Id = pSuc_Id
                oCDirigida.Col.CDirigida_Id = pCDirigida_Id
                If Not oCDirigida.Remove() Then
                    imsg = oCDirigida.MSG_Error
                End If
            Else
                imsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            imsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return imsg
    End Function
    ''' <summary>
    ''' Loads one directed purchase by its three-part key and returns the filled Col. The result is
    ''' Nothing when the record is not found, the connection is rejected or an exception occurs.
    ''' </summary>
    Public Function CompraDirigida_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCDirigida_Id As Long) As TRegCompraDirigida
        Dim iCDirigida As TRegCompraDirigida = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Col.Emp_Id = pEmp_Id
                oCDirigida.Col.Suc_Id = pSuc_Id
                oCDirigida.Col.CDirigida_Id = pCDirigida_Id
                ' Col is returned only when ListKey reports success; otherwise iCDirigida keeps
                ' its initial Nothing.
                If oCDirigida.ListKey Then iCDirigida = oCDirigida.Col
            End If
        Catch ex As Exception
            iCDirigida = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iCDirigida
    End Function
    ''' <summary>
    ''' Fills the purchase header for the given key. Only exceptions produce an error DataSet; a
    ''' rejected connection or a False from LlenarEncabezadoCompra returns Nothing.
    ''' </summary>
    Public Function CompraDirigidaXNumero(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCDirigida_Id As Long) As DataSet
        Dim idts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Col.Emp_Id = pEmp_Id
                oCDirigida.Col.Suc_Id = pSuc_Id
                oCDirigida.Col.CDirigida_Id = pCDirigida_Id
                If oCDirigida.LlenarEncabezadoCompra Then idts = oCDirigida.Data
            End If
        Catch ex As Exception
            idts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return idts
    End Function
    ''' <summary>
    ''' Lists directed purchases by filter. Every failure path, including a rejected connection,
    ''' returns a GenereDSError DataSet instead of Nothing.
    ''' </summary>
    Public Function CompraDirigida_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.List(pParam) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function

    ''' <summary>
    ''' Returns the detail lines for the filter. It keeps the same DataSet/error contract as the
    ''' list method above.
    ''' </summary>
    Public Function List_Detalle_Compra_Dirigida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.List_Detalle_Compra_Dirigida(pParam) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function
    ''' <summary>
    ''' Looks up directed-purchase data from an order id, while the next method goes in the other
    ''' direction from a directed-purchase id. The key parameters are passed straight to the object
    ''' as arguments rather than through Col.
    ''' </summary>
    Public Function List_Compra_Dirigida_Orden(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, ByVal pOrden_Id As Integer) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.List_Compra_Dirigida_Orden(pEmp_Id, pSuc_Id, pOrden_Id) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function
    ''' <summary>
    ''' Mirror of the previous lookup. It is keyed by the directed-purchase id and still passes the
    ''' company and branch ids along.
    ''' </summary>
    Public Function List_Orden_Compra_Dirigida(ByVal pConexion As String, ByVal pEmp_Id As Integer, pSuc_Id As Integer, ByVal pCompra_Dirigida_Id As Integer) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.List_Orden_Compra_Dirigida(pEmp_Id, pSuc_Id, pCompra_Dirigida_Id) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function
    ''' <summary>
    ''' Returns the item-level detail for the filter. Failures come back as an error DataSet.
    ''' </summary>
    Public Function List_Detalle_Articulo_Compra_Dirigida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.List_Detalle_Articulo_Compra_Dirigida(pParam) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function
    ''' <summary>
    ''' Returns the totals computed by the object for the filter. The result is its Data on success,
    ''' otherwise an error DataSet.
    ''' </summary>
    Public Function Totales_Compra_Dirigida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.Totales_Compra_Dirigida(pParam) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function
    ''' <summary>
    ''' This filter-based overload returns the object's Data after applying. The DataSet overload
    ''' below instead returns a status string.
    ''' </summary>
    Public Function Aplicar_Compra_Dirigida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.Aplicar_Compra_Dirigida(pParam) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function
    ''' <summary>
    ''' Loads the caller's DataSet and applies it. CrearOrden is passed unchanged to
    ''' CDirigida_Aplicar. The result is an empty string on success, otherwise the error or
    ''' exception text.
    ''' </summary>
    Public Function Aplicar_Compra_Dirigida(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal CrearOrden As Boolean) As String
        Dim imsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Data = pDatos
                If Not oCDirigida.CDirigida_Aplicar(CrearOrden) Then
                    imsg = oCDirigida.MSG_Error
                Else
                    imsg = ""
                End If
            Else
                imsg = "Conexion invalida!"
            End If
        Catch ex As Exception
            imsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return imsg
    End Function

    ''' <summary>
    ''' Voids the directed purchases selected by the filter. It returns the object's Data on success
    ''' or an error DataSet on any failure.
    ''' </summary>
    Public Function Anular_Compra_Dirigida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDt As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.Anular_Compra_Dirigida(pParam) Then
                    iDt = oCDirigida.Data
                Else
                    iDt = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDt = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDt = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDt
    End Function

    ''' <summary>
    ''' Fetches the header for the filter and returns it as a DataSet. Failures are wrapped by
    ''' GenereDSError.
    ''' </summary>
    Public Function Obtener_Encabezado_Compra_Dirigida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.Obtener_Encabezado_Compra_Dirigida(pParam) Then
                    iDts = oCDirigida.Data
                Else
                    iDts = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDts = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDts
    End Function

    ''' <summary>
    ''' Deletes the article selected by the filter and returns the object's Data afterwards.
    ''' Failures come back as an error DataSet.
    ''' </summary>
    Public Function Eliminar_Articulo_Compra_Dirigida(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                If oCDirigida.Eliminar_Articulo_Compra_Dirigida(pParam) Then
                    iDts = oCDirigida.Data
                Else
                    iDts = Me.GenereDSError(oCDirigida.MSG_Error)
                End If
            Else
                iDts = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            iDts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDts
    End Function

    ''' <summary>
    ''' Adds a detail article from the caller's record. Success returns "ID=" followed by
    ''' CDirigida_Id, using an equals sign rather than the colon of the insert methods. For example,
    ''' a value of 15 gives "ID=15", so text parsers must accept both forms.
    ''' </summary>
    Public Function Compra_Dirigida_Agregar_Articulo_Detalle(ByVal pConexion As String, ByVal pCompraDirigida As TRegCompraDirigida) As String
        Dim imsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCDirigida As New TCompraDirigida(Me._Transaccion.Conexion)
                oCDirigida.Col = pCompraDirigida
                If Not oCDirigida.Agregar_Articulo_Detalle() Then
                    imsg = oCDirigida.MSG_Error
                Else
                    imsg = "ID=" & oCDirigida.Col.CDirigida_Id.ToString
                End If
            Else
                imsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            imsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return imsg
    End Function

    ''' <summary>
    ''' Checks the data through TOrdenLocal instead of TCompraDirigida. A False result always maps
    ''' to the fixed message that the directed purchase was already received, and the object's
    ''' MSG_Error is ignored; True maps to an empty string.
    ''' </summary>
    Public Function Verifica_Compra_Dirigida(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim imsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOrden As New TOrdenLocal(Me._Transaccion.Conexion)
                oOrden.Data = pDatos
                If Not oOrden.Verifica_Compra_Dirigida() Then
                    imsg = "La compra dirigida ya fue recibida"
                Else
                    imsg = ""
                End If
            Else
                imsg = "Conexión inválida!"
            End If
        Catch ex As Exception
            imsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return imsg
    End Function

    ''' <summary>
    ''' Lists X closings. Only an exception yields an error DataSet; a False from ListCierres_X or a
    ''' rejected connection both return Nothing.
    ''' </summary>
    Public Function OperacionCaja_ListCierres_X(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCaja As New TOperacionCaja(Me._Transaccion.Conexion)
                If oCaja.ListCierres_X(pParam) Then
                    iDts = oCaja.Data
                Else
                    iDts = Nothing
                End If
            Else
                iDts = Nothing
            End If
        Catch ex As Exception
            iDts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDts
    End Function

    ''' <summary>
    ''' Closes the register with a Z closing for the given company, branch, register and user. It
    ''' returns an empty string on success, otherwise the error text.
    ''' </summary>
    Public Function OperacionCaja_Cerrar_CierreZ(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, ByVal pUsuario_id As Integer) As String
        Dim iMsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCaja As New TOperacionCaja(Me._Transaccion.Conexion)
                oCaja.Col.Emp_id = pEmp_id
                oCaja.Col.Suc_id = pSuc_id
                oCaja.Col.Caja_id = pCaja_Id
                oCaja.Col.Usuario_id = pUsuario_id
                ' Formatting Now and parsing it back with CDate drops the time of day, so a call
                ' at 14:35 gives that day at 00:00. The "/" in the format is the current culture's
                ' date separator, and CDate parses with the current culture.
                oCaja.Col.Fecha_Cierre = CDate(Now.ToString("yyyy/MM/dd"))


                If Not oCaja.CerrarCaja_CierreZ Then
                    iMsg = oCaja.MSG_Error
                End If
            Else
                iMsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            iMsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iMsg
    End Function

    ''' <summary>
    ''' A pCierre_id of 0 selects today's Z closing by date; any other value selects that closing by
    ''' id and leaves Fecha_Cierre unset. For example, 0 queries today's closing, while 7 queries
    ''' closing 7 whatever its date.
    ''' </summary>
    Public Function OperacionCajaCierreZ_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pCierre_id As Integer) As DataSet
        Dim iDts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCaja As New TOperacionCaja(Me._Transaccion.Conexion)
                oCaja.Col.Emp_id = pEmp_id
                oCaja.Col.Suc_id = pSuc_id
                oCaja.Col.Caja_id = pCaja_id
                If pCierre_id = 0 Then
                    ' Uses the same time-stripping round trip as the daily close, so the lookup
                    ' date carries no time of day.
                    oCaja.Col.Fecha_Cierre = CDate(Now.ToString("yyyy/MM/dd"))
                Else
                    oCaja.Col.Cierre_id = pCierre_id
                End If
                ' With no Else on the connection check, a rejected connection falls through and
                ' returns Nothing. A False from ListKey_CierreZ also returns Nothing, and only
                ' exceptions give an error DataSet.
                If oCaja.ListKey_CierreZ() Then
                    iDts = oCaja.Data
                Else
                    iDts = Nothing
                End If
            End If
        Catch ex As Exception
            iDts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDts
    End Function

    ''' <summary>
    ''' Lists Z closings with the same result contract as the X listing: Data on success, Nothing on
    ''' failure or a rejected connection, and an error DataSet only for exceptions.
    ''' </summary>
    Public Function OperacionCaja_ListCierres_Z(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim iDts As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCaja As New TOperacionCaja(Me._Transaccion.Conexion)
                If oCaja.ListCierres_Z(pParam) Then
                    iDts = oCaja.Data
                Else
                    iDts = Nothing
                End If
            Else
                iDts = Nothing
            End If
        Catch ex As Exception
            iDts = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iDts
    End Function

    ''' <summary>
    ''' Runs the monthly Z closing. The year and month go in as arguments rather than through Col,
    ''' and unlike the daily close no Fecha_Cierre is set here. It returns an empty string on
    ''' success, otherwise the error text.
    ''' </summary>
    Public Function OperacionCaja_Cerrar_CierreZMensual(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_Id As Integer, ByVal pUsuario_id As Integer, ByVal pAnio As Integer, ByVal pMes As Integer) As String
        Dim iMsg As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oCaja As New TOperacionCaja(Me._Transaccion.Conexion)
                oCaja.Col.Emp_id = pEmp_id
                oCaja.Col.Suc_id = pSuc_id
                oCaja.Col.Caja_id = pCaja_Id
                oCaja.Col.Usuario_id = pUsuario_id
                If Not oCaja.CerrarCaja_CierreZMensual(pAnio, pMes) Then
                    iMsg = oCaja.MSG_Error
                End If
            Else
                iMsg = "Conexion invalid!"
            End If
        Catch ex As Exception
            iMsg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return iMsg
    End Function

End Class
