' Stores, for each company, an article type, a supplier and an ordering value, each as an Integer
' behind a plain property with no checks. Initialize sets all four to zero, which is also what the
' empty constructor leaves them at.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegPrecioTipoArticuloXProveedorOrden

#Region "Declaraciones"
        Dim _Emp_Id As Integer
        ''' <summary>
        ''' Tipo_Articulo_Id is an Integer here but a Long in TRegPrecioPoliticaTipoArticulo, so
        ''' moving an id from that class into this one narrows and can overflow.
        ''' </summary>
        Dim _Tipo_Articulo_Id As Integer
        Dim _Prov_Id As Integer
        ''' <summary>
        ''' Articulo_Proveedor_Orden is a plain Integer, and nothing here limits it or checks it
        ''' against other records.
        ''' </summary>
        Dim _Articulo_Proveedor_Orden As Integer
#End Region

#Region "Propiedades"
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Tipo_Articulo_Id() As Integer
            Get
                Return _Tipo_Articulo_Id
            End Get
            Set(value As Integer)
                _Tipo_Articulo_Id = value
            End Set
        End Property
        Public Property Prov_Id() As Integer
            Get
                Return _Prov_Id
            End Get
            Set(value As Integer)
                _Prov_Id = value
            End Set
        End Property
        Public Property Articulo_Proveedor_Orden() As Integer
            Get
                Return _Articulo_Proveedor_Orden
            End Get
            Set(value As Integer)
                _Articulo_Proveedor_Orden = value
            End Set
        End Property
#End Region

        Public Sub New()
        End Sub

        Public Sub Initialize()
            _Emp_Id = 0
            _Tipo_Articulo_Id = 0
            _Prov_Id = 0
            _Articulo_Proveedor_Orden = 0
        End Sub

    End Class
End Namespace
