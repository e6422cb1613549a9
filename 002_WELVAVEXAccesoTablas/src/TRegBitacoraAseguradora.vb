' Holds one Bitacora record for an insurer request. The record is keyed by Emp_id, Suc_Id and
' Caja_id plus a 64-bit Bitacora_Id. It carries the ids of the insurer, the request, the
' affiliate, the relative and the policy, plus a status string and three timestamps (entry, send,
' response). It also holds the origin module, display names, and a DataSet of detail rows kept by
' reference. Initialize resets every scalar field and drops the DataSet reference. Because
' construction does not call it, the strings stay Nothing and the dates stay DateTime.MinValue
' until it runs.
Imports System.Data
Imports WELVAVEX.AccesoTablas
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraAseguradora
    Private _Emp_id As Int32
    Private _Suc_Id As Int32
    Private _Caja_id As Int32
    Private _Bitacora_Id As Int64
    ''' <summary>
    ''' Declared as Int64, although TRegAseguradora.Id is Int32. Assigning from that Int32 widens
    ''' without loss. Copying this value back into an Int32 is a narrowing conversion, which
    ''' overflows above 2,147,483,647.
    ''' </summary>
    Private _Aseguradora_Id As Int64
    Private _Aseguradora_Bitacora_Solicitud_id As Int64
    Private _Bitacora_Fecha As DateTime
    Private _Bitacora_Afiliado As Int64
    Private _Bitacora_Pariente As Int64
    Private _Bitacora_Poliza As Int64
    ''' <summary>
    ''' Status is kept as free text. The class checks no allowed values, and Initialize sets it to
    ''' an empty string.
    ''' </summary>
    Private _Bitacora_Estado As String
    Private _Usuario_Id As Int32
    Private _Bitacora_Fecha_Envio As DateTime
    Private _Bitacora_Fecha_Respuesta As DateTime
    Private _Modulo_Origen As String
    Private _Aseguradora_Bitacora_Aseguradora_Nombre As String
    Private _Aseguradora_Bitacora_Afiliado_Nombre As String
    Private _Aseguradora_Bitacora_Parentezco_Nombre As String
    ''' <summary>
    ''' Holds a reference to a DataSet. The getter hands out the same object the setter received, so
    ''' changes made through either reference are visible through the other.
    ''' </summary>
    Private _Detalle As DataSet

    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Int32)
            _Emp_id = Value
        End Set
    End Property

    Public Property Suc_Id() As Int32
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Int32)
            _Suc_Id = Value
        End Set
    End Property

    Public Property Caja_id() As Int32
        Get
            Return _Caja_id
        End Get
        Set(ByVal Value As Int32)
            _Caja_id = Value
        End Set
    End Property

    Public Property Bitacora_Id() As Int64
        Get
            Return _Bitacora_Id
        End Get
        Set(ByVal Value As Int64)
            _Bitacora_Id = Value
        End Set
    End Property
    Public Property Aseguradora_Id() As Int64
        Get
            Return _Aseguradora_Id
        End Get
        Set(ByVal Value As Int64)
            _Aseguradora_Id = Value
        End Set
    End Property

    Public Property Aseguradora_Bitacora_Solicitud_id() As Int64
        Get
            Return _Aseguradora_Bitacora_Solicitud_id
        End Get
        Set(ByVal Value As Int64)
            _Aseguradora_Bitacora_Solicitud_id = Value
        End Set
    End Property

    Public Property Bitacora_Fecha() As DateTime
        Get
            Return _Bitacora_Fecha
        End Get
        Set(ByVal Value As DateTime)
            _Bitacora_Fecha = Value
        End Set
    End Property
    Public Property Bitacora_Afiliado() As Int64
        Get
            Return _Bitacora_Afiliado
        End Get
        Set(ByVal Value As Int64)
            _Bitacora_Afiliado = Value
        End Set
    End Property
    Public Property Bitacora_Pariente() As Int64
        Get
            Return _Bitacora_Pariente
        End Get
        Set(ByVal Value As Int64)
            _Bitacora_Pariente = Value
        End Set
    End Property
    Public Property Bitacora_Poliza() As Int64
        Get
            Return _Bitacora_Poliza
        End Get
        Set(ByVal Value As Int64)
            _Bitacora_Poliza = Value
        End Set
    End Property
    Public Property Bitacora_Estado() As String
        Get
            Return _Bitacora_Estado
        End Get
        Set(ByVal Value As String)
            _Bitacora_Estado = Value
        End Set
    End Property
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Int32)
            _Usuario_Id = Value
        End Set
    End Property
    Public Property Bitacora_Fecha_Envio() As DateTime
        Get
            Return _Bitacora_Fecha_Envio
        End Get
        Set(ByVal Value As DateTime)
            _Bitacora_Fecha_Envio = Value
        End Set
    End Property
    Public Property Bitacora_Fecha_Respuesta() As DateTime
        Get
            Return _Bitacora_Fecha_Respuesta
        End Get
        Set(ByVal Value As DateTime)
            _Bitacora_Fecha_Respuesta = Value
        End Set
    End Property
    Public Property Modulo_Origen() As String
        Get
            Return _Modulo_Origen
        End Get
        Set(ByVal value As String)
            _Modulo_Origen = value
        End Set
    End Property

    Public Property Aseguradora_Bitacora_Aseguradora_Nombre() As String
        Get
            Return _Aseguradora_Bitacora_Aseguradora_Nombre
        End Get
        Set(ByVal value As String)
            _Aseguradora_Bitacora_Aseguradora_Nombre = value
        End Set
    End Property

    Public Property Aseguradora_Bitacora_Afiliado_Nombre() As String
        Get
            Return _Aseguradora_Bitacora_Afiliado_Nombre
        End Get
        Set(ByVal value As String)
            _Aseguradora_Bitacora_Afiliado_Nombre = value
        End Set
    End Property

    Public Property Aseguradora_Bitacora_Parentezco_Nombre() As String
        Get
            Return _Aseguradora_Bitacora_Parentezco_Nombre
        End Get
        Set(ByVal value As String)
            _Aseguradora_Bitacora_Parentezco_Nombre = value
        End Set
    End Property

   
    ''' <summary>
    ''' Returns and stores the reference itself; no copy of the DataSet is made.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the record in place. Every id and counter becomes 0, every string becomes empty, and
    ''' the three DateTime fields get 1900-01-01 through implicit conversion from text.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Suc_Id = 0
        Me._Caja_id = 0
        Me._Bitacora_Id = 0
        Me._Aseguradora_Id = 0
        Me._Aseguradora_Bitacora_Solicitud_id = 0
        Me._Bitacora_Fecha = "1900/01/01"
        Me._Bitacora_Afiliado = 0
        Me._Bitacora_Pariente = 0
        Me._Bitacora_Poliza = 0
        Me._Bitacora_Estado = ""
        Me._Usuario_Id = 0
        ' Send and response times reset to the same 1900-01-01 value as Bitacora_Fecha, so a reset
        ' record shows that date in all three fields.
        Me._Bitacora_Fecha_Envio = "1900/01/01" 
        Me._Bitacora_Fecha_Respuesta = "1900/01/01"
        Me._Modulo_Origen = ""
        Me._Aseguradora_Bitacora_Aseguradora_Nombre = ""
        Me._Aseguradora_Bitacora_Afiliado_Nombre = ""
        Me._Aseguradora_Bitacora_Parentezco_Nombre = ""

        ' Drops only this record's reference. The DataSet itself is neither cleared nor disposed
        ' here, so any other code that holds it still sees its rows.
        Me._Detalle = Nothing 
    End Sub

End Class
End Namespace
