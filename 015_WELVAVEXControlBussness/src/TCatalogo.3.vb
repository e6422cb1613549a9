' Exposes company and branch catalog operations as thin wrappers that usually check a key with
' ValidarConexion, build a TEmpresa or TSucursal table object on the shared _Transaccion.Conexion,
' load inputs into its Col record, its Usuario or a ParamFilter, and call one table method.
' Results come back in four shapes: a DataSet taken from the table's Data, a single TRegSucursal
' record, a List(Of TRegSucursal), or a status string. Every method closes _Transaccion.Conexion
' in its Finally block, so each call ends with the shared connection closed whatever the outcome.
' Exceptions raised inside the Try blocks become an error DataSet, an error string or Nothing,
' depending on the return type.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "TEmpresa"
    ''' <summary>
    ''' Returns the company list from TEmpresa.ListCombo for the given user. There are three
    ''' outcomes: the table's Data on success, a DataSet built by GenereDSError from MSG_Error or
    ''' from an exception message on failure, and Nothing when ValidarConexion rejects
    ''' pUsuario.Llave, because no branch assigns _Ds in that case. A Nothing pUsuario makes the
    ''' Llave access throw, which lands in the Catch and yields an error DataSet.
    ''' </summary>
    Public Function Empresa_ListCombo(ByVal pUsuario As TRegSegUsuario) As DataSet

        Dim _Tabla As TEmpresa
        Dim _Ds As DataSet = Nothing
        Try
            ' The table is bound to _Transaccion.Conexion only after the key passes, so a rejected
            ' key never creates a TEmpresa.
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TEmpresa(_Transaccion.Conexion)
                ' Usuario is assigned before ListCombo runs, so the table method has the caller's
                ' user record when it executes.
                _Tabla.Usuario = pUsuario
                If (_Tabla.ListCombo()) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            ' Runs on success, failure and exception alike, including when validation failed and
            ' no table was created, so the shared connection is closed when this method returns.
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function


    ''' <summary>
    ''' Same pattern as Empresa_ListCombo, but keyed by a plain string and a role id. No Usuario is
    ''' attached to the TEmpresa instance, so pRol_Id is the only input this wrapper hands to the
    ''' table.
    ''' </summary>
    Public Function Empresa_List_Localizacion_x_Rol(ByVal pLlave As String,
                                                    ByVal pRol_Id As Integer) As DataSet

        Dim _Tabla As TEmpresa
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                _Tabla = New TEmpresa(_Transaccion.Conexion)
                If (_Tabla.Empresa_List_Localizacion_x_Rol(pRol_Id)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

#End Region

#Region "TSucursal"
    ''' <summary>
    ''' Returns a status string rather than a Boolean. On success it is "ID:" followed by Col.Suc_Id
    ''' as it stands after Insert, for example "ID:27" when Insert leaves Suc_Id at 27. On a failed
    ''' Insert it is MSG_Error, on a rejected key it is "Conexion invalid!", and on an exception it
    ''' is the exception text. Callers must test for the "ID:" prefix to recognise success.
    ''' </summary>
    Public Function Sucursal_Insert(ByVal pUsuario As TRegSegUsuario, ByVal pDatos As TRegSucursal) As String
        Dim _Tabla As TSucursal
        Dim r As String = ""
        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Usuario = pUsuario
                ' pDatos becomes the table's Col, so the record the caller passed is what Insert
                ' works from.
                _Tabla.Col = pDatos
                If Not (_Tabla.Insert()) Then
                    r = _Tabla.MSG_Error
                Else
                    ' CStr turns the numeric id into text so it can be joined to the "ID:" marker.
                    r = "ID:" & CStr(_Tabla.Col.Suc_Id)
                End If
            Else
                ' This literal is the only result that tells callers the key was rejected rather
                ' than the insert failing.
                r = "Conexion invalid!"
            End If
        Catch ex As Exception
            r = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Success is signalled by an empty string, the initial value of r. It changes only on a failed
    ''' Modify, a rejected key or an exception. Unlike Sucursal_Insert, no Usuario is set here, and
    ''' the key arrives as a plain string.
    ''' </summary>
    Public Function Sucursal_Update(ByVal pConexion As String,
                                    ByVal pDatos As TRegSucursal) As String
        Dim _Tabla As TSucursal
        Dim r As String = ""
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col = pDatos
                If Not (_Tabla.Modify()) Then
                    r = _Tabla.MSG_Error
                End If
            Else
                r = "Conexion invalid!"
            End If
        Catch ex As Exception
            r = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' The branch is identified by the pair Emp_Id and Suc_Id, written into the table's own Col
    ''' before Remove is called. The return convention follows Sucursal_Update: empty on success,
    ''' otherwise MSG_Error, "Conexion invalid!" or the exception text.
    ''' </summary>
    Public Function Sucursal_Delete(ByVal pConexion As String,
                                    ByVal pEmp_Id As Integer,
                                    ByVal pSuc_Id As Integer) As String
        Dim _Tabla As TSucursal
        Dim r As String = ""
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                ' These writes go into the Col the TSucursal constructor supplies. If Col were
                ' Nothing, the assignment would throw and the Catch would return the exception
                ' message.
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Suc_Id = pSuc_Id
                If Not (_Tabla.Remove()) Then
                    r = _Tabla.MSG_Error
                End If
            Else
                r = "Conexion invalid!"
            End If
        Catch ex As Exception
            r = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Returns the table's Col, filled by ListKey, when the lookup succeeds. Nothing covers every
    ''' other case: a rejected key, ListKey returning False, or an exception. Callers therefore
    ''' cannot tell a missing branch from a connection or query error.
    ''' </summary>
    Public Function Sucursal_ListKey(ByVal pConexion As String,
                                     ByVal pEmp_Id As Integer,
                                     ByVal pSuc_Id As Integer) As TRegSucursal
        Dim _Tabla As TSucursal
        Dim r As TRegSucursal = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Suc_Id = pSuc_Id
                If (_Tabla.ListKey()) Then
                    r = _Tabla.Col
                End If
            End If
        Catch ex As Exception
            ' The exception detail is discarded here, so no error text reaches the caller of a
            ' record lookup.
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Adds Cadena_Id to the company and branch ids, so ListKey_Cadena receives all three values
    ''' through Col. It uses the same Nothing-on-any-failure convention as Sucursal_ListKey.
    ''' </summary>
    Public Function Sucursal_ListKey_Cadena(ByVal pConexion As String,
                                   ByVal pEmp_Id As Integer,
                                   ByVal pSuc_Id As Integer,
                                   ByVal pCadena_Id As Integer) As TRegSucursal
        Dim _Tabla As TSucursal
        Dim r As TRegSucursal = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Suc_Id = pSuc_Id
                _Tabla.Col.Cadena_Id = pCadena_Id
                If (_Tabla.ListKey_Cadena()) Then
                    r = _Tabla.Col
                Else
                    r = Nothing
                End If
            End If
        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Only Emp_Id is set in Col before ListXEmpresa runs. The outcome rules match
    ''' Empresa_ListCombo: Data, an error DataSet, or Nothing when the key is rejected.
    ''' </summary>
    Public Function Sucursal_ListXEmpresa(ByVal pConexion As String,
                                    ByVal pEmp_Id As Integer) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                If (_Tabla.ListXEmpresa()) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Filters by company and zone: both Emp_Id and Zona_Id go into Col before ListXZona is called.
    ''' </summary>
    Public Function Sucursal_ListXZona(ByVal pConexion As String,
                                    ByVal pEmp_Id As Integer, ByVal pZona_Id As Integer) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Zona_Id = pZona_Id
                If (_Tabla.ListXZona()) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Unlike the Col-based list methods, the filters arrive in a ParamFilter passed straight to
    ''' List. The user record is also attached, so the table has both the user and the filter.
    ''' </summary>
    Public Function Sucursal_List(ByVal pUsuario As TRegSegUsuario,
                                  ByVal pParam As ParamFilter) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Usuario = pUsuario
                If (_Tabla.List(pParam)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Returns the list produced directly by Lista_Todas_x_Cadena rather than a DataSet, so there
    ''' is no error DataSet path. A rejected key and an exception both give Nothing.
    ''' </summary>
    Public Function Sucursal_Lista_Todas_x_Cadena(ByVal pConexion As String,
                                                  ByVal pEmp_Id As Integer,
                                                  ByVal pCadena_Id As Integer) As List(Of TRegSucursal)

        Dim r As List(Of TRegSucursal) = Nothing

        Try

            If (ValidarConexion(pConexion)) Then
                ' _Tabla is declared inside the If with an inferred type, so it exists only once
                ' the key has passed.
                Dim _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Cadena_Id = pCadena_Id

                r = _Tabla.Lista_Todas_x_Cadena()
            End If

        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r

    End Function

    ''' <summary>
    ''' Same inputs and result handling as Sucursal_Lista_Todas_x_Cadena; the only difference is
    ''' that it calls Lista_Todas_Activas_x_Cadena.
    ''' </summary>
    Public Function Sucursal_Lista_Activas_x_Cadena(ByVal pConexion As String,
                                                    ByVal pEmp_Id As Integer,
                                                    ByVal pCadena_Id As Integer) As List(Of TRegSucursal)

        Dim r As List(Of TRegSucursal) = Nothing

        Try

            If (ValidarConexion(pConexion)) Then
                Dim _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Cadena_Id = pCadena_Id

                r = _Tabla.Lista_Todas_Activas_x_Cadena()
            End If

        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r

    End Function

    ''' <summary>
    ''' Takes the same user and ParamFilter inputs as Sucursal_List, with results from List_Cadena
    ''' under the usual DataSet rules.
    ''' </summary>
    Public Function Sucursal_List_Cadena(ByVal pUsuario As TRegSegUsuario,
                                          ByVal pParam As ParamFilter) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Usuario = pUsuario
                If (_Tabla.List_Cadena(pParam)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Takes company and chain as plain integers placed in Col. Sucursal_Lista_General_x_Cadena
    ''' instead passes them through a ParamFilter to a different table method.
    ''' </summary>
    Public Function Sucursal_List_General_Cadena(ByVal pConexion As String,
                                                 ByVal pEmp_Id As Integer,
                                                 ByVal pCadena_Id As Integer) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Cadena_Id = pCadena_Id
                If (_Tabla.List_General_Cadena()) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Takes no key and never calls ValidarConexion, so the TSucursal is built on
    ''' _Transaccion.Conexion in whatever state it has when the call arrives; the Finally still
    ''' closes it. The result is the table's Data or an error DataSet, and there is no Nothing
    ''' outcome from a rejected key.
    ''' </summary>
    Public Function Sucursal_List_x_Tipo(ByVal pEmp_Id As Integer,
                                    ByVal pSuc_Id As Integer) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            _Tabla = New TSucursal(_Transaccion.Conexion)
            _Tabla.Col.Emp_Id = pEmp_Id
            _Tabla.Col.Suc_Id = pSuc_Id
            If (_Tabla.List_x_Tipo()) Then
                _Ds = _Tabla.Data
            Else
                _Ds = GenereDSError(_Tabla.MSG_Error)
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Only the ParamFilter reaches ListXTipoZona; no Col fields and no Usuario are set.
    ''' </summary>
    Public Function Sucursal_ListxTipoZona(ByVal pConexion As String,
                                           ByVal pParam As ParamFilter) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                If (_Tabla.ListXTipoZona(pParam)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Returns the list from ListSucCedi with the user attached. Nothing means either a rejected
    ''' key or an exception.
    ''' </summary>
    Public Function Sucursal_ListaSucCEDI(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim r As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Usuario = pUsuario
                r = _Tabla.ListSucCedi(pParam)
            End If
        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Same wrapper as Sucursal_ListaSucCEDI, but it calls ListSucCediCliente instead.
    ''' </summary>
    Public Function Sucursal_ListaSucCEDICliente(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim r As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Usuario = pUsuario
                r = _Tabla.ListSucCediCliente(pParam)
            End If
        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    'OBTIENE LOS CEDIS 
    Public Function Sucursal_ListSucCEDI_Inicial(ByVal pParam As ParamFilter) As DataSet
        ' Like Sucursal_List_x_Tipo, this skips ValidarConexion and takes no key, so
        ' ListSucCedi_Inicial runs on the current _Transaccion.Conexion before the Finally closes
        ' it.
        Dim _Ds As DataSet = Nothing
        Try
            ' _Tabla is declared inside the Try, so it is out of scope in the Catch and Finally;
            ' only the shared connection is touched there.
            Dim _Tabla As New TSucursal(_Transaccion.Conexion)
            If (_Tabla.ListSucCedi_Inicial(pParam)) Then
                _Ds = _Tabla.Data
            Else
                _Ds = GenereDSError(_Tabla.MSG_Error)
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Returns the list from List_ALL for the given user and filter, with Nothing on a rejected key
    ''' or an exception.
    ''' </summary>
    Public Function Sucursal_List_ALL(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim r As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Usuario = pUsuario
                r = _Tabla.List_ALL(pParam)
            End If
        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Identical to Sucursal_List_ALL except that it calls List_ALL_Con_Cedis.
    ''' </summary>
    Public Function Sucursal_List_ALL_Con_Cedis(ByVal pUsuario As TRegSegUsuario, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim r As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pUsuario.Llave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Usuario = pUsuario
                r = _Tabla.List_ALL_Con_Cedis(pParam)
            End If
        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Keyed counterpart of Sucursal_List_x_Tipo: it places the same Emp_Id and Suc_Id in Col, but
    ''' validates the key first and calls List_x_Tipo_Traslado_HandHeld.
    ''' </summary>
    Public Function Sucursal_List_x_Tipo_Traslado_HandHeld(ByVal pConexion As String,
                                    ByVal pEmp_Id As Integer,
                                    ByVal pSuc_Id As Integer) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Tabla.Col.Emp_Id = pEmp_Id
                _Tabla.Col.Suc_Id = pSuc_Id
                If (_Tabla.List_x_Tipo_Traslado_HandHeld()) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' The variable _Ds holds the List(Of TRegSucursal) returned by Lista, not a DataSet. The
    ''' result is Nothing on a rejected key or an exception, and no Usuario is attached.
    ''' </summary>
    Public Function Sucursal_Lista(ByVal pllave As String,
                                  ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim _Ds As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pllave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Ds = _Tabla.Lista(pParam)
            End If
        Catch ex As Exception
            _Ds = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Same shape as Sucursal_Lista, but the list comes from Lista_Sucursales_Cedis.
    ''' </summary>
    Public Function Sucursal_Cedi_Lista(ByVal pllave As String,
                                  ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim _Ds As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pllave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Ds = _Tabla.Lista_Sucursales_Cedis(pParam)
            End If
        Catch ex As Exception
            _Ds = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' ParamFilter-based counterpart of Sucursal_List_General_Cadena. It returns the table's Data,
    ''' an error DataSet, or Nothing when the key is rejected.
    ''' </summary>
    Public Function Sucursal_Lista_General_x_Cadena(ByVal pllave As String,
                                  ByVal pParam As ParamFilter) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pllave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                If (_Tabla.Lista_General_x_Cadena(pParam)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Unlike Sucursal_ListKey, the record is the return value of ListKey_Web, and the criteria
    ''' travel in the ParamFilter rather than in Col. The result is Nothing on a rejected key or an
    ''' exception.
    ''' </summary>
    Public Function Sucursal_ListKey_Web(ByVal pllave As String,
                                   ByVal pParam As ParamFilter) As TRegSucursal
        Dim _Tabla As TSucursal
        Dim reg As TRegSucursal = Nothing
        Try
            If (ValidarConexion(pllave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                reg = _Tabla.ListKey_Web(pParam)
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function

    ''' <summary>
    ''' Returns the list from Lista_Web, under the same Nothing conventions as Sucursal_Lista.
    ''' </summary>
    Public Function Sucursal_Lista_Web(ByVal pllave As String,
                                  ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim _Ds As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pllave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                _Ds = _Tabla.Lista_Web(pParam)
            End If
        Catch ex As Exception
            _Ds = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' No Usuario is attached to the table, so pParam is the only input ListaXUsuario_Entrada_Inv
    ''' receives from this wrapper.
    ''' </summary>
    Public Function Sucursal_ListXUsuario_Entrada_Inv(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim r As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                r = _Tabla.ListaXUsuario_Entrada_Inv(pParam)
            End If
        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Same shape as Sucursal_ListXUsuario_Entrada_Inv, but the list comes from ListXUsuario.
    ''' </summary>
    Public Function Sucursal_ListXUsuario(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegSucursal)
        Dim _Tabla As TSucursal
        Dim r As List(Of TRegSucursal) = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                r = _Tabla.ListXUsuario(pParam)
            End If
        Catch ex As Exception
            r = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function

    ''' <summary>
    ''' ObtenerLocalizacion reports success as a Boolean and leaves its rows in Data, which is
    ''' returned. A failure yields GenereDSError over MSG_Error.
    ''' </summary>
    Public Function SucursalXCEDI_Obtener_Localizacion(ByVal pConexion As String,
                                              ByVal pParam As ParamFilter) As DataSet

        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                If (_Tabla.ObtenerLocalizacion(pParam)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Passes the ParamFilter to ObtenerSucursalesXCadena and returns Data, an error DataSet, or
    ''' Nothing when the key is rejected.
    ''' </summary>
    Public Function Sucursal_ListXCadena(ByVal pLlave As String,
                                         ByVal pParam As ParamFilter) As DataSet

        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                If (_Tabla.ObtenerSucursalesXCadena(pParam)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Same DataSet pattern, with ObtenerSucursalesXNivel as the table method.
    ''' </summary>
    Public Function Sucursal_ListXNiveles(ByVal pLlave As String, ByVal pParam As ParamFilter) As DataSet
        Dim _Tabla As TSucursal
        Dim _Ds As DataSet = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                If (_Tabla.ObtenerSucursalesXNivel(pParam)) Then
                    _Ds = _Tabla.Data
                Else
                    _Ds = GenereDSError(_Tabla.MSG_Error)
                End If
            End If
        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Ds
    End Function

    ''' <summary>
    ''' Saves the rows of the first table in pData through SalvarSucursalesXCEDI; any further tables
    ''' in the DataSet are ignored. A Nothing pData, or a DataSet with no tables, makes the
    ''' Tables(0) access throw, and the exception message is returned. As with the other string
    ''' methods, an empty result means success.
    ''' </summary>
    Public Function SucursalXCEDI_Salvar_Localizacion(ByVal pConexion As String,
                                                      ByVal pData As DataSet) As String
        Dim _Tabla As TSucursal
        Dim r As String = ""
        Try
            If (ValidarConexion(pConexion)) Then
                _Tabla = New TSucursal(_Transaccion.Conexion)
                If Not (_Tabla.SalvarSucursalesXCEDI(pData.Tables(0))) Then
                    r = _Tabla.MSG_Error
                End If
            Else
                r = "Conexion invalid!"
            End If
        Catch ex As Exception
            r = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return r
    End Function
#End Region

End Class
