' Holds the header of a client guide, with client data, a text status, charged and uncharged
' totals for amount, weight and volume, and a date and user for each of five lifecycle steps:
' create, modify, apply, print and settle. Detail lines travel in a DataTable. Every member is a
' plain stored value, so totals are not derived from the detail rows and the status does not move
' by itself. Initialize is never called automatically. Calling it gives 1900 dates, zero totals
' and an empty DataTable.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegGuiaClienteEncabezado
#Region "Variables"
        Private _Emp_Id As Integer
        Private _Suc_Id As Integer
        Private _Guia_Id As Long
        ''' <summary>
        ''' Long here, while the route and user keys are Integer, so a client key beyond the Integer
        ''' range is accepted.
        ''' </summary>
        Private _Cliente_Id As Long
        Private _Cliente_Nombre As String
        Private _Cliente_Direccion As String
        Private _Cliente_Telefono As String
        Private _Cliente_Ruta As Integer
        ''' <summary>
        ''' Free text with no fixed set of values in this class. Initialize sets it to an empty
        ''' string.
        ''' </summary>
        Private _Estado As String
        ''' <summary>
        ''' Totals come in charged/uncharged pairs for amount, weight and volume. Each of the six is
        ''' set independently, and none is summed from Detalle. Adding a row to Detalle leaves
        ''' Total_Cobro unchanged until a caller updates it.
        ''' </summary>
        Private _Total_Cobro As Double
        Private _Total_NoCobro As Double
        ''' <summary>
        ''' Each stage of the guide has a matching date and user pair. After Initialize, a stage
        ''' that has not happened shows date 1900-01-01 and user 0.
        ''' </summary>
        Private _Fecha_Crea As Date
        Private _Usuario_Crea As Integer
        Private _Fecha_Modifica As Date
        Private _Usuario_Modifica As Integer
        Private _Fecha_Aplica As Date
        Private _Usuario_Aplica As Integer
        Private _Fecha_Imprime As Date
        Private _Usuario_Imprime As Integer
        Private _Fecha_Liquida As Date
        Private _Usuario_Liquida As Integer
        Private _Total_Peso_Cobro As Double
        Private _Total_Peso_NoCobro As Double
        Private _Total_Volumen_Cobro As Double
        Private _Total_Volumen_NoCobro As Double
        ''' <summary>
        ''' Unlike the Detalle of the invoice and deposit records, this one is a DataTable, and
        ''' Initialize sets it to a new, non-null table.
        ''' </summary>
        Private _Detalle As Data.DataTable
#End Region

#Region "Propiedades"
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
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
        Public Property Guia_Id() As Long
            Get
                Return _Guia_Id
            End Get
            Set(ByVal value As Long)
                _Guia_Id = value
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
        Public Property Cliente_Nombre() As String
            Get
                Return _Cliente_Nombre
            End Get
            Set(ByVal value As String)
                _Cliente_Nombre = value
            End Set
        End Property
        Public Property Cliente_Direccion() As String
            Get
                Return _Cliente_Direccion
            End Get
            Set(ByVal value As String)
                _Cliente_Direccion = value
            End Set
        End Property
        Public Property Cliente_Telefono() As String
            Get
                Return _Cliente_Telefono
            End Get
            Set(ByVal value As String)
                _Cliente_Telefono = value
            End Set
        End Property
        Public Property Cliente_Ruta() As Integer
            Get
                Return _Cliente_Ruta
            End Get
            Set(ByVal value As Integer)
                _Cliente_Ruta = value
            End Set
        End Property
        Public Property Estado() As String
            Get
                Return _Estado
            End Get
            Set(ByVal value As String)
                _Estado = value
            End Set
        End Property
        Public Property Total_Cobro() As Double
            Get
                Return _Total_Cobro
            End Get
            Set(ByVal value As Double)
                _Total_Cobro = value
            End Set
        End Property
        Public Property Total_NoCobro() As Double
            Get
                Return _Total_NoCobro
            End Get
            Set(ByVal value As Double)
                _Total_NoCobro = value
            End Set
        End Property
        Public Property Fecha_Crea() As Date
            Get
                Return _Fecha_Crea
            End Get
            Set(ByVal value As Date)
                _Fecha_Crea = value
            End Set
        End Property
        Public Property Usuario_Crea() As Integer
            Get
                Return _Usuario_Crea
            End Get
            Set(ByVal value As Integer)
                _Usuario_Crea = value
            End Set
        End Property
        Public Property Fecha_Modifica() As Date
            Get
                Return _Fecha_Modifica
            End Get
            Set(ByVal value As Date)
                _Fecha_Modifica = value
            End Set
        End Property
        Public Property Usuario_Modifica() As Integer
            Get
                Return _Usuario_Modifica
            End Get
            Set(ByVal value As Integer)
                _Usuario_Modifica = value
            End Set
        End Property
        Public Property Fecha_Aplica() As Date
            Get
                Return _Fecha_Aplica
            End Get
            Set(ByVal value As Date)
                _Fecha_Aplica = value
            End Set
        End Property
        Public Property Usuario_Aplica() As Integer
            Get
                Return _Usuario_Aplica
            End Get
            Set(ByVal value As Integer)
                _Usuario_Aplica = value
            End Set
        End Property
        Public Property Fecha_Imprime() As Date
            Get
                Return _Fecha_Imprime
            End Get
            Set(ByVal value As Date)
                _Fecha_Imprime = value
            End Set
        End Property
        Public Property Usuario_Imprime() As Integer
            Get
                Return _Usuario_Imprime
            End Get
            Set(ByVal value As Integer)
                _Usuario_Imprime = value
            End Set
        End Property
        Public Property Fecha_Liquida() As Date
            Get
                Return _Fecha_Liquida
            End Get
            Set(ByVal value As Date)
                _Fecha_Liquida = value
            End Set
        End Property
        Public Property Usuario_Liquida() As Integer
            Get
                Return _Usuario_Liquida
            End Get
            Set(ByVal value As Integer)
                _Usuario_Liquida = value
            End Set
        End Property
        Public Property Total_Peso_Cobro() As Double
            Get
                Return _Total_Peso_Cobro
            End Get
            Set(ByVal value As Double)
                _Total_Peso_Cobro = value
            End Set
        End Property
        Public Property Total_Peso_NoCobro() As Double
            Get
                Return _Total_Peso_NoCobro
            End Get
            Set(ByVal value As Double)
                _Total_Peso_NoCobro = value
            End Set
        End Property
        Public Property Total_Volumen_Cobro() As Double
            Get
                Return _Total_Volumen_Cobro
            End Get
            Set(ByVal value As Double)
                _Total_Volumen_Cobro = value
            End Set
        End Property
        Public Property Total_Volumen_NoCobro() As Double
            Get
                Return _Total_Volumen_NoCobro
            End Get
            Set(ByVal value As Double)
                _Total_Volumen_NoCobro = value
            End Set
        End Property
        ''' <summary>
        ''' The setter replaces the table reference. The table built by Initialize is then dropped,
        ''' and the caller's table is shared rather than copied.
        ''' </summary>
        Public Property Detalle() As Data.DataTable
            Get
                Return _Detalle
            End Get
            Set(ByVal value As Data.DataTable)
                _Detalle = value
            End Set
        End Property
#End Region

#Region "Procedimientos"
        ''' <summary>
        ''' Resets all twenty-six fields. Callers can reuse an instance across guides by calling
        ''' this between uses.
        ''' </summary>
        Public Sub Initialize()
            Me._Emp_Id = 0
            Me._Suc_Id = 0
            Me._Guia_Id = 0
            Me._Cliente_Id = 0
            Me._Cliente_Nombre = ""
            Me._Cliente_Direccion = ""
            Me._Cliente_Telefono = ""
            Me._Cliente_Ruta = 0
            Me._Estado = ""
            Me._Total_Cobro = 0
            Me._Total_NoCobro = 0
            ' CDate gives 1 January 1900 for every audit date, and that value means the stage has
            ' not been recorded.
            Me._Fecha_Crea = CDate("1900/01/01")
            Me._Usuario_Crea = 0
            Me._Fecha_Modifica = CDate("1900/01/01")
            Me._Usuario_Modifica = 0
            Me._Fecha_Aplica = CDate("1900/01/01")
            Me._Usuario_Aplica = 0
            Me._Fecha_Imprime = CDate("1900/01/01")
            Me._Usuario_Imprime = 0
            Me._Fecha_Liquida = CDate("1900/01/01")
            Me._Usuario_Liquida = 0
            Me._Total_Peso_Cobro = 0
            Me._Total_Peso_NoCobro = 0
            Me._Total_Volumen_Cobro = 0
            Me._Total_Volumen_NoCobro = 0
            ' A new DataTable with no columns and no rows. Callers must add a schema before
            ' inserting rows, or assign a prepared table through Detalle.
            Me._Detalle = New Data.DataTable
        End Sub

#End Region

    End Class
End Namespace
