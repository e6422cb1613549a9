' These TSeguridad methods handle fingerprint lookup, fingerprint removal, a health check, user
' listing, token encryption and decryption, and token login. Each one builds a TSegUsuario or
' THealthCheck on the shared _Transaccion connection. Most of them first pass a connection string
' to ValidarConexion and then delegate the work to that table object. Every method either closes
' _Transaccion.Conexion itself or calls one that does. Failures come back as an error string, an
' error DataSet, Nothing or a result code, except in the user listing, which rethrows.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Partial Public Class TSeguridad
    Inherits TControlBusiness

    ''' <summary>
    ''' Resultado is 1 when a matching row is found, 0 when none is found and 2 on any exception.
    ''' Mensaje holds the employee identifier, a not-found text or the exception text to match.
    ''' </summary>
    Public Function Valida_Huella_Empleado(pConexion As String, pHuella As String) As TRegHuellaDigital
        Dim reg As New TRegHuellaDigital
        Dim ds As DataSet
        reg.Resultado = 0
        Try
            ' The fingerprint arrives as JSON, and Json.NET reads a byte array from a base64
            ' string, so a malformed value throws and ends with Resultado 2.
            Dim Huella As Byte() = Newtonsoft.Json.JsonConvert.DeserializeObject(pHuella, GetType(Byte()))
            ds = Seg_Empleado_Valida_Huella(pConexion, Huella)
            If Not IsNothing(ds) Then
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim row As DataRow
                    ' If several rows match, the loop leaves Mensaje holding the last row's
                    ' identifier.
                    For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        row = ds.Tables(0).Rows(i)
                        reg.Mensaje = row("Empleado_Identificador").ToString
                        reg.Login = ""
                        reg.Resultado = 1
                    Next
                Else
                    reg.Mensaje = "Empleado No Encontrado"
                    reg.Login = ""
                    reg.Resultado = 0
                End If
            Else
                Throw New Exception("No existen empleados por lo tanto no es posible comparar huellas.")
            End If

        Catch ex As Exception
            reg.Mensaje = ex.ToString
            reg.Login = ""
            reg.Resultado = 2
        End Try
        Return reg
    End Function

    Public Function Seg_Empleado_Valida_Huella(pConexion As String, pHuella As Byte()) As DataSet
        Dim Dst As DataSet = Nothing

        If ValidarConexion(pConexion) Then
            Dim Tabla As New TSegUsuario(_Transaccion.Conexion)

            If Tabla.Valida_Empleados_HuellaVarbinay(pHuella) Then
                Dst = Tabla.Data
            Else
                Dst = GenereDSError(Tabla.MSG_Error)
            End If
        Else
            Dst = GenereDSError("Conexion invalida!")
        End If
        ' The connection is closed on both branches, whether or not validation succeeded.
        _Transaccion.Conexion.Close()
        Return Dst
    End Function

    Public Function Seg_Usuario_Delete_FingerPrint(pConexion As String, pDatos As TRegSegUsuario) As String
        Dim sError As String = ""
        If ValidarConexion(pConexion) Then
            Dim Tabla As New TSegUsuario(_Transaccion.Conexion)
            Tabla.Col = pDatos
            ' ModifyFingerPrint works on the Col assigned just above, given the updating user's
            ' id; an empty returned string means success.
            If Not Tabla.ModifyFingerPrint(pDatos.Usuario_Id_Actualiza) Then
                sError = Tabla.MSG_Error
            End If
        Else
            sError = "Conexion invalid!"
        End If
        _Transaccion.Conexion.Close()
        Return sError
    End Function

    Public Function Health_Check() As String
        Dim sError As String = ""
        ' No ValidarConexion call is made here, so the check runs on whatever connection
        ' _Transaccion already holds.
        Dim Prod As New WELVAVEX.Seguridad.THealthCheck(_Transaccion.Conexion)
        If Not Prod.Health_Check() Then
            sError = Prod.MSG_Error
        End If
        _Transaccion.Conexion.Close()
        Return sError
    End Function

    Public Function Seg_Usuario_Lista_Usuarios_Entrada_INV(pConexion As String, pParam As ParamFilter) As Generic.List(Of TRegSegUsuario)
        Dim Lista As Generic.List(Of TRegSegUsuario) = Nothing
        Try
            ' If validation fails, the method returns Nothing rather than throwing, and callers
            ' must tell that apart from an empty list.
            If ValidarConexion(pConexion) Then
                Dim Tabla As New TSegUsuario(_Transaccion.Conexion)
                Lista = Tabla.Lista_Usuarios_Entrada(pParam)
            End If

        Catch ex As Exception
            ' A failure here is passed on to the caller, so it is not confused with an invalid
            ' connection or an empty result.
            Throw
        Finally
            ' Finally closes the connection even when the listing throws.
            _Transaccion.Conexion.Close()
        End Try
        Return Lista
    End Function


    Public Function Seg_Usuario_Encriptar_Llave(pLlave As String) As String
        Dim Tabla As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        ' Encrypting and decrypting skip ValidarConexion and only close the connection afterwards.
        Dim llave As String = Tabla.EncriptarLD_Token(pLlave)
        _Transaccion.Conexion.Close()
        Return llave
    End Function


    Public Function Seg_Usuario_DesEncriptar_Llave(pLlave As String) As String
        Dim Tabla As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        Dim llave As String = Tabla.DecryptLD_Token(pLlave)
        _Transaccion.Conexion.Close()
        Return llave
    End Function


    Public Function Seg_Usuario_Login_App(pModulo_Id As Integer, pToken As String) As WELVAVEX.AccesoTablas.TRegSegUsuario
        Dim Col As WELVAVEX.AccesoTablas.TRegSegUsuario = Nothing
        Dim Tabla As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)
        ' The decrypted token is used as a connection string, validated, then passed with the
        ' module id to Login_Token; Col stays Nothing if either step fails.
        Dim conexion As String = Tabla.DecryptLD_Token(pToken)
        If ValidarConexion(conexion) Then
            If Tabla.Login_Token(pModulo_Id, conexion) Then
                Col = Tabla.Col
            End If
        End If
        _Transaccion.Conexion.Close()

        Return Col
    End Function


End Class
