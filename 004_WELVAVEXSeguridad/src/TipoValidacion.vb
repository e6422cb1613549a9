Namespace WELVAVEX.Seguridad
    ''' <summary>
    ''' How a user signs in (TRegSegUsuario.TipoValidacion): 0 checks the password; any other value
    ''' skips it.
    ''' </summary>
    Public Enum TipoValidacion
        Password = 0
    End Enum
End Namespace
