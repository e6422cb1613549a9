' Exposes the Caja, Incidencia, Empleado, Licencia and TareaDefinicion catalogs of
' WELVAVEX.Catalogos as thin wrapper methods that all follow one pattern. Each method checks
' pConexion with ValidarConexion, builds a new catalog object on the inherited
' _Transaccion.Conexion, fills its Col record with the caller's whole record or only the key
' fields, and calls one catalog operation. Failures are returned instead of thrown: write methods
' return error text, DataSet methods mostly return a GenereDSError set, and record, list, number
' and Boolean methods fall back to Nothing, 0 or False. Every method closes _Transaccion.Conexion
' in its Finally block, so the shared connection is closed after each call whatever the outcome.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Caja"
    ''' <summary>
    ''' Hands the caller's whole record to the catalog as Col and calls Modify. It returns "" when
    ''' Modify succeeds, the catalog's MSG_Error when Modify returns False, "Conexion invalid!" when
    ''' ValidarConexion rejects pConexion, and the exception text if anything throws.
    ''' </summary>
    Public Function Caja_Update(pConexion As String, pDatos As TRegCaja) As String
        ' The empty string is the success value, so every failure branch below must overwrite it
        ' with non-empty text.
        Caja_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The catalog is created only after ValidarConexion passes. Each call gets a new
                ' instance bound to the shared _Transaccion.Conexion, so no catalog state carries
                ' over from one call to the next.
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col = pDatos
                If Not Cat.Modify Then
                    Caja_Update = Cat.MSG_Error
                End If
            Else
                Caja_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Caja_Update = ex.Message
        Finally
            ' Runs on every path, including a rejected connection string and a caught exception,
            ' so the connection in _Transaccion is closed when this method returns and the next
            ' method starts again from its own ValidarConexion check.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The key has three parts (Emp_Id, Suc_Id, Caja_Id). Only those Col fields are set before
    ''' Remove, and the other fields keep whatever the new catalog instance holds. The return values
    ''' follow Caja_Update.
    ''' </summary>
    Public Function Caja_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As String
        Caja_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Not Cat.Remove Then
                    Caja_Delete = Cat.MSG_Error
                End If
            Else
                Caja_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Caja_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the catalog's own Col record, the one whose key fields are set here, only when
    ''' ListKey returns True. A rejected connection, a False from ListKey and an exception all give
    ''' Nothing with no error text, so callers must treat Nothing as "not available" without knowing
    ''' why.
    ''' </summary>
    Public Function Caja_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As TRegCaja
        Caja_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Cat.ListKey Then
                    Caja_ListKey = Cat.Col
                End If
            End If
        Catch ex As Exception
            Caja_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Success returns Cat.Data. A failed List, a rejected connection or an exception each return a
    ''' set built by GenereDSError from the message, so callers must inspect the DataSet to tell
    ''' real rows from an error.
    ''' </summary>
    Public Function Caja_List(pConexion As String, pParam As ParamFilter) As DataSet
        Caja_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                If Cat.List(pParam) Then
                    Caja_List = Cat.Data
                Else
                    Caja_List = GenereDSError(Cat.MSG_Error)
                End If
            Else
                Caja_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Caja_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets the three key fields and puts pFactura_Id into the Factura field before calling
    ''' Actualizar_Consecutivo_Factura. The Long value is stored as given, with no range check in
    ''' this method. The return values follow Caja_Update.
    ''' </summary>
    Public Function Caja_Actualizar_Consecutivo_Factura(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pFactura_Id As Long) As String
        Caja_Actualizar_Consecutivo_Factura = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                Cat.Col.Factura = pFactura_Id
                If Not Cat.Actualizar_Consecutivo_Factura Then
                    Caja_Actualizar_Consecutivo_Factura = Cat.MSG_Error
                End If
            Else
                Caja_Actualizar_Consecutivo_Factura = "Conexion invalid!"
            End If
        Catch ex As Exception
            Caja_Actualizar_Consecutivo_Factura = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the Factura method, but the Long value goes into the Caja_Apartado field and
    ''' Actualizar_Consecutivo_Apartado is called.
    ''' </summary>
    Public Function Caja_Actualizar_Consecutivo_Apartado(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pApartado_Id As Long) As String
        Caja_Actualizar_Consecutivo_Apartado = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                Cat.Col.Caja_Apartado = pApartado_Id
                If Not Cat.Actualizar_Consecutivo_Apartado Then
                    Caja_Actualizar_Consecutivo_Apartado = Cat.MSG_Error
                End If
            Else
                Caja_Actualizar_Consecutivo_Apartado = "Conexion invalid!"
            End If
        Catch ex As Exception
            Caja_Actualizar_Consecutivo_Apartado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the Factura method, but the Long value goes into the Devolucion field and
    ''' Actualizar_Consecutivo_Devolucion is called.
    ''' </summary>
    Public Function Caja_Actualizar_Consecutivo_Devolucion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pDevolucion_Id As Long) As String
        Caja_Actualizar_Consecutivo_Devolucion = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                Cat.Col.Devolucion = pDevolucion_Id
                If Not Cat.Actualizar_Consecutivo_Devolucion Then
                    Caja_Actualizar_Consecutivo_Devolucion = Cat.MSG_Error
                End If
            Else
                Caja_Actualizar_Consecutivo_Devolucion = "Conexion invalid!"
            End If
        Catch ex As Exception
            Caja_Actualizar_Consecutivo_Devolucion = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Caja_ListKey but calls ListKey_FecCierre. It returns Cat.Col when that call returns
    ''' True and Nothing on every other path.
    ''' </summary>
    Public Function Caja_ListKey_FecCierre(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As TRegCaja
        Caja_ListKey_FecCierre = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Cat.ListKey_FecCierre Then
                    Caja_ListKey_FecCierre = Cat.Col
                End If
            End If
        Catch ex As Exception
            Caja_ListKey_FecCierre = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the connection is accepted and Fecha_CierreZ returns True. A rejected
    ''' connection, a False result and an exception all give False, so False alone does not say
    ''' which one happened.
    ''' </summary>
    Public Function Caja_FechaCierreZ(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As Boolean
        Caja_FechaCierreZ = False
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Cat.Fecha_CierreZ Then
                    Caja_FechaCierreZ = True
                End If
            End If
        Catch ex As Exception
            Caja_FechaCierreZ = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same rule as Caja_FechaCierreZ, with Fecha_CierreZMensual as the catalog call.
    ''' </summary>
    Public Function Caja_FechaCierreZMensual(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer) As Boolean
        Caja_FechaCierreZMensual = False
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Cat.Fecha_CierreZMensual Then
                    Caja_FechaCierreZMensual = True
                End If
            End If
        Catch ex As Exception
            Caja_FechaCierreZMensual = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The subdocument type goes to Obtener_Factura_Numero as an argument, not through Col; only
    ''' the three key fields are placed in Col. On success the number is read from the catalog's
    ''' DataSet, not from Col.
    ''' </summary>
    Public Function Caja_Obtener_FacturaNumero(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As Long
        Caja_Obtener_FacturaNumero = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Cat.Obtener_Factura_Numero(pSubDoc_Tipo_Consecutivo) Then
                    ' Reads column "Id" of the first row of the first table in Cat.Data and
                    ' converts it to Long; for example, a cell holding 1025 returns 1025. If there
                    ' is no table, the table has no row, or the cell cannot be converted, the
                    ' exception is caught below and the result is 0.
                    Caja_Obtener_FacturaNumero = CType(Cat.Data.Tables(0).Rows(0)("Id"), Long)
                Else
                    Caja_Obtener_FacturaNumero = CType(Cat.MSG_Error, Long)
                End If
            Else
                Caja_Obtener_FacturaNumero = CLng("Conexion invalid!")
            End If
        Catch ex As Exception
            ' Any thrown failure, including one from reading or converting the result row, ends
            ' here, so 0 is what callers receive in that case.
            Caja_Obtener_FacturaNumero = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The subdocument type is passed as an argument alongside the key set in Col. The method
    ''' returns True only when Actualiza_NumeroTipoConsecutivo reports success, and any exception
    ''' gives False.
    ''' </summary>
    Public Function Caja_Actualiza_NumeroTipoConsecutivo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String) As Boolean
        Caja_Actualiza_NumeroTipoConsecutivo = False
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Cat.Actualiza_NumeroTipoConsecutivo(pSubDoc_Tipo_Consecutivo) Then
                    Caja_Actualiza_NumeroTipoConsecutivo = True
                End If
            Else
                Caja_Actualiza_NumeroTipoConsecutivo = CBool("Conexion invalid!")
            End If
        Catch ex As Exception
            Caja_Actualiza_NumeroTipoConsecutivo = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes both the subdocument type and the starting number pDoc_Inicio straight to
    ''' SetInicializaNumero_TipoConsecutivo. Nothing here checks pDoc_Inicio, so a value such as 0
    ''' or a negative number reaches the catalog unchanged.
    ''' </summary>
    Public Function Caja_InicializaNum_TipoConsecutivo(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCaja_Id As Integer, pSubDoc_Tipo_Consecutivo As String, pDoc_Inicio As Long) As Boolean
        Caja_InicializaNum_TipoConsecutivo = False
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Cat.Col.Emp_Id = pEmp_Id
                Cat.Col.Suc_Id = pSuc_Id
                Cat.Col.Caja_Id = pCaja_Id
                If Cat.SetInicializaNumero_TipoConsecutivo(pSubDoc_Tipo_Consecutivo, pDoc_Inicio) Then
                    Caja_InicializaNum_TipoConsecutivo = True
                End If
            Else
                Caja_InicializaNum_TipoConsecutivo = CBool("Conexion invalid!")
            End If
        Catch ex As Exception
            Caja_InicializaNum_TipoConsecutivo = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Incidencia"
    ''' <summary>
    ''' Returns whatever string Aplicar(False) gives back, instead of mapping a Boolean to MSG_Error
    ''' as the other write wrappers do. What counts as success text is therefore decided by
    ''' TIncidencia, not here. A rejected connection or an exception still produce their own text.
    ''' </summary>
    Public Function Incidencia_Aplicar(pConexion As String, pDatos As TRegIncidencia) As String
        Incidencia_Aplicar = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TIncidencia(_Transaccion.Conexion)
                Cat.Col = pDatos
                Incidencia_Aplicar = Cat.Aplicar(False)
            Else
                Incidencia_Aplicar = "Conexion invalid!"
            End If
        Catch ex As Exception
            Incidencia_Aplicar = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Empleado"

    ''' <summary>
    ''' On success it returns "ID:" followed by Empleado_Id as read from Col after Insert; for
    ''' example, an id of 37 gives "ID:37". On failure it returns MSG_Error, so callers tell the two
    ''' apart by the "ID:" prefix.
    ''' </summary>
    Public Function Empleado_Insert(pConexion As String, pDatos As TRegEmpleado) As String
        Empleado_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                Cat.Col = pDatos
                If Not Cat.Insert Then
                    Empleado_Insert = Cat.MSG_Error
                Else
                    Empleado_Insert = "ID:" & Cat.Col.Empleado_Id
                End If
            Else
                ' The rejected-connection text differs across this class ("Conexion invalid!",
                ' "Conexion invalida!", "Conexión inválida"), so callers should not compare the
                ' result against a single literal.
                Empleado_Insert = "Conexion invalida!"
            End If
        Catch ex As Exception
            Empleado_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Mirrors Caja_Update for employees: the whole record goes in as Col, and "" means Modify
    ''' succeeded.
    ''' </summary>
    Public Function Empleado_Update(pConexion As String, pDatos As TRegEmpleado) As String
        Empleado_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                Cat.Col = pDatos
                If Not Cat.Modify Then
                    Empleado_Update = Cat.MSG_Error
                End If
            Else
                Empleado_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Empleado_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Empleado_Id alone. It is the only key field set in Col before Remove.
    ''' </summary>
    Public Function Empleado_Delete(pConexion As String, pEmpleado_Id As Integer) As String
        Empleado_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                Cat.Col.Empleado_Id = pEmpleado_Id
                If Not Cat.Remove Then
                    Empleado_Delete = Cat.MSG_Error
                End If
            Else
                Empleado_Delete = "Conexión inválida"
            End If
        Catch ex As Exception
            Empleado_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina_Empleado_Huellas receives the full caller record in Col, not just the id, so the
    ''' caller must fill whatever fields that catalog method reads.
    ''' </summary>
    Public Function Empleado_Elimina_Huellas(pConexion As String, pDatos As TRegEmpleado) As String
        Empleado_Elimina_Huellas = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                Cat.Col = pDatos
                If Not Cat.Elimina_Empleado_Huellas() Then
                    Empleado_Elimina_Huellas = Cat.MSG_Error
                End If
            Else
                Empleado_Elimina_Huellas = "Conexion invalid!"
            End If
        Catch ex As Exception
            Empleado_Elimina_Huellas = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up an employee by Empleado_Id. As in Caja_ListKey, Nothing covers not found, rejected
    ''' connection and exception alike.
    ''' </summary>
    Public Function Empleado_ListKey(pConexion As String, pEmpleado_Id As Integer) As TRegEmpleado
        Empleado_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)

                Cat.Col.Empleado_Id = pEmpleado_Id

                If Cat.ListKey Then
                    Empleado_ListKey = Cat.Col
                End If
            End If
        Catch ex As Exception
            Empleado_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Nothing means the connection was rejected or an exception was thrown. Any other value is
    ''' exactly what Lista returned for pParam.
    ''' </summary>
    Public Function Empleado_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegEmpleado)
        Empleado_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                Empleado_Lista = Cat.Lista(pParam)
            End If
        Catch ex As Exception
            Empleado_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The employee id and the two Huella strings go to Actualizar_Empleado_Huellas as arguments,
    ''' so this method never fills the new catalog's Col.
    ''' </summary>
    Public Function Empleado_Actualizar_Empleado_Huellas(pConexion As String, pEmpleado_Id As Integer, pHuella1 As String, pHuella2 As String) As String
        Empleado_Actualizar_Empleado_Huellas = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                If Not Cat.Actualizar_Empleado_Huellas(pEmpleado_Id, pHuella1, pHuella2) Then
                    Empleado_Actualizar_Empleado_Huellas = Cat.MSG_Error
                End If
            Else
                Empleado_Actualizar_Empleado_Huellas = "Conexion invalida!"
            End If
        Catch ex As Exception
            Empleado_Actualizar_Empleado_Huellas = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the DataSet rule of Caja_List: it returns Cat.Data on success and a GenereDSError
    ''' set for a False result, a rejected connection or an exception.
    ''' </summary>
    Public Function Empleado_Lista_Empleados_Huella(pConexion As String) As DataSet
        Empleado_Lista_Empleados_Huella = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                If Cat.Lista_Empleados_Huella Then
                    Empleado_Lista_Empleados_Huella = Cat.Data
                Else
                    Empleado_Lista_Empleados_Huella = GenereDSError(Cat.MSG_Error)
                End If
            Else
                Empleado_Lista_Empleados_Huella = GenereDSError("Conexion invalida!")
            End If
        Catch ex As Exception
            Empleado_Lista_Empleados_Huella = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up an employee by Empleado_Identificador and has three outcomes: Cat.Data when
    ''' Valida_Empleado returns True; Nothing when the connection is rejected or Valida_Empleado
    ''' returns False; and a GenereDSError set only when an exception is thrown.
    ''' </summary>
    Public Function Empleado_Valida_Existencia(pConexion As String, pEmpleado_Identificador As String) As DataSet
        Empleado_Valida_Existencia = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TEmpleado(_Transaccion.Conexion)
                Cat.Col.Empleado_Identificador = pEmpleado_Identificador

                If Cat.Valida_Empleado Then
                    Empleado_Valida_Existencia = Cat.Data
                End If
            End If
        Catch ex As Exception
            Empleado_Valida_Existencia = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#Region "Licencia"
    ''' <summary>
    ''' Licence update with the same return values as Caja_Update: "" on success, MSG_Error,
    ''' connection text or exception text otherwise.
    ''' </summary>
    Public Function Licencia_Update(pConexion As String, pDatos As TRegLicencia) As String
        Licencia_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TLicencia(_Transaccion.Conexion)
                Cat.Col = pDatos
                If Not Cat.Modify Then
                    Licencia_Update = Cat.MSG_Error
                End If
            Else
                Licencia_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Licencia_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Keyed by the licence string alone. It returns Cat.Col only when ListKey returns True, and
    ''' Nothing otherwise.
    ''' </summary>
    Public Function Licencia_ListKey(pConexion As String, pLicencia As String) As TRegLicencia
        Licencia_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TLicencia(_Transaccion.Conexion)
                Cat.Col.Licencia = pLicencia
                If Cat.ListKey Then
                    Licencia_ListKey = Cat.Col
                End If
            End If
        Catch ex As Exception
            Licencia_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the licence rows for pParam, or a GenereDSError set when List fails, the connection
    ''' is rejected or an exception is thrown.
    ''' </summary>
    Public Function Licencia_List(pConexion As String, pParam As ParamFilter) As DataSet
        Licencia_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TLicencia(_Transaccion.Conexion)
                If Cat.List(pParam) Then
                    Licencia_List = Cat.Data
                Else
                    Licencia_List = GenereDSError(Cat.MSG_Error)
                End If
            Else
                Licencia_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Licencia_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper as Licencia_List with the same ParamFilter, but it calls List_Sucursal.
    ''' </summary>
    Public Function Licencia_List_Sucursal(pConexion As String, pParam As ParamFilter) As DataSet
        Licencia_List_Sucursal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TLicencia(_Transaccion.Conexion)
                If Cat.List_Sucursal(pParam) Then
                    Licencia_List_Sucursal = Cat.Data
                Else
                    Licencia_List_Sucursal = GenereDSError(Cat.MSG_Error)
                End If
            Else
                Licencia_List_Sucursal = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Licencia_List_Sucursal = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Typed-list counterpart of Licencia_List. Nothing means a rejected connection or an
    ''' exception, and any other value comes straight from Lista.
    ''' </summary>
    Public Function Licencia_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegLicencia)
        Licencia_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TLicencia(_Transaccion.Conexion)
                Licencia_Lista = Cat.Lista(pParam)
            End If
        Catch ex As Exception
            Licencia_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' pUsuarioId is passed directly to Lista_Por_Usuario, and Col is not used. Nothing comes back
    ''' on a rejected connection or an exception.
    ''' </summary>
    Public Function Licencia_Lista_Por_Usuario(pConexion As String, pUsuarioId As Integer) As List(Of TRegLicencia)
        Licencia_Lista_Por_Usuario = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TLicencia(_Transaccion.Conexion)
                Licencia_Lista_Por_Usuario = Cat.Lista_Por_Usuario(pUsuarioId)
            End If
        Catch ex As Exception
            Licencia_Lista_Por_Usuario = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Tarea Definicion"

    ''' <summary>
    ''' On success it returns "ID:" followed by Tarea_id read from Col after Insert; for example, an
    ''' id of 8 gives "ID:8". Otherwise it returns MSG_Error, the connection text or the exception
    ''' text.
    ''' </summary>
    Public Function TareaDefinicion_Insert(pConexion As String, pDatos As TRegTareaDefinicion) As String
        TareaDefinicion_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TTareaDefinicion(_Transaccion.Conexion)
                Cat.Col = pDatos
                If Not Cat.Insert Then
                    TareaDefinicion_Insert = Cat.MSG_Error
                Else
                    TareaDefinicion_Insert = "ID:" & Cat.Col.Tarea_id
                End If
            Else
                TareaDefinicion_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            TareaDefinicion_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Task-definition update: the whole record becomes Col, and "" means Modify succeeded.
    ''' </summary>
    Public Function TareaDefinicion_Update(pConexion As String, pDatos As TRegTareaDefinicion) As String
        TareaDefinicion_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TTareaDefinicion(_Transaccion.Conexion)
                Cat.Col = pDatos
                If Not Cat.Modify Then
                    TareaDefinicion_Update = Cat.MSG_Error
                End If
            Else
                TareaDefinicion_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            TareaDefinicion_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the three-part key Emp_id, Suc_id and Tarea_id, the only Col fields set before
    ''' Remove.
    ''' </summary>
    Public Function TareaDefinicion_Delete(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pTarea_id As Integer) As String
        TareaDefinicion_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cat As New WELVAVEX.Catalogos.TTareaDefinicion(_Transaccion.Conexion)
                Cat.Col.Emp_id = pEmp_id
                Cat.Col.Suc_id = pSuc_id
                Cat.Col.Tarea_id = pTarea_id
                If Not Cat.Remove Then
                    TareaDefinicion_Delete = Cat.MSG_Error
                End If
            Else
                TareaDefinicion_Delete = "Conexión inválida"
            End If
        Catch ex As Exception
            TareaDefinicion_Delete = ex.Message
        Finally
            ' As in every method here, the shared connection is closed whether Remove succeeded,
            ' failed or threw.
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region
End Class
