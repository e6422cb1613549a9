' Holds one TRegArticuloCaracteristicas record in memory. Each property reads and writes its own
' private field directly, with no checks or conversion. Initialize puts every field back to a
' fixed default so one instance can be reused for the next record.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloCaracteristicas
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Caract_Id As Integer
    Private _Nombre As String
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
    Public Property Caract_Id() As Integer
        Get
            Return Me._Caract_Id
        End Get

        Set(ByVal value As Integer)
            Me._Caract_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get

        Set(ByVal value As String)
            Me._Nombre = value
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
    ''' Strings are set to empty text rather than Nothing and numbers to zero, so code that reads
    ''' the record right after Initialize never gets a null string. A new instance that has not been
    ''' through Initialize still holds Nothing in Articulo_Id, Nombre and Descripcion, and 1/1/0001
    ''' in the date.
    ''' </summary>
    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Articulo_Id = ""
        Me._Caract_Id = 0
        Me._Nombre = ""
        Me._Descripcion = ""
        Me._Orden = 0
        ' The text is turned into a Date by Visual Basic's implicit run-time conversion, which
        ' needs Option Strict off. The result, 1 January 1900, is not the Date type's own default
        ' of 1/1/0001.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
