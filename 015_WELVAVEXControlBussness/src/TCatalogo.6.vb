' Exposes catalogue maintenance and parameter storage through a single call-per-operation facade.
' Each method takes a connection string and checks it with ValidarConexion. Only when that returns
' True does it build a data-access object on the shared _Transaccion.Conexion, load it with a
' record, keys or a filter, and run one operation. Write methods return an empty string on success
' or error text otherwise. Readers return a DataSet, with errors wrapped by GenereDSError, or a
' typed record or list that is Nothing on failure. Every method closes _Transaccion.Conexion in
' its Finally block, so no connection state carries over between calls.
Option Strict Off
Option Explicit On

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Precio

Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "Cadenas por Usuario"


#Region "Metodos De Imagen de Fondo Preventa Cadenas"


#Region "Metodos Update De Imagen de Fondo Preventa Cadenas"

    ''' <summary>
    ''' Updates the preventa background image of a cadena from pDatos. Success is signalled by the
    ''' empty string, and any non-empty result is error text.
    ''' </summary>
    Public Function cadena_Update_ImagenFondoPreventa(pConexion As String, pDatos As TRegCadena) As String

        ' The empty string set here is the success result. The success path has no Return, so it
        ' falls through to End Function with this value.
        cadena_Update_ImagenFondoPreventa = ""

        Try
            If ValidarConexion(pConexion) Then

                ' The With New object exists only inside this block. It is built on the shared
                ' connection, which ValidarConexion has just accepted.
                With New Catalogos.TCadena(_Transaccion.Conexion)
                    .Col = pDatos
                    ' On failure the object's own MSG_Error is returned. The Finally block still
                    ' runs after this Return.
                    If Not .Modify_ImagenFondoPreventa() Then Return .MSG_Error
                End With

            Else
                ' A fixed non-empty text, so the caller can tell a rejected connection apart from
                ' success.
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            ' Exceptions are turned into their message text and are not rethrown. Callers must
            ' therefore test for a non-empty result rather than catch.
            Return ex.Message
        Finally
            ' Finally runs on every exit path, including each Return above. The shared connection
            ' is closed after each call, whatever the outcome.
            _Transaccion.Conexion.Close()
        End Try


    End Function


#End Region

#Region "Metodo Lista De Imagen de Fondo Preventa Cadenas"

    ''' <summary>
    ''' Lists display background images for cadenas matching pParam. Every branch assigns a DataSet,
    ''' so the caller gets either the data or an error DataSet built by GenereDSError.
    ''' </summary>
    Public Function Cadena_List_ImagenFondoDisplay(pConexion As String, pParam As ParamFilter) As DataSet
        Cadena_List_ImagenFondoDisplay = Nothing
        Try
            If ValidarConexion(pConexion) Then

                With New Catalogos.TCadena(_Transaccion.Conexion)
                    ' .Data is read only after List_ImagenFondoDisplay reports True. On False the
                    ' error text travels inside a DataSet, so callers must inspect the set instead
                    ' of checking for Nothing.
                    If .List_ImagenFondoDisplay(pParam) Then
                        Cadena_List_ImagenFondoDisplay = .Data
                    Else
                        Cadena_List_ImagenFondoDisplay = GenereDSError(.MSG_Error)
                    End If
                End With

            Else
                Cadena_List_ImagenFondoDisplay = GenereDSError("Conexion invalid!")
            End If
        Catch ex As System.Exception
            Cadena_List_ImagenFondoDisplay = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the cadena data for one company and cost-centre pair. Errors follow the same pattern
    ''' as the list above: an error DataSet, never an exception.
    ''' </summary>
    Public Function Cadena_x_CC_Id(pConexion As String, pEmp_Id As Integer, pCC_Id As Integer) As DataSet
        Cadena_x_CC_Id = Nothing
        Try
            If ValidarConexion(pConexion) Then

                With New Catalogos.TCadena(_Transaccion.Conexion)
                    If .Cadena_x_CC_Id(pEmp_Id, pCC_Id) Then
                        Cadena_x_CC_Id = .Data
                    Else
                        Cadena_x_CC_Id = GenereDSError(.MSG_Error)
                    End If
                End With

            Else
                Cadena_x_CC_Id = GenereDSError("Conexion invalid!")
            End If
        Catch ex As System.Exception
            Cadena_x_CC_Id = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try


    End Function

#End Region
#End Region


#Region "Metodos De Cadena Configuraciones"


#Region "Metodos Update De Cadena Configuraciones"

    ''' <summary>
    ''' Same flow as the preventa image update, but calls Modify_ImagenFondoDisplay. An empty string
    ''' means success.
    ''' </summary>
    Public Function Cadena_Update_ImagenFondoDisplay(pConexion As String, pDatos As TRegCadena) As String

        Cadena_Update_ImagenFondoDisplay = ""

        Try
            If ValidarConexion(pConexion) Then

                With New Catalogos.TCadena(_Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Modify_ImagenFondoDisplay() Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try


    End Function


#End Region

#Region "Metodo Lista De Cadena Configuraciones"

    ''' <summary>
    ''' Lists cadenas filtered by pParam as a DataSet. Errors, including a rejected connection, come
    ''' back as a GenereDSError set.
    ''' </summary>
    Public Function Cadena_x_Usuario(pConexion As String, pParam As ParamFilter) As DataSet
        Cadena_x_Usuario = Nothing
        Try
            If ValidarConexion(pConexion) Then

                With New Catalogos.TCadena(_Transaccion.Conexion)
                    If .Lista_x_Usuario(pParam) Then
                        Cadena_x_Usuario = .Data
                    Else
                        Cadena_x_Usuario = GenereDSError(.MSG_Error)
                    End If
                End With

            Else
                Cadena_x_Usuario = GenereDSError("Conexion invalid!")
            End If
        Catch ex As System.Exception
            Cadena_x_Usuario = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Typed counterpart of Cadena_x_Usuario. A rejected connection and an exception both yield
    ''' Nothing, with no error text, so callers cannot tell the two apart.
    ''' </summary>
    Public Function Cadena_Por_Usuario(pConexion As String, pParam As ParamFilter) As List(Of TRegCadena)
        Cadena_Por_Usuario = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The TCadena instance is created and used in one expression. The list it returns
                ' is handed straight to the caller.
                Cadena_Por_Usuario = New Catalogos.TCadena(_Transaccion.Conexion).Lista_Por_Usuario(pParam)
            End If
        Catch ex As System.Exception
            Cadena_Por_Usuario = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region
#End Region


#End Region

#Region "Metodo para obtener el consecutivo de una cadena"
    ''' <summary>
    ''' Returns the next counter value for an image key of a cadena within a company, as computed by
    ''' Contador_Cadena_Sig. Both a rejected connection and an exception return -1.
    ''' </summary>
    Public Function Cadena_Consecutivo_Imagen(pConexion As String, ByVal pEmpresa As Integer, pCadena As Integer, ByVal pLlave As String) As Integer
        ' Assigning Nothing to an Integer gives 0. Every path below either overwrites it or
        ' returns -1.
        Cadena_Consecutivo_Imagen = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Cadena_Consecutivo_Imagen = New Catalogos.TCadena(_Transaccion.Conexion).Contador_Cadena_Sig(pEmpresa, pCadena, pLlave)
            Else
                Return -1
            End If
        Catch ex As System.Exception
            Return -1
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Metodo que inserta la imagen del Logo"
    ''' <summary>
    ''' Inserts a cadena logo image from pDatos. String.Empty is the same success value as "" in the
    ''' other writers.
    ''' </summary>
    Public Function Cadena_Imagen_Logo_Insert(pConexion As String, pDatos As TRegCadena) As String

        Cadena_Imagen_Logo_Insert = String.Empty

        Try
            If ValidarConexion(pConexion) Then

                With New Catalogos.TCadena(_Transaccion.Conexion)
                    .Col = pDatos
                    ' Insert_Imagen_Logo is called without parentheses, which VB allows for a
                    ' parameterless member. Failure returns MSG_Error.
                    If Not .Insert_Imagen_Logo Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function
#End Region

#Region "Zonas"

    ''' <summary>
    ''' Unlike the other inserts, success here returns "ID:" followed by the zone id read from .Col
    ''' after Insert. For example, Zona_Id 7 gives "ID:7". Callers must treat this prefixed text as
    ''' success, not as an error message.
    ''' </summary>
    Public Function Zona_Insert(pConexion As String, pDatos As TRegZona) As String

        Zona_Insert = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TZona(_Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Insert Then
                        Return .MSG_Error
                    Else
                        ' .Col.Zona_Id is read after Insert has run, so the reported id is
                        ' whatever .Col holds at that point.
                        Return "ID:" & .Col.Zona_Id
                    End If
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates a zone from the full pDatos record. Success returns "", and failure returns
    ''' MSG_Error or the exception text.
    ''' </summary>
    Public Function Zona_Update(pConexion As String, pDatos As TRegZona) As String

        Zona_Update = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TZona(_Transaccion.Conexion)

                    .Col = pDatos
                    If Not .Modify Then Return .MSG_Error

                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a zone by key. Only Emp_Id and Zona_Id are set on the object's existing .Col, and
    ''' Remove runs with whatever else .Col already contains.
    ''' </summary>
    Public Function Zona_Delete(pConexion As String, pEmp_Id As Integer, pZona_Id As Integer) As String

        Zona_Delete = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TZona(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Zona_Id = pZona_Id

                    If Not .Remove Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Looks up one zone by company and zone id. A missing row, a rejected connection and an
    ''' exception all give Nothing.
    ''' </summary>
    Public Function Zona_ListKey(pConexion As String, pEmp_Id As Integer, pZona_Id As Integer) As TRegZona

        Zona_ListKey = Nothing

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TZona(_Transaccion.Conexion)

                    .Col.Emp_Id = pEmp_Id
                    .Col.Zona_Id = pZona_Id

                    If .ListKey() Then
                        ' Returns the same .Col object the lookup worked on. The Finally block
                        ' still closes the connection after this Return.
                        Return .Col
                    End If
                End With

            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the zone list for pParam. Nothing is returned when the connection is rejected or an
    ''' exception occurs.
    ''' </summary>
    Public Function Zona_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegZona)

        Zona_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Zona_Lista = New WELVAVEX.Catalogos.TZona(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Color names are resolved through TZona. A rejected connection leaves "", while an exception
    ''' returns Nothing, so callers should check with String.IsNullOrEmpty.
    ''' </summary>
    Public Function Color_Nombre(pConexion As String, pEmp_Id As Integer, pColor_Id As Integer) As String
        Color_Nombre = ""

        Try
            If ValidarConexion(pConexion) Then
                Color_Nombre = New WELVAVEX.Catalogos.TZona(_Transaccion.Conexion).Color_Nombre(pEmp_Id, pColor_Id)
            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Empresa Min Max"

    ''' <summary>
    ''' Inserts a company min/max range record. Unlike Zona_Insert, success returns the empty string
    ''' with no id.
    ''' </summary>
    Public Function Empresa_Min_Max_Insert(pConexion As String, pDatos As TRegEmpresaMinMax) As String

        Empresa_Min_Max_Insert = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TEmpresaMinMax(_Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Insert Then
                        Return .MSG_Error
                    End If
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates a company min/max record from pDatos. An empty string means success.
    ''' </summary>
    Public Function Empresa_Min_Max_Update(pConexion As String, pDatos As TRegEmpresaMinMax) As String

        Empresa_Min_Max_Update = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TEmpresaMinMax(_Transaccion.Conexion)

                    .Col = pDatos
                    If Not .Modify Then Return .MSG_Error

                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a company range identified by Emp_Id, PV_Min, PV_Max and the flag pRango_Dias, which
    ''' is stored in Rotacion_Dias. For example, company 1 with 0.0, 10.0 and True sets exactly
    ''' those four fields before Remove.
    ''' </summary>
    Public Function Empresa_Min_Max_Delete(pConexion As String, pEmp_Id As Integer, pPV_Min As Double, pPV_Max As Double, pRango_Dias As Boolean) As String

        Empresa_Min_Max_Delete = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TEmpresaMinMax(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.PV_Min = pPV_Min
                    .Col.PV_Max = pPV_Max
                    .Col.Rotacion_Dias = pRango_Dias

                    If Not .Remove Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Key lookup by Emp_Id, PV_Min and PV_Max. Rotacion_Dias is not set here, unlike the delete,
    ''' so it keeps whatever value .Col starts with.
    ''' </summary>
    Public Function Empresa_Min_Max_ListKey(pConexion As String, pEmp_Id As Integer, pPV_Min As Double, pPV_Max As Double) As TRegEmpresaMinMax

        Empresa_Min_Max_ListKey = Nothing

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TEmpresaMinMax(_Transaccion.Conexion)

                    .Col.Emp_Id = pEmp_Id
                    .Col.PV_Min = pPV_Min
                    .Col.PV_Max = pPV_Max

                    If .ListKey() Then
                        Return .Col
                    End If
                End With

            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the company min/max list for pParam, or Nothing on a rejected connection or
    ''' exception.
    ''' </summary>
    Public Function Empresa_Min_Max_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegEmpresaMinMax)

        Empresa_Min_Max_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Empresa_Min_Max_Lista = New WELVAVEX.Catalogos.TEmpresaMinMax(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Saves a whole set of company ranges at once. Emp_Id and the DataSet are both placed on the
    ''' object before SalvarRangos runs, so that call sees the company and the rows together.
    ''' </summary>
    Public Function Empresa_Min_Max_Salvar(pConexion As String, pEmp_Id As Integer, pDatos As DataSet) As String

        Empresa_Min_Max_Salvar = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TEmpresaMinMax(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Data = pDatos
                    If Not .SalvarRangos() Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

#End Region

#Region "Sucursal Min Max"

    ''' <summary>
    ''' Inserts a branch-level min/max record. This mirrors the company version, with Suc_Id inside
    ''' pDatos.
    ''' </summary>
    Public Function Sucursal_Min_Max_Insert(pConexion As String, pDatos As TRegSucursalMinMax) As String

        Sucursal_Min_Max_Insert = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TSucursalMinMax(_Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Insert Then
                        Return .MSG_Error
                    End If
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates a branch min/max record from pDatos. An empty string means success.
    ''' </summary>
    Public Function Sucursal_Min_Max_Update(pConexion As String, pDatos As TRegSucursalMinMax) As String

        Sucursal_Min_Max_Update = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TSucursalMinMax(_Transaccion.Conexion)

                    .Col = pDatos
                    If Not .Modify Then Return .MSG_Error

                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the company delete, the whole record is passed in and assigned to .Col before Remove.
    ''' </summary>
    Public Function Sucursal_Min_Max_Delete(pConexion As String, pDatos As TRegSucursalMinMax) As String

        Sucursal_Min_Max_Delete = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TSucursalMinMax(_Transaccion.Conexion)

                    .Col = pDatos
                    If Not .Remove Then Return .MSG_Error

                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Branch key lookup by company, branch, PV_Min and PV_Max. A missing row or any error gives
    ''' Nothing.
    ''' </summary>
    Public Function Sucursal_Min_Max_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPV_Min As Double, pPV_Max As Double) As TRegSucursalMinMax

        Sucursal_Min_Max_ListKey = Nothing

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TSucursalMinMax(_Transaccion.Conexion)

                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.PV_Min = pPV_Min
                    .Col.PV_Max = pPV_Max

                    If .ListKey() Then
                        Return .Col
                    End If
                End With

            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the branch min/max list for pParam, or Nothing on failure.
    ''' </summary>
    Public Function Sucursal_Min_Max_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegSucursalMinMax)

        Sucursal_Min_Max_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Sucursal_Min_Max_Lista = New WELVAVEX.Catalogos.TSucursalMinMax(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Saves a set of branch ranges. Emp_Id and Suc_Id must be placed on .Col together with the
    ''' DataSet before SalvarRangos runs.
    ''' </summary>
    Public Function Sucursal_Min_Max_Salvar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String

        Sucursal_Min_Max_Salvar = ""

        Try
            If ValidarConexion(pConexion) Then

                With New WELVAVEX.Catalogos.TSucursalMinMax(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Data = pDatos
                    If Not .SalvarRangos() Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

#End Region


#Region "Parametros Empresa"

    ''' <summary>
    ''' Saves company parameters and then sets the company's local currency. The second step runs
    ''' only if Save succeeded.
    ''' </summary>
    Public Function Parametro_Empresa_Save(pConexion As String, pDatos As TRegParamEmpresa) As String

        Parametro_Empresa_Save = ""

        Try
            If ValidarConexion(pConexion) Then

                With New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                    .Param = pDatos
                    If Not .Save() Then
                        Return .MSG_Error
                    Else
                        'Establecemo la nueva moneda lcoal para Catalogos.tcentro_venta
                        With New WELVAVEX.Catalogos.TMoneda(_Transaccion.Conexion)
                            ' The currency record carries only the company id and
                            ' pDatos.Moneda_Local, which is the currency being made local.
                            .Col = New TRegMoneda With {
                                .Emp_Id = pDatos.Emp_id,
                                .Moneda_Id = pDatos.Moneda_Local
                            }
                            ' If this step fails, its MSG_Error is returned, but the parameter
                            ' Save above has already completed and is not undone here.
                            If Not .Establecer_Moneda_Local() Then Return .MSG_Error
                        End With
                    End If
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the parameters of one company. Nothing results if Load reports False, the connection
    ''' is rejected, or an exception occurs.
    ''' </summary>
    Public Function Parametro_Empresa_List(pConexion As String, pEmp_id As Integer) As TRegParamEmpresa

        Parametro_Empresa_List = Nothing

        Try
            If ValidarConexion(pConexion) Then

                With New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)

                    If .Load(pEmp_id) Then
                        Parametro_Empresa_List = .Param
                    End If
                End With

            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

#End Region

#Region "Parametros General"

    ''' <summary>
    ''' Saves the general parameters from pDatos. An empty string means success.
    ''' </summary>
    Public Function ParametroGeneral_Save(pConexion As String, pDatos As TRegParamGenerales) As String

        ParametroGeneral_Save = ""

        Try
            If ValidarConexion(pConexion) Then

                With New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                    .Param = pDatos
                    If Not .Save() Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the general parameters after validating pConexion. Failure gives Nothing.
    ''' </summary>
    Public Function ParametroGeneral_List(pConexion As String) As TRegParamGenerales

        ParametroGeneral_List = Nothing

        Try
            If ValidarConexion(pConexion) Then

                With New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                    If .Load() Then
                        ParametroGeneral_List = .Param
                    End If
                End With

            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the DataTable for one parameter name directly from TParametrosGeneral. The Return
    ''' inside Try still triggers the closing Finally.
    ''' </summary>
    Public Function Lista_Parametro_Nombre(pConexion As String, pParametro_Nombre As String) As DataTable

        Lista_Parametro_Nombre = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Return New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion).Lista_Parametro_Nombre(pParametro_Nombre)
            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Takes no connection string and skips ValidarConexion. It loads through whatever
    ''' _Transaccion.Conexion currently holds, and it also closes that connection in Finally.
    ''' </summary>
    Public Function ParametroGeneral_List_Inicial() As TRegParamGenerales

        ParametroGeneral_List_Inicial = Nothing

        Try
            With New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                If .Load() Then
                    ParametroGeneral_List_Inicial = .Param
                End If
            End With
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

#End Region

#Region "Mantenimiento Descuentos"

#End Region

#Region "Parametros Sucursal"

    ''' <summary>
    ''' Saves branch parameters from pDatos. An empty string means success.
    ''' </summary>
    Public Function ParametroSucursal_Save(pConexion As String, pDatos As TRegParamSucursal) As String

        ParametroSucursal_Save = ""

        Try
            If ValidarConexion(pConexion) Then

                With New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
                    .Param = pDatos
                    If Not .Save() Then Return .MSG_Error
                End With

            Else
                Return "Conexion invalid!"
            End If
        Catch ex As System.Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the parameters of one branch of a company. A failed Load, a rejected connection or an
    ''' exception each give Nothing.
    ''' </summary>
    Public Function ParametroSucursal_List(pConexion As String, pEmp_id As Integer, pSuc_id As Integer) As TRegParamSucursal

        ParametroSucursal_List = Nothing

        Try
            If ValidarConexion(pConexion) Then

                With New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)

                    If .Load(pEmp_id, pSuc_id) Then
                        ParametroSucursal_List = .Param
                    End If
                End With

            End If
        Catch ex As System.Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

#End Region



End Class
