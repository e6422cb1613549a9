Namespace WELVAVEX.AccesoTablas
Partial Public Class TRegSegUsuario
    ''' <summary>
    ''' The password as the payroll tables keep it, in the AES form of TManagerTable.EncriptarAES.
    ''' Every caller asks for that form (pAES True); the older form is 004 TSegUsuario's own.
    ''' </summary>
    Public Function Encriptar(ByVal Datos As String, ByVal pAES As Boolean) As String
        Return TManagerTable.CifrarAES(Datos)
    End Function

    ''' <summary>
    ''' A value kept in the same AES form (part 014 stores the SAP password so) and its reverse.
    ''' </summary>
    Public Function EncriptarGen(ByVal Datos As String) As String
        Return TManagerTable.CifrarAES(Datos)
    End Function

    Public Function DesencriptarGen(ByVal Datos As String) As String
        Return TManagerTable.DescifrarAES(Datos)
    End Function
End Class
End Namespace
