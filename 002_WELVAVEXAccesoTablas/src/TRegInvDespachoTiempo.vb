' Holds one timing event for a dispatch detail line. The record gives the line's position through
' company, distribution centre, branch, order, sub-order and detail keys, and adds the user who
' acted, a text state and the event date, with a sequence number of its own. Values are stored and
' returned unchanged. Initialize must be called by the user of the class to set zeros, an empty
' state and the 1900 date.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegInvDespachoTiempo
#Region "Variables"
        ''' <summary>
        ''' Integer here, while TRegDespachoDetalleLote uses Long for its Consecutivo. Values
        ''' exchanged between the two must fit in Integer.
        ''' </summary>
        Private _Consecutivo As Integer
        Private _Emp_Id As Integer
        Private _CEDI_Id As Integer
        Private _Suc_Id As Integer
        Private _Pedido_Id As Integer
        Private _SubPedido_Id As Integer
        Private _Detalle_Id As Integer
        ''' <summary>
        ''' The user tied to this event. It is separate from the keys above and is not checked
        ''' against them.
        ''' </summary>
        Private _Detalle_Usuario_Id As Integer
        ''' <summary>
        ''' Free-form state text. The class puts no limit on its values, and it is reset to an empty
        ''' string.
        ''' </summary>
        Private _Detalle_Estado As String
        Private _Detalle_Fecha As Date
#End Region

#Region "Propiedades"
        Public Property Consecutivo() As Integer
            Get
                Return _Consecutivo
            End Get
            Set(ByVal value As Integer)
                _Consecutivo = value
            End Set
        End Property
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property CEDI_Id() As Integer
            Get
                Return _CEDI_Id
            End Get
            Set(ByVal value As Integer)
                _CEDI_Id = value
            End Set
        End Property
        Public Property Suc_Id() As Integer
            Get
                Return _Suc_Id
            End Get
            Set(ByVal value As Integer)
                _Suc_Id = value
            End Set
        End Property
        Public Property Pedido_Id() As Integer
            Get
                Return _Pedido_Id
            End Get
            Set(ByVal value As Integer)
                _Pedido_Id = value
            End Set
        End Property
        Public Property SubPedido_Id() As Integer
            Get
                Return _SubPedido_Id
            End Get
            Set(ByVal value As Integer)
                _SubPedido_Id = value
            End Set
        End Property
        Public Property Detalle_Id() As Integer
            Get
                Return _Detalle_Id
            End Get
            Set(ByVal value As Integer)
                _Detalle_Id = value
            End Set
        End Property
        Public Property Detalle_Usuario_Id() As Integer
            Get
                Return _Detalle_Usuario_Id
            End Get
            Set(ByVal value As Integer)
                _Detalle_Usuario_Id = value
            End Set
        End Property
        Public Property Detalle_Estado() As String
            Get
                Return _Detalle_Estado
            End Get
            Set(ByVal value As String)
                _Detalle_Estado = value
            End Set
        End Property
        Public Property Detalle_Fecha() As Date
            Get
                Return _Detalle_Fecha
            End Get
            Set(ByVal value As Date)
                _Detalle_Fecha = value
            End Set
        End Property
#End Region

#Region "Procedimientos"
        ''' <summary>
        ''' Resets all ten fields so one instance can be reused for another event.
        ''' </summary>
        Public Sub Initialize()
            Me._Consecutivo = 0
            Me._Emp_Id = 0
            Me._CEDI_Id = 0
            Me._Suc_Id = 0
            Me._Pedido_Id = 0
            Me._SubPedido_Id = 0
            Me._Detalle_Id = 0
            Me._Detalle_Usuario_Id = 0
            Me._Detalle_Estado = ""
            ' CDate gives 1 January 1900, which marks an event date that has not been set after a
            ' reset.
            Me._Detalle_Fecha = CDate("1900/01/01")
        End Sub

#End Region

    End Class
End Namespace
