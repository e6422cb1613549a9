' Holds the header of an observation group for a company, with its id, name and three flags,
' together with its detail rows as a DataTable, so a header and its lines travel as one object.
' Detalle hands out the same DataTable reference it stores, so changes made through either side
' are shared.
Namespace WELVAVEX.AccesoTablas
Public Class TRegObservacionGrupoEncabezado
    Private _Emp_Id As Integer
    Private _Id As Integer
    Private _Nombre As String
    Private _Receta As Boolean
    Private _Imprimir_Venta As Boolean
    Private _Agregar_PV As Boolean
    Private _Detalle As DataTable
    Private _Fec_Actualizacion As DateTime
 
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property 
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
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
    Public Property Receta() As Boolean
        Get
            Return _Receta
        End Get
        Set(value As Boolean)
            _Receta = value
        End Set
    End Property
    Public Property Imprimir_Venta() As Boolean
        Get
            Return _Imprimir_Venta
        End Get
        Set(ByVal value As Boolean)
            _Imprimir_Venta = value
        End Set
    End Property
    Public Property Agregar_PV() As Boolean
        Get
            Return _Agregar_PV
        End Get
        Set(ByVal value As Boolean)
            _Agregar_PV = value
        End Set
    End Property

    ''' <summary>
    ''' DataTable is a reference type. A caller that sets Detalle and later edits its own table also
    ''' changes this record's detail.
    ''' </summary>
    Public Property Detalle() As DataTable
        Get
            Return Me._Detalle
        End Get
        Set(ByVal value As DataTable)
            Me._Detalle = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Resets the scalar fields and the date. Detalle is not assigned here, so it keeps its current
    ''' table, or Nothing on a new instance.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Id = 0
        _Nombre = ""
        _Receta = False
        _Agregar_PV = False
        _Imprimir_Venta = False
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
