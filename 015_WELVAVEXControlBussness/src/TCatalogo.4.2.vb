' Drives TRegTallerReparacion records through TTallerReparacion. Besides insert, update, delete
' and key lookup, it offers listings by filter, by Tecnico and for invoicing, workshop article
' filtering, loading one record for a prefactura, Tecnico assignment, state changes and Bodega
' position updates. A separate region lists states through TTallerEstado. Every method validates
' the connection name, builds its table object on the shared _Transaccion.Conexion, loads Col,
' runs one call and closes that connection in Finally. Insert, Tecnico assignment, state change
' and position update write a log entry with Insertar_Bitacora only after their main call reports
' success, each tagged with an action string such as "insertar" or "cambiaestado".
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos


Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Taller Reparacion"

    Function Taller_Reparacion_Insert(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerReparacion) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                o.Col = pDatos
                If o.Insert = False Then
                    pMsg = o.MSG_Error
                Else
                    ' The result text is set before the log call, so a successful log keeps "ID="
                    ' plus the new Reparacion_Id. The log call's result is not checked. If it
                    ' throws, the catch replaces the text with the exception message even though
                    ' Insert has already run.
                    pMsg = "ID=" & o.Col.Reparacion_Id
                    o.Insertar_Bitacora("insertar")
                End If
            Else
                pMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsg

    End Function

    ''' <summary>
    ''' Update writes no log entry, unlike insert and the state-changing operations below. Success
    ''' returns an empty string.
    ''' </summary>
    Function Taller_Reparacion_Update(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerReparacion) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                o.Col = pDatos
                If o.Modify = False Then
                    pMsg = o.MSG_Error
                End If
            Else
                pMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsg

    End Function

    Function Taller_Reparacion_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTaller_Id As Integer, ByVal pReparacion_Id As Long) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                ' Here a record is keyed by Emp_Id, Taller_Id and Reparacion_Id, and Remove sees
                ' only these three fields.
                o.Col.Emp_Id = pEmp_Id
                o.Col.Taller_Id = pTaller_Id
                o.col.Reparacion_Id = pReparacion_Id
                If o.Remove = False Then
                    pMsg = o.MSG_Error
                End If
            Else
                pMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsg

    End Function

    ''' <summary>
    ''' Returns Nothing when the connection is invalid, the key is not found, or an exception
    ''' occurs. Otherwise it returns the Col that ListKey filled.
    ''' </summary>
    Function Taller_Reparacion_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTaller_Id As Integer, ByVal pReparacion_Id As Long) As TRegTallerReparacion

        Dim dato As TRegTallerReparacion = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Taller_Id = pTaller_Id
                o.Col.Reparacion_Id = pReparacion_Id
                If o.ListKey Then
                    dato = o.Col
                End If
            End If

        Catch ex As Exception
            dato = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dato

    End Function

    Function Taller_Reparacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)

                ' A false result from List becomes an error DataSet from GenereDSError.
                If o.List(pParam) Then
                    ds = o.Data
                Else
                    ds = GenereDSError(o.MSG_Error)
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
    ''' Filters workshop articles using the TRegTallerArticulo criteria held in ArtTaller rather
    ''' than in Col. The invalid-connection text here is "Conexion Invalida", not "Conexion
    ''' invalid!", so a caller that matches on that message must accept both.
    ''' </summary>
    Function Taller_Reparacion_Filtrar_Articulos(ByVal pConexion As String, ByVal pReg As TRegTallerArticulo) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                o.ArtTaller = pReg

                If o.Filtrar_Articulos_Taller Then
                    ds = o.Data
                Else
                    ds = GenereDSError(o.MSG_Error)
                End If

            Else
                ds = GenereDSError("Conexion Invalida")
            End If

        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Sets the Tecnico through Asignar_Tecnico. On success it writes two log entries in order:
    ''' first the general "asignartecnico" entry, then the assignment-specific one. Neither log
    ''' result is checked, and an exception from either one replaces the empty success string with
    ''' its message.
    ''' </summary>
    Function Taller_Reparacion_Asignar_Tecnico(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerReparacion) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                o.Col = pDatos
                If o.Asignar_Tecnico = False Then
                    pMsg = o.MSG_Error
                Else
                    o.Insertar_Bitacora("asignartecnico")
                    o.Insertar_Bitacora_Asignar_Tecnico()
                End If
            Else
                pMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsg

    End Function
    ''' <summary>
    ''' Changes the state through Actualizar_Estado and logs "cambiaestado" only when that call
    ''' succeeds. An empty string is the success result.
    ''' </summary>
    Function Taller_Reparacion_Cambiar_Estado(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerReparacion) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                o.Col = pDatos
                If o.Actualizar_Estado = False Then
                    pMsg = o.MSG_Error
                Else
                    o.Insertar_Bitacora("cambiaestado")
                End If
            Else
                pMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsg

    End Function
    ''' <summary>
    ''' pRep_Id is an Integer here, while the other Reparacion methods take the id as Long.
    ''' </summary>
    Function Taller_Reparacion_Actualizar_Posiciones_Bodega(ByVal pConexion As String,
                                                            ByVal pEmp_Id As Integer,
                                                            ByVal pTaller_Id As Integer,
                                                            ByVal pRep_Id As Integer,
                                                            ByVal pPosX As Integer,
                                                            ByVal pPosY As Integer,
                                                            ByVal pPosZ As Integer) As String
        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)
                ' Only the three key fields and the X, Y and Z positions are loaded into a fresh
                ' Col. Actualizar_Posiciones_Bodega and the "cambiaposicion" log entry both work
                ' from this partial record.
                o.Col.Emp_Id = pEmp_Id
                o.Col.Taller_Id = pTaller_Id
                o.Col.Reparacion_Id = pRep_Id
                o.Col.Posicion_X = pPosX
                o.Col.Posicion_Y = pPosY
                o.Col.Posicion_Z = pPosZ
                If o.Actualizar_Posiciones_Bodega = False Then
                    pMsg = o.MSG_Error
                Else
                    o.Insertar_Bitacora("cambiaposicion")
                End If
            Else
                pMsg = "Conexion invalid!"
            End If

        Catch ex As Exception
            pMsg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return pMsg
    End Function
    Function Taller_Reparacion_List_x_Tecnico(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)

                ' Lista_x_Tecnico receives the caller's filter unchanged. A failure becomes an
                ' error DataSet, as in the other list methods.
                If o.Lista_x_Tecnico(pParam) Then
                    ds = o.Data
                Else
                    ds = GenereDSError(o.MSG_Error)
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
    ''' Unlike the other Reparacion lookups, this key also includes Suc_Id, so all four fields are
    ''' set before Cargar_Reparacion_Para_Prefactura runs. On failure it returns an error DataSet.
    ''' </summary>
    Function Taller_Reparacion_Cargar_Para_Prefactura(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTaller_Id As Integer, ByVal pReparacion_Id As Long) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)

                o.Col.Emp_Id = pEmp_Id
                o.Col.Suc_Id = pSuc_Id
                o.Col.Taller_Id = pTaller_Id
                o.Col.Reparacion_Id = pReparacion_Id

                If o.Cargar_Reparacion_Para_Prefactura Then
                    ds = o.Data
                Else
                    ds = GenereDSError(o.MSG_Error)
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
    Function Taller_Reparacion_List_x_Facturar(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerReparacion(Me._Transaccion.Conexion)

                ' Lista_Facturar receives the caller's filter unchanged. A failure becomes an
                ' error DataSet.
                If o.Lista_Facturar(pParam) Then
                    ds = o.Data
                Else
                    ds = GenereDSError(o.MSG_Error)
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
#Region "Taller Estado"
    Function Taller_Reparacion_Estados_List(ByVal pConexion As String) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerEstado(Me._Transaccion.Conexion)

                ' CType gives the Nothing argument the ParamFilter type, so the call binds to the
                ' List overload that takes a ParamFilter while passing no filter.
                If o.List(CType(Nothing, ParamFilter)) Then
                    ds = o.Data
                Else
                    ds = GenereDSError(o.MSG_Error)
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
