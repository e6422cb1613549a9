' Forwards document insert, list, update and delete requests to an external interface, choosing
' the action from the Tipo value in the DataSet's Credenciales table. Each operation builds
' credentials with GenerarCredencialesOracle and creates a TCediInterfaz_SELTAVEX over the
' inherited connection. It then checks Aplica_Interfaz and Conexion_Valida, assigns the whole
' DataSet to Cols and calls the action matching Tipo. Failures inside the Try come back as a
' GenereDSError DataSet, with the text also kept in _MsgError. In list, update and delete, a
' credential failure is thrown before the Try instead. Connections are closed in Finally.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Bson

Public Class TInterfazCedi_SELTAVEX
    Inherits TControlBusiness

    Private _Errores As New DataTable


    Public Sub New()
        MyBase.New(WELVAVEX.AccesoDatos.GalvoVel.LD)
    End Sub
    ''' <summary>
    ''' On success the result is an empty DataSet, since nothing fills it; only errors replace it
    ''' with GenereDSError output. Here the credential check sits inside the Try, so a bad
    ''' Credenciales table also yields an error DataSet. A Tipo other than the two send actions
    ''' returns the empty DataSet.
    ''' </summary>
    Public Function InsertaDocumento(pData As DataSet) As DataSet
        Dim result As New DataSet

        Try
            Dim LDCredeciales As InterfazCedi.Models.CredencialesOracle
            LDCredeciales = GenerarCredencialesOracle(pData)
            If IsNothing(LDCredeciales) Then
                Throw New Exception(_MsgError)
            End If

            ' When Aplica_Interfaz is false, the request is rejected with a "No Aplica Interfaz
            ' Tercero" error DataSet.
            Dim IFLDInsert As New InterfazCedi.TCediInterfaz_SELTAVEX(_Transaccion.Conexion, LDCredeciales)
            If IFLDInsert.Aplica_Interfaz Then
                If Not IFLDInsert.Conexion_Valida Then
                    Throw New Exception(IFLDInsert.MSG_Error)
                End If

                ' The entire DataSet, including the Credenciales table, is handed over as Cols.
                IFLDInsert.Cols = pData
                Select Case LDCredeciales.Tipo
                    Case InterfazCedi.TCediInterfaz.UrlWebApiAcciones.Enviar_Control_Pedido  'ENTIDAD CONTROL_PEDIDO
                        If IFLDInsert.Enviar_Control_Pedido() Then

                        Else
                            _Transaccion.Conexion.Close()
                            Throw New Exception(IFLDInsert.MSG_Error)
                        End If
                    Case InterfazCedi.TCediInterfaz.UrlWebApiAcciones.Enviar_Control_Devolucion  'ENTIDAD CONTROL_DEVOLUCION
                        If IFLDInsert.Enviar_Control_Devolucion() Then

                        Else
                            _Transaccion.Conexion.Close()
                            Throw New Exception(IFLDInsert.MSG_Error)
                        End If
                    Case Else   'NO ADMITIDO
                End Select
            Else
                Throw New Exception($"No Aplica Interfaz Tercero")
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            result = GenereDSError(_MsgError)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Unlike InsertaDocumento, missing credentials throw to the caller with _MsgError as text. On
    ''' success the result is the interface's Data, and _MsgError takes its MSG_Error even when the
    ''' call succeeded. An unmatched Tipo still returns Data without running a list action.
    ''' </summary>
    Public Function ListarDocumento(pData As DataSet) As DataSet

        Dim LDCredeciales As InterfazCedi.Models.CredencialesOracle
        LDCredeciales = GenerarCredencialesOracle(pData)
        If IsNothing(LDCredeciales) Then
            Throw New Exception(_MsgError)
        End If

        ' Created before the Try so that Finally can reach its Transaccion_Interfaz. An exception
        ' from this constructor leaves the method uncaught.
        Dim IFLDList As New InterfazCedi.TCediInterfaz_SELTAVEX(_Transaccion.Conexion, LDCredeciales)
        Dim res As DataSet = Nothing

        Try
            If IFLDList.Aplica_Interfaz Then
                If Not IFLDList.Conexion_Valida Then
                    Throw New Exception(IFLDList.MSG_Error)
                End If

                IFLDList.Cols = pData
                Select Case LDCredeciales.Tipo
                    Case InterfazCedi.TCediInterfaz.UrlWebApiAcciones.Listar_Control  'ENTIDAD CONTROL_GENERAL
                        If Not IFLDList.List_Control() Then
                            Throw New Exception(IFLDList.MSG_Error)
                        End If
                    Case InterfazCedi.TCediInterfaz.UrlWebApiAcciones.Listar_Entrega  'ENTIDAD CONTROL_ENTREGA
                        If Not IFLDList.List_Entrega() Then
                            Throw New Exception(IFLDList.MSG_Error)
                        End If
                End Select
                res = IFLDList.Data
                _MsgError = IFLDList.MSG_Error
            Else
                Throw New Exception($"No Aplica Interfaz Tercero")
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            res = GenereDSError(_MsgError)
        Finally
            If IFLDList.Transaccion_Interfaz.Conexion.Open Then
                IFLDList.Transaccion_Interfaz.Conexion.Close()
            End If
            If _Transaccion.Conexion.Open Then
                _Transaccion.Conexion.Close()
            End If
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Follows ListarDocumento's flow but returns an empty DataSet on success. Tipo picks
    ''' Update_Control or Update_Entrega, and any other value returns the empty DataSet without
    ''' updating.
    ''' </summary>
    Public Function ActualizaDocumento(pData As DataSet) As DataSet

        Dim LDCredeciales As InterfazCedi.Models.CredencialesOracle
        LDCredeciales = GenerarCredencialesOracle(pData)
        If IsNothing(LDCredeciales) Then
            Throw New Exception(_MsgError)
        End If

        Dim IFLDUpdate As New InterfazCedi.TCediInterfaz_SELTAVEX(_Transaccion.Conexion, LDCredeciales)
        Dim res As New DataSet

        Try
            If IFLDUpdate.Aplica_Interfaz Then
                If Not IFLDUpdate.Conexion_Valida Then
                    Throw New Exception(IFLDUpdate.MSG_Error)
                End If

                IFLDUpdate.Cols = pData
                Select Case LDCredeciales.Tipo
                    Case InterfazCedi.TCediInterfaz.UrlWebApiAcciones.Actualizar_Control  'ENTIDAD CONTROL_GENERAL
                        If IFLDUpdate.Update_Control() Then

                        Else
                            Throw New Exception(IFLDUpdate.MSG_Error)
                        End If
                    Case InterfazCedi.TCediInterfaz.UrlWebApiAcciones.Actualizar_Entrega  'ENTIDAD CONTROL_ENTREGA
                        If IFLDUpdate.Update_Entrega() Then

                        Else
                            Throw New Exception(IFLDUpdate.MSG_Error)
                        End If
                    Case Else   'NO ADMITIDO

                End Select
            Else
                Throw New Exception($"No Aplica Interfaz Tercero")
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            res = GenereDSError(_MsgError)
        Finally
            If IFLDUpdate.Transaccion_Interfaz.Conexion.Open Then
                IFLDUpdate.Transaccion_Interfaz.Conexion.Close()
            End If
            If _Transaccion.Conexion.Open Then
                _Transaccion.Conexion.Close()
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Only Remove_Control_Entrega is handled; any other Tipo returns the empty DataSet as if it
    ''' had succeeded.
    ''' </summary>
    Public Function EliminaDocumento(pData As DataSet) As DataSet

        Dim LDCredeciales As InterfazCedi.Models.CredencialesOracle
        LDCredeciales = GenerarCredencialesOracle(pData)
        If IsNothing(LDCredeciales) Then
            Throw New Exception(_MsgError)
        End If

        Dim IFLDRemove As New InterfazCedi.TCediInterfaz_SELTAVEX(_Transaccion.Conexion, LDCredeciales)
        Dim res As New DataSet

        Try
            If IFLDRemove.Aplica_Interfaz Then
                If Not IFLDRemove.Conexion_Valida Then
                    Throw New Exception(IFLDRemove.MSG_Error)
                End If

                IFLDRemove.Cols = pData
                Select Case LDCredeciales.Tipo
                    Case InterfazCedi.TCediInterfaz.UrlWebApiAcciones.Remover_Control_Entrega   'ENTIDAD CONTROL_ENTREGA
                        If Not IFLDRemove.Remove_Control_Entrega() Then
                            Throw New Exception(IFLDRemove.MSG_Error)
                        End If
                    Case Else

                End Select
            Else
                Throw New Exception($"No Aplica Interfaz Tercero")
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            res = GenereDSError(_MsgError)
        Finally
            If IFLDRemove.Transaccion_Interfaz.Conexion.Open Then
                IFLDRemove.Transaccion_Interfaz.Conexion.Close()
            End If
            If _Transaccion.Conexion.Open Then
                _Transaccion.Conexion.Close()
            End If
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reads only the first row of Credenciales. A missing table, no rows, a missing column, or a
    ''' Tipo whose text CInt rejects all land in the Catch, which sets _MsgError and returns
    ''' Nothing. For example, Tipo "12" becomes 12, while "abc" or an empty value yields Nothing.
    ''' </summary>
    Public Function GenerarCredencialesOracle(pData As DataSet) As InterfazCedi.Models.CredencialesOracle
        Dim res As New InterfazCedi.Models.CredencialesOracle
        Try
            Dim row As DataRow = pData.Tables("Credenciales").Rows(0)

            res.DataSource = row.Item("DataSource").ToString()
            res.User_LORLEREN = row.Item("User_LORLEREN").ToString()
            res.Password_LORLEREN = row.Item("Password_LORLEREN").ToString()
            res.Tipo = CInt(row.Item("Tipo").ToString())

            row = Nothing

        Catch ex As Exception
            _MsgError = "Error al generar los credenciales oracle"
            res = Nothing
        End Try

        Return res
    End Function
End Class
