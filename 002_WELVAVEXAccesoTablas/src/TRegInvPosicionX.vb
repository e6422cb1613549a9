' Holds one position X record as plain field-backed properties that store and return values with
' no checks, plus an Initialize routine that resets every field to fixed defaults.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' First position level inside a branch warehouse. TRegInvPosicionY and TRegInvPosicionZ repeat
''' Posicion_X_Id to point back to this level.
''' </summary>
Public Class TRegInvPosicionX
    ''' <summary>
    ''' Until Initialize runs, these fields keep Visual Basic defaults: integers are 0, the name is
    ''' Nothing rather than "", and the date is Date.MinValue rather than 1900/01/01.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Posicion_X_Id As Integer
    Private _Posicion_X_Nombre As String
    Private _Fec_Actualizacion As Date
    Private _Impresor_Id As Integer
    ''' <summary>
    ''' Every property setter accepts any value, including zero, negative ids or a Nothing name, so
    ''' range checks must happen in callers.
    ''' </summary>
    Public Property Emp_Id As Integer
        Set(value As Integer)
            _Emp_Id = value
        End Set

        Get
            Return _Emp_Id
        End Get
    End Property
    Public Property Suc_Id As Integer
        Set(value As Integer)
            _Suc_Id = value
        End Set

        Get
            Return _Suc_Id
        End Get
    End Property
    Public Property Bodega_Id As Integer
        Set(value As Integer)
            _Bodega_Id = value
        End Set

        Get
            Return _Bodega_Id
        End Get
    End Property
    Public Property Posicion_X_Id As Integer
        Set(value As Integer)
            _Posicion_X_Id = value
        End Set

        Get
            Return _Posicion_X_Id
        End Get
    End Property
    Public Property Posicion_X_Nombre As String
        Set(value As String)
            _Posicion_X_Nombre = value
        End Set

        Get
            Return _Posicion_X_Nombre
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set

        Get
            Return _Fec_Actualizacion
        End Get
    End Property
    Public Property Impresor_Id As Integer
        Set(value As Integer)
            _Impresor_Id = value
        End Set

        Get
            Return _Impresor_Id
        End Get
    End Property

    ''' <summary>
    ''' Resets the fields directly. Ids and Impresor_Id go to 0, the name to "" and the date to
    ''' 1900/01/01.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Posicion_X_Id = 0
        ' The name becomes an empty string, not Nothing, so code reading Posicion_X_Nombre after
        ' Initialize can call string methods without a null check.
        _Posicion_X_Nombre = ""
        ' CDate converts this string at run time, so a freshly constructed instance and an
        ' initialized one hold different dates.
        _Fec_Actualizacion = CDate("1900/01/01")
        _Impresor_Id = 0
    End Sub
End Class
End Namespace
