' Plain data holders with no logic: Receptor carries a receptor's identity, address, phone, fax
' and e-mail, ReceptorInsert bundles one Receptor with credentials, and ServicioNombre pairs a
' service id with a name.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class Receptor
    ''' <summary>
    ''' Every field starts at zero or an empty string, so a new Receptor has no field left as
    ''' Nothing.
    ''' </summary>
    Public Id As Integer = 0
    Public Nombre As String = ""
    Public TipoIdentificacion As String = ""
    ''' <summary>The identification format id (TipoIdentificacion.Tipo_Formato_id) the service gives the receptor.</summary>
    Public Identificacion_Formato As Integer = 0
    Public NumIdentificacion As String = ""
    Public NumIdentificacion_Con_Formato As String = ""
    Public NumIdentificacionExtranjero As String = ""
    Public NombreComercial As String = ""
    Public IdProvincia As String = ""
    Public IdCanton As String = ""
    Public IdDistrito As String = ""
    Public IdBarrio As String = ""
    Public OtrasSenas As String = ""
    Public CodigoPaisTel As String = ""
    Public NumeroTel As String = ""
    Public CodigoPaisFax As String = ""
    Public NumeroFax As String = ""
    Public CorreoElectronico As String = ""
End Class
Public Class ReceptorInsert
    ''' <summary>
    ''' Unlike Receptor's fields, these fields, Receptor included, stay Nothing until assigned.
    ''' </summary>
    Public Usuario, Password As String
    Public Receptor As Receptor
End Class
Public Class ServicioNombre
    Public Servicio_id As Integer
    Public Nombre As String
End Class
