' Describes one receipt as a header plus two child lists. The header locates it by company,
' branch, cash register, type and chain ids, plus a string receipt id and document number. It
' names the client, currency and collector twice each, once by integer id and once by interface
' code string. DetalleDocumentos lists the documents the receipt applies to and DetalleFormaPago
' lists its payment lines. Five integer Num_Recibo fields and two deposit strings are only stored
' here, since nothing in the class sets them. There is no constructor or Initialize, so every
' member starts at its type's default.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSAPRecibo
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Caja_id As Integer
    Private _Tipo_id As Integer
    ''' <summary>
    ''' Unlike the other ids this one is a String, so comparisons are textual and "007" differs from
    ''' "7".
    ''' </summary>
    Private _Recibo_id As String
    Private _Cadena_id As Integer
    Private _Documento_Numero As String
    ''' <summary>
    ''' Client, currency and collector each appear as an integer id and an interface code string.
    ''' The class keeps no link between the two, so whoever fills one must fill the other to match.
    ''' </summary>
    Private _Cliente_id As Integer
    Private _Cliente_Codigo_Interfaz As String
    Private _Tipo As EReciboTipo
    ''' <summary>
    ''' With no Initialize, this is Date.MinValue until a caller sets it.
    ''' </summary>
    Private _Recibo_Fecha As Date
    Private _Moneda_id As Integer
    Private _Moneda_Codigo_Interfaz As String
    Private _Cobrador_Id As Integer
    Private _Cobrador_Codigo_Interfaz As String
    ''' <summary>
    ''' Neither list is created here, so both properties return Nothing until a caller assigns a
    ''' list. Calling Add on them before that raises NullReferenceException.
    ''' </summary>
    Private _DetalleDocumentos As List(Of TRegSAPReciboDetalleDocumentos)
    Private _DetalleFormaPago As List(Of TRegSAPReciboDetalleFormaPago)
    ''' <summary>
    ''' These five numbers start at zero and are only stored. A zero is therefore indistinguishable
    ''' from a number that was never set.
    ''' </summary>
    Private _Num_Recibo_SAP As Integer
    Private _Num_Recibo_Deposito_Cash_SAP As Integer
    Private _Num_Recibo_Deposito_Cheques_SAP As Integer
    Private _Num_Recibo_Deposito_Tarjetas_SAP As Integer
    Private _Num_Recibo_Asiento_SAP As Integer
    ''' <summary>
    ''' Both deposit strings start as Nothing, not empty. Calling string methods on them before they
    ''' are set raises NullReferenceException.
    ''' </summary>
    Private _CuentaBancariaDeposito As String
    Private _EncargadoDeposito As String

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Caja_id() As Integer
        Get
            Return _Caja_id
        End Get
        Set(value As Integer)
            _Caja_id = value
        End Set
    End Property

    Public Property Tipo_id() As Integer
        Get
            Return _Tipo_id
        End Get
        Set(value As Integer)
            _Tipo_id = value
        End Set
    End Property

    Public Property Recibo_id() As String
        Get
            Return _Recibo_id
        End Get
        Set(value As String)
            _Recibo_id = value
        End Set
    End Property

    Public Property Cadena_id() As Integer
        Get
            Return _Cadena_id
        End Get
        Set(value As Integer)
            _Cadena_id = value
        End Set
    End Property

    Public Property Documento_Numero() As String
        Get
            Return _Documento_Numero
        End Get
        Set(value As String)
            _Documento_Numero = value
        End Set
    End Property

    Public Property Cliente_id() As Integer
        Get
            Return _Cliente_id
        End Get
        Set(value As Integer)
            _Cliente_id = value
        End Set
    End Property

    Public Property Cliente_Codigo_Interfaz() As String
        Get
            Return _Cliente_Codigo_Interfaz
        End Get
        Set(value As String)
            _Cliente_Codigo_Interfaz = value
        End Set
    End Property

    Public Property Tipo() As EReciboTipo
        Get
            Return _Tipo
        End Get
        Set(value As EReciboTipo)
            _Tipo = value
        End Set
    End Property

    Public Property Recibo_Fecha() As Date
        Get
            Return _Recibo_Fecha
        End Get
        Set(value As Date)
            _Recibo_Fecha = value
        End Set
    End Property

    Public Property Moneda_id() As Integer
        Get
            Return _Moneda_id
        End Get
        Set(value As Integer)
            _Moneda_id = value
        End Set
    End Property

    Public Property Moneda_Codigo_Interfaz() As String
        Get
            Return _Moneda_Codigo_Interfaz
        End Get
        Set(value As String)
            _Moneda_Codigo_Interfaz = value
        End Set
    End Property

    Public Property Cobrador_Id() As Integer
        Get
            Return _Cobrador_Id
        End Get
        Set(value As Integer)
            _Cobrador_Id = value
        End Set
    End Property

    Public Property Cobrador_Codigo_Interfaz() As String
        Get
            Return _Cobrador_Codigo_Interfaz
        End Get
        Set(value As String)
            _Cobrador_Codigo_Interfaz = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the stored list itself, so items a caller adds or removes change this
    ''' receipt directly.
    ''' </summary>
    Public Property DetalleDocumentos() As List(Of TRegSAPReciboDetalleDocumentos)
        Get
            Return _DetalleDocumentos
        End Get
        Set(value As List(Of TRegSAPReciboDetalleDocumentos))
            _DetalleDocumentos = value
        End Set
    End Property

    Public Property DetalleFormaPago() As List(Of TRegSAPReciboDetalleFormaPago)
        Get
            Return _DetalleFormaPago
        End Get
        Set(value As List(Of TRegSAPReciboDetalleFormaPago))
            _DetalleFormaPago = value
        End Set
    End Property

    Public Property Num_Recibo_SAP() As Integer
        Get
            Return _Num_Recibo_SAP
        End Get
        Set(value As Integer)
            _Num_Recibo_SAP = value
        End Set
    End Property

    Public Property Num_Recibo_Deposito_Cash_SAP() As Integer
        Get
            Return _Num_Recibo_Deposito_Cash_SAP
        End Get
        Set(value As Integer)
            _Num_Recibo_Deposito_Cash_SAP = value
        End Set
    End Property

    Public Property Num_Recibo_Deposito_Cheques_SAP() As Integer
        Get
            Return _Num_Recibo_Deposito_Cheques_SAP
        End Get
        Set(value As Integer)
            _Num_Recibo_Deposito_Cheques_SAP = value
        End Set
    End Property

    Public Property Num_Recibo_Deposito_Tarjetas_SAP() As Integer
        Get
            Return _Num_Recibo_Deposito_Tarjetas_SAP
        End Get
        Set(value As Integer)
            _Num_Recibo_Deposito_Tarjetas_SAP = value
        End Set
    End Property

    Public Property Num_Recibo_Asiento_SAP() As Integer
        Get
            Return _Num_Recibo_Asiento_SAP
        End Get
        Set(value As Integer)
            _Num_Recibo_Asiento_SAP = value
        End Set
    End Property

    Public Property CuentaBancariaDeposito() As String
        Get
            Return _CuentaBancariaDeposito
        End Get
        Set(value As String)
            _CuentaBancariaDeposito = value
        End Set
    End Property

    Public Property EncargadoDeposito() As String
        Get
            Return _EncargadoDeposito
        End Get
        Set(value As String)
            _EncargadoDeposito = value
        End Set
    End Property

End Class
End Namespace
