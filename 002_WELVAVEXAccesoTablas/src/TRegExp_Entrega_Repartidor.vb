' Holds one delivery record: a Long sequence number, company, cost-center, branch and
' delivery-person identifiers, a status text, an amount and a last-update date. Each property
' passes values straight to its private field with no comparison or validation. Initialize sets
' the key fields to 0, the status to "", the amount to 0 and the date to 1900/01/01, matching the
' NOT NULL defaults in the table comment.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegExp_Entrega_Repartidor
        Dim _Entrega_Consecutivo As Long
        Dim _Emp_Id As Integer
        Dim _CC_Id As Integer
        Dim _Suc_Id As Integer
        Dim _Repartidor_Id As Integer
        Dim _Entrega_Estado As String
        ''' <summary>
        ''' The amount is a Double although its column is MONEY. A decimal value such as 0.1 is
        ''' therefore kept as the nearest binary fraction rather than exactly.
        ''' </summary>
        Dim _Entrega_Monto As Double
        Dim _Entrega_Fec_Actualizacion As Date

        Public Property Entrega_Consecutivo As Long
            Get
                Return Me._Entrega_Consecutivo
            End Get
            Set(ByVal value As Long)
                Me._Entrega_Consecutivo = value
            End Set
        End Property

        ''' <summary>
        ''' The property is spelled Emp_id while its field and column use Emp_Id. Visual Basic
        ''' resolves names without regard to case, so callers can write either spelling.
        ''' </summary>
        Public Property Emp_id As Integer
            Get
                Return Me._Emp_Id
            End Get
            Set(ByVal value As Integer)
                Me._Emp_Id = value
            End Set
        End Property

        Public Property CC_Id As Integer
            Get
                Return Me._CC_Id
            End Get
            Set(ByVal value As Integer)
                Me._CC_Id = value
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

        Public Property Entrega_Monto As Double
            Get
                Return Me._Entrega_Monto
            End Get
            Set(ByVal value As Double)
                Me._Entrega_Monto = value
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
        '[Entrega_Consecutivo] BIGINT NOT NULL,
        '[Emp_Id] INT NOT NULL,
        '[CC_Id] INT NOT NULL,
        '[Suc_Id] INT NOT NULL,
        '[Repartidor_Id] INT NOT NULL,
        '[Entrega_Estado] VARCHAR (20) NOT NULL DEFAULT '',
        '[Entrega_Monto] MONEY NOT NULL DEFAULT 0,
        '[Entrega_Fec_Actualizacion] DATETIME NOT NULL,
        '-------------------------FIN TABLA-------------------------   
        Public Sub Initialize()
            '-------------------------Campos Llave
            Me._Entrega_Consecutivo = 0
            Me._Emp_Id = 0
            Me._CC_Id = 0
            Me._Suc_Id = 0
            Me._Repartidor_Id = 0
            '-------------------------Campos Normales
            Me._Entrega_Estado = ""
            ' The non-key values get the same defaults the table comment gives: the amount starts
            ' at 0 and the update date at the 1900/01/01 placeholder that fills its NOT NULL
            ' DATETIME column.
            Me._Entrega_Monto = 0
            Me._Entrega_Fec_Actualizacion = CDate("1900/01/01")
        End Sub
    End Class
End Namespace
