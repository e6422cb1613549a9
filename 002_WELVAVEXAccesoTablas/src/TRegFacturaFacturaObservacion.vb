' Carries one observation value for an invoice, keyed by Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id and
' Factura_Id, plus Observ_Id, Observ_Custom_Id, a text Valor and an update date. Properties only
' store and return their fields. Initialize sets numbers to zero, strings to empty and the date to
' a fixed placeholder. It is required because the class has no constructor and otherwise strings
' start as Nothing.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient



Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaFacturaObservacion

#Region "Variables Locales para las Propiedades"
    Private _Emp_Id As Int32
    Private _TipoDoc_Id As Int32
    Private _Suc_Id As Int32
    Private _Caja_Id As Int32
    ''' <summary>
    ''' Factura_Id is text while the other key parts are Int32, so leading zeros or non-numeric
    ''' characters are preserved exactly as given.
    ''' </summary>
    Private _Factura_Id As String
    Private _Observ_Id As Int32
    Private _Observ_Custom_Id As Int32
    ''' <summary>
    ''' Valor holds the observation as a string whatever its content; callers convert it to the type
    ''' they need.
    ''' </summary>
    Private _Valor As String
    Private _Fec_Actualizacion As Date
#End Region

#Region "Propiedades"
    Property Emp_Id() As Int32
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Property TipoDoc_Id() As Int32
        Get
            TipoDoc_Id = _TipoDoc_Id
        End Get
        Set(ByVal value As Int32)
            _TipoDoc_Id = value
        End Set
    End Property
    Property Suc_Id() As Int32
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Int32)
            _Suc_Id = value
        End Set
    End Property
    Property Caja_Id() As Int32
        Get
            Caja_Id = _Caja_Id
        End Get
        Set(ByVal value As Int32)
            _Caja_Id = value
        End Set
    End Property
    Property Factura_Id() As String
        Get
            Factura_Id = _Factura_Id
        End Get
        Set(ByVal value As String)
            _Factura_Id = value
        End Set
    End Property

    Property Observ_Id() As Int32
        Get
            Observ_Id = _Observ_Id
        End Get
        Set(ByVal value As Int32)
            _Observ_Id = value
        End Set
    End Property
    Property Observ_Custom_Id() As Int32
        Get
            Observ_Custom_Id = _Observ_Custom_Id
        End Get
        Set(ByVal value As Int32)
            _Observ_Custom_Id = value
        End Set
    End Property
    Property Valor() As String
        Get
            Valor = _Valor
        End Get
        Set(ByVal value As String)
            _Valor = value
        End Set
    End Property

    Property Fec_Actualizacion() As Date
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

#End Region

#Region "Funciones Generales"
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._TipoDoc_Id = 0
        Me._Suc_Id = 0
        Me._Caja_Id = 0
        Me._Factura_Id = ""
        Me._Observ_Id = 0
        Me._Observ_Custom_Id = 0
        Me._Valor = ""
        ' The literal is turned into a Date by an implicit conversion that uses the current
        ' culture at run time.
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub

#End Region

End Class
End Namespace
