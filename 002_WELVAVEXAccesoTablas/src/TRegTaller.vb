' Plain record holding Emp_Id, Taller_Id, Nombre, Encargado and Fec_Actualizacion as pass-through
' properties. Initialize resets them to zeros, empty strings and 1 January 1900, values a new
' instance does not have until that call.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

    Public Class TRegTaller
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
        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property
        Public Property Encargado() As String
            Get
                Return _Encargado
            End Get
            Set(ByVal value As String)
                _Encargado = value
            End Set
        End Property
        ''' <summary>
        ''' Fec_Actualizacion is only stored; no setter here stamps it with the current time, so
        ''' callers must assign it themselves.
        ''' </summary>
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
        Private _Nombre As String
        Private _Encargado As String
        Private _Fec_Actualizacion As Date

        Public Sub Initialize()
            _Emp_Id = 0
            _Taller_Id = 0
            ' Empty strings rather than Nothing let Nombre and Encargado go straight into string
            ' operations after Initialize.
            _Nombre = ""
            _Encargado = ""
            _Fec_Actualizacion = CDate("1900/01/01")
        End Sub

    End Class


End Namespace
