' Holds a record that ties a user to a company's customer, with the customer's name and an update
' date. Cliente_Id is a Long here, so Integer customer ids from other records widen into it
' without loss.
Namespace WELVAVEX.AccesoTablas
Public Class TRegClientexUsuario

    Dim _Usuario_Id As Integer                      'Codigo del Usuario
    Dim _Emp_Id As Integer                          'Empresa 
    Dim _Cliente_Id As Long                         'Cliente
    Dim _Cliente_Nombre As String                   'Nombre del Cliente
    Dim _Fec_Acualizacion As Date                   'Fecha de Actualizacion
    ''' <summary>
    ''' Same pass-through behaviour as the parenthesized properties elsewhere; only the declaration
    ''' form differs.
    ''' </summary>
    Public Property Usuario_Id As Integer
        Get
            Usuario_Id = _Usuario_Id
        End Get
        Set(value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Emp_Id As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Cliente_Id As Long
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(value As Long)
            _Cliente_Id = value
        End Set
    End Property

    Public Property Cliente_Nombre As String
        Get
            Cliente_Nombre = _Cliente_Nombre
        End Get
        Set(value As String)
            _Cliente_Nombre = value
        End Set
    End Property

    Public Property Fec_Acualizacion As Date
        Get
            Fec_Acualizacion = _Fec_Acualizacion
        End Get
        Set(value As Date)
            _Fec_Acualizacion = value
        End Set
    End Property

    Public Sub Initialize()

        _Usuario_Id = 0
        _Emp_Id = 0
        _Cliente_Id = 0
        _Cliente_Nombre = ""
        ' The String literal is converted to a Date, so a reset record carries 1 January 1900 as
        ' its update date.
        _Fec_Acualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
