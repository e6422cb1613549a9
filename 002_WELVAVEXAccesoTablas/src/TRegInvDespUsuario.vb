' Holds one user's dispatch workload snapshot: company, distribution centre, user and name, counts
' of pending orders, lines and items, the order and sub-order in progress with a time figure and a
' text time status, and a last-update date. It is a plain data holder with no computation. None of
' the counts are derived from one another. Initialize must be called explicitly to get zeros,
' empty strings and the 1900 date.
Namespace WELVAVEX.AccesoTablas
#Region "Credenciales de la Tabla "

    Public Class TRegInvDespUsuario
        Private _Emp_Id As Integer
        Private _Nombre As String
        Private _CEDI_Id As Integer
        Private _Usuario_Id As Integer
        Private _Fecha_Ultima_Actualizacion As Date
        ''' <summary>
        ''' The three pending counts are independent Integers. Nothing here keeps lines at least as
        ''' many as orders, or items at least as many as lines.
        ''' </summary>
        Private _Cant_Ordenes_Pend As Integer
        Private _Cant_Lineas_Pend As Integer
        Private _Cant_Items_Pend As Integer
        ''' <summary>
        ''' Integer here, while TRegDespachoDetalleLote holds the order key as Long. Values placed
        ''' here from that class must fit in the Integer range.
        ''' </summary>
        Private _Pedido_Actual As Integer
        Private _Tiempo_Pedido_Actual As Integer
        Private _SubPedido_Actual As Integer
        ''' <summary>
        ''' Free text with no fixed value set in this class. It is reset to an empty string.
        ''' </summary>
        Private _Estado_Tiempo_Actual As String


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
        Public Property Usuario_Id() As Integer
            Get
                Return _Usuario_Id
            End Get
            Set(ByVal value As Integer)
                _Usuario_Id = value
            End Set
        End Property
        Public Property Fecha_Ultima_Actualizacion() As Date
            Get
                Return _Fecha_Ultima_Actualizacion
            End Get
            Set(ByVal value As Date)
                _Fecha_Ultima_Actualizacion = value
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
        Public Property Cant_Ordenes_Pend() As Integer
            Get
                Return _Cant_Ordenes_Pend
            End Get
            Set(ByVal value As Integer)
                _Cant_Ordenes_Pend = value
            End Set
        End Property
        Public Property Cant_Lineas_Pend() As Integer
            Get
                Return _Cant_Lineas_Pend
            End Get
            Set(ByVal value As Integer)
                _Cant_Lineas_Pend = value
            End Set
        End Property
        Public Property Cant_Items_Pend() As Integer
            Get
                Return _Cant_Items_Pend
            End Get
            Set(ByVal value As Integer)
                _Cant_Items_Pend = value
            End Set
        End Property
        Public Property Pedido_Actual() As Integer
            Get
                Return _Pedido_Actual
            End Get
            Set(ByVal value As Integer)
                _Pedido_Actual = value
            End Set
        End Property
        Public Property SubPedido_Actual() As Integer
            Get
                Return _SubPedido_Actual
            End Get
            Set(ByVal value As Integer)
                _SubPedido_Actual = value
            End Set
        End Property
        Public Property Tiempo_Pedido_Actual() As Integer
            Get
                Return _Tiempo_Pedido_Actual
            End Get
            Set(ByVal value As Integer)
                _Tiempo_Pedido_Actual = value
            End Set
        End Property
        Public Property Estado_Tiempo_Actual() As String
            Get
                Return _Estado_Tiempo_Actual
            End Get
            Set(ByVal value As String)
                _Estado_Tiempo_Actual = value
            End Set
        End Property

        ''' <summary>
        ''' Resets all twelve fields. The assignment order differs from the declaration order, but
        ''' that has no effect because each field is set independently.
        ''' </summary>
        Public Sub Initialize()
            Me._Emp_Id = 0
            Me._CEDI_Id = 0
            Me._Usuario_Id = 0
            ' CDate turns the string into 1 January 1900 under the current culture. Code detecting
            ' a snapshot that was never updated should compare against this date.
            Me._Fecha_Ultima_Actualizacion = CDate("1900/01/01")
            Me._Nombre = ""
            Me._Cant_Ordenes_Pend = 0
            Me._Cant_Lineas_Pend = 0
            Me._Cant_Items_Pend = 0
            Me._Pedido_Actual = 0
            Me._Tiempo_Pedido_Actual = 0
            Me._Estado_Tiempo_Actual = ""
            Me._SubPedido_Actual = 0
        End Sub
    End Class
#End Region

End Namespace
