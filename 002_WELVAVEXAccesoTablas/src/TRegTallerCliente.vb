' Plain record of client contact data: two Long ids, a name, four phone strings, e-mail, address,
' an integer Ruta and an update date. Properties pass values straight through with no formatting
' or validation, so phones and e-mail keep whatever text callers assign. Initialize sets every
' string to empty and the date to 1 January 1900. A new instance holds Nothing and Date.MinValue
' until that call.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

    Public Class TRegTallerCliente
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Cliente_Id() As Long
            Get
                Return _Cliente_Id
            End Get
            Set(ByVal value As Long)
                _Cliente_Id = value
            End Set
        End Property
        ''' <summary>
        ''' A second client id kept beside Cliente_Id; both are Long and set independently, and
        ''' nothing here maps one to the other.
        ''' </summary>
        Public Property Cliente_Id_Ldcom() As Long
            Get
                Return _Cliente_Id_Ldcom
            End Get
            Set(ByVal value As Long)
                _Cliente_Id_Ldcom = value
            End Set
        End Property
        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property
        ''' <summary>
        ''' Each phone number is a separate string and none is required; an empty string after
        ''' Initialize is the only "no value" marker this class sets.
        ''' </summary>
        Public Property Telefono_Casa() As String
            Get
                Return _Telefono_Casa
            End Get
            Set(ByVal value As String)
                _Telefono_Casa = value
            End Set
        End Property
        Public Property Telefono_Celular() As String
            Get
                Return _Telefono_Celular
            End Get
            Set(ByVal value As String)
                _Telefono_Celular = value
            End Set
        End Property
        Public Property Telefono_Fax() As String
            Get
                Return _Telefono_Fax
            End Get
            Set(ByVal value As String)
                _Telefono_Fax = value
            End Set
        End Property
        Public Property Telefono_Oficina() As String
            Get
                Return _Telefono_Oficina
            End Get
            Set(ByVal value As String)
                _Telefono_Oficina = value
            End Set
        End Property
        ''' <summary>
        ''' Email is stored exactly as given; no format check happens on assignment.
        ''' </summary>
        Public Property Email() As String
            Get
                Return _Email
            End Get
            Set(ByVal value As String)
                _Email = value
            End Set
        End Property
        Public Property Fec_Actualizacion() As Date
            Get
                Return _Fec_Actualizacion
            End Get
            Set(ByVal value As Date)
                _Fec_Actualizacion = value
            End Set
        End Property
        ''' <summary>
        ''' Direccion is free text with no length or content check here.
        ''' </summary>
        Public Property Direccion() As String
            Get
                Return _Direccion
            End Get
            Set(ByVal value As String)
                _Direccion = value
            End Set
        End Property
        ''' <summary>
        ''' Ruta is an Integer that resets to 0; any meaning of 0 is left to callers.
        ''' </summary>
        Public Property Ruta() As Integer
            Get
                Return _Ruta
            End Get
            Set(ByVal value As Integer)
                _Ruta = value
            End Set
        End Property

        Private _Emp_Id As Integer
        Private _Cliente_Id As Long
        Private _Cliente_Id_Ldcom As Long
        Private _Nombre As String
        Private _Telefono_Casa As String
        Private _Telefono_Celular As String
        Private _Telefono_Fax As String
        Private _Telefono_Oficina As String
        Private _Email As String
        Private _Fec_Actualizacion As Date
        Private _Direccion As String
        Private _Ruta As Integer

        Public Sub Initialize()
            _Emp_Id = 0
            _Cliente_Id = 0
            _Cliente_Id_Ldcom = 0
            _Nombre = ""
            _Telefono_Casa = ""
            _Telefono_Celular = ""
            _Telefono_Fax = ""
            _Telefono_Oficina = ""
            _Email = ""
            _Fec_Actualizacion = CDate("1900/01/01")
            _Direccion = ""
            _Ruta = 0
        End Sub

    End Class

End Namespace
