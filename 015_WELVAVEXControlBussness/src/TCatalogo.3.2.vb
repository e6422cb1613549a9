' Gives TRegTallerDesperfecto records the same insert, update, delete, key lookup and filtered
' list operations, through TTallerDesperfecto. Each method validates the connection name, creates
' the table object on the shared _Transaccion.Conexion, loads Col, runs one call and maps the
' result to a message, a record or a DataSet. The Finally block closes the shared connection
' whichever path runs. Delete and lookup identify a record by five values (Emp_Id, Categoria_Id,
' Subcategoria_Id, Marca_Id and Desperfecto_Id), and all five must be loaded before the call.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos


Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Taller Desperfecto"

    Function Taller_Desperfecto_Insert(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerDesperfecto) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerDesperfecto(Me._Transaccion.Conexion)
                o.Col = pDatos
                If o.Insert = False Then
                    pMsg = o.MSG_Error
                Else
                    ' The success text is "ID=" plus the Desperfecto_Id that Insert left in Col,
                    ' e.g. "ID=7". Error messages carry no such prefix.
                    pMsg = "ID=" & o.Col.Desperfecto_Id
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

    Function Taller_Desperfecto_Update(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerDesperfecto) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerDesperfecto(Me._Transaccion.Conexion)
                o.Col = pDatos
                ' An empty string means Modify succeeded. Any other text is an error.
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

    Function Taller_Desperfecto_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubcategoria_Id As Integer, ByVal pMarca_Id As Integer, ByVal pDesperfecto_Id As Integer) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerDesperfecto(Me._Transaccion.Conexion)
                ' All five key parts go into the fresh Col before Remove. A part left unset keeps
                ' its Integer default of 0, and Remove would use that 0 as part of the key.
                o.Col.Emp_Id = pEmp_Id
                o.Col.Categoria_Id = pCategoria_Id
                o.Col.Subcategoria_Id = pSubcategoria_Id
                o.Col.Marca_Id = pMarca_Id
                o.col.Desperfecto_Id = pDesperfecto_Id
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
    ''' Returns Nothing on an invalid connection, a key that is not found, or an exception.
    ''' Otherwise it returns the table object's Col as filled by ListKey.
    ''' </summary>
    Function Taller_Desperfecto_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCategoria_Id As Integer, ByVal pSubcategoria_Id As Integer, ByVal pMarca_Id As Integer, ByVal pDesperfecto_Id As Integer) As TRegTallerDesperfecto

        Dim dato As TRegTallerDesperfecto = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerDesperfecto(Me._Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.Categoria_Id = pCategoria_Id
                o.Col.Subcategoria_Id = pSubcategoria_Id
                o.Col.Marca_Id = pMarca_Id
                o.Col.Desperfecto_Id = pDesperfecto_Id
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

    Function Taller_Desperfecto_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerDesperfecto(Me._Transaccion.Conexion)

                ' Failure paths return an error DataSet from GenereDSError, not Nothing.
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

#End Region
End Class
