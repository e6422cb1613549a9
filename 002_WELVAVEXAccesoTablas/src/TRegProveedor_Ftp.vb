' Holds one TRegProveedor_Ftp record: Emp_Id, FTP_Id and FTP_Nombre, each read and written
' directly. Initialize resets those three fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedor_Ftp

    Private _Emp_Id As Integer
    Private _FTP_Id As Integer
    Private _FTP_Nombre As String
    Private _Detalle As DataSet

    ''' <summary>
    ''' Properties declared without an access modifier are Public in a Visual Basic class, so these
    ''' behave like the Public properties in the other records.
    ''' </summary>
    Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Property FTP_Id() As Integer
        Get
            Return Me._FTP_Id
        End Get

        Set(ByVal value As Integer)
            Me._FTP_Id = value
        End Set
    End Property

    Property FTP_Nombre() As String
        Get
            Return Me._FTP_Nombre
        End Get

        Set(ByVal value As String)
            Me._FTP_Nombre = value
        End Set
    End Property


    ''' <summary>
    ''' Zeroes both IDs and sets FTP_Nombre to empty text instead of Nothing.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._FTP_Id = 0
        Me._FTP_Nombre = ""

    End Sub
End Class
End Namespace
