' Plain record for one log entry of a repair: company, workshop, repair and entry ids, the user's
' id and name, the event text, a Fecha and a separate Fec_Actualizacion. Properties only store
' values, so ordering entries or generating Bitacora_Id is left to callers. Initialize resets both
' dates to 1 January 1900, ids to 0 and texts to empty strings.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

    Public Class TRegTallerReparacionBitacora
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Taller_Id() As Integer
            Get
                Return _Taller_Id
            End Get
            Set(ByVal value As Integer)
                _Taller_Id = value
            End Set
        End Property
        Public Property Reparacion_Id() As Long
            Get
                Return _Reparacion_Id
            End Get
            Set(ByVal value As Long)
                _Reparacion_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Bitacora_Id is Long, like Reparacion_Id, so entry ids are not limited to the Integer
        ''' range.
        ''' </summary>
        Public Property Bitacora_Id() As Long
            Get
                Return _Bitacora_Id
            End Get
            Set(ByVal value As Long)
                _Bitacora_Id = value
            End Set
        End Property
        Public Property Usuario_Id() As Integer
            Get
                Return _Usuario_Id
            End Get
            Set(ByVal value As Integer)
                _Usuario_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Usuario_Nombre is backed by the field _Nombre, not a field named after the property;
        ''' renaming either must keep the two paired.
        ''' </summary>
        Public Property Usuario_Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property
        ''' <summary>
        ''' Fecha and Fec_Actualizacion are distinct fields; setting one leaves the other unchanged.
        ''' </summary>
        Public Property Fecha() As Date
            Get
                Return _Fecha
            End Get
            Set(ByVal value As Date)
                _Fecha = value
            End Set
        End Property
        ''' <summary>
        ''' Evento is free text with no length limit enforced here.
        ''' </summary>
        Public Property Evento() As String
            Get
                Return _Evento
            End Get
            Set(ByVal value As String)
                _Evento = value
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

        Private _Emp_Id As Integer
        Private _Taller_Id As Integer
        Private _Reparacion_Id As Long
        Private _Bitacora_Id As Long
        Private _Usuario_Id As Integer
        Private _Nombre As String
        Private _Fecha As Date
        Private _Evento As String
        Private _Fec_Actualizacion As Date

        Public Sub Initialize()
            _Emp_Id = 0
            _Taller_Id = 0
            _Reparacion_Id = 0
            _Bitacora_Id = 0
            _Usuario_Id = 0
            _Nombre = ""
            _Fecha = CDate("1900/01/01")
            _Evento = ""
            _Fec_Actualizacion = CDate("1900/01/01")
        End Sub

    End Class

End Namespace
