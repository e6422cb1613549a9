' Wraps catalog operations of TCatalogo. Each public method first checks the connection key with
' ValidarConexion, builds a table-access object on the shared _Transaccion.Conexion, delegates one
' call to it, and closes that connection in Finally. Errors raised inside the Try are not
' rethrown. List methods turn them into a DataSet from GenereDSError, write methods return the
' error text with "" meaning success, and key lookups return Nothing. Because every method closes
' the shared connection on exit, each call goes through ValidarConexion again before any database
' work. Only the two FE identification methods that write to several tables open a transaction,
' committing once all steps succeed and rolling back in Catch.
Imports System.Data.SqlClient
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports Newtonsoft.Json
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Returns the identification-format rows matching pParam as a DataSet. A False from List turns
    ''' its MSG_Error into an error DataSet, and a failed connection check yields an error DataSet
    ''' with "Conexion invalid!", so every path inside the Try assigns a DataSet rather than leaving
    ''' Nothing.
    ''' </summary>
    Public Function FormatoIdent_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        FormatoIdent_List = Nothing

        Try
            If (ValidarConexion(pConexion)) Then
                Dim TF_FormatoIdent As New TFormatoIdentificacion(_Transaccion.Conexion)
                If TF_FormatoIdent.List(pParam) Then
                    FormatoIdent_List = TF_FormatoIdent.Data
                Else
                    FormatoIdent_List = GenereDSError(TF_FormatoIdent.MSG_Error)
                End If
            Else
                FormatoIdent_List = GenereDSError("Conexion invalid!")

            End If
        Catch ex As Exception
            FormatoIdent_List = GenereDSError(ex.Message)
        Finally
            ' The shared connection is closed on success, failure and exception alike, so the next
            ' call on this instance starts from a closed connection.
            _Transaccion.Conexion.Close()
        End Try
    End Function

#Region "Usuarios"

    ''' <summary>
    ''' Lists identification formats through Lista instead of List and returns FI.Datos directly.
    ''' The result of Lista is not inspected, and a failed connection check leaves the return value
    ''' Nothing rather than an error DataSet, so callers must test for Nothing as well as for error
    ''' rows.
    ''' </summary>
    Public Function FormatoIdent_Lista_Solo_POS(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        FormatoIdent_Lista_Solo_POS = Nothing

        Try
            If (ValidarConexion(pConexion)) Then
                Dim FI As New TFormatoIdentificacion(_Transaccion.Conexion)
                FI.Lista(pParam)
                FormatoIdent_Lista_Solo_POS = FI.Datos
            End If
        Catch ex As Exception
            FormatoIdent_Lista_Solo_POS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Imagen de Cadena"

    ''' <summary>
    ''' Inserts the chain image in pDatos. Returns "" when Insert succeeds; otherwise it returns
    ''' Insert's MSG_Error, the connection message or an exception's Message. Callers test for the
    ''' empty string to detect success.
    ''' </summary>
    Public Function Cadena_Imagen_Insert(ByVal pConexion As String, ByVal pDatos As TRegCadenaImagen) As String
        Cadena_Imagen_Insert = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim CadenaImagen As New TCadenaImagen(_Transaccion.Conexion)
                ' Col is replaced wholesale by the caller's record, so any field the caller left
                ' unset goes to Insert as it stands.
                CadenaImagen.Col = pDatos
                If Not CadenaImagen.Insert Then
                    Cadena_Imagen_Insert = CadenaImagen.MSG_Error
                End If

            Else
                Cadena_Imagen_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Cadena_Imagen_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as Cadena_Imagen_Insert, but calls Modify on the same Col record instead of
    ''' Insert.
    ''' </summary>
    Public Function Cadena_Imagen_Update(ByVal pConexion As String, ByVal pDatos As TRegCadenaImagen) As String
        Cadena_Imagen_Update = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim CadenaImagen As New TCadenaImagen(_Transaccion.Conexion)
                CadenaImagen.Col = pDatos
                If Not CadenaImagen.Modify Then
                    Cadena_Imagen_Update = CadenaImagen.MSG_Error
                End If

            Else
                Cadena_Imagen_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Cadena_Imagen_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes using only Emp_Id and Cadena_Id set on Col before Remove. Imagen_Id is not set here,
    ''' unlike in Cadena_Imagen_ListKey.
    ''' </summary>
    Public Function Cadena_Imagen_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As String) As String
        Cadena_Imagen_Delete = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim CadenaImagen As New TCadenaImagen(_Transaccion.Conexion)
                CadenaImagen.Col.Emp_Id = pEmp_Id
                ' pCadena_Id arrives as text and CInt converts it. "12" becomes 12, and "12.5"
                ' rounds to 12 under banker's rounding. A non-numeric value throws
                ' InvalidCastException, which the Catch returns as the message text.
                CadenaImagen.Col.Cadena_Id = CInt(pCadena_Id)
                If Not CadenaImagen.Remove Then
                    Cadena_Imagen_Delete = CadenaImagen.MSG_Error
                End If

            Else
                Cadena_Imagen_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Cadena_Imagen_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads one chain image by the Emp_Id, Cadena_Id and Imagen_Id written into Col, then returns
    ''' that same Col once ListKey reports a hit. Not found, a failed connection check and any
    ''' exception all give Nothing, so the caller cannot tell them apart.
    ''' </summary>
    Public Function Cadena_Imagen_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCadena_Id As String, ByVal pImagen_Id As Long) As TRegCadenaImagen
        Cadena_Imagen_ListKey = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                Dim CadenaImagen As New TCadenaImagen(_Transaccion.Conexion)
                CadenaImagen.Col.Emp_Id = pEmp_Id
                CadenaImagen.Col.Cadena_Id = CInt(pCadena_Id)
                CadenaImagen.Col.Imagen_Id = pImagen_Id
                If (CadenaImagen.ListKey()) Then
                    Cadena_Imagen_ListKey = CadenaImagen.Col
                End If
            End If
        Catch ex As Exception
            Cadena_Imagen_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same DataSet contract as FormatoIdent_List, applied to TCadenaImagen.
    ''' </summary>
    Public Function Cadena_Imagen_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Cadena_Imagen_List = Nothing

        Try
            If (ValidarConexion(pConexion)) Then

                Dim CadenaImagen As New TCadenaImagen(_Transaccion.Conexion)
                If CadenaImagen.List(pParam) Then
                    Cadena_Imagen_List = CadenaImagen.Data
                Else
                    Cadena_Imagen_List = GenereDSError(CadenaImagen.MSG_Error)
                End If
            Else
                Cadena_Imagen_List = GenereDSError("Conexion invalid!")

            End If
        Catch ex As Exception
            Cadena_Imagen_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


#End Region

#Region "Catalogos FE"

    ''' <summary>
    ''' Inserts a tax identification record without a transaction and without touching any related
    ''' entity. Compare FE_Insertar_Identificacion_Tributaria, which also updates the identification
    ''' on the chosen entity.
    ''' </summary>
    Public Function FE_Insert(ByVal pConexion As String, ByVal pDatos As TRegFE_Identificacion_Tributaria) As String
        FE_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim T_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                T_FE_Identificacion_Tributaria.Col = pDatos
                If Not T_FE_Identificacion_Tributaria.Insert Then
                    FE_Insert = T_FE_Identificacion_Tributaria.MSG_Error
                End If
            Else
                FE_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            FE_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Plain Modify of the record in pDatos, returning "" on success and an error text otherwise.
    ''' </summary>
    Public Function FE_Update(ByVal pConexion As String, ByVal pDatos As TRegFE_Identificacion_Tributaria) As String
        FE_Update = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim T_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                T_FE_Identificacion_Tributaria.Col = pDatos
                If Not T_FE_Identificacion_Tributaria.Modify Then
                    FE_Update = T_FE_Identificacion_Tributaria.MSG_Error
                End If

            Else
                FE_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            FE_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Identificacion_Id alone, and Emp_Id on Col is not set here. pFE_Id is a string
    ''' assigned without conversion, so no cast exception arises here, unlike the CInt in
    ''' Cadena_Imagen_Delete.
    ''' </summary>
    Public Function FE_Delete(ByVal pConexion As String, ByVal pFE_Id As String) As String
        FE_Delete = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim T_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                T_FE_Identificacion_Tributaria.Col.Identificacion_Id = pFE_Id
                If Not T_FE_Identificacion_Tributaria.Remove() Then
                    FE_Delete = T_FE_Identificacion_Tributaria.MSG_Error
                End If

            Else
                FE_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            FE_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up by Identificacion_Id and returns the Col that ListKey worked on. It returns Nothing
    ''' for not found, a failed connection check or an exception.
    ''' </summary>
    Public Function FE_ListKey(ByVal pConexion As String, ByVal pFE_Id As String) As TRegFE_Identificacion_Tributaria
        FE_ListKey = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                Dim T_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                T_FE_Identificacion_Tributaria.Col.Identificacion_Id = pFE_Id
                If (T_FE_Identificacion_Tributaria.ListKey()) Then
                    FE_ListKey = T_FE_Identificacion_Tributaria.Col
                End If
            End If
        Catch ex As Exception
            FE_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the typed list from Lista for pParam instead of a DataSet. A failed connection check
    ''' and any exception both collapse to Nothing.
    ''' </summary>
    Public Function FE_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegFE_Identificacion_Tributaria)
        FE_Lista = Nothing
        Try
            If (ValidarConexion(pConexion)) Then
                Dim T_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                FE_Lista = T_FE_Identificacion_Tributaria.Lista(pParam)
            End If
        Catch ex As Exception
            FE_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Same contract as FE_Update but calls Modify_Pos, a separate update routine on
    ''' TFE_Identificacion_Tributaria. Which columns it writes is decided there.
    ''' </summary>
    Public Function FE_Update_POS(ByVal pConexion As String, ByVal pDatos As TRegFE_Identificacion_Tributaria) As String
        FE_Update_POS = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim T_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                T_FE_Identificacion_Tributaria.Col = pDatos
                If Not T_FE_Identificacion_Tributaria.Modify_Pos() Then
                    FE_Update_POS = T_FE_Identificacion_Tributaria.MSG_Error
                End If

            Else
                FE_Update_POS = "Conexion invalid!"
            End If
        Catch ex As Exception
            FE_Update_POS = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the tax identification record and copies the identification onto the entity chosen
    ''' by pParametros.TipoElemento, all in one transaction. Every failure becomes an exception, so
    ''' the Catch rolls back the whole unit and returns the message. Success returns "". A failed
    ''' connection check returns "Conexion invalid!", with nothing written.
    ''' </summary>
    Public Function FE_Insertar_Identificacion_Tributaria(ByVal pConexion As String, ByVal pIdentificacionTributaria As TRegFE_Identificacion_Tributaria, ByVal pParametros As ParamFilter) As String
        ' The empty string is the success result. It is replaced only on the connection-check
        ' branch or in Catch.
        FE_Insertar_Identificacion_Tributaria = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The transaction starts only after the connection check passes, so the "Conexion
                ' invalid!" branch has nothing to roll back. Every table object below is built on
                ' this same _Transaccion.Conexion.
                _Transaccion.BeginTransaction()
                Dim t_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                t_FE_Identificacion_Tributaria.Col = pIdentificacionTributaria
                ' When pParametros is given, Emp_Id is overwritten with pParametros.Empresa, so the
                ' company carried in pIdentificacionTributaria is not used.
                If Not IsNothing(pParametros) Then t_FE_Identificacion_Tributaria.Col.Emp_Id = pParametros.Empresa
                ' A failed insert is thrown here, so control leaves before the Select Case and no
                ' entity identification is touched.
                If Not t_FE_Identificacion_Tributaria.Insert Then
                    Throw New Exception(t_FE_Identificacion_Tributaria.MSG_Error)
                End If

                ' Luego actualizamos la cedula de la Empresa, Cliente, Cadena o Proveedor
                If Not IsNothing(pParametros) Then
                    ' TipoElemento picks the entity to update: 1 TEmpresa, 2 TCliente, 3 TCadena,
                    ' 4 TProveedor, 5 TProveedorAgencia. Any other value matches no Case, so only
                    ' the identification record is written and then committed. For example,
                    ' TipoElemento 2 with Cliente "40" calls ModifyCedula on Cliente_Id 40 under
                    ' pParametros.Empresa.
                    Select Case pParametros.TipoElemento
                        Case 1
                            Dim t_Empresa As New TEmpresa(_Transaccion.Conexion)
                            ' Only Emp_Id and Cedula are filled on the new TRegEmpresa, so
                            ' ModifyCedula receives just the key and the new identification.
                            t_Empresa.Col = New TRegEmpresa With {.Emp_Id = pParametros.Empresa, .Cedula = pParametros.Identificacion}
                            If Not t_Empresa.ModifyCedula() Then
                                Throw New Exception(t_Empresa.MSG_Error)
                            End If
                        Case 2
                            Dim t_Cliente As New TCliente(_Transaccion.Conexion)
                            ' CInt on pParametros.Cliente throws for a non-numeric value. That
                            ' exception reaches the Catch and rolls back the identification insert
                            ' already made.
                            t_Cliente.Col = New TRegCliente With {.Emp_Id = pParametros.Empresa, .Cliente_Id = CInt(pParametros.Cliente), .Cedula = pParametros.Identificacion}
                            If Not t_Cliente.ModifyCedula() Then
                                Throw New Exception(t_Cliente.MSG_Error)
                            End If
                        Case 3
                            Dim t_Cadena As New TCadena(_Transaccion.Conexion)
                            ' TCadena receives the identification in Cedula_Juridica rather than
                            ' Cedula, and Cadena_Id is taken from pParametros.Cadena without CInt.
                            t_Cadena.Col = New TRegCadena With {.Emp_Id = pParametros.Empresa, .Cadena_Id = pParametros.Cadena, .Cedula_Juridica = pParametros.Identificacion}
                            If Not t_Cadena.ModifyCedula() Then
                                Throw New Exception(t_Cadena.MSG_Error)
                            End If
                        Case 4
                            Dim t_Proveedor As New TProveedor(_Transaccion.Conexion)
                            t_Proveedor.Col = New TRegProveedor With {.Emp_Id = pParametros.Empresa, .Prov_Id = CInt(pParametros.Proveedor), .Cedula = pParametros.Identificacion}
                            If Not t_Proveedor.ModifyCedula() Then
                                Throw New Exception(t_Proveedor.MSG_Error)
                            End If
                        Case 5
                            Dim t_ProveedorAgencia As New TProveedorAgencia(_Transaccion.Conexion)
                            ' The agency update needs the supplier key plus Agencia_Id, so
                            ' pParametros must carry both Proveedor and Agencia; the same CInt
                            ' rule as the client case applies to Proveedor.
                            t_ProveedorAgencia.Col = New TRegProveedorAgencia With {.Emp_Id = pParametros.Empresa, .Prov_Id = CInt(pParametros.Proveedor), .Agencia_Id = pParametros.Agencia, .Cedula = pParametros.Identificacion}
                            If Not t_ProveedorAgencia.ModifyCedula() Then
                                Throw New Exception(t_ProveedorAgencia.MSG_Error)
                            End If
                    End Select
                End If

                ' Commit is reached only when the insert and the selected entity update both
                ' succeeded, or when TipoElemento matched no Case, or when pParametros was
                ' Nothing.
                _Transaccion.Commit()
            Else
                FE_Insertar_Identificacion_Tributaria = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' RollBack undoes the insert together with any entity update made before the failure.
            ' The exception text then becomes the return value.
            _Transaccion.RollBack()
            FE_Insertar_Identificacion_Tributaria = ex.Message
        Finally
            ' Closing here runs after Commit or RollBack, whichever way the transaction ended.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the insert, but the record is modified, not inserted. Emp_Id is taken from
    ''' pIdentificacionTributaria as passed, not from pParametros. A failed connection check returns
    ''' "Conexion invalid!".
    ''' </summary>
    Public Function FE_Modificar_Identificacion_Tributaria(ByVal pConexion As String, ByVal pIdentificacionTributaria As TRegFE_Identificacion_Tributaria, ByVal pParametros As ParamFilter) As String
        FE_Modificar_Identificacion_Tributaria = ""
        Try
            If ValidarConexion(pConexion) Then
                _Transaccion.BeginTransaction()
                Dim t_FE_Identificacion_Tributaria As New TFE_Identificacion_Tributaria(_Transaccion.Conexion)
                t_FE_Identificacion_Tributaria.Col = pIdentificacionTributaria
                ' A failed Modify is thrown so the Catch rolls back before any entity
                ' identification is touched.
                If Not t_FE_Identificacion_Tributaria.Modify Then
                    Throw New Exception(t_FE_Identificacion_Tributaria.MSG_Error)
                End If

                ' Luego actualizamos la cedula de la Empresa, Cliente, Cadena o Proveedor
                If Not IsNothing(pParametros) Then
                    ' This Select Case repeats the one in FE_Insertar_Identificacion_Tributaria
                    ' case for case. Any change to how an entity's identification is updated must
                    ' be made in both.
                    Select Case pParametros.TipoElemento
                        Case 1
                            Dim t_Empresa As New TEmpresa(_Transaccion.Conexion)
                            t_Empresa.Col = New TRegEmpresa With {.Emp_Id = pParametros.Empresa, .Cedula = pParametros.Identificacion}
                            If Not t_Empresa.ModifyCedula() Then
                                Throw New Exception(t_Empresa.MSG_Error)
                            End If
                        Case 2
                            Dim t_Cliente As New TCliente(_Transaccion.Conexion)
                            t_Cliente.Col = New TRegCliente With {.Emp_Id = pParametros.Empresa, .Cliente_Id = CInt(pParametros.Cliente), .Cedula = pParametros.Identificacion}
                            If Not t_Cliente.ModifyCedula() Then
                                Throw New Exception(t_Cliente.MSG_Error)
                            End If
                        Case 3
                            Dim t_Cadena As New TCadena(_Transaccion.Conexion)
                            t_Cadena.Col = New TRegCadena With {.Emp_Id = pParametros.Empresa, .Cadena_Id = pParametros.Cadena, .Cedula_Juridica = pParametros.Identificacion}
                            If Not t_Cadena.ModifyCedula() Then
                                Throw New Exception(t_Cadena.MSG_Error)
                            End If
                        Case 4
                            Dim t_Proveedor As New TProveedor(_Transaccion.Conexion)
                            t_Proveedor.Col = New TRegProveedor With {.Emp_Id = pParametros.Empresa, .Prov_Id = CInt(pParametros.Proveedor), .Cedula = pParametros.Identificacion}
                            If Not t_Proveedor.ModifyCedula() Then
                                Throw New Exception(t_Proveedor.MSG_Error)
                            End If
                        Case 5
                            Dim t_ProveedorAgencia As New TProveedorAgencia(_Transaccion.Conexion)
                            t_ProveedorAgencia.Col = New TRegProveedorAgencia With {.Emp_Id = pParametros.Empresa, .Prov_Id = CInt(pParametros.Proveedor), .Agencia_Id = pParametros.Agencia, .Cedula = pParametros.Identificacion}
                            If Not t_ProveedorAgencia.ModifyCedula() Then
                                Throw New Exception(t_ProveedorAgencia.MSG_Error)
                            End If
                    End Select
                End If

                _Transaccion.Commit()
            Else
                FE_Modificar_Identificacion_Tributaria = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Same rollback rule as the insert: the record change and any entity update are undone
            ' together.
            _Transaccion.RollBack()
            FE_Modificar_Identificacion_Tributaria = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region " Sucursal "

    ''' <summary>
    ''' Returns branches filtered by pParam and pEmp_Id through ObtenerSucursalesXNivelReporte. A
    ''' failed key check leaves the result Nothing instead of an error DataSet, unlike
    ''' FormatoIdent_List, so callers must handle both shapes of failure.
    ''' </summary>
    Public Function Sucursal_ListXNivelesReporte(ByVal pLlave As String, ByVal pParam As ParamFilter, ByVal pEmp_Id As Integer) As DataSet

        Sucursal_ListXNivelesReporte = Nothing

        Try

            If (ValidarConexion(pLlave)) Then
                Dim TblSucursal As New TSucursal(_Transaccion.Conexion)
                If TblSucursal.ObtenerSucursalesXNivelReporte(pParam, pEmp_Id) Then
                    Sucursal_ListXNivelesReporte = TblSucursal.Data
                Else
                    Sucursal_ListXNivelesReporte = GenereDSError(TblSucursal.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Sucursal_ListXNivelesReporte = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern, filtered by company only; the query itself lives in
    ''' ObtenerSucursalesLocalizacion.
    ''' </summary>
    Public Function Sucursal_ListXNivelesLocalizacion(ByVal pLlave As String, ByVal pEmp_Id As Integer) As DataSet
        Sucursal_ListXNivelesLocalizacion = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                Dim T_Sucursal As New TSucursal(_Transaccion.Conexion)

                If T_Sucursal.ObtenerSucursalesLocalizacion(pEmp_Id) Then
                    Sucursal_ListXNivelesLocalizacion = T_Sucursal.Data
                Else
                    Sucursal_ListXNivelesLocalizacion = GenereDSError(T_Sucursal.MSG_Error)
                End If
            End If

        Catch ex As Exception
            Sucursal_ListXNivelesLocalizacion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload passes both company and role, while the two-argument overload below passes
    ''' only the role. VB chooses between them by argument count, so a call with (key, 5) goes to
    ''' the role-only version even if 5 was meant as a company.
    ''' </summary>
    Public Function Sucursal_ListXNivelesLocalizacion_x_Rol(ByVal pLlave As String, ByVal pEmp_Id As Integer, ByVal pRol_Id As Integer) As DataSet
        Sucursal_ListXNivelesLocalizacion_x_Rol = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                Dim T_Sucursal As New TSucursal(_Transaccion.Conexion)

                If T_Sucursal.ObtenerSucursalesLocalizacion_x_Rol(pEmp_Id, pRol_Id) Then
                    Sucursal_ListXNivelesLocalizacion_x_Rol = T_Sucursal.Data
                Else
                    Sucursal_ListXNivelesLocalizacion_x_Rol = GenereDSError(T_Sucursal.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Sucursal_ListXNivelesLocalizacion_x_Rol = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Role-only variant. It calls the single-argument ObtenerSucursalesLocalizacion_x_Rol, so no
    ''' company filter is supplied from here.
    ''' </summary>
    Public Function Sucursal_ListXNivelesLocalizacion_x_Rol(ByVal pLlave As String, ByVal pRol_Id As Integer) As DataSet
        Sucursal_ListXNivelesLocalizacion_x_Rol = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                Dim T_Sucursal As New TSucursal(_Transaccion.Conexion)

                If T_Sucursal.ObtenerSucursalesLocalizacion_x_Rol(pRol_Id) Then
                    Sucursal_ListXNivelesLocalizacion_x_Rol = T_Sucursal.Data
                Else
                    Sucursal_ListXNivelesLocalizacion_x_Rol = GenereDSError(T_Sucursal.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Sucursal_ListXNivelesLocalizacion_x_Rol = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Filters by user id, with the same contract as the other branch lists: Nothing on a failed
    ''' key check, an error DataSet on a failed lookup or exception.
    ''' </summary>
    Public Function Sucursal_ListXNivelesLocalizacion_x_Usuario(ByVal pLlave As String, ByVal pUsuario_Id As Integer) As DataSet
        Sucursal_ListXNivelesLocalizacion_x_Usuario = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                Dim T_Sucursal As New TSucursal(_Transaccion.Conexion)

                If T_Sucursal.ObtenerSucursalesLocalizacion_x_Usuario(pUsuario_Id) Then
                    Sucursal_ListXNivelesLocalizacion_x_Usuario = T_Sucursal.Data
                Else
                    Sucursal_ListXNivelesLocalizacion_x_Usuario = GenereDSError(T_Sucursal.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Sucursal_ListXNivelesLocalizacion_x_Usuario = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same contract as Sucursal_ListXNivelesReporte, delegating to
    ''' ObtenerSucursalesXNivel_PrecioFuturo.
    ''' </summary>
    Public Function Sucursal_ListXNivelesPrecioFuturo(ByVal pLlave As String, ByVal pParam As ParamFilter, ByVal pEmp_Id As Integer) As DataSet

        Sucursal_ListXNivelesPrecioFuturo = Nothing

        Try

            If (ValidarConexion(pLlave)) Then
                Dim TblSucursal As New TSucursal(_Transaccion.Conexion)
                If TblSucursal.ObtenerSucursalesXNivel_PrecioFuturo(pParam, pEmp_Id) Then
                    Sucursal_ListXNivelesPrecioFuturo = TblSucursal.Data
                Else
                    Sucursal_ListXNivelesPrecioFuturo = GenereDSError(TblSucursal.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Sucursal_ListXNivelesPrecioFuturo = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region " Bodega "

    ''' <summary>
    ''' Warehouse counterpart of the branch report list. Only pParam is passed, with no separate
    ''' company argument.
    ''' </summary>
    Public Function Bodega_ListXNivelesReporte(ByVal pLlave As String, ByVal pParam As ParamFilter) As DataSet

        Bodega_ListXNivelesReporte = Nothing

        Try

            If (ValidarConexion(pLlave)) Then
                Dim TblBodega As New TBodega(_Transaccion.Conexion)

                If TblBodega.ObtenerBodegasXNivelesReporte(pParam) Then
                    Bodega_ListXNivelesReporte = TblBodega.Data
                Else
                    Bodega_ListXNivelesReporte = GenereDSError(TblBodega.MSG_Error)
                End If

            End If
        Catch ex As Exception
            Bodega_ListXNivelesReporte = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region " Cadenas "

    ''' <summary>
    ''' Returns the chains linked to the branches in pSucursales as one string, with pSucursales
    ''' passed through unchanged. Because errors are also strings, success is marked with the prefix
    ''' "CDN:". If TblSucursal.Cadenas holds X, the caller gets "CDN:" followed by X, and any result
    ''' without that prefix is an error text.
    ''' </summary>
    Public Function Sucursal_Lista_Cadenas_Asociadas(ByVal pLlave As String, ByVal pEmp_Id As Integer, ByVal pSucursales As String) As String
        Sucursal_Lista_Cadenas_Asociadas = ""
        Try
            If ValidarConexion(pLlave) Then
                Dim TblSucursal As New TSucursal(_Transaccion.Conexion)

                If Not TblSucursal.Lista_Cadenas_Asociadas_Sucursales(pEmp_Id, pSucursales) Then
                    Sucursal_Lista_Cadenas_Asociadas = TblSucursal.MSG_Error
                Else
                    Sucursal_Lista_Cadenas_Asociadas = "CDN:" & TblSucursal.Cadenas
                End If
            Else
                Sucursal_Lista_Cadenas_Asociadas = "Conexion invalid!"
            End If
        Catch ex As Exception
            Sucursal_Lista_Cadenas_Asociadas = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chain list for a role, with the same contract as the branch lists: Nothing on a failed key
    ''' check, GenereDSError on a failed lookup or exception.
    ''' </summary>
    Public Function Cadenas_ListLocalizacion_x_Rol(ByVal pLlave As String, ByVal pRol_Id As Integer) As DataSet
        Cadenas_ListLocalizacion_x_Rol = Nothing
        Try
            If (ValidarConexion(pLlave)) Then
                Dim T_Cadena As New TCadena(_Transaccion.Conexion)

                If T_Cadena.ObtenerCadenasLocalizacion_x_Rol(pRol_Id) Then
                    Cadenas_ListLocalizacion_x_Rol = T_Cadena.Data
                Else
                    Cadenas_ListLocalizacion_x_Rol = GenereDSError(T_Cadena.MSG_Error)
                End If
            End If
        Catch ex As Exception
            Cadenas_ListLocalizacion_x_Rol = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "MODO OFFLINE"

    ''' <summary>
    ''' Lists the branches that ObtenerSucursalesEnLinea reports for pParam. Unlike the Sucursal
    ''' lists above, a failed connection check here returns an error DataSet, not Nothing.
    ''' </summary>
    Public Function SucursalOffline_ObtenerSucursalesEnLinea(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        SucursalOffline_ObtenerSucursalesEnLinea = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim T_SucursalOffline As New TSucursalOffLine(_Transaccion.Conexion)
                If T_SucursalOffline.ObtenerSucursalesEnLinea(pParam) Then
                    SucursalOffline_ObtenerSucursalesEnLinea = T_SucursalOffline.Data
                Else
                    SucursalOffline_ObtenerSucursalesEnLinea = GenereDSError(T_SucursalOffline.MSG_Error)
                End If
            Else
                SucursalOffline_ObtenerSucursalesEnLinea = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            SucursalOffline_ObtenerSucursalesEnLinea = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

End Class
