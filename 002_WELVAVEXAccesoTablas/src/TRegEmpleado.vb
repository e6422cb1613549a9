' Holds an employee record with a numeric id, a text identifier, a name and two
' fingerprint-related flags, with Initialize resetting the field-backed members to empty values.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegEmpleado

        ''' <summary>
        ''' Until Initialize runs, the two string fields are Nothing rather than "".
        ''' </summary>
        Private _Empleado_Id As Integer
        Private _Empleado_Identificador As String
        Private _Nombre As String
        Private _EliminaHuella As Boolean


        Property Empleado_Id As Integer
            Get
                Return _Empleado_Id
            End Get
            Set(ByVal Value As Integer)
                _Empleado_Id = Value
            End Set
        End Property

        Property Empleado_Identificador As String
            Get
                Return _Empleado_Identificador
            End Get
            Set(ByVal Value As String)
                _Empleado_Identificador = Value
            End Set
        End Property

        Property Nombre As String
            Get
                Return _Nombre
            End Get
            Set(ByVal Value As String)
                _Nombre = Value
            End Set
        End Property

        Property EliminaHuella As Boolean
            Get
                Return _EliminaHuella
            End Get
            Set(ByVal Value As Boolean)
                _EliminaHuella = Value
            End Set
        End Property

        ''' <summary>
        ''' Initialize touches only the four private fields; Registro_Huella_Obligatorio is an
        ''' auto-implemented property outside it, so it keeps whatever value it had before the call.
        ''' </summary>
        Public Sub Initialize()
            _Empleado_Id = 0
            _Empleado_Identificador = ""
            _Nombre = ""
            _EliminaHuella = False

        End Sub

    ' Members part 011 (TEmpleado) reads and writes.
    Public Property Registro_Huella_Obligatorio As Boolean
    End Class
End Namespace
