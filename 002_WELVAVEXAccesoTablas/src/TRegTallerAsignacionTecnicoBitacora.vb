' Holds one technician assignment log record for a repair: company and workshop ids, repair,
' technician and assignment ids, and two dates, each behind a property that only reads and writes
' its own private field. No constructor exists, so a new instance has zero ids and both dates at
' the Date default of 1 January 0001 until Initialize moves them to 1 January 1900. Nothing here
' updates Fec_Actualizacion when another property changes.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

    ''' <summary>
    ''' Log entry for one technician assignment on a repair. Tecnico_Id is Long while Asignacion_Id
    ''' is Integer.
    ''' </summary>
    Public Class TRegTallerAsignacionTecnicoBitacora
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
        ''' <summary>
        ''' Reparacion_Id and Tecnico_Id are Long while Emp_Id, Taller_Id and Asignacion_Id are
        ''' Integer, so moving a value from a Long field into an Integer one needs a conversion that
        ''' overflows above 2,147,483,647.
        ''' </summary>
        Public Property Reparacion_Id() As Long
            Get
                Return _Reparacion_Id
            End Get
            Set(ByVal value As Long)
                _Reparacion_Id = value
            End Set
        End Property
        Public Property Tecnico_Id() As Long
            Get
                Return _Tecnico_Id
            End Get
            Set(ByVal value As Long)
                _Tecnico_Id = value
            End Set
        End Property
        Public Property Asignacion_Id() As Integer
            Get
                Return _Asignacion_Id
            End Get
            Set(ByVal value As Integer)
                _Asignacion_Id = value
            End Set
        End Property
        Public Property Fecha() As Date
            Get
                Return _Fecha
            End Get
            Set(ByVal value As Date)
                _Fecha = value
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
        Private _Tecnico_Id As Long
        Private _Asignacion_Id As Integer
        Private _Fecha As Date
        Private _Fec_Actualizacion As Date

        ''' <summary>
        ''' Sets all five ids to 0 in place, so the same object can be reused for another log row;
        ''' no value is validated.
        ''' </summary>
        Public Sub Initialize()
            _Emp_Id = 0
            _Taller_Id = 0
            _Reparacion_Id = 0
            _Tecnico_Id = 0
            _Asignacion_Id = 0
            ' New Date(1900, 1, 1) gives the same value as the CDate on the next line without
            ' parsing a string. Keep both at 1 January 1900 so the two fields reset alike.
            _Fecha = New Date(1900, 1, 1)
            _Fec_Actualizacion = CDate("1900/01/01")
        End Sub

    End Class

End Namespace
