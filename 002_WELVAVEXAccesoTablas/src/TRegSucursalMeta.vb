' Holds one TRegSucursalMeta record, keyed by Emp_Id, Suc_Id and a text Periodo. It carries Monto,
' Dias_Habiles, Porc_Merma, Monto_Ticket_Promedio and a last-update date. The setters store values
' as given, and Initialize resets every field.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalMeta

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Periodo is stored as free text, and this class does not check its format.
    ''' </summary>
    Private _Periodo As String
    ''' <summary>
    ''' The three amounts are Double, so decimal values may pick up binary rounding. For example,
    ''' 0.1 + 0.2 does not equal 0.3 exactly when compared.
    ''' </summary>
    Private _Monto As Double
    Private _Dias_Habiles As Integer
    ''' <summary>
    ''' Porc_Merma is a plain Double with no range check. Values below zero or above 100 are stored
    ''' as given.
    ''' </summary>
    Private _Porc_Merma As Double
    Private _Monto_Ticket_Promedio As Double
    Private _Fecha_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get

        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property
    Public Property Periodo() As String
        Get
            Return Me._Periodo
        End Get

        Set(ByVal value As String)
            Me._Periodo = value
        End Set
    End Property
    Public Property Monto() As Double
        Get
            Return Me._Monto
        End Get

        Set(ByVal value As Double)
            Me._Monto = value
        End Set
    End Property
    Public Property Dias_Habiles() As Integer
        Get
            Return Me._Dias_Habiles
        End Get

        Set(ByVal value As Integer)
            Me._Dias_Habiles = value
        End Set
    End Property
    Public Property Porc_Merma() As Double
        Get
            Return Me._Porc_Merma
        End Get

        Set(ByVal value As Double)
            Me._Porc_Merma = value
        End Set
    End Property
    Public Property Monto_Ticket_Promedio() As Double
        Get
            Return Me._Monto_Ticket_Promedio
        End Get

        Set(ByVal value As Double)
            Me._Monto_Ticket_Promedio = value
        End Set
    End Property
    Public Property Fecha_Actualizacion() As Date
        Get
            Return Me._Fecha_Actualizacion
        End Get

        Set(ByVal value As Date)
            Me._Fecha_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all eight fields. Amounts become 0.0, Periodo becomes empty text, and the date
    ''' becomes 1 January 1900 through implicit conversion.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Periodo = ""
        Me._Monto = 0.0
        Me._Dias_Habiles = 0
        Me._Porc_Merma = 0.0
        Me._Monto_Ticket_Promedio = 0.0
        Me._Fecha_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
