' Exposes observation, observation-group, provider-agency and specification table operations as
' wrappers on TCatalogo, each built on an access object that works over the shared
' _Transaccion.Conexion. All but Indicar_Mensaje_Error first check the connection string with
' ValidarConexion, create the access object, and load keys or data into its Col or Data. Each then
' runs one operation and turns the outcome into a String, record, DataSet or Boolean. Every method
' closes _Transaccion.Conexion in its Finally block, so each call stands alone and no open
' connection carries over between calls.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Parametros

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Proveedor_Agencia_x_Sucursal"
    ''' <summary>
    ''' Deletes the row identified by the four keys (empresa, sucursal, proveedor, agencia) and
    ''' returns an empty string on success or the error text otherwise, so the caller tells success
    ''' only by an empty result.
    ''' </summary>
    Public Function Proveedor_Agencia_x_Sucursal_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer) As String
        ' This empty default is what reaches the caller when Remove succeeds, because no later
        ' line assigns the result on that path.
        Proveedor_Agencia_x_Sucursal_Delete = ""

        Try
            ' The access object is only built after ValidarConexion returns True; on False the
            ' table is never touched.
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TProveedorAgenciaXSucursal(_Transaccion.Conexion)
                mdatos.Col.Emp_Id = pEmp_Id
                mdatos.Col.Suc_Id = pSuc_Id
                mdatos.Col.Prov_Id = pProv_Id
                mdatos.Col.Agencia_Id = pAgencia_Id

                ' Remove works from the keys just placed in Col, and it reports its failure
                ' through MSG_Error rather than by throwing.
                If mdatos.Remove = False Then Return mdatos.MSG_Error
            Else
                ' The wording of this literal differs between methods ("Conexion invalid!",
                ' "Conexion inválida!", "Conexión inválida"), so callers should test for a
                ' non-empty result rather than match the text.
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            ' Finally runs after every Return above, including the one in Catch, so the shared
            ' connection is closed once the result is already fixed.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up by three of the four keys, without Agencia_Id, and returns the record ListKey loads
    ''' into Col; Nothing comes back for an invalid connection, a failed lookup or an exception
    ''' alike.
    ''' </summary>
    Public Function Proveedor_Agencia_x_Sucursal_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pProv_Id As Integer) As TRegProveedorAgenciaXSucursal
        Proveedor_Agencia_x_Sucursal_ListKey = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TProveedorAgenciaXSucursal(_Transaccion.Conexion)
                mdatos.Col.Emp_Id = pEmp_Id
                mdatos.Col.Suc_Id = pSuc_Id
                mdatos.Col.Prov_Id = pProv_Id
                If mdatos.ListKey = True Then
                    Proveedor_Agencia_x_Sucursal_ListKey = mdatos.Col
                End If

            End If

        Catch ex As Exception
            ' The exception message is dropped here, unlike in the String-returning wrappers,
            ' which pass it back.
            Proveedor_Agencia_x_Sucursal_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the DataSet that List fills for the filter; every failure path instead yields a
    ''' DataSet built by GenereDSError from the error text, so callers must inspect the content
    ''' rather than test for Nothing.
    ''' </summary>
    Public Function Proveedor_Agencia_x_Sucursal_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Proveedor_Agencia_x_Sucursal_List = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TProveedorAgenciaXSucursal(_Transaccion.Conexion)
                If mdatos.List(pParam) Then
                    Proveedor_Agencia_x_Sucursal_List = mdatos.Data
                Else
                    Proveedor_Agencia_x_Sucursal_List = GenereDSError(mdatos.MSG_Error)
                End If
            Else
                Proveedor_Agencia_x_Sucursal_List = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Proveedor_Agencia_x_Sucursal_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Mensajes de error que se indican al MejoraContinua"

    ''' <summary>
    ''' Hands all message fields straight to Save_Msg on the current connection; no connection
    ''' string is passed in or validated here.
    ''' </summary>
    Public Function Indicar_Mensaje_Error(pEmp_ID As Integer, pSuc_ID As Integer, pCaja_ID As Integer, pModulo_Id As Integer, pFecha As Date, pCodigo As String, pDescripcion As String, pDescripcion_Full As String) As Boolean
        ' True is the result whenever Save_Msg returns without throwing; only an exception turns
        ' it to False, and its message is discarded.
        Indicar_Mensaje_Error = True
        Try
            WELVAVEX.MENSAJES.Metodos.Save_Msg(_Transaccion.Conexion, pEmp_ID, pSuc_ID, pCaja_ID, pModulo_Id, pFecha, pCodigo, pDescripcion, pDescripcion_Full)
        Catch ex As Exception
            Return False
        Finally
            ' The connection is closed here even though this method does not call ValidarConexion.
            _Transaccion.Conexion.Close()
        End Try

    End Function
#End Region

#Region "FacturaObservacion"

    ''' <summary>
    ''' Inserts one observation record; success returns "ID:" followed by Observ_Id as read from Col
    ''' after Insert (with Observ_Id 57 the caller gets "ID:57"), while failures return the bare
    ''' error text.
    ''' </summary>
    Public Function FacturaObservacion_Insert(pConexion As String, pDatos As TRegFacturaObservacion) As String
        FacturaObservacion_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                ' pDatos becomes the working record, so Insert reads the caller's field values
                ' from it.
                mDatos.Col = pDatos

                If mDatos.Insert = False Then
                    FacturaObservacion_Insert = mDatos.MSG_Error
                Else
                    ' Callers detect success by the "ID:" prefix, because error messages carry no
                    ' fixed prefix.
                    FacturaObservacion_Insert = "ID:" & mDatos.Col.Observ_Id
                End If
            Else
                FacturaObservacion_Insert = "Conexion inválida!"
            End If

        Catch ex As Exception
            FacturaObservacion_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as FacturaObservacion_Insert, but calls InsertMultiple with the role
    ''' and user ids and returns the same "ID:" form on success.
    ''' </summary>
    Public Function FacturaObservacion_InsertMultiple(pConexion As String, pDatos As TRegFacturaObservacion, pRol_id As Integer, pUsuario_id As Integer) As String
        FacturaObservacion_InsertMultiple = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If mDatos.InsertMultiple(pRol_id, pUsuario_id) = False Then
                    FacturaObservacion_InsertMultiple = mDatos.MSG_Error
                Else
                    FacturaObservacion_InsertMultiple = "ID:" & mDatos.Col.Observ_Id
                End If
            Else
                FacturaObservacion_InsertMultiple = "Conexion inválida!"
            End If

        Catch ex As Exception
            FacturaObservacion_InsertMultiple = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds module number, url and image text to the InsertMultiple inputs and passes them
    ''' unchanged to InsertMultiple_Modulo; result strings follow the "ID:" convention.
    ''' </summary>
    Public Function FacturaObservacion_InsertMultiple_Modulo(pConexion As String, pDatos As TRegFacturaObservacion, pRol_id As Integer, pUsuario_id As Integer, pModulo As Long, pUrl As String, pImagen As String) As String
        FacturaObservacion_InsertMultiple_Modulo = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If mDatos.InsertMultiple_Modulo(pRol_id, pUsuario_id, pModulo, pUrl, pImagen) = False Then
                    FacturaObservacion_InsertMultiple_Modulo = mDatos.MSG_Error
                Else
                    FacturaObservacion_InsertMultiple_Modulo = "ID:" & mDatos.Col.Observ_Id
                End If
            Else
                FacturaObservacion_InsertMultiple_Modulo = "Conexion inválida!"
            End If

        Catch ex As Exception
            FacturaObservacion_InsertMultiple_Modulo = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the record from pDatos through Modify; unlike the inserts, success is an empty
    ''' string rather than an "ID:" value.
    ''' </summary>
    Public Function FacturaObservacion_Update(pConexion As String, pDatos As TRegFacturaObservacion) As String
        FacturaObservacion_Update = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If mDatos.Modify = False Then Return mDatos.MSG_Error
            Else
                Return "Conexion inválida!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the role and user ids to ModifyMultiple; returns an empty string on success and the
    ''' error text otherwise.
    ''' </summary>
    Public Function FacturaObservacion_UpdateMultiple(pConexion As String, pDatos As TRegFacturaObservacion, pRol_id As Integer, pUsuario_id As Integer) As String
        FacturaObservacion_UpdateMultiple = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If mDatos.ModifyMultiple(pRol_id, pUsuario_id) = False Then Return mDatos.MSG_Error
            Else
                Return "Conexion inválida!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only Observ_Id is set before Remove, so that single id identifies the row to delete.
    ''' </summary>
    Public Function FacturaObservacion_Delete(pConexion As String, pObserv_Id As Integer) As String
        FacturaObservacion_Delete = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TFacturaObservacion(_Transaccion.Conexion)
                mdatos.Col.Observ_Id = pObserv_Id

                If mdatos.Remove = False Then Return mdatos.MSG_Error
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the record ListKey loads for Observ_Id, or Nothing on an invalid connection, no
    ''' match or an exception.
    ''' </summary>
    Public Function FacturaObservacion_ListKey(pConexion As String, pObserv_Id As Integer) As TRegFacturaObservacion
        FacturaObservacion_ListKey = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TFacturaObservacion(_Transaccion.Conexion)
                mdatos.Col.Observ_Id = pObserv_Id
                If mdatos.ListKey = True Then
                    FacturaObservacion_ListKey = mdatos.Col
                End If

            End If

        Catch ex As Exception
            FacturaObservacion_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Plain filtered listing through List, with the same error-DataSet convention as the other
    ''' DataSet wrappers.
    ''' </summary>
    Public Function FacturaObservacion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        FacturaObservacion_List = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TFacturaObservacion(_Transaccion.Conexion)
                If mdatos.List(pParam) Then
                    FacturaObservacion_List = mdatos.Data
                Else
                    FacturaObservacion_List = GenereDSError(mdatos.MSG_Error)
                End If
            Else
                FacturaObservacion_List = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            FacturaObservacion_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as FacturaObservacion_List, but also passes pObservaciones to Lista alongside the
    ''' filter.
    ''' </summary>
    Public Function FacturaObservacion_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter, pObservaciones As String) As DataSet
        FacturaObservacion_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                If mDatos.Lista(pParam, pObservaciones) Then
                    FacturaObservacion_Lista = mDatos.Data
                Else
                    FacturaObservacion_Lista = GenereDSError(mDatos.MSG_Error)
                End If
            Else
                FacturaObservacion_Lista = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            FacturaObservacion_Lista = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only Emp_Id and GrupoObs_Id are taken from pDatos, so other fields of the record have no
    ''' effect on ListKey_Grupo; the matches come back as a DataSet in Data, not as a record.
    ''' </summary>
    Public Function ObservacionesXGrupos_ListKey(pConexion As String, pDatos As TRegObservacionXGrupos) As DataSet
        ObservacionesXGrupos_ListKey = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TObservacionXGrupos(_Transaccion.Conexion)
                mDatos.Col.Emp_Id = pDatos.Emp_Id
                mDatos.Col.GrupoObs_Id = pDatos.GrupoObs_Id
                If mDatos.ListKey_Grupo = True Then
                    ObservacionesXGrupos_ListKey = mDatos.Data
                Else
                    ObservacionesXGrupos_ListKey = GenereDSError(mDatos.MSG_Error)
                End If
            Else
                ObservacionesXGrupos_ListKey = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            ObservacionesXGrupos_ListKey = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list TObservacionGrupo.Lista builds for the filter, the same call
    ''' ObservacionGrupo_Lista makes; Nothing means an invalid connection or an exception.
    ''' </summary>
    Public Function FacturaObservacion_Grupo(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegObservacionGrupo)
        FacturaObservacion_Grupo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TObservacionGrupo(_Transaccion.Conexion)
                FacturaObservacion_Grupo = mdatos.Lista(pParam)
            End If

        Catch ex As Exception
            FacturaObservacion_Grupo = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns VerificaOrden's answer for the given order and observation id; False is also
    ''' returned for an invalid connection or an exception, so False alone does not prove the order
    ''' check failed.
    ''' </summary>
    Public Function FacturaObservacion_VerificarOrden(pConexion As String, pOrden As Integer, pObserv_id As Integer) As Boolean
        FacturaObservacion_VerificarOrden = False

        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                Return mDatos.VerificaOrden(pOrden, pObserv_id)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the access object's Data with the caller's DataSet and applies it through
    ''' ActualizarFacturaObservacionCustom with the role and user ids; an empty string means
    ''' success.
    ''' </summary>
    Public Function FacturaObservacion_ActualizarFacturaObservacionCustom(pConexion As String, pDatos As DataSet, pRolId As Integer, pUsuarioId As Integer) As String
        FacturaObservacion_ActualizarFacturaObservacionCustom = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                ' Data is assigned before the call because it is the only place where the caller's
                ' rows are handed to the access object.
                mDatos.Data = pDatos

                If mDatos.ActualizarFacturaObservacionCustom(pRolId, pUsuarioId) = False Then Return mDatos.MSG_Error
            Else
                Return "Conexión inválida"
            End If

        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Menu-oriented listing through ListaMenu, with the same error-DataSet convention on failure.
    ''' </summary>
    Public Function FacturaObservacion_ListMenu(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        FacturaObservacion_ListMenu = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TFacturaObservacion(_Transaccion.Conexion)
                If mdatos.ListaMenu(pParam) Then
                    FacturaObservacion_ListMenu = mdatos.Data
                Else
                    FacturaObservacion_ListMenu = GenereDSError(mdatos.MSG_Error)
                End If
            Else
                FacturaObservacion_ListMenu = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            FacturaObservacion_ListMenu = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Listing through Lista_Observaciones; an invalid connection, a failed call or an exception
    ''' all produce a GenereDSError DataSet.
    ''' </summary>
    Public Function FacturaObservacion_ListaObservaciones(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        FacturaObservacion_ListaObservaciones = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TFacturaObservacion(_Transaccion.Conexion)
                If mDatos.Lista_Observaciones(pParam) Then
                    FacturaObservacion_ListaObservaciones = mDatos.Data
                Else
                    FacturaObservacion_ListaObservaciones = GenereDSError(mDatos.MSG_Error)
                End If
            Else
                FacturaObservacion_ListaObservaciones = GenereDSError("Conexión inválida.")
            End If
        Catch ex As Exception
            FacturaObservacion_ListaObservaciones = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "ObservacionGrupo"
    ''' <summary>
    ''' Inserts an observation group; success returns "ID:" plus GrupoObs_Id read from Col after
    ''' Insert (for example "ID:3"), and failure returns the error text.
    ''' </summary>
    Public Function ObservacionGrupo_Insert(pConexion As String, pDatos As TRegObservacionGrupo) As String
        ObservacionGrupo_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TObservacionGrupo(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If mDatos.Insert = False Then
                    ObservacionGrupo_Insert = mDatos.MSG_Error
                Else
                    ObservacionGrupo_Insert = "ID:" & mDatos.Col.GrupoObs_Id
                End If
            Else
                ObservacionGrupo_Insert = "Conexion inválida!"
            End If

        Catch ex As Exception
            ObservacionGrupo_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modify receives the whole group record from pDatos; an empty string means success.
    ''' </summary>
    Public Function ObservacionGrupo_Update(pConexion As String, pDatos As TRegObservacionGrupo) As String
        ObservacionGrupo_Update = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim mDatos As New TObservacionGrupo(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If mDatos.Modify = False Then Return mDatos.MSG_Error
            Else
                Return "Conexion inválida!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' A group is keyed by the pair Emp_Id and GrupoObs_Id, and pGrupoObserv_Id feeds GrupoObs_Id;
    ''' both are set before Remove.
    ''' </summary>
    Public Function ObservacionGrupo_Delete(pConexion As String, pEmp_Id As Integer, pGrupoObserv_Id As Integer) As String
        ObservacionGrupo_Delete = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TObservacionGrupo(_Transaccion.Conexion)
                mdatos.Col.Emp_Id = pEmp_Id
                mdatos.Col.GrupoObs_Id = pGrupoObserv_Id

                If mdatos.Remove = False Then Return mdatos.MSG_Error
            Else
                Return "Conexion invalid!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same two-part key as the delete and returns the Col record after ListKey, or
    ''' Nothing when nothing is found or anything fails.
    ''' </summary>
    Public Function ObservacionGrupo_ListKey(pConexion As String, pEmp_Id As Integer, pGrupoObserv_Id As Integer) As TRegObservacionGrupo
        ObservacionGrupo_ListKey = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TObservacionGrupo(_Transaccion.Conexion)
                mdatos.Col.Emp_Id = pEmp_Id
                mdatos.Col.GrupoObs_Id = pGrupoObserv_Id
                If mdatos.ListKey = True Then
                    ObservacionGrupo_ListKey = mdatos.Col
                End If

            End If

        Catch ex As Exception
            ObservacionGrupo_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on an invalid connection or an exception, and otherwise whatever Lista
    ''' returns for the filter.
    ''' </summary>
    Public Function ObservacionGrupo_Lista(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegObservacionGrupo)
        ObservacionGrupo_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TObservacionGrupo(_Transaccion.Conexion)
                ObservacionGrupo_Lista = mdatos.Lista(pParam)
            End If

        Catch ex As Exception
            ObservacionGrupo_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "ObservacionesXGrupo"
    ''' <summary>
    ''' Returns the DataSet from ObservacionxGrupoList for the filter, with the same error-DataSet
    ''' convention.
    ''' </summary>
    Public Function Observaciones_x_Grupo_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Observaciones_x_Grupo_List = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TObservacionXGrupos(_Transaccion.Conexion)
                If mdatos.ObservacionxGrupoList(pParam) Then
                    Observaciones_x_Grupo_List = mdatos.Data
                Else
                    Observaciones_x_Grupo_List = GenereDSError(mdatos.MSG_Error)
                End If
            Else
                Observaciones_x_Grupo_List = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            Observaciones_x_Grupo_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of ObservacionCustom_Lista as is; an error DataSet is built here only for
    ''' an invalid connection or an exception, so any other failure is reported however that call
    ''' reports it.
    ''' </summary>
    Public Function ObservacionCustom_Lista(pConexion As String, pEmp_id As Integer, pGrupo As Integer, pObservacion As Integer, pCustom As String) As DataSet
        ObservacionCustom_Lista = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdata As New TObservacionXGrupos(_Transaccion.Conexion)
                ' Returning from inside Try still runs the Finally close after the DataSet is
                ' obtained.
                Return mdata.ObservacionCustom_Lista(pEmp_id, pGrupo, pObservacion, pCustom)
            Else
                ObservacionCustom_Lista = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            ObservacionCustom_Lista = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Assigns the whole DataSet to Data and saves it through Modify; an empty string means
    ''' success.
    ''' </summary>
    Public Function ObservacionesXGrupos_Update(pConexion As String, pDatos As DataSet) As String
        ObservacionesXGrupos_Update = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim mdata As New TObservacionXGrupos(_Transaccion.Conexion)
                mdata.Data = pDatos

                If mdata.Modify = False Then Return mdata.MSG_Error
            Else
                Return "Conexion invalid!"
            End If

        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Filtered listing through TObservacionXGrupos.List, with the same error-DataSet convention.
    ''' </summary>
    Public Function ObservacionesXGrupos_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        ObservacionesXGrupos_List = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim mdatos As New TObservacionXGrupos(_Transaccion.Conexion)
                If mdatos.List(pParam) Then
                    ObservacionesXGrupos_List = mdatos.Data
                Else
                    ObservacionesXGrupos_List = GenereDSError(mdatos.MSG_Error)
                End If
            Else
                ObservacionesXGrupos_List = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            ObservacionesXGrupos_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Boolean from Observacion_Articulo_Insert for the company, article and rows;
    ''' False also covers an invalid connection or an exception, and the exception text is lost.
    ''' </summary>
    Public Function ObservacionesXGrupo_Articulo_Insert(pConexion As String, pEmp_Id As Integer, pArt_Id As String, pdatos As DataSet) As Boolean
        Try
            If ValidarConexion(pConexion) Then
                Dim mData As New TObservacionXGrupos(_Transaccion.Conexion)
                Return mData.Observacion_Articulo_Insert(pEmp_Id, pArt_Id, pdatos)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Especificacion (para la edicion del Descripcion Full del producto)"

    ''' <summary>
    ''' Inserts a specification record; unlike the other inserts no id is returned, so success is
    ''' known only from the empty string.
    ''' </summary>
    Public Function Especificacion_Insert(pConexion As String, pDatos As TRegEspecificacion) As String
        Especificacion_Insert = "" 'Si Regresa Algo es que algo salio mal

        Try

            If ValidarConexion(pConexion) Then
                Dim mDatos As New TEspecificacion(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If Not mDatos.Insert Then
                    Especificacion_Insert = mDatos.MSG_Error
                End If
            Else
                Return "Conexion inválida!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Passes the role and user ids to InsertMultiple and follows the same empty-on-success rule as
    ''' Especificacion_Insert.
    ''' </summary>
    Public Function Especificacion_InsertMultiple(pConexion As String, pDatos As TRegEspecificacion, pRol_id As Integer, pUsuario_id As Integer) As String
        Especificacion_InsertMultiple = "" 'Si Regresa Algo es que algo salio mal

        Try

            If ValidarConexion(pConexion) Then
                Dim mDatos As New TEspecificacion(_Transaccion.Conexion)
                mDatos.Col = pDatos

                If Not mDatos.InsertMultiple(pRol_id, pUsuario_id) Then
                    Especificacion_InsertMultiple = mDatos.MSG_Error
                End If
            Else
                Return "Conexion inválida!"
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function
#End Region

End Class
