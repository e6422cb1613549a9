' Holds the header of one Pedido record: the Emp_Id and Suc_Id values, Pedido_Id, Cliente_Id, a
' status text, and the user and time of creation and of application. It has no behaviour beyond
' storing values. Initialize, its only method, resets all nine fields so the instance can be
' refilled for another header.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPedidos_Esp_Encabezado
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Pedido_Id As Long
    ''' <summary>
    ''' Cliente_Id is Long here but Integer in TRegPrefacProforma. Copying a value above
    ''' 2,147,483,647 from this record into that one makes the implicit narrowing conversion throw
    ''' an OverflowException.
    ''' </summary>
    Private _Cliente_Id As Long
    Private _Estado As String
    Private _Fecha_Crea As DateTime
    Private _Usuario_Crea As Long
    Private _Fecha_Aplica As DateTime
    Private _Usuario_Aplica As Long

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Emp_Id = Valor
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Suc_Id = Valor
        End Set
    End Property

    Public Property Pedido_Id() As Long
        Get
            Return Me._Pedido_Id
        End Get
        Set(ByVal Valor As Long)
            Me._Pedido_Id = Valor
        End Set
    End Property

    Public Property Cliente_Id() As Long
        Get
            Return Me._Cliente_Id
        End Get
        Set(ByVal Valor As Long)
            Me._Cliente_Id = Valor
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Valor As String)
            Me._Estado = Valor
        End Set
    End Property

    Public Property Fecha_Crea() As DateTime
        Get
            Return Me._Fecha_Crea
        End Get
        Set(ByVal Valor As DateTime)
            Me._Fecha_Crea = Valor
        End Set
    End Property

    Public Property Usuario_Crea() As Long
        Get
            Return Me._Usuario_Crea
        End Get
        Set(ByVal Valor As Long)
            Me._Usuario_Crea = Valor
        End Set
    End Property

    Public Property Fecha_Aplica() As DateTime
        Get
            Return Me._Fecha_Aplica
        End Get
        Set(ByVal Valor As DateTime)
            Me._Fecha_Aplica = Valor
        End Set
    End Property

    Public Property Usuario_Aplica() As Long
        Get
            Return Me._Usuario_Aplica
        End Get
        Set(ByVal Valor As Long)
            Me._Usuario_Aplica = Valor
        End Set
    End Property

    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Pedido_Id = 0
        Me._Cliente_Id = 0
        Me._Estado = ""
        ' Both dates come from a string converted to DateTime at run time under the current
        ' culture. This leaves them at 1 Jan 1900 rather than at DateTime's default of 1 Jan 0001.
        Me._Fecha_Crea = "1900/01/01"
        Me._Usuario_Crea = 0
        Me._Fecha_Aplica = "1900/01/01"
        Me._Usuario_Aplica = 0

    End Sub

End Class
End Namespace
