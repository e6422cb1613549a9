' Plain record that gathers integer and long ids, two counters, a transaction date and a DataSet
' of detail rows under one object. It performs no reading, parsing or writing itself and only
' keeps what callers assign. Initialize must be called to get the 1 January 1900 date and the
' cleared DataSet reference. Before that call the date is Date.MinValue.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

#Region "Archivos (xls, csv, txt, etc)"

    Public Class TRegArchivo
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        ''' <summary>
        ''' PedidoWeb_id and Cliente_Id are Long while the other ids are Integer, so these two
        ''' accept values beyond the Integer range.
        ''' </summary>
        Public Property PedidoWeb_id() As Long
            Get
                Return _PedidoWeb_id
            End Get
            Set(ByVal value As Long)
                _PedidoWeb_id = value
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
        Public Property Bodega_id() As Integer
            Get
                Return _Bodega_id
            End Get
            Set(ByVal value As Integer)
                _Bodega_id = value
            End Set
        End Property
        Public Property Cliente_Id() As Long
            Get
                Return _Cliente_Id
            End Get
            Set(ByVal value As Long)
                _Cliente_Id = value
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
        ''' The processed and not-processed counts are set separately; nothing here updates one when
        ''' the other changes or checks that they add up to the rows in Detalle.
        ''' </summary>
        Public Property PedidoWeb_Can_Procesado() As Integer
            Get
                Return _PedidoWeb_Can_Procesado
            End Get
            Set(ByVal value As Integer)
                _PedidoWeb_Can_Procesado = value
            End Set
        End Property
        Public Property PedidoWeb_Can_NoProcesado() As Integer
            Get
                Return _PedidoWeb_Can_NoProcesado
            End Get
            Set(ByVal value As Integer)
                _PedidoWeb_Can_NoProcesado = value
            End Set
        End Property
        Public Property PedidoWeb_Transaccion() As Date
            Get
                Return _PedidoWeb_Transaccion
            End Get
            Set(ByVal value As Date)
                _PedidoWeb_Transaccion = value
            End Set
        End Property
        ''' <summary>
        ''' Exposed as Detalle but stored in _PedidoWeb_Detalle; the setter keeps the caller's
        ''' DataSet reference, so changes made through either holder are seen by both.
        ''' </summary>
        Public Property Detalle() As DataSet
            Get
                Return _PedidoWeb_Detalle
            End Get
            Set(ByVal value As DataSet)
                _PedidoWeb_Detalle = value
            End Set
        End Property

        Private _Emp_Id As Integer
        Private _PedidoWeb_id As Long
        Private _Suc_Id As Integer
        Private _Bodega_id As Integer
        Private _Cliente_Id As Long
        Private _Usuario_Id As Integer
        Private _PedidoWeb_Can_Procesado As Integer
        Private _PedidoWeb_Can_NoProcesado As Integer
        Private _PedidoWeb_Transaccion As Date
        Private _PedidoWeb_Detalle As DataSet

        Public Sub Initialize()
            _Emp_Id = 0
            _PedidoWeb_id = 0
            _Suc_Id = 0
            _Bodega_id = 0
            _Cliente_Id = 0
            _Usuario_Id = 0
            _PedidoWeb_Can_Procesado = 0
            _PedidoWeb_Can_NoProcesado = 0
            _PedidoWeb_Transaccion = CDate("1900/01/01")
            ' Drops the reference without disposing the DataSet, so its creator still owns
            ' disposal; after Initialize Detalle returns Nothing and readers must check for it
            ' before touching Tables.
            _PedidoWeb_Detalle = Nothing
        End Sub

    End Class

#End Region

End Namespace
