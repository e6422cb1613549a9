' Holds one TRegProveedor_Formato_Archivo_Encabezado record: an Emp_Id and Formato_Archivo_Id, a
' name, a Formato text, a Boolean Tiene_Encabezado and a DataSet in Detalle. The properties pass
' straight through to their fields, and Initialize clears the plain fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedor_Formato_Archivo_Encabezado

    Private _Emp_Id As Integer
    Private _Formato_Archivo_Id As Integer
    Private _Formato_Archivo_Nombre As String
    Private _Formato_Archivo_Formato As String
    Private _Formato_Archivo_Tiene_Encabezado As Boolean
    ''' <summary>
    ''' Only a reference to the assigned DataSet is kept. Changes made to it elsewhere are visible
    ''' through Detalle.
    ''' </summary>
    Private _Detalle As DataSet

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Formato_Archivo_Id() As Integer
        Get
            Return Me._Formato_Archivo_Id
        End Get

        Set(value As Integer)
            Me._Formato_Archivo_Id = value
        End Set
    End Property

    Public Property Formato_Archivo_Nombre() As String
        Get
            Return Me._Formato_Archivo_Nombre
        End Get

        Set(value As String)
            Me._Formato_Archivo_Nombre = value
        End Set
    End Property

    Public Property Formato_Archivo_Formato() As String
        Get
            Return Me._Formato_Archivo_Formato
        End Get

        Set(value As String)
            Me._Formato_Archivo_Formato = value
        End Set
    End Property


    Public Property Formato_Archivo_Tiene_Encabezado() As Boolean
        Get
            Return Me._Formato_Archivo_Tiene_Encabezado
        End Get

        Set(value As Boolean)
            Me._Formato_Archivo_Tiene_Encabezado = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any DataSet reference, including Nothing.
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
    ''' Resets the five plain fields but leaves Detalle as it was. An object reused for another
    ''' record keeps the previous DataSet until a new one is assigned.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Formato_Archivo_Id = 0
        Me._Formato_Archivo_Nombre = ""
        Me._Formato_Archivo_Formato = ""
        ' The 0 converts implicitly to False.
        Me._Formato_Archivo_Tiene_Encabezado = 0

    End Sub
End Class
End Namespace
