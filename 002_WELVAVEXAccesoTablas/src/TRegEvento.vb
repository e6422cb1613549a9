' Holds one event logged against a customer in a company. It keeps the event id and type, the
' customer's name, identification, email and phone numbers, a description, a date and a state. It
' also keeps audit values for the branch, user and time of creation and of the last update. Every
' property simply reads or writes its private field. Initialize returns all twenty-one fields to
' 0, empty text or 1 January 1900.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEvento

    Dim _Emp_id As Integer
    ''' <summary>
    ''' Evento_id and Cliente_id are Long while the other ids are Integer. Assigning either one to
    ''' an Integer elsewhere overflows for values above 2,147,483,647.
    ''' </summary>
    Dim _Evento_id As Long
    Dim _Evento_Tipo_id As Integer
    Dim _Cliente_id As Long
    ''' <summary>
    ''' The customer's name and contact details are stored on the event as its own string values.
    ''' Changing the customer in another object does not alter what this event holds.
    ''' </summary>
    Dim _Cliente_Nombre As String
    Dim _Evento_Cliente_Identificacion As String
    Dim _Descripcion As String
    Dim _Cliente_Email As String
    Dim _Cliente_Telefono_Movil As String
    Dim _Cliente_Telefono_Casa As String
    Dim _Cliente_Telefono_Fax As String
    Dim _Cliente_Telefono_Trabajo As String
    ''' <summary>
    ''' The work extension is kept apart from the work number, so joining the two for display is
    ''' left to the caller.
    ''' </summary>
    Dim _Cliente_Telefono_Trabajo_Ext As String
    Dim _Fecha As Date
    Dim _Estado As String
    ''' <summary>
    ''' Creation and update audit values are held in separate groups of branch, user and date.
    ''' Writing the Actualiza group does not overwrite where, by whom or when the event was created.
    ''' </summary>
    Dim _Suc_id_Crea As Integer
    Dim _Usuario_id_Crea As Integer
    Dim _Fecha_Creacion As Date
    Dim _Suc_id_Actualiza As Integer
    Dim _Usuario_id_Actualiza As Integer
    Dim _Fecha_Actualizacion As Date

    Public Property Emp_id() As Integer
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
        End Set
    End Property

    Public Property Evento_id() As Long
        Get
            Evento_id = _Evento_id
        End Get
        Set(ByVal Value As Long)
            _Evento_id = Value
        End Set
    End Property

    Public Property Evento_Tipo_id() As Integer
        Get
            Evento_Tipo_id = _Evento_Tipo_id
        End Get
        Set(ByVal Value As Integer)
            _Evento_Tipo_id = Value
        End Set
    End Property

    Public Property Cliente_id() As Long
        Get
            Cliente_id = _Cliente_id
        End Get
        Set(ByVal Value As Long)
            _Cliente_id = Value
        End Set
    End Property

    Public Property Cliente_Nombre() As String
        Get
            Cliente_Nombre = _Cliente_Nombre
        End Get
        Set(ByVal Value As String)
            _Cliente_Nombre = Value
        End Set
    End Property

    Public Property Evento_Cliente_Identificacion() As String
        Get
            Evento_Cliente_Identificacion = _Evento_Cliente_Identificacion
        End Get
        Set(ByVal Value As String)
            _Evento_Cliente_Identificacion = Value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Descripcion = _Descripcion
        End Get
        Set(ByVal Value As String)
            _Descripcion = Value
        End Set
    End Property

    Public Property Cliente_Email() As String
        Get
            Cliente_Email = _Cliente_Email
        End Get
        Set(ByVal Value As String)
            _Cliente_Email = Value
        End Set
    End Property

    Public Property Cliente_Telefono_Movil() As String
        Get
            Cliente_Telefono_Movil = _Cliente_Telefono_Movil
        End Get
        Set(ByVal Value As String)
            _Cliente_Telefono_Movil = Value
        End Set
    End Property

    Public Property Cliente_Telefono_Casa() As String
        Get
            Cliente_Telefono_Casa = _Cliente_Telefono_Casa
        End Get
        Set(ByVal Value As String)
            _Cliente_Telefono_Casa = Value
        End Set
    End Property

    Public Property Cliente_Telefono_Fax() As String
        Get
            Cliente_Telefono_Fax = _Cliente_Telefono_Fax
        End Get
        Set(ByVal Value As String)
            _Cliente_Telefono_Fax = Value
        End Set
    End Property

    Public Property Cliente_Telefono_Trabajo() As String
        Get
            Cliente_Telefono_Trabajo = _Cliente_Telefono_Trabajo
        End Get
        Set(ByVal Value As String)
            _Cliente_Telefono_Trabajo = Value
        End Set
    End Property

    Public Property Cliente_Telefono_Trabajo_Ext() As String
        Get
            Cliente_Telefono_Trabajo_Ext = _Cliente_Telefono_Trabajo_Ext
        End Get
        Set(ByVal Value As String)
            _Cliente_Telefono_Trabajo_Ext = Value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Fecha = _Fecha
        End Get
        Set(ByVal Value As Date)
            _Fecha = Value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Estado = _Estado
        End Get
        Set(ByVal Value As String)
            _Estado = Value
        End Set
    End Property

    Public Property Suc_id_Crea() As Integer
        Get
            Suc_id_Crea = _Suc_id_Crea
        End Get
        Set(ByVal Value As Integer)
            _Suc_id_Crea = Value
        End Set
    End Property

    Public Property Usuario_id_Crea() As Integer
        Get
            Usuario_id_Crea = _Usuario_id_Crea
        End Get
        Set(ByVal Value As Integer)
            _Usuario_id_Crea = Value
        End Set
    End Property

    Public Property Fecha_Creacion() As Date
        Get
            Fecha_Creacion = _Fecha_Creacion
        End Get
        Set(ByVal Value As Date)
            _Fecha_Creacion = Value
        End Set
    End Property

    Public Property Suc_id_Actualiza() As Integer
        Get
            Suc_id_Actualiza = _Suc_id_Actualiza
        End Get
        Set(ByVal Value As Integer)
            _Suc_id_Actualiza = Value
        End Set
    End Property

    Public Property Usuario_id_Actualiza() As Integer
        Get
            Usuario_id_Actualiza = _Usuario_id_Actualiza
        End Get
        Set(ByVal Value As Integer)
            _Usuario_id_Actualiza = Value
        End Set
    End Property

    Public Property Fecha_Actualizacion() As Date
        Get
            Fecha_Actualizacion = _Fecha_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fecha_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' All three dates reset to 1 January 1900 through implicit String-to-Date conversion, so a
    ''' reset event differs from one left at Date's default. Numbers go to 0 and text to empty
    ''' strings.
    ''' </summary>
    Public Sub Initialize()

        _Emp_id = 0
        _Evento_id = 0
        _Evento_Tipo_id = 0
        _Cliente_id = 0
        _Cliente_Nombre = ""
        _Evento_Cliente_Identificacion = ""
        _Descripcion = ""
        _Cliente_Email = ""
        _Cliente_Telefono_Movil = ""
        _Cliente_Telefono_Casa = ""
        _Cliente_Telefono_Fax = ""
        _Cliente_Telefono_Trabajo = ""
        _Cliente_Telefono_Trabajo_Ext = ""
        _Fecha = "1900/01/01"
        _Estado = ""
        _Suc_id_Crea = 0
        _Usuario_id_Crea = 0
        _Fecha_Creacion = "1900/01/01"
        _Suc_id_Actualiza = 0
        _Usuario_id_Actualiza = 0
        _Fecha_Actualizacion = "1900/01/01"

    End Sub
End Class
End Namespace
