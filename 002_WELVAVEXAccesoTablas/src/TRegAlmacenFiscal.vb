' Holds one fiscal warehouse as plain properties. Initialize resets every one of them, so a reused
' instance carries nothing over from the previous record.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Fiscal warehouse record (table Almacen_Fiscal), written from its users: 011 TAlmacenFiscal and
''' the 015 AlmacenFiscal_* services.
''' </summary>
Public Class TRegAlmacenFiscal
    Public Property Emp_Id As Integer
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Direccion As String
    Public Property Telefono As String
    Public Property Fax As String
    Public Property Email As String
    Public Property Fec_Actualizacion As DateTime
    Public Property CodHacienda As String
    Public Property Activo As Boolean
    Public Property Contacto As String

    Public Sub Initialize()
        Emp_Id = 0
        Id = 0
        Nombre = ""
        Direccion = ""
        Telefono = ""
        Fax = ""
        Email = ""
        ' For a DateTime, Nothing is the type's default value, midnight on 1 January of year 1,
        ' not a null.
        Fec_Actualizacion = Nothing
        CodHacienda = ""
        Activo = False
        Contacto = ""
    End Sub
End Class
End Namespace
