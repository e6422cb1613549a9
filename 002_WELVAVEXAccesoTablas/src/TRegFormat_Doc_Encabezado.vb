' Carries one document-format header: a Documento name, Width, Height, Incremento, and a DataSet
' of detail rows. The properties only store values, and Initialize clears them.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegFormat_Doc_Encabezado


    Private _Documento As String     ''varchar(60) Not NULL,
    Private _Width As Integer     ''int Not NULL,
    Private _Height As Integer     ''int Not NULL,
    ''' <summary>
    ''' Width, Height and Incremento accept any Integer, including zero and negative values.
    ''' </summary>
    Private _Incremento As Integer     ''int Not NULL,
    Private _Detalle As DataSet          '' llena con dataset


    Public Property Documento() As String    'varchar(60)
        Get
            Documento = _Documento
        End Get
        Set(ByVal value As String)
            _Documento = value
        End Set
    End Property

    Public Property Width() As Integer     'int
        Get
            Width = _Width
        End Get
        Set(ByVal value As Integer)
            _Width = value
        End Set
    End Property
    Public Property Height() As Integer     'int
        Get
            Height = _Height
        End Get
        Set(ByVal value As Integer)
            _Height = value
        End Set
    End Property
    Public Property Incremento() As Integer     'int
        Get
            Incremento = _Incremento
        End Get
        Set(ByVal value As Integer)
            _Incremento = value
        End Set
    End Property

    Public Property Detalle() As DataSet ' llena con dataset
        Get
            Detalle = _Detalle
        End Get
        Set(ByVal value As DataSet) ' llena con dataset
            _Detalle = value
        End Set
    End Property


    ''' <summary>
    ''' Has no date fields to reset. Detalle starts as Nothing, so a DataSet must be assigned before
    ''' its tables are read.
    ''' </summary>
    Public Sub Initialize()
        _Documento = ""
        _Width = 0
        _Height = 0
        _Incremento = 0
        _Detalle = Nothing
    End Sub
End Class
End Namespace
