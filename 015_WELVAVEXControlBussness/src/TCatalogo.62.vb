' Provides create, update, delete, lookup and list calls over several catalogs: subgroup
' characteristics and their details, article-characteristic links, reserve exit reasons, fiscal
' warehouses, Nauca_x_Pais entries and a Credomatic log. Each method checks the caller's
' connection argument with ValidarConexion, then builds a fresh catalog object over the inherited
' _Transaccion.Conexion, fills its Col record or key fields, and calls one operation on it. Every
' Finally block closes that shared connection, so each call is a self-contained open-use-close
' cycle. Writes report through a string, while reads return a record or list, or Nothing on any
' failure.
Option Strict Off
Imports System.Data.SqlClient
Imports WELVAVEX.ASIENTOSLDCOM

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Precio
Imports WELVAVEX.Reportes
Imports LDParam = WELVAVEX.Parametros
Imports WELVAVEX.SAP

Partial Public Class TCatalogo
    Inherits WELVAVEX.ControlBussness.TControlBusiness

#Region "Caracteristicas de Subgrupo de productos"

    ''' <summary>
    ''' Returns the subgroup characteristics of group pGrupoId filtered by pParam. vResultado has no
    ''' initializer, so a False from ValidarConexion leaves it Nothing. That is the same value an
    ''' exception produces, so callers cannot tell an invalid connection from a failed query.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_ListaXGrupo(pConexion As String, pGrupoId As Integer, pParam As ParamFilter) As List(Of TRegCaracteristicaSubGrupo)
        Dim vResultado As List(Of TRegCaracteristicaSubGrupo)
        Try
            If ValidarConexion(pConexion) = True Then
                ' The catalog object is created inline and discarded; only the list it returns is
                ' kept.
                vResultado = New WELVAVEX.Catalogos.TCaracteristicaSubGrupo(_Transaccion.Conexion).Lista_Grupo(pGrupoId, pParam)
            End If
        Catch ex As Exception
            ' The exception is swallowed here, and its detail never reaches the caller, who sees
            ' only Nothing.
            vResultado = Nothing
        Finally
            ' Runs on every path, including failed validation and thrown exceptions, so the shared
            ' connection is never left open after this method returns.
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Sends the whole pDatos record to Modify_Imagen. The result is empty on success, MSG_Error
    ''' when Modify_Imagen returns False, the literal "Conexion invalid!" when validation fails, or
    ''' the exception text.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_Update_Imagen(pConexion As String, pDatos As TRegCaracteristicaSubGrupo) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupo

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupo(_Transaccion.Conexion)
                ' Col is replaced by the caller's record, so Modify_Imagen works with the fields
                ' the caller filled in.
                vCatalogo.Col = pDatos
                ' MSG_Error is read only on a False return; on True the initial empty vResultado
                ' stands as the success signal.
                If vCatalogo.Modify_Imagen() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                ' Callers that detect this case must compare against this exact text, including
                ' its casing and exclamation mark.
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Exceptions become plain message text, which is indistinguishable in type from a
            ' MSG_Error value.
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Hands the caller's record to Subir_Nivel and returns its outcome with the same string
    ''' contract as the image update: empty text means success.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_Subir_Nivel(pConexion As String, pDatos As TRegCaracteristicaSubGrupo) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupo

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupo(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Subir_Nivel() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Same shape as CaracteristicaSubGrupo_Subir_Nivel but calls Bajar_Nivel, so a caller
    ''' switching between the two gets identical error handling.
    ''' </summary>
    Public Function CaracteristicaSubGrupo_Bajar_Nivel(pConexion As String, pDatos As TRegCaracteristicaSubGrupo) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupo

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupo(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Bajar_Nivel() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Inserts a characteristic detail and, on success, answers "ID:" followed by Col.Id as it
    ''' stands after Insert. A row whose Col.Id reads 42 after the insert yields "ID:42". Callers
    ''' must strip the three-character prefix before parsing the number; any other non-empty text is
    ''' an error message.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_Insert(pConexion As String, pDatos As TRegCaracteristicaSubGrupoDetalle) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Insert() = False Then
                    vResultado = vCatalogo.MSG_Error
                Else
                    ' The key is read from vCatalogo.Col after Insert has run on it, not from the
                    ' pDatos argument.
                    vResultado = "ID:" & vCatalogo.Col.Id
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Because errors come back as text, a caller should treat any non-empty result not
            ' starting with "ID:" as a failure.
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Update counterpart of the detail insert; success is an empty string, with no key echoed
    ''' back.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_Update(pConexion As String, pDatos As TRegCaracteristicaSubGrupoDetalle) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Modify() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Deletes by Id alone: only Col.Id is assigned on the record the new catalog object exposes
    ''' before Remove is called. Its other Col fields keep whatever the catalog object held after
    ''' construction.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_Delete(pConexion As String, pSubGrupoDetalleId As Integer) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
                vCatalogo.Col.Id = pSubGrupoDetalleId
                If vCatalogo.Remove() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Looks up one detail by Id. Returns the loaded Col when ListKey reports True. Otherwise it
    ''' returns Nothing, as it also does when validation fails or an exception is thrown, so Nothing
    ''' alone does not prove the row is absent.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_ListKey(pConexion As String, pSubGrupoDetalleId As Integer) As TRegCaracteristicaSubGrupoDetalle
        Dim vResultado As TRegCaracteristicaSubGrupoDetalle = Nothing
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
                vCatalogo.Col.Id = pSubGrupoDetalleId
                ' ListKey is evaluated as a Boolean without parentheses; only on True is the
                ' catalog's Col handed back to the caller.
                If vCatalogo.ListKey Then
                    vResultado = vCatalogo.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Lists the details of subgroup pSubGrupoId under the filter pParam. Like the other list
    ''' wrappers, it returns Nothing, not an empty list, after failed validation or any exception.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_ListaXSubGrupo(pConexion As String, pSubGrupoId As Integer, pParam As ParamFilter) As List(Of TRegCaracteristicaSubGrupoDetalle)
        Dim vResultado As List(Of TRegCaracteristicaSubGrupoDetalle)

        Try
            If ValidarConexion(pConexion) = True Then
                vResultado = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion).Lista_SubGrupo(pSubGrupoId, pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Unlike ListaXSubGrupo, this takes no ParamFilter, so the caller has no filter to pass and
    ''' receives whatever Lista_Grupo returns for pGrupoId.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_ListaXGrupo(pConexion As String, pGrupoId As Integer) As List(Of TRegCaracteristicaSubGrupoDetalle)
        Dim vResultado As List(Of TRegCaracteristicaSubGrupoDetalle)

        Try
            If ValidarConexion(pConexion) = True Then
                vResultado = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion).Lista_Grupo(pGrupoId)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Detail-level twin of CaracteristicaSubGrupo_Update_Imagen, running Modify_Imagen on
    ''' TCaracteristicaSubGrupoDetalle with the caller's full record.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_Update_Imagen(pConexion As String, pDatos As TRegCaracteristicaSubGrupoDetalle) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Modify_Imagen() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Calls Subir_Nivel on the detail catalog with the caller's record and returns empty text on
    ''' success, or the reason it did not succeed.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_Subir_Nivel(pConexion As String, pDatos As TRegCaracteristicaSubGrupoDetalle) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Subir_Nivel() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Calls Bajar_Nivel on the detail catalog; error reporting matches the Subir_Nivel wrapper
    ''' before it.
    ''' </summary>
    Public Function CaracteristicaSubGrupoDetalle_Bajar_Nivel(pConexion As String, pDatos As TRegCaracteristicaSubGrupoDetalle) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaSubGrupoDetalle(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Bajar_Nivel() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Lists the characteristics tied to one article within one company. ListaXArticulo is read
    ''' without arguments, so the company and article are passed only through the two Col fields set
    ''' just before it.
    ''' </summary>
    Public Function CaracteristicaXArticulo_ListaXArticulo(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As List(Of TRegCaracteristica_x_Articulo)
        Dim vResultado As List(Of TRegCaracteristica_x_Articulo)
        Dim vCatalogo As TCaracteristicaXArticulo

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New TCaracteristicaXArticulo(_Transaccion.Conexion)
                vCatalogo.Col.Emp_Id = pEmp_Id
                vCatalogo.Col.Articulo_Id = pArticulo_Id
                vResultado = vCatalogo.ListaXArticulo
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Sends the full list of article-characteristic pairs in a single
    ''' AsociarCaracteristicasArticulo call, and Col is never touched here. A False return yields
    ''' one MSG_Error for the whole list rather than a result per entry.
    ''' </summary>
    Public Function CaracteristicaXArticulo_AsociarCaracteristicasArticulo(pConexion As String, pCaracteristicas As List(Of TRegCaracteristica_x_Articulo)) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCaracteristicaXArticulo

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCaracteristicaXArticulo(_Transaccion.Conexion)
                If vCatalogo.AsociarCaracteristicasArticulo(pCaracteristicas) = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region

#Region "Motivos salida reserva"

    ''' <summary>
    ''' Inserts a reserve exit reason and answers "ID:" plus Col.Motivo_id read after Insert. A
    ''' reason whose Motivo_id is 7 gives the caller "ID:7".
    ''' </summary>
    Public Function Imp_Motivo_Salida_Insert(pConexion As String, pDatos As TRegMotivoSalidaReserva) As String
        Dim vResultado As String = ""
        Dim vMotiv_Sal As TMotivoSalidaReserva

        Try
            If ValidarConexion(pConexion) = True Then
                vMotiv_Sal = New TMotivoSalidaReserva(_Transaccion.Conexion)
                vMotiv_Sal.Col = pDatos
                If vMotiv_Sal.Insert() = False Then
                    vResultado = vMotiv_Sal.MSG_Error
                Else
                    ' Note the key field here is Motivo_id, not Id as in the characteristic and
                    ' warehouse inserts.
                    vResultado = "ID:" & vMotiv_Sal.Col.Motivo_id
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Replaces Col with the caller's record and calls Modify; empty text means Modify reported
    ''' success.
    ''' </summary>
    Public Function Imp_Motivo_Salida_Update(pConexion As String, pDatos As TRegMotivoSalidaReserva) As String
        Dim vResultado As String = ""
        Dim vMotiv_Sal As TMotivoSalidaReserva

        Try
            If ValidarConexion(pConexion) = True Then
                vMotiv_Sal = New TMotivoSalidaReserva(_Transaccion.Conexion)
                vMotiv_Sal.Col = pDatos
                If vMotiv_Sal.Modify() = False Then
                    vResultado = vMotiv_Sal.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Both company and reason id are assigned on Col before Remove, so the call needs the pair,
    ''' not Motivo_id alone.
    ''' </summary>
    Public Function Imp_Motivo_Salida_Delete(pConexion As String, pEmp_Id As Integer, pMotivo_Id As Integer) As String
        Dim vResultado As String = ""
        Dim vMotiv_Sal As TMotivoSalidaReserva

        Try
            If ValidarConexion(pConexion) = True Then
                vMotiv_Sal = New TMotivoSalidaReserva(_Transaccion.Conexion)
                vMotiv_Sal.Col.Emp_id = pEmp_Id
                vMotiv_Sal.Col.Motivo_id = pMotivo_Id
                If vMotiv_Sal.Remove() = False Then
                    vResultado = vMotiv_Sal.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Loads one reason using the same Emp_id and Motivo_id pair the delete uses. Nothing covers
    ''' not found, invalid connection and exceptions alike.
    ''' </summary>
    Public Function Imp_Motivo_Salida_ListKey(pConexion As String, pEmp_Id As Integer, pMotivo_Id As Integer) As TRegMotivoSalidaReserva
        Dim vResultado As TRegMotivoSalidaReserva = Nothing
        Dim vMotiv_Sal As TMotivoSalidaReserva

        Try
            If ValidarConexion(pConexion) = True Then
                vMotiv_Sal = New TMotivoSalidaReserva(_Transaccion.Conexion)
                vMotiv_Sal.Col.Emp_id = pEmp_Id
                vMotiv_Sal.Col.Motivo_id = pMotivo_Id
                If vMotiv_Sal.ListKey Then
                    vResultado = vMotiv_Sal.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Lists reasons matching pParam; vResultado starts as Nothing, so failed validation and
    ''' exceptions both return Nothing.
    ''' </summary>
    Public Function Imp_Motivo_Salida_List(pConexion As String, pParam As ParamFilter) As List(Of TRegMotivoSalidaReserva)
        Dim vResultado As List(Of TRegMotivoSalidaReserva) = Nothing
        Dim vCatalogo As WELVAVEX.Inventario.TMotivoSalidaReserva

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Inventario.TMotivoSalidaReserva(_Transaccion.Conexion)
                vResultado = vCatalogo.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region

#Region "Almacen Fiscal"

    ''' <summary>
    ''' Inserts a fiscal warehouse; on success the answer is "ID:" plus Col.Id after Insert, for
    ''' example "ID:3" when Col.Id is 3.
    ''' </summary>
    Public Function AlmacenFiscal_Insert(pConexion As String, pDatos As TRegAlmacenFiscal) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TAlmacenFiscal

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TAlmacenFiscal(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Insert() = False Then
                    vResultado = vCatalogo.MSG_Error
                Else
                    vResultado = "ID:" & vCatalogo.Col.Id
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    Public Function AlmacenFiscal_Update(pConexion As String, pDatos As TRegAlmacenFiscal) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TAlmacenFiscal

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TAlmacenFiscal(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Modify() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' The value passed as pTipoGasto_id is written to Col.Id. Together with pEmp_id, it forms the
    ''' pair set before Remove; the parameter's name does not change how it is used.
    ''' </summary>
    Public Function AlmacenFiscal_Delete(pConexion As String, pEmp_id As Integer, pTipoGasto_id As Integer) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TAlmacenFiscal

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TAlmacenFiscal(_Transaccion.Conexion)
                vCatalogo.Col.Emp_Id = pEmp_id
                vCatalogo.Col.Id = pTipoGasto_id
                If vCatalogo.Remove() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Fetches one fiscal warehouse by pEmp_id and pId, the same two Col fields the delete sets.
    ''' </summary>
    Public Function AlmacenFiscal_ListKey(pConexion As String, pEmp_id As Integer, pId As Integer) As TRegAlmacenFiscal
        Dim vResultado As TRegAlmacenFiscal = Nothing
        Dim vCatalogo As WELVAVEX.Catalogos.TAlmacenFiscal

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TAlmacenFiscal(_Transaccion.Conexion)
                vCatalogo.Col.Emp_Id = pEmp_id
                vCatalogo.Col.Id = pId
                If vCatalogo.ListKey Then
                    vResultado = vCatalogo.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Returns Lista's result for pParam, or Nothing on invalid connection or exception.
    ''' </summary>
    Public Function AlmacenFiscal_List(pConexion As String, pParam As ParamFilter) As List(Of TRegAlmacenFiscal)
        Dim vResultado As List(Of TRegAlmacenFiscal) = Nothing
        Dim vCatalogo As WELVAVEX.Catalogos.TAlmacenFiscal

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TAlmacenFiscal(_Transaccion.Conexion)
                vResultado = vCatalogo.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region

#Region "Nauca por Pais"

    ''' <summary>
    ''' Inserts a Nauca_x_Pais entry. The success text echoes Col.Nauca_Id, which is a string, so a
    ''' code of "ABC" comes back as "ID:ABC" and need not parse as a number.
    ''' </summary>
    Public Function Nauca_x_Pais_Insert(pConexion As String, pDatos As TRegNauca_x_Pais) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TNauca_x_Pais

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TNauca_x_Pais(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Insert() = False Then
                    vResultado = vCatalogo.MSG_Error
                Else
                    vResultado = "ID:" & vCatalogo.Col.Nauca_Id
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Update wrapper; the full record, including its key fields, comes from pDatos.
    ''' </summary>
    Public Function Nauca_x_Pais_Update(pConexion As String, pDatos As TRegNauca_x_Pais) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TNauca_x_Pais

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TNauca_x_Pais(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Modify() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Entries are addressed by three fields: company, country and the string Nauca_Id. All three
    ''' are assigned on Col before Remove; nothing runs between the assignments, so their order has
    ''' no effect.
    ''' </summary>
    Public Function Nauca_x_Pais_Delete(pConexion As String, pEmp_id As Integer, pNauca_Id As String, pPais_Id As Integer) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TNauca_x_Pais

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TNauca_x_Pais(_Transaccion.Conexion)
                vCatalogo.Col.Emp_Id = pEmp_id
                vCatalogo.Col.Pais_Id = pPais_Id
                vCatalogo.Col.Nauca_Id = pNauca_Id
                If vCatalogo.Remove() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Reads one entry using the same three-field key as the delete. Nothing is returned when
    ''' ListKey reports False or anything fails.
    ''' </summary>
    Public Function Nauca_x_Pais_ListKey(pConexion As String, pEmp_id As Integer, pNauca_Id As String, pPais_Id As Integer) As TRegNauca_x_Pais
        Dim vResultado As TRegNauca_x_Pais = Nothing
        Dim vCatalogo As WELVAVEX.Catalogos.TNauca_x_Pais

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TNauca_x_Pais(_Transaccion.Conexion)
                vCatalogo.Col.Emp_Id = pEmp_id
                vCatalogo.Col.Pais_Id = pPais_Id
                vCatalogo.Col.Nauca_Id = pNauca_Id
                If vCatalogo.ListKey Then
                    vResultado = vCatalogo.Col
                End If
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

    ''' <summary>
    ''' Lists entries matching pParam, returning Nothing on failed validation or exception.
    ''' </summary>
    Public Function Nauca_x_Pais_List(pConexion As String, pParam As ParamFilter) As List(Of TRegNauca_x_Pais)
        Dim vResultado As List(Of TRegNauca_x_Pais) = Nothing
        Dim vCatalogo As WELVAVEX.Catalogos.TNauca_x_Pais

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TNauca_x_Pais(_Transaccion.Conexion)
                vResultado = vCatalogo.Lista(pParam)
            End If
        Catch ex As Exception
            vResultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function

#End Region

#Region "Credomatic"

    ''' <summary>
    ''' Writes a Credomatic log entry. Unlike the other inserts in this class, it returns an empty
    ''' string on success rather than an ID, so callers cannot learn a stored key from this call.
    ''' </summary>
    Public Function Credomatic_Bitacora_Insert(pConexion As String, pDatos As TRegCredomaticBitacora) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCredomaticBitacora

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCredomaticBitacora(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Insert() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vResultado
    End Function

    ''' <summary>
    ''' Returns an empty string on success, MSG_Error when Modify reports failure,
    ''' "Conexion invalid!" when validation fails, or the exception text when something throws.
    ''' </summary>
    Public Function Credomatic_Bitacora_Update(pConexion As String, pDatos As TRegCredomaticBitacora) As String
        Dim vResultado As String = ""
        Dim vCatalogo As WELVAVEX.Catalogos.TCredomaticBitacora

        Try
            If ValidarConexion(pConexion) = True Then
                vCatalogo = New WELVAVEX.Catalogos.TCredomaticBitacora(_Transaccion.Conexion)
                vCatalogo.Col = pDatos
                If vCatalogo.Modify() = False Then
                    vResultado = vCatalogo.MSG_Error
                End If
            Else
                vResultado = "Conexion invalid!"
            End If
        Catch ex As Exception
            vResultado = ex.Message
        Finally
            ' Also runs after a thrown Modify, by which point vResultado already holds ex.Message
            ' for the caller.
            _Transaccion.Conexion.Close()
        End Try
        Return vResultado
    End Function
#End Region

End Class
