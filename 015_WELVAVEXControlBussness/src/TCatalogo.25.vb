' Business-layer entry points for wallet plans (monedero) and for article positions in warehouses.
' Each one takes a connection string and hands the work to one catalog manager. Every method
' follows the same sequence: ValidarConexion gates the call, a new manager is built over
' _Transaccion.Conexion, the manager does the work, and the Finally block closes that connection
' on every path. How failure shows depends on the return type. DataSet methods return
' GenereDSError output, String methods return an error text, list and record methods return
' Nothing, and ExisteCadenaAsociadaMonedero rethrows. The only state shared between calls is
' _Transaccion.
Imports Welvavex.Parametros
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoDatos.TDataBase
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Barcode
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Catalogos.Categorias
Imports WELVAVEX.Catalogos.Politicas
Imports WELVAVEX.Catalogos.ScriptsCorreos
Imports WELVAVEX.Catalogos.Servicios
Imports WELVAVEX.Catalogos.ServiciosVenta


Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "Monedero Plan"

#Region "Monedero"
    ''' <summary>
    ''' Returns the articles tied to a wallet plan as a DataSet. A failed query, a rejected
    ''' connection and an exception each produce a DataSet from GenereDSError rather than Nothing.
    ''' Callers must therefore inspect the returned contents to detect an error, not test for
    ''' Nothing.
    ''' </summary>
    Public Function Monedero_ConsultaArticulosAsociados(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The manager is created only after ValidarConexion returns True. It takes its
                ' connection from _Transaccion, the same connection the Finally block closes.
                Dim ManTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                If ManTable.ConsultarArticulosAsociadosPlanMonedero(pParam) Then
                    ds = ManTable.Data
                Else
                    ds = GenereDSError(ManTable.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            ' Runs on success, failure and exception alike, including when ValidarConexion
            ' rejected the string. Each public call therefore leaves the shared connection closed,
            ' and a caller cannot keep it open across two of these methods.
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Same flow as Monedero_ConsultaArticulosAsociados, but asks the manager for the categories
    ''' attached to the plan. The filter goes through unchanged, so the plan and company used depend
    ''' entirely on pParam.
    ''' </summary>
    Public Function Monedero_DevuelveCategoriasAsociadas(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim ManTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                If ManTable.DevuelveCategoriasAsociadosPlanMonedero(pParam) Then
                    ds = ManTable.Data
                Else
                    ds = GenereDSError(ManTable.MSG_Error)
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

#End Region

#Region "MonederoPlanCategoria"
    ''' <summary>
    ''' Unlike the DataSet methods, this list form carries no error text. A rejected connection, a
    ''' failed conversion and any exception all yield Nothing, so Nothing means the read did not
    ''' happen, not that there are no categories.
    ''' </summary>
    Public Function MonederoPlanCategoria_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegMonederoPlanCategoria)
        Dim Lista As List(Of TRegMonederoPlanCategoria) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Op As New WELVAVEX.Catalogos.TMonederoPlanCategoria(_Transaccion.Conexion)
                ' CInt narrows the filter's Id into the record's plan key; a value the conversion
                ' cannot handle throws, and the catch turns it into Nothing. The same filter is
                ' also passed to Lista, so both the key fields on Col and pParam reach the
                ' manager.
                Op.Col.Monedero_Id = CInt(pParam.Id)
                Op.Col.Empresa_Id = pParam.Empresa
                Lista = Op.Lista(pParam)
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista
    End Function
#End Region

    ''' <summary>
    ''' Only the first table of pDatos reaches the manager; any further tables are ignored. A
    ''' Nothing DataSet, or one with no tables, throws inside the Try, and the exception text is
    ''' returned. An empty string means the manager reported success.
    ''' </summary>
    Public Function Monedero_ActualizarPorcentajes(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim ManTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                If Not ManTable.ActualizarPorcentajes(pDatos.Tables(0)) Then
                    msg = ManTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Company and plan are set on Col, while the article id goes to RemoveArticulo as an argument.
    ''' Both Col fields must be set before the call for the removal to apply to that plan of that
    ''' company.
    ''' </summary>
    Public Function Monedero_DeleteArticulo(ByVal pConexion As String, pEmp_id As Integer, pMonedero_id As Integer, pArticuloId As String) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                manTable.Col.Emp_id = pEmp_id
                manTable.Col.Monedero_id = pMonedero_id
                If Not manTable.RemoveArticulo(pArticuloId) Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' The company id is passed straight to ListaTarjetas instead of through Col, unlike
    ''' Monedero_ReiniciarTarjetas. Success returns manTable.Data, and each failure returns a
    ''' GenereDSError DataSet.
    ''' </summary>
    Public Function Monedero_ListaTarjetas(ByVal pConexion As String, pEmp_id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                If Not manTable.ListaTarjetas(pEmp_id) Then
                    ds = GenereDSError(manTable.MSG_Error)
                Else
                    ds = manTable.Data
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' The plan variant passes pMonedero_Id as a second argument. Error handling is the same as in
    ''' Monedero_ListaTarjetas.
    ''' </summary>
    Public Function Monedero_ListaTarjetas_Plan(ByVal pConexion As String, pEmp_id As Integer, pMonedero_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                If Not manTable.ListaTarjetas_Plan(pEmp_id, pMonedero_Id) Then
                    ds = GenereDSError(manTable.MSG_Error)
                Else
                    ds = manTable.Data
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' The reset is scoped only by Emp_id on Col. Monedero_ReiniciarTarjetas_Plan also sets
    ''' Monedero_id to limit the reset to one plan. An empty result means success.
    ''' </summary>
    Public Function Monedero_ReiniciarTarjetas(ByVal pConexion As String, pEmp_id As Integer) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                manTable.Col.Emp_id = pEmp_id
                If Not manTable.ReiniciarTarjetas() Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Both keys are placed on Col before ReiniciarTarjetas_Plan runs, so the manager sees company
    ''' and plan together.
    ''' </summary>
    Public Function Monedero_ReiniciarTarjetas_Plan(ByVal pConexion As String, pEmp_id As Integer, pMonedero_Id As Integer) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoPlan(_Transaccion.Conexion)
                manTable.Col.Emp_id = pEmp_id
                manTable.Col.Monedero_id = pMonedero_Id
                If Not manTable.ReiniciarTarjetas_Plan() Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

#Region "Monedero Plan Sucursal"
    ''' <summary>
    ''' Nothing is returned for a rejected connection and for any exception, so callers cannot tell
    ''' an empty result from a failure.
    ''' </summary>
    Public Function PlanMonederoSucursal_ListaSucursal(ByVal pConexion As String, ByVal pEmpresa_Id As Long, ByVal pMonedero_Id As Long) As List(Of TRegMonederoPlanSucursal)
        Dim Lista As List(Of TRegMonederoPlanSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Op As New TMonederoPlanSucursal(_Transaccion.Conexion)
                ' Both ids arrive as Long, but CInt narrows them for Col. A value above
                ' 2147483647, for example 3000000000, raises OverflowException, which the catch
                ' turns into Nothing, the same result as a rejected connection.
                Op.Col.Monedero_Id = CInt(pMonedero_Id)
                Op.Col.Empresa_Id = CInt(pEmpresa_Id)
                Lista = Op.Lista_Localizacion()
            End If
        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista
    End Function
    ''' <summary>
    ''' The whole list goes to SalvarLocalizacion in one call. Nothing is set on Col here, so any
    ''' keys come from the records themselves. An empty string means success.
    ''' </summary>
    Public Function PlanMonederoSucursal_InsertarListaSucursal(ByVal pConexion As String, ByVal pListaSuc As List(Of TRegMonederoPlanSucursal)) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New TMonederoPlanSucursal(_Transaccion.Conexion)
                If Not manTable.SalvarLocalizacion(pListaSuc) Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return msg
    End Function
#End Region
#Region "Monedero Plan Por Cadena"
    ''' <summary>
    ''' On success the result is "ID:" followed by manTable.Col.Id, so a non-empty string is not by
    ''' itself an error. Callers must check for the "ID:" prefix. For example, when Col.Id holds 15
    ''' after Insert, the result is "ID:15".
    ''' </summary>
    Public Function MonederoXCadena_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMonederoPlanXCadena) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoXCadena(_Transaccion.Conexion)
                manTable.Col = pDatos
                ' Col is assigned before this check, so ExisteCadenaAsociada works from the
                ' caller's record. ExisteCadenaAsociadaMonedero sets Cadena_Id and Cliente_Id
                ' before the same call. When an association already exists, Insert is skipped and
                ' a fixed message is returned instead.
                If Not manTable.ExisteCadenaAsociada Then
                    If manTable.Insert() Then
                        msg = "ID:" & manTable.Col.Id
                    Else
                        msg = manTable.MSG_Error
                    End If
                Else
                    msg = "Existe una cadena asociada a ese cliente"
                End If
            Else
                ' This region returns "Conexion invalid!", while other methods return "Conexión
                ' inválida" or "Conexión inválida!". A caller that compares the text must accept
                ' all three forms.
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Deletes by the association Id alone; no other Col field is set. An empty string means
    ''' success.
    ''' </summary>
    Public Function MonederoXCadena_Delete(ByVal pConexion As String, ByVal pMonederoXCadena_Id As Integer) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoXCadena(_Transaccion.Conexion)
                manTable.Col.Id = pMonederoXCadena_Id

                If Not manTable.Remove Then
                    msg = manTable.MSG_Error
                End If

            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' On a successful ListKey, returns Col, the record the manager worked on. Nothing covers not
    ''' found, a rejected connection and an exception alike. The argument is used as the association
    ''' Id despite its parameter name.
    ''' </summary>
    Public Function MonederoXCadena_ListKey(ByVal pConexion As String, ByVal pAsegXCadena_Id As Integer) As WELVAVEX.AccesoTablas.TRegMonederoPlanXCadena
        Dim reg As WELVAVEX.AccesoTablas.TRegMonederoPlanXCadena = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Mantable As New WELVAVEX.Catalogos.TMonederoXCadena(_Transaccion.Conexion)
                Mantable.Col.Id = pAsegXCadena_Id
                If Mantable.ListKey Then
                    reg = Mantable.Col
                End If
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return reg
    End Function

    ''' <summary>
    ''' False covers two cases: no association and a rejected connection. An exception is passed
    ''' on to the caller. A caller cannot tell the two apart, so False alone does not show that the
    ''' pair is free.
    ''' </summary>
    Public Function ExisteCadenaAsociadaMonedero(pConexion As String, pCadena_Id As Integer, pCliente_Id As Integer) As Boolean
        Dim result As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoXCadena(_Transaccion.Conexion)
                manTable.Col.Cadena_Id = pCadena_Id
                manTable.Col.Cliente_Id = pCliente_Id
                result = manTable.ExisteCadenaAsociada
            End If
        Catch ex As Exception
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' The filter passes through unchanged. Nothing is returned both for a rejected connection and
    ''' for an exception.
    ''' </summary>
    Public Function MonederoXCadena_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegMonederoPlanXCadena)
        Dim lista As List(Of TRegMonederoPlanXCadena) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Manager As New WELVAVEX.Catalogos.TMonederoXCadena(_Transaccion.Conexion)
                lista = Manager.Lista(pParam)
            End If
        Catch ex As Exception
            lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function
    ''' <summary>
    ''' Looks the association up by the plan and chain pair through ListKey_Cliente rather than by
    ''' Id. Nothing has the same meanings as in MonederoXCadena_ListKey.
    ''' </summary>
    Public Function MonederoXCadena_ListKey_Cliente(ByVal pConexion As String, ByVal pMonedero_Id As Integer, ByVal pCadena_Id As Integer) As WELVAVEX.AccesoTablas.TRegMonederoPlanXCadena
        Dim reg As WELVAVEX.AccesoTablas.TRegMonederoPlanXCadena = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Mantable As New WELVAVEX.Catalogos.TMonederoXCadena(_Transaccion.Conexion)
                Mantable.Col.Monedero_Id = pMonedero_Id
                Mantable.Col.Cadena_Id = pCadena_Id
                If Mantable.ListKey_Cliente Then
                    reg = Mantable.Col
                End If
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return reg
    End Function
#End Region

#Region "Monedero Plan Articulos Excluidos"
    ''' <summary>
    ''' Lista is called without the filter. Only Empresa and Id from pParam reach the manager,
    ''' through Col, so other filter fields have no effect here. Nothing again covers both a
    ''' rejected connection and an exception.
    ''' </summary>
    Public Function MonederoPlanArticuloExcluido_Lista(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegMonederoPlanArticuloExcluido)
        Dim List As List(Of TRegMonederoPlanArticuloExcluido) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Op As New WELVAVEX.Catalogos.TMonederoArticuloExcluido(_Transaccion.Conexion)
                Op.Col.Emp_Id = pParam.Empresa
                Op.Col.Monedero_Id = CInt(pParam.Id)
                List = Op.Lista
            End If
        Catch ex As Exception
            List = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return List
    End Function
    ''' <summary>
    ''' On success the message is "ID:" plus the Monedero_Id held by Col after Insert. For example,
    ''' a record for plan 7 yields "ID:7". Any other non-empty text is an error.
    ''' </summary>
    Public Function MonederoPlanArticuloExcluido_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMonederoPlanArticuloExcluido) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoArticuloExcluido(_Transaccion.Conexion)
                manTable.Col = pDatos
                If manTable.Insert() Then
                    msg = "ID:" & manTable.Col.Monedero_Id
                Else
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Company, plan and article id are all placed on Col before Remove, so all three reach the
    ''' manager. An empty string means success.
    ''' </summary>
    Public Function MonederoPlanArticuloExcluido_Delete(ByVal pConexion As String, pEmp_Id As Integer, pMonedero_Id As Integer, pArticulo_Id As String) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoArticuloExcluido(_Transaccion.Conexion)
                manTable.Col.Emp_Id = pEmp_Id
                manTable.Col.Monedero_Id = pMonedero_Id
                manTable.Col.Articulo_Id = pArticulo_Id
                If Not manTable.Remove Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function
#End Region

#Region "TarjetasActivas"
    ''' <summary>
    ''' Unlike the other inserts in this file, success returns an empty string rather than an "ID:"
    ''' message, so no new id reaches the caller.
    ''' </summary>
    Public Function MonederoTarjetasActivas_Insert(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMonederoTarjetaActiva) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoTarjetaActiva(_Transaccion.Conexion)
                manTable.Col = pDatos
                If Not manTable.Insert() Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function
    ''' <summary>
    ''' Modify works from the caller's whole record placed on Col. An empty string means success,
    ''' and anything else is the manager's error or the exception text.
    ''' </summary>
    Public Function MonederoTarjetasActivas_Update(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegMonederoTarjetaActiva) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoTarjetaActiva(_Transaccion.Conexion)
                manTable.Col = pDatos
                If Not manTable.Modify() Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function
    ''' <summary>
    ''' Removal uses Emp_id and MonederoAct_id set on Col; the other Col fields are left unset.
    ''' </summary>
    Public Function MonederoTarjetasActivas_Delete(ByVal pConexion As String, pEmp_id As Integer, pMonederoAct_id As Integer) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoTarjetaActiva(_Transaccion.Conexion)
                manTable.Col.Emp_id = pEmp_id
                manTable.Col.MonederoAct_id = pMonederoAct_id
                If Not manTable.Remove Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Returns the record only when ListKey succeeds. Nothing is returned when nothing is found,
    ''' when the connection is rejected and when an exception occurs.
    ''' </summary>
    Public Function MonederoTarjetasActivas_ListKey(ByVal pConexion As String, pEmp_id As Integer, pMonederoAct_id As Integer) As WELVAVEX.AccesoTablas.TRegMonederoTarjetaActiva
        Dim pRegistro As WELVAVEX.AccesoTablas.TRegMonederoTarjetaActiva = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoTarjetaActiva(_Transaccion.Conexion)
                manTable.Col.Emp_id = pEmp_id
                manTable.Col.MonederoAct_id = pMonederoAct_id

                If manTable.ListKey Then
                    pRegistro = manTable.Col
                End If
            End If
        Catch ex As Exception
            pRegistro = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pRegistro
    End Function
    ''' <summary>
    ''' The manager method here is List rather than Lista. Failures come back as a GenereDSError
    ''' DataSet, never as Nothing.
    ''' </summary>
    Public Function MonederoTarjetasActivas_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoTarjetaActiva(_Transaccion.Conexion)
                If Not manTable.List(pParam) Then
                    ds = GenereDSError(manTable.MSG_Error)
                Else
                    ds = manTable.Data
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function
#End Region

    ''' <summary>
    ''' Reads through TMonederoTarjeta, not TMonederoTarjetaActiva, so the rows come from a
    ''' different manager than MonederoTarjetasActivas_List. Errors follow the same DataSet pattern.
    ''' </summary>
    Public Function MonederoTarjetas_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TMonederoTarjeta(_Transaccion.Conexion)
                If Not manTable.Lista(pParam) Then
                    ds = GenereDSError(manTable.MSG_Error)
                Else
                    ds = manTable.Data
                End If
            Else
                ds = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

#End Region
#Region "PREFERENCIA POSICION"

    ''' <summary>
    ''' The caller's warehouse-article record goes on Col, and Actualiza_Posicion_Normal works from
    ''' it. An empty string means success.
    ''' </summary>
    Public Function actualiza_Posicion_Normal_Articulo(pConexion As String, pAxB As WELVAVEX.AccesoTablas.TRegArticuloXBodega) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                manTable.Col = pAxB
                If manTable.Actualiza_Posicion_Normal() = False Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function
    ''' <summary>
    ''' The overflow counterpart of actualiza_Posicion_Normal_Articulo. It has the same inputs and
    ''' the same result convention, but calls Actualiza_Posicion_OverFlow.
    ''' </summary>
    Public Function actualiza_Posicion_Overflow_Articulo(pConexion As String, pAxB As WELVAVEX.AccesoTablas.TRegArticuloXBodega) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                manTable.Col = pAxB
                If manTable.Actualiza_Posicion_OverFlow = False Then
                    msg = manTable.MSG_Error
                End If
            Else
                msg = "Conexión inválida!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return msg
    End Function
    ''' <summary>
    ''' Lists an article's positions from the filter. Failures return a GenereDSError DataSet,
    ''' including the "Conexion invalid!" text on a rejected connection.
    ''' </summary>
    Public Function List_Posicion_Articulo(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                If Not manTable.List_Posicion_Articulo(pParam) Then
                    ds = GenereDSError(manTable.MSG_Error)
                Else
                    ds = manTable.Data
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Lists the articles held in a position, using the filter as given. Errors come back in the
    ''' DataSet, as in List_Posicion_Articulo.
    ''' </summary>
    Public Function Lista_Articulo_En_Posicion(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                If Not manTable.Lista_Articulo_En_Posicion(pParam) Then
                    ds = GenereDSError(manTable.MSG_Error)
                Else
                    ds = manTable.Data
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' The overflow counterpart of Lista_Articulo_En_Posicion, with the same filter, result and
    ''' error handling.
    ''' </summary>
    Public Function Lista_Articulo_En_Posicion_OverFlow(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim manTable As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)
                If Not manTable.Lista_Articulo_En_Posicion_OverFlow(pParam) Then
                    ds = GenereDSError(manTable.MSG_Error)
                Else
                    ds = manTable.Data
                End If
            Else
                ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

#End Region

End Class
