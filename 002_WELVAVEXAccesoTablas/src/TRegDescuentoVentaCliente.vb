' Holds one row linking a sales discount to a customer inside a company, as three Integer ids and
' an update date. Properties read and write their fields directly. Initialize resets the ids and
' the date for reuse.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a sales discount to a customer within a company.
''' </summary>
Public Class TRegDescuentoVentaCliente
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    ''' <summary>
    ''' Integer here, while TRegClienteTarjeta keeps Cliente_Id as Int64. A customer id above
    ''' 2,147,483,647 fits there but not here.
    ''' </summary>
    Private _Cliente_Id As Integer
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Descuento_Id() As Integer
        Get
            Return Me._Descuento_Id
        End Get
        Set(ByVal value As Integer)
            Me._Descuento_Id = value
        End Set
    End Property

    Public Property Cliente_Id() As Integer
        Get
            Return Me._Cliente_Id
        End Get
        Set(ByVal value As Integer)
            Me._Cliente_Id = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all ids to 0 and the date to 1900-01-01.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Descuento_Id = 0
        Me._Cliente_Id = 0
        ' The string is converted to DateTime at run time, giving 1900-01-01 00:00 as the reset
        ' date.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
