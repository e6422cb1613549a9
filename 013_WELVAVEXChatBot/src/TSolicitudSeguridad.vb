Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Sign-in and key lookups the chat assistant asks for: the user through part 004's login
''' (TSegUsuario), the branch and the client through part 011's catalogues. Each call answers
''' Nothing when nothing is found or the work fails.
''' </summary>
Public Class TSolicitudSeguridad

    Private _Conexion As Acceso_Generico

    Public Sub New(ByVal pConexion As Acceso_Generico)
        _Conexion = pConexion
    End Sub

    ''' <summary>
    ''' Runs the user login with the given validation type; the user record comes back with its
    ''' Mensaje set when entry was refused.
    ''' </summary>
    Public Function Login(pLogin As String, pPassword As String, pTipoValidacion As Integer) As TRegSegUsuario
        Dim vUsuario As New WELVAVEX.Seguridad.TSegUsuario(_Conexion)
        vUsuario.Col.Login = pLogin
        vUsuario.Col.Password = pPassword
        vUsuario.Col.TipoValidacion = pTipoValidacion
        If vUsuario.Login(0) Then Return vUsuario.Col
        Return Nothing
    End Function

    Public Function ListKey_Sucursal(pEmp_Id As Integer, pSuc_Id As Integer) As TRegSucursal
        Dim vSucursal As New WELVAVEX.Catalogos.TSucursal(_Conexion)
        vSucursal.Col.Emp_Id = pEmp_Id
        vSucursal.Col.Suc_Id = pSuc_Id
        If vSucursal.ListKey() Then Return vSucursal.Col
        Return Nothing
    End Function

    Public Function ListKey_Cliente(pEmp_Id As Integer, pCliente_Id As Integer) As TRegCliente
        Dim vCliente As New WELVAVEX.Catalogos.TCliente(_Conexion)
        vCliente.Col.Emp_Id = pEmp_Id
        vCliente.Col.Cliente_Id = pCliente_Id
        If vCliente.ListKey() Then Return vCliente.Col
        Return Nothing
    End Function

End Class
