' Holds one discount line applied to an order detail: company, branch, order, cost-center and
' detail identifiers, the article code, the discount id and name, its amount and percentage, a
' type id and an origin code. Every property passes straight through to its field with no checks.
' Initialize zeroes the numbers and sets both strings to String.Empty. Nothing here computes the
' amount from the percentage or checks that the two agree.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegExp_Orden_Detalle_Descuento_Par
        Dim _Emp_Id As Integer
        Dim _Suc_Id As Integer
        Dim _Orden_Id As Integer
        Dim _CC_Id As Integer
        Dim _Detalle_Id As Integer

        ''' <summary>
        ''' Articulo_Id is text, matching the VARCHAR(20) column. A code with leading zeros keeps
        ''' them, so "00123" stays five characters instead of becoming 123.
        ''' </summary>
        Dim _Articulo_Id As String
        Dim _Descuento_Id As Integer
        Dim _Descuento_Nombre As String

        ''' <summary>
        ''' Amount and percentage use Decimal, which holds base-10 values exactly, unlike the Double
        ''' amount in TRegExp_Entrega_Repartidor. The percentage column keeps only two decimal
        ''' places, so a field value such as 12.345 carries more digits than the column stores.
        ''' </summary>
        Dim _Descuento_Monto As Decimal
        Dim _Descuento_Porcentaje As Decimal
        Dim _Tipo_Id As Integer
        Dim _Descuento_Origen As Integer

        Public Property Emp_Id As Integer
            Get
                Return Me._Emp_Id
            End Get
            Set(value As Integer)
                Me._Emp_Id = value
            End Set
        End Property

        Public Property Suc_Id As Integer
            Get
                Return Me._Suc_Id
            End Get
            Set(value As Integer)
                Me._Suc_Id = value
            End Set
        End Property

        Public Property Orden_Id As Integer
            Get
                Return Me._Orden_Id
            End Get
            Set(value As Integer)
                Me._Orden_Id = value
            End Set
        End Property

        Public Property CC_Id As Integer
            Get
                Return Me._CC_Id
            End Get
            Set(value As Integer)
                Me._CC_Id = value
            End Set
        End Property

        Public Property Detalle_Id As Integer
            Get
                Return Me._Detalle_Id
            End Get
            Set(value As Integer)
                Me._Detalle_Id = value
            End Set
        End Property

        Public Property Articulo_Id As String
            Get
                Return Me._Articulo_Id
            End Get
            Set(value As String)
                Me._Articulo_Id = value
            End Set
        End Property

        Public Property Descuento_Id As Integer
            Get
                Return Me._Descuento_Id
            End Get
            Set(value As Integer)
                Me._Descuento_Id = value
            End Set
        End Property

        Public Property Descuento_Nombre As String
            Get
                Return Me._Descuento_Nombre
            End Get
            Set(value As String)
                Me._Descuento_Nombre = value
            End Set
        End Property

        Public Property Descuento_Monto As Decimal
            Get
                Return Me._Descuento_Monto
            End Get
            Set(value As Decimal)
                Me._Descuento_Monto = value
            End Set
        End Property

        Public Property Descuento_Porcentaje As Decimal
            Get
                Return Me._Descuento_Porcentaje
            End Get
            Set(value As Decimal)
                Me._Descuento_Porcentaje = value
            End Set
        End Property

        Public Property Tipo_Id As Integer
            Get
                Return Me._Tipo_Id
            End Get
            Set(value As Integer)
                Me._Tipo_Id = value
            End Set
        End Property

        Public Property Descuento_Origen As Integer
            Get
                Return Me._Descuento_Origen
            End Get
            Set(value As Integer)
                Me._Descuento_Origen = value
            End Set
        End Property

        '-------------------------INICIO TABLA-------------------------
        '[Emp_Id] INT NOT NULL,
        '[Suc_Id] INT NOT NULL,
        '[Orden_Id] INT NOT NULL,
        '[CC_Id] INT NOT NULL,
        '[Detalle_Id] INT NOT NULL,
        '[Articulo_id] VARCHAR(20) NOT NULL DEFAULT '',
        '[Descuento_Id] INT NOT NULL,
        '[Descuento_Nombre] VARCHAR(20) NOT NULL DEFAULT '',
        '[Descuento_Monto] Money NOT NULL DEFAULT 0,
        '[Descuento_Porcentaje] DECIMAL (18, 2) NOT NULL DEFAULT 0,
        '[Tipo_Id] INT NOT NULL,
        '[Descuento_Origen] INT NOT NULL,
        '-------------------------FIN TABLA-------------------------            
        Public Sub Initialize()
            ' Initialize writes every field directly. Without it, a new instance leaves
            ' Articulo_Id and Descuento_Nombre as Nothing rather than String.Empty.
            Me._Emp_Id = 0
            Me._Suc_Id = 0
            Me._Orden_Id = 0
            Me._CC_Id = 0
            Me._Detalle_Id = 0
            Me._Articulo_Id = String.Empty
            Me._Descuento_Id = 0
            Me._Descuento_Nombre = String.Empty
            Me._Descuento_Monto = 0
            Me._Descuento_Porcentaje = 0
            Me._Tipo_Id = 0
            Me._Descuento_Origen = 0
        End Sub

    End Class
End Namespace
