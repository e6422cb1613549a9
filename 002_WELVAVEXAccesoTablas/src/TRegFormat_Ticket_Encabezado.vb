' Holds one TRegFormat_Ticket_Encabezado record: a Formato_Id and name, nine Boolean
' Formato_Mostrar or Formato_Imprimir flags, and a DataSet in Detalle. Each property passes
' straight through to its field, and the flags do not depend on each other. Initialize sets every
' flag to False and releases the reference to the DataSet, so a reused object starts with no
' detail attached.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFormat_Ticket_Encabezado


    Private _Formato_Nombre As String
    Private _Formato_Id As Integer
    ''' <summary>
    ''' The Boolean flags are stored independently. Turning one on never changes another, and
    ''' nothing here rejects any combination.
    ''' </summary>
    Private _Formato_Mostrar_SubTotal As Boolean
    Private _Formato_Mostrar_Impuesto As Boolean
    Private _Formato_Mostrar_Descuento As Boolean
    Private _Formato_Mostrar_Gasto As Boolean
    Private _Formato_Mostrar_Redondeo As Boolean
    Private _Formato_Mostrar_Servicios As Boolean
    ''' <summary>
    ''' This flag is separate from Formato_Mostrar_Descuento and Formato_Mostrar_Impuesto. Setting
    ''' it does not change either of them.
    ''' </summary>
    Private _Formato_Mostrar_Desc_Imp_Posterior_Total As Boolean
    Private _Formato_Imprimir_Tel_Dir_Cliente As Boolean
    Private _Formato_Mostrar_Peso_Articulo As Boolean
    ''' <summary>
    ''' The record keeps a reference to the DataSet it is given. A caller that changes that DataSet
    ''' afterwards also changes what this record shows through Detalle.
    ''' </summary>
    Private _Detalle As DataSet
    Public Property Formato_Nombre() As String
        Get
            Return Me._Formato_Nombre
        End Get

        Set(value As String)
            Me._Formato_Nombre = value
        End Set
    End Property
    Public Property Formato_Id() As Integer
        Get
            Return Me._Formato_Id
        End Get

        Set(value As Integer)
            Me._Formato_Id = value
        End Set
    End Property

    Public Property Formato_Mostrar_SubTotal() As Boolean
        Get
            Return Me._Formato_Mostrar_SubTotal
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_SubTotal = value
        End Set
    End Property
    Public Property Formato_Mostrar_Impuesto() As Boolean
        Get
            Return Me._Formato_Mostrar_Impuesto
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_Impuesto = value
        End Set
    End Property
    Public Property Formato_Mostrar_Descuento() As Boolean
        Get
            Return Me._Formato_Mostrar_Descuento
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_Descuento = value
        End Set
    End Property
    Public Property Formato_Mostrar_Gasto() As Boolean
        Get
            Return Me._Formato_Mostrar_Gasto
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_Gasto = value
        End Set
    End Property

    Public Property Formato_Mostrar_Redondeo() As Boolean
        Get
            Return Me._Formato_Mostrar_Redondeo
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_Redondeo = value
        End Set
    End Property

    Public Property Formato_Mostrar_Servicios() As Boolean
        Get
            Return Me._Formato_Mostrar_Servicios
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_Servicios = value
        End Set
    End Property

    Public Property Formato_Mostrar_Desc_Imp_Posterior_Total() As Boolean
        Get
            Return Me._Formato_Mostrar_Desc_Imp_Posterior_Total
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_Desc_Imp_Posterior_Total = value
        End Set
    End Property

    Public Property Formato_Imprimir_Tel_Dir_Cliente() As Boolean
        Get
            Return Me._Formato_Imprimir_Tel_Dir_Cliente
        End Get

        Set(value As Boolean)
            Me._Formato_Imprimir_Tel_Dir_Cliente = value
        End Set
    End Property

    Public Property Formato_Mostrar_Peso_Articulo() As Boolean
        Get
            Return Me._Formato_Mostrar_Peso_Articulo
        End Get

        Set(value As Boolean)
            Me._Formato_Mostrar_Peso_Articulo = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the reference it receives. Nothing, or a DataSet with no tables, is
    ''' accepted.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get

        Set(ByVal value As DataSet)
            Me._Detalle = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field, including the DataSet reference, which is the only field set to Nothing
    ''' here.
    ''' </summary>
    Public Sub Initialize()
        Me._Formato_Nombre = ""
        Me._Formato_Id = 0
        ' Each 0 becomes False through implicit conversion, so every flag starts switched off.
        Me._Formato_Mostrar_SubTotal = 0
        Me._Formato_Mostrar_Impuesto = 0
        Me._Formato_Mostrar_Descuento = 0
        Me._Formato_Mostrar_Gasto = 0
        Me._Formato_Mostrar_Redondeo = 0
        Me._Formato_Mostrar_Servicios = 0
        Me._Formato_Mostrar_Desc_Imp_Posterior_Total = 0
        Me._Formato_Imprimir_Tel_Dir_Cliente = 0
        Me._Formato_Mostrar_Peso_Articulo = 0
        ' Only this record's reference is dropped. The DataSet itself is not disposed, so any
        ' other code still holding it can keep using it.
        Me._Detalle = Nothing
    End Sub

End Class
End Namespace
