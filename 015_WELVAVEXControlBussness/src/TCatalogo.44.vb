' Wraps catalog operations on the Especificacion, EspecificacionGrupo, EspecificacionesXGrupos and
' EspecificacionCustom data classes. Each wrapper checks the connection string, runs one call on
' the shared _Transaccion.Conexion, and turns the outcome into something the caller can read.
' Input arrives as a record placed on Col, a DataSet placed on Data, or plain key arguments.
' Results come back as a message string, a record, a list, a DataSet or a Boolean, depending on
' the method. Every method closes _Transaccion.Conexion in its Finally block, so two calls running
' at once on one instance would share and close the same connection. Failure shows up differently
' by return type: strings carry the error text, DataSets carry it through GenereDSError, and
' lists, records and Booleans reduce it to Nothing or False.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Reportes


Partial Public Class TCatalogo
    Inherits TControlBusiness


#Region "Especificacion"

    ''' <summary>
    ''' Every method in this class follows one pattern: validate pConexion, build a data object on
    ''' _Transaccion.Conexion, run one operation, and close the connection in Finally. Exceptions
    ''' are turned into a return value, except in Especificacion_ListKey and
    ''' Especificacion_VerificarOrden, which pass them on to the caller.
    ''' </summary>
    Public Function Especificacion_InsertMultiple_Modulo(ByVal pConexion As String, ByVal pDatos As TRegEspecificacion, ByVal pRol_id As Integer, ByVal pUsuario_id As Integer, ByVal pModulo As Long, ByVal pUrl As String, ByVal pImagen As String) As String

        ' An empty MSG is not the success value here, because a successful insert overwrites it
        ' with the numeric result text.
        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                MD.Col = pDatos

                ' The data call's result is turned into text, and "-1" is the only value treated
                ' as failure. For example, a result of 7 returns "7" to the caller, while a result
                ' of -1 is replaced by MSG_Error on the next lines. Callers must therefore check
                ' for a number, not for an empty string.
                MSG = MD.InsertMultiple_Modulo(pRol_id, pUsuario_id, pModulo, pUrl, pImagen).ToString()

                If MSG = "-1" Then
                    MSG = MD.MSG_Error
                End If

            Else
                ' This literal differs between methods ("Conexion inválida!", "Conexion invalid!",
                ' "Conexión inválida", "Conexion invalida!"). Code that compares against the text
                ' must accept every variant.
                MSG = "Conexion inválida!"
            End If

        Catch ex As Exception

            ' The exception text replaces whatever MSG held, including a numeric result set before
            ' the failure.
            MSG = ex.Message

        Finally
            ' This runs on every path, including when ValidarConexion returned False and no data
            ' object was built.
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Returns an empty string on success and MSG_Error or exception text otherwise. The whole
    ''' record travels through Col.
    ''' </summary>
    Public Function Especificacion_Update(ByVal pConexion As String, ByVal pDatos As TRegEspecificacion) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                MD.Col = pDatos

                ' Modify works on the object whose Col was just assigned, so the assignment has to
                ' come before this call.
                If Not MD.Modify Then
                    MSG = MD.MSG_Error
                End If

            Else
                MSG = "Conexion inválida!"
            End If

        Catch ex As Exception

            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Works like Especificacion_Update but also passes pRol_id and pUsuario_id to ModifyMultiple.
    ''' Success again yields an empty string.
    ''' </summary>
    Public Function Especificacion_UpdateMultiple(ByVal pConexion As String, ByVal pDatos As TRegEspecificacion, ByVal pRol_id As Integer, ByVal pUsuario_id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                MD.Col = pDatos

                If Not MD.ModifyMultiple(pRol_id, pUsuario_id) Then
                    MSG = MD.MSG_Error
                End If

            Else
                MSG = "Conexion inválida!"
            End If

        Catch ex As Exception

            MSG = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Only the key Espec_Id is supplied. All other Col fields keep whatever the freshly built
    ''' object holds.
    ''' </summary>
    Public Function Especificacion_Delete(ByVal pConexion As String, ByVal pEspec_Id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                ' Col is written to without being assigned first, so this depends on the new
                ' object already holding a Col record. If it did not, the resulting exception
                ' would come back as the message.
                MD.Col.Espec_Id = pEspec_Id
                If Not MD.Remove() Then
                    MSG = MD.MSG_Error
                End If

            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' The record returned is the data object's own Col, read only after ListKey reports True.
    ''' </summary>
    Public Function Especificacion_ListKey(ByVal pConexion As String, ByVal pEspec_Id As Integer) As TRegEspecificacion

        Dim Datos As TRegEspecificacion = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                MD.Col.Espec_Id = pEspec_Id
                ' When ListKey returns False, Datos stays Nothing, which is the same value an
                ' invalid connection produces.
                If MD.ListKey Then
                    Datos = MD.Col
                End If
            End If

        Catch ex As Exception
            ' Nothing is returned alike for an invalid connection and a key that ListKey does not
            ' find. An exception is passed on to the caller.
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Datos

    End Function

    ''' <summary>
    ''' Returns whatever Lista gives back. Both an invalid connection and any exception give
    ''' Nothing, so the caller cannot tell them apart.
    ''' </summary>
    Public Function Especificacion_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEspecificacion)

        Dim Lista As List(Of TRegEspecificacion) = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                Lista = MD.Lista(pParam)
            End If

        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista

    End Function

    ''' <summary>
    ''' Passes pOrden and pEspec_id straight to VerificaOrden and returns its Boolean unchanged when
    ''' the connection is valid.
    ''' </summary>
    Public Function Especificacion_VerificarOrden(ByVal pConexion As String, ByVal pOrden As Integer, ByVal pEspec_id As Integer) As Boolean

        Dim Mensaje As Boolean = False

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                Mensaje = MD.VerificaOrden(pOrden, pEspec_id)
            End If

        Catch ex As Exception
            ' A False from an invalid connection looks the same to the caller as a False from
            ' VerificaOrden. An exception is passed on to the caller.
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Mensaje

    End Function

    ''' <summary>
    ''' The caller's DataSet is placed on Data before ActualizarEspecificacionCustom runs, so that
    ''' call reads its rows from Data rather than from Col.
    ''' </summary>
    Public Function Especificacion_ActualizarEspecificacionCustom(ByVal pConexion As String, ByVal pDatos As System.Data.DataSet, ByVal pRolId As Integer, ByVal pUsuarioId As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)
                MD.Data = pDatos

                If Not MD.ActualizarEspecificacionCustom(pRolId, pUsuarioId) Then
                    MSG = MD.MSG_Error
                End If
            Else
                MSG = "Conexión inválida"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Success and failure both return a DataSet. On success it is the object's Data after
    ''' ListaMenu returns True. On failure it is built by GenereDSError from MSG_Error, the
    ''' connection text or the exception text, so the caller must inspect the content to tell the
    ''' two apart.
    ''' </summary>
    Public Function Especificacion_ListMenu(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)

                ' Data is read only after ListaMenu reports True, which keeps an unfilled Data
                ' from reaching the caller.
                If MD.ListaMenu(pParam) Then
                    DSResultado = MD.Data
                Else
                    DSResultado = GenereDSError(MD.MSG_Error)
                End If
            Else
                DSResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

    ''' <summary>
    ''' pArticulo_Id is a String while the company and group keys are Integers. It is passed on
    ''' unchanged to Lista_Especificaciones_x_Articulo.
    ''' </summary>
    Public Function Especificacion_Lista_x_Articulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pGrupo_Id As Integer, ByVal pArticulo_Id As String) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacion(_Transaccion.Conexion)

                ' The same success or error DataSet rule as Especificacion_ListMenu applies here.
                If MD.Lista_Especificaciones_x_Articulo(pEmp_Id, pGrupo_Id, pArticulo_Id) Then
                    DSResultado = MD.Data
                Else
                    DSResultado = GenereDSError(MD.MSG_Error)
                End If
            Else
                DSResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

#End Region

#Region "Especificacion Grupo"

    ''' <summary>
    ''' On success returns "ID:" followed by the group id, an empty string is never returned. On
    ''' failure returns MSG_Error, the connection text or the exception text.
    ''' </summary>
    Public Function EspecificacionGrupo_Insert(ByVal pConexion As String, ByVal pDatos As TRegEspecificacionGrupo) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionGrupo(_Transaccion.Conexion)
                MD.Col = pDatos
                If Not MD.Insert Then
                    MSG = MD.MSG_Error
                Else
                    ' The id is read from Col after Insert returns True. For example, if
                    ' Col.GrupoEsp_Id then holds 12, the caller receives "ID:12".
                    MSG = "ID:" + CStr(MD.Col.GrupoEsp_Id)
                End If
            Else
                MSG = "Conexion inválida!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    Public Function EspecificacionGrupo_Update(ByVal pConexion As String, ByVal pDatos As TRegEspecificacionGrupo) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionGrupo(_Transaccion.Conexion)
                MD.Col = pDatos
                If Not MD.Modify Then
                    MSG = MD.MSG_Error
                End If
            Else
                MSG = "Conexion inválida!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' The group record is identified by Emp_Id together with GrupoEsp_Id, and both are set before
    ''' Remove.
    ''' </summary>
    Public Function EspecificacionGrupo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pGrupoEspec_Id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionGrupo(_Transaccion.Conexion)
                MD.Col.Emp_Id = pEmp_Id
                MD.Col.GrupoEsp_Id = pGrupoEspec_Id
                If Not MD.Remove() Then
                    MSG = MD.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Unlike Especificacion_ListKey, this lookup swallows exceptions. A failure, an invalid
    ''' connection and a key not found all return Nothing.
    ''' </summary>
    Public Function EspecificacionGrupo_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pGrupoEspec_Id As Integer) As TRegEspecificacionGrupo

        Dim Datos As TRegEspecificacionGrupo = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionGrupo(_Transaccion.Conexion)
                MD.Col.Emp_Id = pEmp_Id
                MD.Col.GrupoEsp_Id = pGrupoEspec_Id
                If MD.ListKey() Then
                    Datos = MD.Col
                End If
            End If

        Catch ex As Exception
            Datos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Datos

    End Function

    ''' <summary>
    ''' The list is typed as TRegEspecificacionesXGrupos even though it comes from
    ''' TEspecificacionGrupo.Lista.
    ''' </summary>
    Public Function EspecificacionGrupo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEspecificacionesXGrupos)

        Dim Lista As List(Of TRegEspecificacionesXGrupos) = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionGrupo(_Transaccion.Conexion)
                Lista = MD.Lista(pParam)
            End If

        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista

    End Function

#End Region

#Region "Especificaciones por Grupo"

    ''' <summary>
    ''' Returns EspecificacionxGrupoLista's result, or Nothing for an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function Especificaciones_x_Grupo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegEspecificacionesXGrupos)

        Dim Lista As List(Of TRegEspecificacionesXGrupos) = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                Lista = MD.EspecificacionxGrupoLista(pParam)
            End If

        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista

    End Function

    ''' <summary>
    ''' The success text carries Col.GrupoEsp_Id, not Espec_Id. For example, after a successful
    ''' Insert with GrupoEsp_Id 4 the caller gets "ID:4".
    ''' </summary>
    Public Function Especificacion_x_Grupo_Insert(ByVal pConexion As String, ByVal pDatos As TRegEspecificacionesXGrupos) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                MD.Col = pDatos
                If Not MD.Insert() Then
                    MSG = MD.MSG_Error
                Else
                    MSG = "ID:" + CStr(MD.Col.GrupoEsp_Id)
                End If
            Else
                MSG = "Conexion inválida!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' The argument order is (connection, company, specification, group), while the assignments
    ''' below set the group before the specification. Swapping the last two arguments would silently
    ''' target another row.
    ''' </summary>
    Public Function Especificaciones_x_Grupo_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEspecificaion_Id As Integer, ByVal pGrupoEspecificaiones_Id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                MD.Col.Emp_Id = pEmp_Id
                MD.Col.GrupoEsp_Id = pGrupoEspecificaiones_Id
                MD.Col.Espec_Id = pEspecificaion_Id
                If Not MD.Remove() Then
                    MSG = MD.MSG_Error
                End If
            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Both Col and Asociado must be set before ModifyOneRow, which receives no arguments.
    ''' </summary>
    Public Function Especificaciones_x_Grupo_UpdateOneRow(ByVal pConexion As String, ByVal pDatos As TRegEspecificacionesXGrupos, ByVal pAsociado As String) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                MD.Col = pDatos
                MD.Asociado = pAsociado
                If Not MD.ModifyOneRow Then
                    MSG = MD.MSG_Error
                End If

            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Returns Articulo_Especificacion_Lista's result, or Nothing when the connection is invalid or
    ''' an exception occurs.
    ''' </summary>
    Public Function Especificaciones_x_Grupo_Articulo_List(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pArt_id As String) As List(Of TRegArticuloEspecificacion)

        Dim Lista As List(Of TRegArticuloEspecificacion) = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                Lista = MD.Articulo_Especificacion_Lista(pEmp_id, pArt_id)

            End If

        Catch ex As Exception
            Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Lista

    End Function

    ''' <summary>
    ''' The DataSet from EspecificacionArticulo_Lista is returned as given, with no success flag
    ''' checked. Only connection and exception failures are wrapped by GenereDSError.
    ''' </summary>
    Public Function EspecificacionArticulo_Lista(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pArt_id As String) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                DSResultado = MD.EspecificacionArticulo_Lista(pEmp_id, pArt_id)

            Else
                DSResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

    ''' <summary>
    ''' Follows the same pass-through rule as EspecificacionArticulo_Lista, using
    ''' EspecificacionArticulo_ListaCA.
    ''' </summary>
    Public Function EspecificacionArticulo_ListaCA(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pArt_id As String) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                DSResultado = MD.EspecificacionArticulo_ListaCA(pEmp_id, pArt_id)

            Else
                DSResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

    ''' <summary>
    ''' pCustom is a String passed unchanged with the three Integer filters. The data call's DataSet
    ''' is returned as is.
    ''' </summary>
    Public Function EspecificacionCustom_Lista(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGrupo As Integer, ByVal pEspecificacion As Integer, ByVal pCustom As String) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                DSResultado = MD.EspecificacionCustom_Lista(pEmp_id, pGrupo, pEspecificacion, pCustom)

            Else
                DSResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

    ''' <summary>
    ''' Same as EspecificacionCustom_Lista, with pSuc_id added as a second Integer filter after the
    ''' company.
    ''' </summary>
    Public Function EspecificacionCustom_ListaSuc(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pGrupo As Integer, ByVal pEspecificacion As Integer, ByVal pCustom As String) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                DSResultado = MD.EspecificacionCustom_ListaSuc(pEmp_id, pSuc_id, pGrupo, pEspecificacion, pCustom)

            Else
                DSResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

    ''' <summary>
    ''' The update is driven by the DataSet set on Data, and Col is left untouched. Success returns
    ''' an empty string.
    ''' </summary>
    Public Function EspecificacionesXGrupos_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                MD.Data = pDatos

                If Not MD.Modify Then
                    MSG = MD.MSG_Error
                End If

            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' The DataSet comes from Data only when List returns True. Otherwise an error DataSet is built
    ''' from MSG_Error.
    ''' </summary>
    Public Function EspecificacionesXGrupos_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)

                If MD.List(pParam) Then
                    DSResultado = MD.Data
                Else
                    DSResultado = GenereDSError(MD.MSG_Error)
                End If
            Else
                DSResultado = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

#End Region

#Region "Especificaciones por Articulo"

    ''' <summary>
    ''' Especificaciones_Articulo's DataSet is returned directly. Only connection and exception
    ''' failures are turned into error DataSets.
    ''' </summary>
    Public Function EspecificacionesXArticulo_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim DSResultado As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                DSResultado = MD.Especificaciones_Articulo(pParam)

            Else
                DSResultado = GenereDSError("Conexion invalida!")
            End If

        Catch ex As Exception
            DSResultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DSResultado

    End Function

    ''' <summary>
    ''' Returns Especificacion_Articulo_Insert's Boolean. An invalid connection and an exception
    ''' also give False, and the exception text is discarded.
    ''' </summary>
    Public Function EspecificacionesXGrupo_Articulo_Insert(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArt_Id As String, ByVal pdatos As DataSet) As Boolean

        Dim Ok As Boolean = False

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                Ok = MD.Especificacion_Articulo_Insert(pEmp_Id, pArt_Id, pdatos)

            End If

        Catch ex As Exception
            Ok = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Ok

    End Function

    ''' <summary>
    ''' Follows the same Boolean rule as EspecificacionesXGrupo_Articulo_Insert, calling
    ''' Especificacion_Articulo_Insert_Unitario with the same arguments.
    ''' </summary>
    Public Function Especificacion_Articulo_Insert_Unitario(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArt_Id As String, ByVal pdatos As DataSet) As Boolean

        Dim Ok As Boolean = False

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                Ok = MD.Especificacion_Articulo_Insert_Unitario(pEmp_Id, pArt_Id, pdatos)

            End If

        Catch ex As Exception
            Ok = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Ok

    End Function

    ''' <summary>
    ''' pCustonId and pDs are passed unchanged alongside the company and article keys. A False
    ''' result does not say which step failed.
    ''' </summary>
    Public Function Especificacion_Articulo_Eliminar_Unitario(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArt_Id As String, ByVal pCustonId As Integer, ByVal pDs As DataSet) As Boolean

        Dim Ok As Boolean = False

        Try

            If ValidarConexion(pConexion) Then

                Dim MD As New WELVAVEX.Catalogos.TEspecificacionesXGrupos(_Transaccion.Conexion)
                Ok = MD.Especificacion_Articulo_Eliminar_Unitario(pEmp_Id, pArt_Id, pCustonId, pDs)

            End If

        Catch ex As Exception
            Ok = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Ok

    End Function

#End Region

#Region "Especificacion Custom"

    ''' <summary>
    ''' On success returns "ID:" followed by Col.Especif_Custom_Id as read after Insert. For
    ''' example, 30 gives "ID:30".
    ''' </summary>
    Public Function EspecificacionCustom_Insert(ByVal pConexion As String, ByVal pDatos As TRegEspecificacionCustom) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionCustom(_Transaccion.Conexion)
                MD.Col = pDatos
                If Not MD.Insert Then
                    MSG = MD.MSG_Error
                Else
                    MSG = "ID:" + CStr(MD.Col.Especif_Custom_Id)
                End If
            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' Returns an empty string when Modify succeeds on the record set in Col.
    ''' </summary>
    Public Function EspecificacionCustom_Update(ByVal pConexion As String, ByVal pDatos As TRegEspecificacionCustom) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionCustom(_Transaccion.Conexion)
                MD.Col = pDatos
                If Not MD.Modify Then
                    MSG = MD.MSG_Error
                End If

            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

    ''' <summary>
    ''' The custom row is identified by three keys, Emp_Id, Espec_Id and Especif_Custom_Id, and all
    ''' three are set before Remove.
    ''' </summary>
    Public Function EspecificacionCustom_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pEspec_Id As Integer, ByVal pEspec_Custom_Id As Integer) As String

        Dim MSG As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim MD As New WELVAVEX.Catalogos.TEspecificacionCustom(_Transaccion.Conexion)
                MD.Col.Emp_Id = pEmp_Id
                MD.Col.Espec_Id = pEspec_Id
                MD.Col.Especif_Custom_Id = pEspec_Custom_Id
                If Not MD.Remove() Then
                    MSG = MD.MSG_Error
                End If

            Else
                MSG = "Conexion invalid!"
            End If

        Catch ex As Exception
            MSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return MSG

    End Function

#End Region

End Class
