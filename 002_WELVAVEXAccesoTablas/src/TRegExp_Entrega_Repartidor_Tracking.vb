' Holds one tracking point of a delivery: a Long tracking id, company, branch, order, sale and
' delivery-person identifiers, a status, a longitude and latitude pair, and the update time. The
' properties pass values straight to private fields with no checks. It has the same shape as
' TRegExp_Entrega_Repartidor, but with order and sale identifiers and coordinates in place of cost
' center and amount. Initialize zeroes the identifiers and coordinates, clears the status and sets
' the date to 1900/01/01.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegExp_Entrega_Repartidor_Tracking
        Dim _Tracking_Id As Long
        Dim _Emp_Id As Integer
        Dim _Suc_Id As Integer
        Dim _Orden_Id As Integer
        Dim _Eco_Venta_Id As Integer
        Dim _Repartidor_Id As Integer
        Dim _Entrega_Estado As String
        ''' <summary>
        ''' The coordinates are Doubles while their columns are DECIMAL(10,6), which gives four
        ''' digits before the point and six after. The column therefore holds values up to
        ''' 9999.999999, enough for longitudes within ±180 and latitudes within ±90. Any digits a
        ''' Double carries beyond the sixth decimal place go past what the column keeps.
        ''' </summary>
        Dim _Entrega_Longitud As Double
        Dim _Entrega_Latitud As Double
        Dim _Entrega_Fec_Actualizacion As Date

        Public Property Tracking_Id As Long
            Get
                Return Me._Tracking_Id
            End Get
            Set(ByVal value As Long)
                Me._Tracking_Id = value
            End Set
        End Property

        Public Property Emp_id As Integer
            Get
                Return Me._Emp_Id
            End Get
            Set(ByVal value As Integer)
                Me._Emp_Id = value
            End Set
        End Property

        Public Property Suc_Id As Integer
            Get
                Return Me._Suc_Id
            End Get
            Set(ByVal value As Integer)
                Me._Suc_Id = value
            End Set
        End Property

        Public Property Orden_Id As Integer
            Get
                Return Me._Orden_Id
            End Get
            Set(ByVal value As Integer)
                Me._Orden_Id = value
            End Set
        End Property

        Public Property Eco_Venta_Id As Integer
            Get
                Return Me._Eco_Venta_Id
            End Get
            Set(ByVal value As Integer)
                Me._Eco_Venta_Id = value
            End Set
        End Property


        Public Property Repartidor_Id As Integer
            Get
                Return Me._Repartidor_Id
            End Get
            Set(ByVal value As Integer)
                Me._Repartidor_Id = value
            End Set
        End Property

        Public Property Entrega_Estado As String
            Get
                Return Me._Entrega_Estado
            End Get
            Set(ByVal value As String)
                Me._Entrega_Estado = value
            End Set
        End Property

        Public Property Entrega_Longitud As Double
            Get
                Return Me._Entrega_Longitud
            End Get
            Set(ByVal value As Double)
                Me._Entrega_Longitud = value
            End Set
        End Property

        Public Property Entrega_Latitud As Double
            Get
                Return Me._Entrega_Latitud
            End Get
            Set(ByVal value As Double)
                Me._Entrega_Latitud = value
            End Set
        End Property


        Public Property Entrega_Fec_Actualizacion As Date
            Get
                Return Me._Entrega_Fec_Actualizacion
            End Get
            Set(ByVal value As Date)
                Me._Entrega_Fec_Actualizacion = value
            End Set
        End Property


        '-------------------------INICIO TABLA-------------------------
        '[Tracking_Id] BIGINT NOT NULL,
        '[Emp_Id] INT NOT NULL,
        '[Suc_Id] INT NOT NULL,
        '[Orden_Id] INT NOT NULL,
        '[Eco_Venta_Id] INT NOT NULL,
        '[Repartidor_Id] INT NOT NULL,
        '[Entrega_Estado] VARCHAR (20) NOT NULL DEFAULT '',
        '[Entrega_Longitud] DECIMAL (10, 6) NOT NULL DEFAULT 0,
        '[Entrega_Latitud] DECIMAL (10, 6) NOT NULL DEFAULT 0,
        '[Entrega_Fec_Actualizacion] DATETIME NOT NULL,
        '-------------------------FIN TABLA-------------------------   
        Public Sub Initialize()
            '-------------------------Campos Llave
            Me._Tracking_Id = 0
            Me._Emp_Id = 0
            Me._Suc_Id = 0
            ' The reset order differs from the declaration order, but each assignment is
            ' independent, so the order has no effect.
            Me._Repartidor_Id = 0
            Me._Orden_Id = 0
            Me._Eco_Venta_Id = 0
            '-------------------------Campos Normales
            Me._Entrega_Estado = ""
            ' Both coordinates start at 0. That is also a valid point, so a zero pair alone cannot
            ' tell an unset position from a real one.
            Me._Entrega_Latitud = 0
            Me._Entrega_Longitud = 0
            Me._Entrega_Fec_Actualizacion = CDate("1900/01/01")
        End Sub
    End Class
End Namespace
