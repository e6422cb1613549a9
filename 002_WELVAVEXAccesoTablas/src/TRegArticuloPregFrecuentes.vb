' Holds one TRegArticuloPregFrecuentes record in memory as plain properties, each one passing
' straight through to its private field. Initialize gives every field a fixed starting value so
' the same object can be filled again.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloPregFrecuentes
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _PregFrec_Id As Integer
    Private _Descripcion As String
    Private _Orden As Integer
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get

        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property
    Public Property PregFrec_Id() As Integer
        Get
            Return Me._PregFrec_Id
        End Get

        Set(ByVal value As Integer)
            Me._PregFrec_Id = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get

        Set(ByVal value As String)
            Me._Descripcion = value
        End Set
    End Property
    Public Property Orden() As Integer
        Get
            Return Me._Orden
        End Get

        Set(ByVal value As Integer)
            Me._Orden = value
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
    ''' Resets all six fields. Strings become empty text instead of Nothing, and the integers become
    ''' zero.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Articulo_Id = ""
        Me._PregFrec_Id = 0
        Me._Descripcion = ""
        Me._Orden = 0
        ' The text becomes a Date through implicit conversion, which needs Option Strict off. This
        ' gives 1 January 1900, not the Date default of 1/1/0001, so a fresh but uninitialized
        ' record and a reset one hold different dates.
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub
End Class
End Namespace
