' Wraps the TTallerTecnico table object to offer insert, update, delete, single-key lookup,
' filtered listing and tree listing for TRegTallerTecnico records. Every method follows the same
' steps: check the connection name with ValidarConexion, build a TTallerTecnico on the shared
' _Transaccion.Conexion, load a record or its keys into Col, run one operation, then turn the
' outcome into a string, a record or a DataSet. The Finally block closes the shared connection on
' every path, including a failed validation and an exception, so no open connection is carried
' from one call to the next. Failures come back as text or as a GenereDSError DataSet, never as a
' thrown exception.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos


Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Taller Tecnico"

    ''' <summary>
    ''' On success the result is "ID=" followed by the Tecnico_Id read back from Col after Insert,
    ''' e.g. "ID=15" when Col holds 15. Any other text is an error message, so callers tell the two
    ''' apart by that prefix.
    ''' </summary>
    Function Taller_Tecnico_Insert(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerTecnico) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerTecnico(Me._Transaccion.Conexion)
                o.Col = pDatos
                If o.Insert = False Then
                    pMsg = o.MSG_Error
                Else
                    pMsg = "ID=" & o.Col.Tecnico_Id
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
    ''' Unlike the insert, success returns an empty string. A non-empty result is the Modify error,
    ''' the invalid-connection text or an exception message.
    ''' </summary>
    Function Taller_Tecnico_Update(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerTecnico) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerTecnico(Me._Transaccion.Conexion)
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

    Function Taller_Tecnico_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTecnico_Id As Long) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerTecnico(Me._Transaccion.Conexion)
                ' Only the two key fields are set on the new object's Col, so Remove works from
                ' the key alone.
                o.Col.Emp_Id = pEmp_Id
                o.col.Tecnico_Id = pTecnico_Id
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
    ''' Returns Nothing for an invalid connection, a key that ListKey does not find, or any
    ''' exception, so callers cannot tell these cases apart. On success the returned record is the
    ''' table object's own Col as ListKey left it.
    ''' </summary>
    Function Taller_Tecnico_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTecnico_Id As Long) As TRegTallerTecnico

        Dim dato As TRegTallerTecnico = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerTecnico(Me._Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Tecnico_Id = pTecnico_Id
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

    Function Taller_Tecnico_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerTecnico(Me._Transaccion.Conexion)

                ' On failure the method returns a DataSet built by GenereDSError from MSG_Error
                ' instead of Nothing, so callers must look inside the DataSet to detect the error.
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
    ''' Handles errors the same way as the filtered list, but List_Arbol takes no filter argument.
    ''' </summary>
    Function Taller_Tecnico_List_Arbol(ByVal pConexion As String) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerTecnico(Me._Transaccion.Conexion)

                If o.List_Arbol Then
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
