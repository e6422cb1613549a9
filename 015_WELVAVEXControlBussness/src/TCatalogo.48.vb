' Exposes catalog operations for frequent-customer draws, expense types per branch, deposit
' managers, commission plan headers and detail lines, and customer-to-user links. Each method
' follows the same sequence: it checks pConexion with ValidarConexion, builds a table object on
' _Transaccion.Conexion, loads key values or a whole record into the object's Col, and calls one
' table operation. String-returning methods give back an empty string on success and an error text
' otherwise. ListKey and Lista methods give back Nothing on any failure, and List methods give
' back a DataSet from GenereDSError carrying the message. Every method closes
' _Transaccion.Conexion in Finally, whichever branch ran.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos


Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "Cliente_Frecuente_Sorteo"

    ''' <summary>
    ''' Deletes one draw identified by company and draw id. It returns an empty string when Remove
    ''' reports success, the table's MSG_Error when Remove returns False, the fixed text "Conexion
    ''' invalid!" when ValidarConexion rejects pConexion, and the exception message if anything
    ''' throws.
    ''' </summary>
    Function Cliente_Frecuente_Sorteo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSorteo_Id As Long) As String
        Dim result As String = ""

        Try
            ' The table object is built on _Transaccion.Conexion only after ValidarConexion
            ' returns True, so validation has to come first in every method here.
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TCFSorteo(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Sorteo_Id = pSorteo_Id

                ' The empty Then branch is the success path: result keeps the empty string it was
                ' declared with, and callers read that as success. The same shape recurs in every
                ' string-returning method below.
                If oTabla.Remove Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            ' Runs after success, failure or exception, including when ValidarConexion returned
            ' False, so the shared connection is closed on each path before the method returns.
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Reads one draw by company and draw id. On a True ListKey, the same Col object that carried
    ''' the two keys is returned as the record. Nothing comes back when no row is found, when the
    ''' connection is rejected, or when an exception occurs, and no error text distinguishes these
    ''' cases.
    ''' </summary>
    Function Cliente_Frecuente_Sorteo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSorteo_Id As Long) As TRegCFSorteo
        Dim oDatos As TRegCFSorteo = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TCFSorteo(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Sorteo_Id = pSorteo_Id

                If oTabla.ListKey Then
                    oDatos = oTabla.Col
                End If
            End If

        Catch ex As Exception
            ' The exception is swallowed here, so Nothing is the only failure signal this method
            ' gives.
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDatos

    End Function

    ''' <summary>
    ''' Returns the draws matching pParam as a DataSet. A table failure, a rejected connection and
    ''' an exception each become a DataSet from GenereDSError, so the caller gets a DataSet on every
    ''' handled path and must inspect it to tell data from an error.
    ''' </summary>
    Function Cliente_Frecuente_Sorteo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDatos As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TCFSorteo(_Transaccion.Conexion)

                If oTabla.List(pParam) Then
                    oDatos = oTabla.Data
                Else
                    oDatos = GenereDSError(oTabla.MSG_Error)
                End If
            Else
                oDatos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDatos

    End Function


    ''' <summary>
    ''' Runs the table's Asignar_Acciones for one frequent customer in one draw of a company. Unlike
    ''' the delete, CF_Id is loaded into Col as well, so all three values are available to the
    ''' operation. The result is an empty string on success and the table's or exception's message
    ''' otherwise.
    ''' </summary>
    Function Cliente_Frecuente_Asignar_Acciones(ByVal pConexion As String,
                                                ByVal pEmp_Id As Integer,
                                                ByVal pCF_Id As Integer,
                                                ByVal pSorteo_Id As Long) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TCFSorteo(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.CF_Id = pCF_Id
                oTabla.Col.Sorteo_Id = pSorteo_Id

                If oTabla.Asignar_Acciones Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Lists draw data for a whole company. Only Emp_Id is set in Col before Lista_General runs,
    ''' whereas List takes its filter from a ParamFilter. Errors are wrapped by GenereDSError in the
    ''' same way as List.
    ''' </summary>
    Function Cliente_Frecuente_Sorteo_Lista_General(ByVal pConexion As String, ByVal pEmp_Id As Integer) As DataSet
        Dim oDatos As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TCFSorteo(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id

                If oTabla.Lista_General Then
                    oDatos = oTabla.Data
                Else
                    oDatos = GenereDSError(oTabla.MSG_Error)
                End If
            Else
                oDatos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDatos

    End Function
#End Region


#Region "TipoGastoXSucursal"

    ''' <summary>
    ''' Replaces the expense types of one branch. It first removes by company and branch, then
    ''' inserts one record per row of the first table in pDatos. The removal scope comes from
    ''' pEmpresa and pSucursal, while each inserted record takes its keys from its own row, so the
    ''' caller must keep both in agreement.
    ''' </summary>
    Function TipoGastoXSucursal_Insert(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pDatos As DataSet) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TTipoGastoXSucursal(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmpresa
                oTabla.Col.Suc_Id = pSucursal
                ' Only company and branch are loaded into Col before this Remove. If Remove
                ' returns False, the loop is skipped entirely and its MSG_Error is the result.
                If oTabla.Remove Then

                    ' Rows are inserted one at a time through the same oTabla, and the four Col
                    ' fields are overwritten on each pass. A failed Insert does not stop the loop.
                    ' Example: with three rows where rows 2 and 3 fail, result ends holding row
                    ' 3's message. An empty table yields only the removal and an empty result.
                    For Each oRow As DataRow In pDatos.Tables(0).Rows

                        ' Row values are assigned directly to Col. A missing column name, a
                        ' missing first table, or a DBNull value that cannot convert raises an
                        ' exception. That ends the loop, and the exception's message is returned.
                        oTabla.Col.Emp_Id = oRow("Emp_ID")
                        oTabla.Col.Suc_Id = oRow("Suc_Id")
                        oTabla.Col.TipoGasto_Id = oRow("TipoGasto_id")
                        oTabla.Col.MontoMaximo = oRow("MontoMaximo")

                        If oTabla.Insert Then
                        Else
                            ' Each failure overwrites result, so only the last failing row's
                            ' message survives. An empty result means every Insert succeeded.
                            result = oTabla.MSG_Error
                        End If

                    Next
                Else
                    result = oTabla.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Updates one expense-type record. pDatos becomes Col as a whole, so its own key fields decide
    ''' which row Modify changes. An empty string means success.
    ''' </summary>
    Function TipoGastoXSucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoGastoXSucursal) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then


                Dim oTabla As New TTipoGastoXSucursal(_Transaccion.Conexion)

                oTabla.Col = pDatos

                If oTabla.Modify Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Deletes one expense type of one branch, identified by company, branch and expense type
    ''' together. The return values follow the same empty-string-on-success rule.
    ''' </summary>
    Function TipoGastoXSucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTipoGasto_Id As Integer) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TTipoGastoXSucursal(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Suc_Id = pSuc_Id
                oTabla.Col.TipoGasto_Id = pTipoGasto_Id

                If oTabla.Remove Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Reads one expense-type record by its three keys. As with the other ListKey methods, Nothing
    ''' covers not found, a rejected connection and an exception alike.
    ''' </summary>
    Function TipoGastoXSucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTipoGasto_Id As Integer) As TRegTipoGastoXSucursal
        Dim oDatos As TRegTipoGastoXSucursal = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TTipoGastoXSucursal(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Suc_Id = pSuc_Id
                oTabla.Col.TipoGasto_Id = pTipoGasto_Id

                If oTabla.ListKey Then
                    oDatos = oTabla.Col
                End If
            End If

        Catch ex As Exception
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDatos

    End Function

    ''' <summary>
    ''' Returns typed records instead of a DataSet, straight from the table's Lista. A rejected
    ''' connection or an exception yields Nothing with no message attached.
    ''' </summary>
    Function TipoGastoXSucursal_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipoGastoXSucursal)
        Dim oDatos As List(Of TRegTipoGastoXSucursal) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TTipoGastoXSucursal(_Transaccion.Conexion)
                oDatos = oTabla.Lista(pParam)
            End If
        Catch ex As Exception
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return oDatos
    End Function

    ''' <summary>
    ''' There is no Catch block here. An exception reaches the caller instead of becoming an error
    ''' DataSet as in the other List methods, and the Close in Finally runs on every path.
    ''' </summary>
    Function TipoGastoXSucursal_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDatos As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TTipoGastoXSucursal(_Transaccion.Conexion)

                ' A False from List is wrapped by GenereDSError with the table's MSG_Error,
                ' matching the other List methods.
                If oTabla.List(pParam) Then
                    oDatos = oTabla.Data
                Else
                    oDatos = GenereDSError(oTabla.MSG_Error)
                End If
            Else
                oDatos = GenereDSError("Conexion invalid!")
            End If

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDatos

    End Function
#End Region


#Region "DepositoEncargado"

    ''' <summary>
    ''' Inserts a deposit manager from a full record. On success it returns "ID:" followed by
    ''' Encargado_Id read back from Col after Insert; for example, if Insert leaves 17 there, the
    ''' result is "ID:17". Callers separate success from failure by that prefix, since errors come
    ''' back as plain text.
    ''' </summary>
    Function DepositoEncargado_Insert(ByVal pConexion As String, ByVal pDatos As TRegDepositoEncargado) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TDepositoEncargado(_Transaccion.Conexion)

                oTabla.Col = pDatos

                If oTabla.Insert Then
                    result = "ID:" & CStr(oTabla.Col.Encargado_Id)
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Updates a deposit manager. The passed record becomes Col, and its keys select the row Modify
    ''' writes.
    ''' </summary>
    Function DepositoEncargado_Update(ByVal pConexion As String, ByVal pDatos As TRegDepositoEncargado) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then


                Dim oTabla As New TDepositoEncargado(_Transaccion.Conexion)

                oTabla.Col = pDatos

                If oTabla.Modify Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Deletes one deposit manager identified by company and manager id. It returns an empty string
    ''' on success.
    ''' </summary>
    Function DepositoEncargado_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEncargado_Id As Integer) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TDepositoEncargado(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Encargado_Id = pEncargado_Id

                If oTabla.Remove Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Reads one deposit manager by company and manager id. It returns Nothing when not found, on a
    ''' rejected connection, or on an exception.
    ''' </summary>
    Function DepositoEncargado_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEncargado_Id As Integer) As TRegDepositoEncargado
        Dim oDatos As TRegDepositoEncargado = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TDepositoEncargado(_Transaccion.Conexion)

                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Encargado_Id = pEncargado_Id

                If oTabla.ListKey Then
                    oDatos = oTabla.Col
                End If
            End If

        Catch ex As Exception
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDatos

    End Function

    ''' <summary>
    ''' Returns deposit managers matching pParam as typed records. It returns Nothing on a rejected
    ''' connection or an exception.
    ''' </summary>
    Function DepositoEncargado_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegDepositoEncargado)
        Dim oDatos As List(Of TRegDepositoEncargado) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TDepositoEncargado(_Transaccion.Conexion)
                oDatos = oTabla.Lista(pParam)
            End If
        Catch ex As Exception
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return oDatos
    End Function


#End Region


#Region "Comision_Encabezado"

    ''' <summary>
    ''' Inserts a commission plan header. Success returns "ID:" plus the Comision_Id found in Col
    ''' after Insert, the same convention as the deposit manager insert.
    ''' </summary>
    Function Comision_Encabezado_Insert(ByVal pConexion As String, ByVal pDatos As TRegComision_Encabezado) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)

                oTabla.Col = pDatos

                If oTabla.Insert Then
                    result = "ID:" & CStr(oTabla.Col.Comision_Id)
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Updates a commission plan header from the whole record. It returns an empty string on
    ''' success.
    ''' </summary>
    Function Comision_Encabezado_Update(ByVal pConexion As String, ByVal pDatos As TRegComision_Encabezado) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)

                oTabla.Col = pDatos

                If oTabla.Modify Then
                Else
                    result = oTabla.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Passes the whole plan record to the table's Aplicar. The outcome is an empty string or the
    ''' table's message, and any rule about which plans may be applied lies inside Aplicar.
    ''' </summary>
    Function Comision_Encabezado_Aplicar(ByVal pConexion As String, ByVal pDatos As TRegComision_Encabezado) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)
                oTabla.Col = pDatos
                If oTabla.Aplicar Then
                Else
                    result = oTabla.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Passes the whole plan record to the table's Rechazar. It reports the outcome with the same
    ''' empty-string-or-message convention as Aplicar.
    ''' </summary>
    Function Comision_Encabezado_Rechazar(ByVal pConexion As String, ByVal pDatos As TRegComision_Encabezado) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)
                oTabla.Col = pDatos
                If oTabla.Rechazar Then
                Else
                    result = oTabla.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes a commission plan only after Validar_Borrado accepts it. Both calls see only company
    ''' and plan id in Col.
    ''' </summary>
    Function Comision_Encabezado_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pComision_Id As Integer) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)
                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Comision_Id = pComision_Id
                ' Validar_Borrado must run before Remove. When it returns False, Remove is never
                ' called, and the fixed message says only plans in state GU may be deleted.
                If oTabla.Validar_Borrado Then
                    If oTabla.Remove Then
                    Else
                        result = oTabla.MSG_Error
                    End If
                Else
                    result = "Solo puede eliminar los Planes de comision con estado Guardado(GU)"
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads one commission plan header by company and plan id. It returns Nothing when not found,
    ''' on a rejected connection, or on an exception.
    ''' </summary>
    Function Comision_Encabezado_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pComision_Id As Integer) As TRegComision_Encabezado
        Dim oDatos As TRegComision_Encabezado = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)
                oTabla.Col.Emp_Id = pEmp_Id
                oTabla.Col.Comision_Id = pComision_Id
                If oTabla.ListKey Then
                    oDatos = oTabla.Col
                End If
            End If
        Catch ex As Exception
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return oDatos
    End Function

    ''' <summary>
    ''' Returns plan headers matching pParam as a DataSet. Failures come back as a GenereDSError
    ''' DataSet.
    ''' </summary>
    Function Comision_Encabezado_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDatos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)
                If oTabla.List(pParam) Then
                    oDatos = oTabla.Data
                Else
                    oDatos = GenereDSError(oTabla.MSG_Error)
                End If
            Else
                oDatos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return oDatos
    End Function

    ''' <summary>
    ''' Typed-record variant of the plan header list. It returns Nothing on a rejected connection or
    ''' an exception.
    ''' </summary>
    Function Comision_Encabezado_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegComision_Encabezado)
        Dim oDatos As List(Of TRegComision_Encabezado) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TComision_Encabezado(_Transaccion.Conexion)
                oDatos = oTabla.Lista(pParam)
            End If
        Catch ex As Exception
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return oDatos
    End Function
#End Region


#Region "Comision_Detalle"

    ''' <summary>
    ''' Inserts one commission detail line from a full record. Unlike the header insert, no id is
    ''' returned; an empty string alone signals success.
    ''' </summary>
    Function Comision_Detalle_Insert(ByVal pConexion As String, ByVal pDetalle As TRegComision_Detalle) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TComision_Detalle(_Transaccion.Conexion)

                oTabla.Col = pDetalle
                If oTabla.Insert Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Removes a detail line using the whole record as Col, so which of its fields act as the key
    ''' is decided by the table's Remove.
    ''' </summary>
    Function Comision_Detalle_Delete(ByVal pConexion As String, ByVal pDetalle As TRegComision_Detalle) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim oTabla As New TComision_Detalle(_Transaccion.Conexion)

                oTabla.Col = pDetalle
                If oTabla.Remove Then
                Else
                    result = oTabla.MSG_Error
                End If

            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function


#End Region


#Region "Cliente_x_Usuario"

    ''' <summary>
    ''' Inserts a customer-to-user link from a full record. It returns an empty string on success
    ''' and the table's or exception's message otherwise.
    ''' </summary>
    Function Cliente_x_Usuario_Insert(ByVal pConexion As String, ByVal pDatos As TRegClientexUsuario) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TClientexUsuario(_Transaccion.Conexion)

                oTabla.Col = pDatos
                If oTabla.Insert Then
                Else
                    result = oTabla.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Updates a customer-to-user link. The record's own key fields select the row Modify changes.
    ''' </summary>
    Function Cliente_x_Usuario_Update(ByVal pConexion As String, ByVal pDatos As TRegClientexUsuario) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TClientexUsuario(_Transaccion.Conexion)

                oTabla.Col = pDatos
                If oTabla.Modify Then
                Else
                    result = oTabla.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Only Usuario_Id is loaded before Remove, so the link to delete is identified by the user id
    ''' alone.
    ''' </summary>
    Function Cliente_x_Usuario_Delete(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As String
        Dim result As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TClientexUsuario(_Transaccion.Conexion)
                oTabla.Col.Usuario_Id = pUsuario_Id
                If oTabla.Remove Then
                Else
                    result = oTabla.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads the link for one user id. It returns Nothing when not found, on a rejected connection,
    ''' or on an exception.
    ''' </summary>
    Function Cliente_x_Usuario_ListKey(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As TRegClientexUsuario
        Dim oDatos As TRegClientexUsuario = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TClientexUsuario(_Transaccion.Conexion)
                oTabla.Col.Usuario_Id = pUsuario_Id
                If oTabla.ListKey Then
                    oDatos = oTabla.Col
                End If
            End If
        Catch ex As Exception
            oDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return oDatos
    End Function

    ''' <summary>
    ''' Returns customer-to-user links matching pParam as a DataSet. Failures are reported through a
    ''' GenereDSError DataSet.
    ''' </summary>
    Function Cliente_x_Usuario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDatos As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim oTabla As New TClientexUsuario(_Transaccion.Conexion)
                If oTabla.List(pParam) Then
                    oDatos = oTabla.Data
                Else
                    oDatos = GenereDSError(oTabla.MSG_Error)
                End If
            Else
                oDatos = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oDatos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return oDatos
    End Function
#End Region


End Class
