' Offers insert, update, delete, key lookup and filtered listing for TRegTallerCliente records
' through TTallerCliente. Each method checks the connection name with ValidarConexion, builds the
' table object on the shared _Transaccion.Conexion, loads its Col and runs one operation. It
' reports the outcome as a message, a record or a DataSet, and closes the shared connection in
' Finally on every path.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos


Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "Taller Cliente"

    ''' <summary>
    ''' Success returns "ID=" followed by the Cliente_Id found in Col after Insert, e.g. "ID=42".
    ''' Anything else is an error message.
    ''' </summary>
    Function Taller_Cliente_Insert(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerCliente) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerCliente(Me._Transaccion.Conexion)
                o.Col = pDatos
                If o.Insert = False Then
                    pMsg = o.MSG_Error
                Else
                    pMsg = "ID=" & o.col.Cliente_Id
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
    ''' An empty string means success. Otherwise the text is the Modify error, the
    ''' invalid-connection message or an exception message.
    ''' </summary>
    Function Taller_Cliente_Update(ByVal pConexion As String _
                                       , ByVal pDatos As TRegTallerCliente) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerCliente(Me._Transaccion.Conexion)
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

    Function Taller_Cliente_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Long) As String

        Dim pMsg As String = ""

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerCliente(Me._Transaccion.Conexion)
                ' Delete is keyed by Emp_Id and Cliente_Id only. No other field is loaded into Col
                ' before Remove.
                o.Col.Emp_Id = pEmp_Id
                o.col.Cliente_Id = pCliente_Id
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
    ''' Returns the TTallerCliente object's Col when ListKey finds the row. It returns Nothing for
    ''' an invalid connection, a missing row or any exception, and these cases are indistinguishable
    ''' to the caller.
    ''' </summary>
    Function Taller_Cliente_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pCliente_Id As Long) As TRegTallerCliente

        Dim dato As TRegTallerCliente = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim TCliente As New TTallerCliente(Me._Transaccion.Conexion)
                TCliente.Col.Emp_Id = pEmp_Id
                TCliente.Col.Cliente_Id = pCliente_Id
                If TCliente.ListKey Then
                    dato = TCliente.Col
                End If
            End If

        Catch ex As Exception
            dato = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return dato

    End Function

    Function Taller_Cliente_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet

        Dim ds As DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then
                Dim o As New TTallerCliente(Me._Transaccion.Conexion)

                ' A failed List yields an error DataSet built from MSG_Error, so the failure paths
                ' return a DataSet rather than Nothing.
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
