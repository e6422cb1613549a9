' Maintains receptor records through TReceptor_FE, which is always given two connections: the FE
' transaction held in _Transaccion_FE first, and the inherited _Transaccion second. Write methods
' report their outcome as a string: "ID:" plus the record Id after an insert or upsert, empty
' after a successful update or remove, MSG_Error when the data object returns False, or the
' exception message. Lookup and list methods return Nothing on any failure, while Receptor_Exists
' rethrows. Receptor_Inserta and Receptor_Modifica also copy the formatted identification onto a
' customer, chain or supplier record chosen by pParametros.Filtro. Every method closes both
' connections in Finally.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Public Class TReceptorFE
    Inherits TControlBusiness

    ''' <summary>
    ''' Second transaction, created in the constructor from GalvoVel.LDSistemaFE; its connection is
    ''' closed together with the inherited one at the end of every method.
    ''' </summary>
    Protected _Transaccion_FE As TTransaction

    Public Sub New()
        MyBase.New(GalvoVel.LD)
        ' The base gets GalvoVel.LD while this field gets the LDSistemaFE name as text with an
        ' empty second argument, so the class holds one transaction per identifier.
        _Transaccion_FE = New TTransaction(GalvoVel.LDSistemaFE.ToString, "")
    End Sub

    ''' <summary>
    ''' Upsert keyed on the formatted identification: an existing receptor is updated and a new one
    ''' inserted, and both paths return "ID:" plus Col.Id read after the call, e.g. "ID:15" when
    ''' Col.Id ends as 15.
    ''' </summary>
    Public Function Receptor_Insert(pConexion As String, pDatos As TRegReceptor) As String
        Dim LResult As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim m_Emisor As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion) With {.Col = pDatos}

                ' This existence test is the only thing deciding between Update and Insert, so a
                ' receptor whose formatted identification is already stored is never inserted
                ' twice through this method.
                If m_Emisor.ListKey_Con_Formato_Existe Then
                    If m_Emisor.Update() Then
                        LResult = "ID:" & m_Emisor.Col.Id
                    Else
                        LResult = m_Emisor.MSG_Error
                    End If
                Else
                    If m_Emisor.Insert Then
                        LResult = "ID:" & m_Emisor.Col.Id
                    Else
                        LResult = m_Emisor.MSG_Error
                    End If
                End If
            Else
                ' Returned when ValidarConexion rejects pConexion; the Finally still closes both
                ' connections.
                LResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Exceptions become the return value, so callers must tell success from failure by the
            ' "ID:" prefix rather than by catching.
            LResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Inserts a receptor and then writes its formatted identification onto the record named by
    ''' pParametros; unlike Receptor_Insert it never checks for an existing receptor first.
    ''' </summary>
    Public Function Receptor_Inserta(pConexion As String, pDatos As TRegReceptor, pParametros As ParamFilter) As String
        Dim LResult As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim m_Receptor As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion) With {.Col = pDatos}

                If m_Receptor.Insert Then
                    LResult = "ID:" & m_Receptor.Col.Id
                Else
                    ' Returning from inside Try still runs Finally, so both connections are closed
                    ' on this early exit too.
                    Return m_Receptor.MSG_Error
                End If

                ' Filtro is compared with three different literals, so at most one of these blocks
                ' runs; any other value leaves only the insert and the "ID:" result.
                If pParametros.Filtro = "Cliente" Then
                    Dim oClieFac As TCliente = New TCliente(Me._Transaccion.Conexion)
                    ' CInt on pParametros.Cliente throws if the value cannot be converted, and
                    ' that exception reaches the Catch below as the returned message.
                    oClieFac.Col = New TRegCliente With {.Emp_Id = pParametros.Empresa, .Cliente_Id = CInt(pParametros.Cliente), .Cedula = pDatos.NumIdentificacion_Con_Formato}

                    If Not oClieFac.ModifyCedula Then
                        ' Raising here sends control to the Catch, which replaces the "ID:" result
                        ' with the error text even though the receptor Insert already returned
                        ' True.
                        Throw New Exception(oClieFac.MSG_Error)
                    End If
                End If

                If pParametros.Filtro = "Cadena" Then
                    Dim oCadena As TCadena = New TCadena(Me._Transaccion.Conexion)
                    ' Cadena_Id takes pParametros.Cadena without a CInt conversion, unlike the
                    ' customer and supplier ids.
                    oCadena.Col = New TRegCadena With {.Emp_Id = pParametros.Empresa, .Cadena_Id = pParametros.Cadena, .Cedula_Juridica = pDatos.NumIdentificacion_Con_Formato}

                    If Not oCadena.ModifyCedula Then
                        Throw New Exception(oCadena.MSG_Error)
                    End If
                End If

                ' si es Proveedor entonces se actualiza la cedula
                If pParametros.Filtro = "Proveedor" Then
                    Dim oProveedor As TProveedor = New TProveedor(Me._Transaccion.Conexion)
                    oProveedor.Col = New TRegProveedor With {.Emp_Id = pParametros.Empresa, .Prov_Id = CInt(pParametros.Proveedor), .Cedula = pDatos.NumIdentificacion_Con_Formato}

                    If Not oProveedor.ModifyCedula() Then
                        Throw New Exception(oProveedor.MSG_Error)
                    End If
                End If

            Else
                LResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            LResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Plain update: the result stays empty when Update succeeds, so an empty string means success
    ''' here.
    ''' </summary>
    Public Function Receptor_Modify(pConexion As String, pDatos As TRegReceptor) As String
        Dim LResult As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim m_Receptor As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion) With {.Col = pDatos}

                If Not m_Receptor.Update Then
                    LResult = m_Receptor.MSG_Error
                End If
            Else
                LResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            LResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Same flow as Receptor_Inserta but starting with Update; on success the result stays empty
    ''' unless a cedula update fails, in which case the exception message is returned.
    ''' </summary>
    Public Function Receptor_Modifica(pConexion As String, pDatos As TRegReceptor, pParametros As ParamFilter) As String
        Dim LResult As String = ""

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim m_Receptor As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion) With {.Col = pDatos}

                If Not m_Receptor.Update Then
                    Return m_Receptor.MSG_Error
                End If

                If pParametros.Filtro = "Cliente" Then
                    Dim oClieFac As TCliente = New TCliente(Me._Transaccion.Conexion)
                    oClieFac.Col = New TRegCliente With {.Emp_Id = pParametros.Empresa, .Cliente_Id = CInt(pParametros.Cliente), .Cedula = pDatos.NumIdentificacion_Con_Formato}

                    If Not oClieFac.ModifyCedula Then
                        Throw New Exception(oClieFac.MSG_Error)
                    End If
                End If

                If pParametros.Filtro = "Cadena" Then
                    Dim oCadena As TCadena = New TCadena(Me._Transaccion.Conexion)
                    oCadena.Col = New TRegCadena With {.Emp_Id = pParametros.Empresa, .Cadena_Id = pParametros.Cadena, .Cedula_Juridica = pDatos.NumIdentificacion_Con_Formato}

                    If Not oCadena.ModifyCedula Then
                        Throw New Exception(oCadena.MSG_Error)
                    End If
                End If

                ' si es Proveedor entonces se actualiza la cedula
                If pParametros.Filtro = "Proveedor" Then
                    Dim oProveedor As TProveedor = New TProveedor(Me._Transaccion.Conexion)
                    oProveedor.Col = New TRegProveedor With {.Emp_Id = pParametros.Empresa, .Prov_Id = CInt(pParametros.Proveedor), .Cedula = pDatos.NumIdentificacion_Con_Formato}

                    If Not oProveedor.ModifyCedula() Then
                        Throw New Exception(oProveedor.MSG_Error)
                    End If
                End If
            Else
                LResult = "Conexion invalid!"
            End If
        Catch ex As Exception
            LResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Deletes through TReceptor_FE with the given record; success leaves the result empty and a
    ''' False from Remove returns MSG_Error.
    ''' </summary>
    Public Function Receptor_Remove(pConexion As String, pDatos As TRegReceptor) As String
        Dim LResult As String = ""

        Try
            Dim m_Receptor As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion) With {.Col = pDatos}

            If Not m_Receptor.Remove Then
                LResult = m_Receptor.MSG_Error
            End If
        Catch ex As Exception
            LResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Nothing is returned in three cases alike: pConexion rejected, no row found by ListKey, or
    ''' any exception; callers cannot tell them apart.
    ''' </summary>
    Public Function Receptor_ListKey(pConexion As String, pId As Long) As TRegReceptor
        Dim LResult As TRegReceptor = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim m_Receptor As New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion)
                ' Only the key is set on the data object's own Col; ListKey fills the rest of that
                ' object, which is then returned as is.
                m_Receptor.Col.Id = pId
                If m_Receptor.ListKey Then LResult = m_Receptor.Col
            End If
        Catch ex As Exception
            LResult = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Same as Receptor_ListKey but the lookup key is the formatted identification, the key
    ''' Receptor_Insert uses for its existence test.
    ''' </summary>
    Public Function Receptor_ListKey_Con_Formato(pConexion As String, pIdentificacion As String) As TRegReceptor
        Dim LResult As TRegReceptor = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim m_Receptor As New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion)
                m_Receptor.Col.NumIdentificacion_Con_Formato = pIdentificacion
                If m_Receptor.ListKey_Con_Formato Then LResult = m_Receptor.Col
            End If
        Catch ex As Exception
            LResult = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    Public Function Receptor_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegReceptor)
        Dim LResult As List(Of TRegReceptor) = Nothing

        Try
            ' Any error yields Nothing instead of being rethrown, so a failed query and a missing
            ' list look the same to the caller.
            LResult = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion).Lista(pParam)
        Catch ex As Exception
            LResult = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

#Region "Actualiza Facturacion Electronica Cabys"

    ''' <summary>
    ''' Inserts directly with no existence check and reports in the same "ID:" or message form as
    ''' Receptor_Insert.
    ''' </summary>
    Public Function Receptor_InsertFE(pConexion As String, pDatos As TRegReceptor) As String
        Dim LResult As String = ""

        Try
            Dim m_ModeloMaeProducto As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion) With {.Col = pDatos}

            If m_ModeloMaeProducto.Insert Then
                LResult = "ID:" & m_ModeloMaeProducto.Col.Id
            Else
                LResult = m_ModeloMaeProducto.MSG_Error
            End If
        Catch ex As Exception
            LResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Update-only counterpart of Receptor_ModifyFE's caller contract: empty on success, MSG_Error
    ''' or the exception message otherwise.
    ''' </summary>
    Public Function Receptor_ModifyFE(pConexion As String, pDatos As TRegReceptor) As String
        Dim LResult As String = ""

        Try
            Dim m_ModeloMaeProducto As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion) With {.Col = pDatos}

            If Not m_ModeloMaeProducto.Update Then
                LResult = m_ModeloMaeProducto.MSG_Error
            End If
        Catch ex As Exception
            LResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

    ''' <summary>
    ''' Lookup by Id returning Col when ListKey succeeds and Nothing otherwise, including on any
    ''' exception.
    ''' </summary>
    Public Function Receptor_ListKeyFE(pConexion As String, pId As Long) As TRegReceptor
        Dim LResult As TRegReceptor = Nothing

        Try
            Dim m_ModeloMaeProducto As New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion)
            m_ModeloMaeProducto.Col.Id = pId
            If m_ModeloMaeProducto.ListKey Then LResult = m_ModeloMaeProducto.Col
        Catch ex As Exception
            LResult = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

#End Region

#Region "Acceso Facturacion Electronica"

    ''' <summary>
    ''' Checks by the unformatted NumIdentificacion, while the upsert keys on the formatted value;
    ''' unlike the lookup methods, errors here are rethrown after both connections are closed.
    ''' </summary>
    Public Function Receptor_Exists(pConexion As String, pIdentificacion As String) As Boolean
        Dim LResult As Boolean = False

        Try
            Dim m_Receptor As TReceptor_FE = New TReceptor_FE(Me._Transaccion_FE.Conexion, Me._Transaccion.Conexion)
            m_Receptor.Col.NumIdentificacion = pIdentificacion
            LResult = m_Receptor.Exists()
        Catch ex As Exception
            Throw
        Finally
            Me._Transaccion.Conexion.Close()
            Me._Transaccion_FE.Conexion.Close()
        End Try

        Return LResult
    End Function

#End Region

End Class
