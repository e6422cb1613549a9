' Holds one row of a table with a BIGINT Id, company, cost-center, order and user identifiers, and
' an inclusion date, as listed in the table comment near the end. The properties read and write
' the private fields directly with no checks, and Initialize resets every field to 0 or the
' 1900/01/01 placeholder.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegExp_Cola_Respaldo_Orden
        ''' <summary>
        ''' Id is Long to match the BIGINT column. The other identifiers are Integer for INT
        ''' columns, unlike the Short identifiers of TRegExp_Analisis_Tiempos_Por_Orden_PAR.
        ''' </summary>
        Dim _Id As Long
        Dim _Emp_Id As Integer
        Dim _CC_Id As Integer
        Dim _Orden_Id As Integer
        Dim _Usuario_Id As Integer
        Dim _Fec_Inclusion As Date

        Public Property Id As Long
            Get
                Return Me._Id
            End Get
            Set(value As Long)
                Me._Id = value
            End Set
        End Property
        Public Property Emp_Id As Integer
            Get
                Return Me._Emp_Id
            End Get
            Set(value As Integer)
                Me._Emp_Id = value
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
        Public Property Orden_Id As Integer
            Get
                Return Me._Orden_Id
            End Get
            Set(value As Integer)
                Me._Orden_Id = value
            End Set
        End Property
        Public Property Usuario_Id As Integer
            Get
                Return Me._Usuario_Id
            End Get
            Set(value As Integer)
                Me._Usuario_Id = value
            End Set
        End Property
        Public Property Fec_Inclusion As Date
            Get
                Return Me._Fec_Inclusion
            End Get
            Set(value As Date)
                Me._Fec_Inclusion = value
            End Set
        End Property
        '-------------------------INICIO TABLA-------------------------
        '[Id] BIGINT NOT NULL,
        '[Emp_Id] INT NOT NULL,
        '[CC_Id] INT NOT NULL,
        '[Orden_Id] INT NOT NULL,
        '[Usuario_Id] INT NOT NULL,
        '[Fec_Inclusion] DATETIME NOT NULL,
        '-------------------------FIN TABLA-------------------------   
        Public Sub Initialize()
            ' Without this call Fec_Inclusion stays at Date.MinValue rather than the 1900/01/01
            ' placeholder that keeps the NOT NULL DATETIME column filled.
            Me._Id = 0
            Me._Emp_Id = 0
            Me._CC_Id = 0
            Me._Orden_Id = 0
            Me._Usuario_Id = 0
            Me._Fec_Inclusion = CDate("1900/01/01")
        End Sub
    End Class
End Namespace
