' A plain data record for a table-deletion entry. Each of the four properties reads and writes its
' private field directly, with no checks, and Initialize clears part of that state so an instance
' can be reused.
Imports System
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas

''' <summary>
''' Holds a table name and a Long consecutive number. Initialize sets them to "" and 0.
''' </summary>
Public Class TRegBitTablaBorrar

#Region " Atributos "

    ''' <summary>
    ''' This stays Nothing on a new instance until Initialize or the setter assigns it.
    ''' </summary>
    Private _Tabla_Nombre As String
    Private _Consecutivo As Long
    Private _Bit_Id As Long
    Private _Tabla_Fec_Borra As Date


#End Region

#Region " Propiedades "

    Public Property Tabla_Nombre() As String
        Get
            Return _Tabla_Nombre
        End Get
        Set(ByVal valor As String)
            _Tabla_Nombre = valor
        End Set
    End Property

    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal valor As Long)
            _Consecutivo = valor
        End Set
    End Property

    Public Property Bit_Id() As Long
        Get
            Return _Bit_Id
        End Get
        Set(ByVal valor As Long)
            _Bit_Id = valor
        End Set
    End Property

    Public Property Tabla_Fec_Borra() As Date
        Get
            Return _Tabla_Fec_Borra
        End Get
        Set(ByVal valor As Date)
            _Tabla_Fec_Borra = valor
        End Set
    End Property


#End Region

#Region " Funciones Publicas "

    ''' <summary>
    ''' Only the name and consecutive number are cleared. Bit_Id and Tabla_Fec_Borra keep whatever
    ''' values they held, so callers reusing an instance must set those two themselves.
    ''' </summary>
    Public Sub Initialize()

        _Tabla_Nombre = ""
        _Consecutivo = 0

    End Sub

#End Region

End Class

End Namespace
