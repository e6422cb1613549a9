' Plain data holder for an identification type, with its code, description, format id, format
' pattern and foreign-format flag, all starting empty, zero or False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros.Utilerias

Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Public Class TipoIdentificacion
    Public Tipo_Identificacion As String = ""
    Public Descripcion As String = ""
    Public Tipo_Formato_id As Integer = 0
    Public Formato_Dato As String = ""
    Public Formato_Extranjero As Boolean = False
End Class
