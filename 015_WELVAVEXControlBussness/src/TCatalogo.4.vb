' Exposes branch (sucursal) and warehouse (bodega) catalogue operations as thin wrappers over the
' TSucursal and TBodega business objects. Every public method follows the same path: check the
' caller's key with ValidarConexion, build a business object on the shared _Transaccion.Conexion,
' load key fields into its Col record or pass parameters straight through, call one business
' method, and turn its Boolean outcome into a return value. Reads return the object's Data or a
' list or record, while writes return an empty string on success and a message otherwise.
' Exceptions raised inside each Try become return values. Each Finally closes the shared
' connection, so every call leaves it closed for the next one.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Compras
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Inventario
Imports WELVAVEX.TESORERIA
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Reportes
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.INTERFAZ_CONTA
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.SAP
Imports WELVAVEX.SAT.CatalogoSAT
Imports WELVAVEX.Inventario.CEDI


Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "Vendedores Sucursal"
    ''' <summary>
    ''' Returns the active sellers selected by pParam. An invalid key leaves result as Nothing
    ''' because there is no Else branch. A business failure or an exception is returned as a dataset
    ''' built by GenereDSError, so callers must check for both Nothing and an error dataset.
    ''' </summary>
    Public Function Sucursal_Obtener_Vendedores(pConexion As String, pParam As ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)

                ' The Boolean from ObtenerVendedoresActivos chooses the shape of the result: the
                ' object's Data when it is True, and an error dataset carrying MSG_Error when it
                ' is False.
                If Sucursal.ObtenerVendedoresActivos(pParam) Then
                    result = Sucursal.Data
                Else
                    result = GenereDSError(Sucursal.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            ' The connection is closed whichever branch ran, including when validation failed or
            ' an exception was caught. Each later call therefore works with a connection that is
            ' closed at the end of its own call.
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Saves the active sellers of one company and branch. An empty string means success. Any other
    ''' value is the text to show: the business object's MSG_Error, the invalid-key text, or an
    ''' exception message.
    ''' </summary>
    Public Function Sucursal_Guardar_Vendedores(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)

                ' Only the first table of pDatos is handed over. If pDatos is Nothing or holds no
                ' tables, the access throws, and the exception's message is returned instead of a
                ' save result.
                If Not Sucursal.SalvarVendedoresActivos(pEmp_Id, pSuc_Id, pDatos.Tables(0)) Then
                    result = Sucursal.MSG_Error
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
    ''' <summary>
    ''' Lists the CEDIs linked to one branch. Unlike most readers here, it also returns an error
    ''' dataset, not Nothing, when the key is invalid, so every failure of this method has the same
    ''' shape.
    ''' </summary>
    Public Function Sucursal_Obtener_Cedis_X_Sucursal(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                ' The company and branch ids travel in the Col record. Obtener_Cedis_X_Sucursal
                ' takes no arguments, so these two assignments must come before the call.
                Sucursal.Col.Emp_Id = pEmp_Id
                Sucursal.Col.Suc_Id = pSuc_Id

                If Sucursal.Obtener_Cedis_X_Sucursal() Then
                    result = Sucursal.Data
                Else
                    result = GenereDSError(Sucursal.MSG_Error)
                End If
            Else
                result = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Copies information from an origin branch and warehouse to a destination branch and
    ''' warehouse, with pCopiarEn and pRegBodega passed through unchanged. It returns an empty
    ''' string on success and a message otherwise.
    ''' </summary>
    Public Function Sucursal_Copiar_Informacion(pConexion As String, pCopiarEn As Integer, pEmp_Id As Integer, pSucOrigen_Id As Integer, pBodegaOrigen_Id As Integer, pSucDestino_Id As Integer, pBodegaDestino_Id As Integer, pRegBodega As TRegBodega) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                ' Only the origin branch is placed in Col. The destination branch and both
                ' warehouse ids go to Copiar_Informacion as arguments, so swapping origin and
                ' destination means changing both places.
                Sucursal.Col.Suc_Id = pSucOrigen_Id

                If Not Sucursal.Copiar_Informacion(pCopiarEn, pBodegaOrigen_Id, pSucDestino_Id, pBodegaDestino_Id, pRegBodega) Then
                    result = Sucursal.MSG_Error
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
    ''' Lists branches of the company other than pSuc_Id. It returns Nothing on an invalid key and
    ''' an error dataset on a failure or an exception.
    ''' </summary>
    Public Function Sucursal_Lista_Excluyendo_Actual(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                Sucursal.Col.Suc_Id = pSuc_Id

                If Sucursal.Lista_Suc_Excluyendo_Actual() Then
                    result = Sucursal.Data
                Else
                    result = GenereDSError(Sucursal.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Lists the chain and supplier relations of one CEDI, returning Nothing on an invalid key and
    ''' an error dataset on a failure or an exception.
    ''' </summary>
    Public Function Lista_Relacion_Cadena_Proveedor_CEDI(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                ' The CEDI id is carried in the Suc_Id field of Col. There is no separate CEDI
                ' field here, so the business method reads the CEDI from Suc_Id.
                Sucursal.Col.Suc_Id = pCedi_Id

                If Sucursal.Lista_Relacion_Cadena_Proveedor_CEDI() Then
                    result = Sucursal.Data
                Else
                    result = GenereDSError(Sucursal.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Saves chain and supplier relations for a CEDI. It returns an empty string on success and a
    ''' message otherwise.
    ''' </summary>
    Public Function Sucursal_Guardar_Relacion_Cadena_Proveedor(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pDatos As DataSet) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                Sucursal.Col.Suc_Id = pCedi_Id
                ' The whole dataset, not just one table, is handed over through the Data property.
                ' It must be set before Guardar_Relacion_Cadena_Proveedor runs, because that call
                ' takes no arguments.
                Sucursal.Data = pDatos


                If Not Sucursal.Guardar_Relacion_Cadena_Proveedor() Then
                    result = Sucursal.MSG_Error
                End If
            Else
                ' This method group reports an invalid key with a Spanish message, while the
                ' branch and warehouse writers above use "Conexion invalid!". Callers that compare
                ' the text must allow for both.
                result = "La conexión no es valida"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Like its neighbours, this method returns an error dataset on an exception and Nothing for an
    ''' invalid key. A business failure also returns an error dataset, so callers must handle both shapes.
    ''' </summary>
    Public Function Lista_Relacion_Sucursal_Cliente_CEDI(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                ' Here too the CEDI id goes into Suc_Id before the parameterless list call.
                Sucursal.Col.Suc_Id = pCedi_Id

                If Sucursal.Lista_Relacion_Sucursal_Cliente_CEDI() Then
                    result = Sucursal.Data
                Else
                    result = GenereDSError(Sucursal.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Saves branch and client relations for a CEDI, with the dataset passed through Data. It
    ''' follows the same result rules as the chain and supplier save above.
    ''' </summary>
    Public Function Sucursal_Guardar_Relacion_Sucursal_Cliente(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pDatos As DataSet) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                Sucursal.Col.Suc_Id = pCedi_Id
                Sucursal.Data = pDatos


                If Not Sucursal.Guardar_Relacion_Sucursal_Cliente() Then
                    result = Sucursal.MSG_Error
                End If
            Else
                result = "La conexión no es valida"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes one branch and client relation. An empty string means it succeeded.
    ''' </summary>
    Public Function Sucursal_Eliminar_Relacion_Sucursal_Cliente(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSucursal_Id As Integer) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                ' In this method the CEDI id goes into Cadena_Id and the branch id into Suc_Id.
                ' The list and save methods instead put the CEDI id in Suc_Id, so the field
                ' meanings depend on which business method is called.
                Sucursal.Col.Cadena_Id = pCedi_Id
                Sucursal.Col.Suc_Id = pSucursal_Id


                If Not Sucursal.Eliminar_Relacion_Sucursal_Cliente() Then
                    result = Sucursal.MSG_Error
                End If
            Else
                result = "La conexión no es valida"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns the client associated with a CEDI as an Integer. A result of 0 comes back on an
    ''' invalid key, a business failure or an exception, so a genuine Cliente_Asociado of 0 cannot
    ''' be told apart from an error.
    ''' </summary>
    Public Function Sucursal_Consultar_Cliente_x_Cedi(pConexion As String, pParam As ParamFilter) As Integer
        Dim result As Integer = 0

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)

                If Sucursal.Consultar_Cliente_x_Cedi(pParam) Then
                    ' Cliente_Asociado is read only after Consultar_Cliente_x_Cedi returns True.
                    ' Otherwise the initial 0 stays.
                    result = Sucursal.Cliente_Asociado
                End If
            End If

        Catch ex As Exception
            result = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Deletes one chain and supplier relation, identified by company, chain, branch and supplier.
    ''' </summary>
    Public Function Sucursal_Eliminar_Relacion_Cadena_Proveedor(pConexion As String, pEmp_Id As Integer, pCadena_Id As Integer, pSucursal_Id As Integer, pProv_Id As Integer) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim Sucursal As New TSucursal(_Transaccion.Conexion)
                Sucursal.Col.Emp_Id = pEmp_Id
                Sucursal.Col.Cadena_Id = pCadena_Id
                Sucursal.Col.Suc_Id = pSucursal_Id


                ' The supplier id is the only key passed as an argument. Company, chain and branch
                ' must already be in Col, so the three assignments above must stay ahead of this
                ' call.
                If Not Sucursal.Eliminar_Relacion_Cadena_Proveedor(pProv_Id) Then
                    result = Sucursal.MSG_Error
                End If
            Else
                result = "La conexión no es valida"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
#Region "TM_Sucursal_TipoSucursal"
    ''' <summary>
    ''' Lists branch types for a user record instead of a bare key. A Nothing pUsuario makes the
    ''' Llave access throw, and that exception is returned as an error dataset.
    ''' </summary>
    Public Function Sucursal_List_TipoSucursal(pUsuario As TRegSegUsuario, pParam As ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pUsuario.Llave) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)
                ' The full user record is attached to the business object before List_TipoSucursal
                ' runs, so that call can use the caller's identity in addition to pParam.
                oObjetoNegocio.Usuario = pUsuario

                If oObjetoNegocio.List_TipoSucursal(pParam) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

#End Region
#Region "SucursalesXTipoSucursal"
    ''' <summary>
    ''' Lists branches grouped by branch type according to pParam. It returns Nothing on an invalid
    ''' key and an error dataset otherwise on failure.
    ''' </summary>
    Public Function Sucursal_ListXTipoSucursal(pLlave As String, pParam As ParamFilter) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pLlave) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)
                If oObjetoNegocio.ObtenerSucursalesXTipoSucursal(pParam) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
#End Region

#Region "Tesoreria"
    ''' <summary>
    ''' Lists treasury branches for a user, passing pSucursales and pFiltro through as strings
    ''' without parsing them. It returns Nothing on an invalid key and an error dataset on a failure
    ''' or an exception.
    ''' </summary>
    Public Function Tesoreria_Sucursal_List(pConexion As String, pUsuario As Integer, pSucursales As String, pFiltro As String) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_Sucursal_List(pUsuario, pSucursales, pFiltro) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists treasury locations for the given user id. The result rules are the same as for the
    ''' treasury branch list.
    ''' </summary>
    Public Function Tesoreria_Localizacion_List(pConexion As String, pUsuario As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_Localizacion_List(pUsuario) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Lists treasury projection targets for the user, through the same wrapper pattern as the
    ''' other treasury readers.
    ''' </summary>
    Public Function Tesoreria_Proyeccion_Meta_List(pConexion As String, pUsuario As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_Proyeccion_Meta_List(pUsuario) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Lists treasury values for the user. An invalid key yields Nothing, and a failure or an
    ''' exception yields an error dataset.
    ''' </summary>
    Public Function Tesoreria_Valores_List(pConexion As String, pUsuario As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_Valores_List(pUsuario) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Lists treasury projections for the user id passed in.
    ''' </summary>
    Public Function Tesoreria_Proyeccion_List(pConexion As String, pUsuario As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_Proyeccion_List(pUsuario) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Lists treasury withdrawals for the user id passed in, with the usual Nothing or
    ''' error-dataset outcomes.
    ''' </summary>
    Public Function Tesoreria_Retiros_List(pConexion As String, pUsuario As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_Retiros_List(pUsuario) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Lists treasury maximum amounts for the user id passed in.
    ''' </summary>
    Public Function Tesoreria_MontoMaximo_List(pConexion As String, pUsuario As Integer) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_MontoMaximo_List(pUsuario) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns the default treasury location. It is the only treasury reader that takes no user id,
    ''' so it depends on nothing but the key.
    ''' </summary>
    Public Function Tesoreria_UbicacionDefecto(pConexion As String) As DataSet
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TSucursal(_Transaccion.Conexion)

                If oObjetoNegocio.Tesoreria_UbicacionDefecto() Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
#End Region


#Region "Bodegas"
    ' Evento Insert de la entidad: TC_Bodega
    Public Function Bodega_Insert(pConexion As String, pDatos As TRegBodega) As String
        ' On success the result is not empty but an "ID:" prefix followed by the new id, for
        ' example "ID:12" when Col.Bodega_Id ends up as 12. Callers must test for that prefix
        ' rather than for an empty string.
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                ' The caller's record replaces the business object's Col outright, so every field
                ' Insert uses must already be filled in pDatos.
                oObjetoNegocio.Col = pDatos

                If Not oObjetoNegocio.Insert() Then
                    result = oObjetoNegocio.MSG_Error
                Else
                    ' Bodega_Id is read from Col after Insert returns. Whatever value Insert
                    ' leaves there is the one reported to the caller.
                    result = "ID:" & oObjetoNegocio.Col.Bodega_Id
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

    ' Evento Update de la entidad: TC_Bodega
    Public Function Bodega_Update(pConexion As String, pDatos As TRegBodega) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                ' As with insert, the full record from the caller becomes Col before Modify, so
                ' fields left empty in pDatos are passed on as they are.
                oObjetoNegocio.Col = pDatos

                If Not oObjetoNegocio.Modify() Then
                    result = oObjetoNegocio.MSG_Error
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

    ' Evento Delete de la entidad: TC_Bodega
    Public Function Bodega_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer) As String
        ' Deletes a warehouse through Remove, using only the three key fields. An empty string
        ' means success.
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                oObjetoNegocio.Col.Emp_Id = pEmp_Id
                oObjetoNegocio.Col.Suc_Id = pSuc_Id
                ' Only Emp_Id, Suc_Id and Bodega_Id are set. All other fields of the freshly built
                ' Col stay at their defaults when Remove runs.
                oObjetoNegocio.Col.Bodega_Id = pBodega_Id


                If Not oObjetoNegocio.Remove() Then
                    result = oObjetoNegocio.MSG_Error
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
    Public Function Bodega_Delete_FK(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer) As String
        ' Same key setup as Bodega_Delete, but it calls the business object's Eliminar instead of
        ' Remove. Choosing between the two methods chooses which business routine runs.
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                oObjetoNegocio.Col.Emp_Id = pEmp_Id
                oObjetoNegocio.Col.Suc_Id = pSuc_Id
                oObjetoNegocio.Col.Bodega_Id = pBodega_Id


                If Not oObjetoNegocio.Eliminar() Then
                    result = oObjetoNegocio.MSG_Error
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

    ' Evento ListKey de la entidad: TC_Bodega
    Public Function Bodega_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer) As TRegBodega
        ' Fetches one warehouse by its three-part key. It returns Nothing on an invalid key, when
        ' ListKey reports False, or on an exception.
        Dim result As TRegBodega = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                oObjetoNegocio.Col.Emp_Id = pEmp_Id
                oObjetoNegocio.Col.Suc_Id = pSuc_Id
                oObjetoNegocio.Col.Bodega_Id = pBodega_Id

                If oObjetoNegocio.ListKey() Then
                    ' The returned record is the business object's own Col, filled by ListKey, not
                    ' a separate record built here.
                    result = oObjetoNegocio.Col
                End If
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ' Evento List de la entidad: TC_Bodega
    Public Function Bodega_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegBodega)
        ' Calls ListSucursal exactly as Bodega_ListSucursal does, so both return the same list for
        ' the same filter. An invalid key or an exception yields Nothing.
        Dim result As List(Of TRegBodega) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                result = oObjetoNegocio.ListSucursal(pParam)
            End If

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    Public Function Bodega_ListSucursal(pConexion As String, pParam As ParamFilter) As List(Of TRegBodega)
        ' Returns whatever list ListSucursal produces for pParam. Nothing means an invalid key or
        ' an exception.
        Dim result As List(Of TRegBodega) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                result = oObjetoNegocio.ListSucursal(pParam)
            End If

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Función para listar las bodegas filtrando por nivel de seguridad de usuario
    ''' </summary>
    Public Function Bodega_ListXNiveles(pLlave As String, pParam As ParamFilter) As DataSet
        ' The dataset comes from ObtenerBodegasXNiveles. An invalid key returns Nothing, while a
        ' business failure or an exception returns an error dataset.
        Dim result As DataSet = Nothing

        Try
            If ValidarConexion(pLlave) Then
                Dim oObjetoNegocio As New TBodega(_Transaccion.Conexion)
                If oObjetoNegocio.ObtenerBodegasXNiveles(pParam) Then
                    result = oObjetoNegocio.Data
                Else
                    result = GenereDSError(oObjetoNegocio.MSG_Error)
                End If
            End If

        Catch ex As Exception
            result = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
#End Region


End Class
