' Holds one sub-document type under a document, keyed by Emp_Id, Doc_Id and SubDoc_Id. It carries
' a name, numbering fields, flags for voiding, identification requests and electronic invoicing,
' and a Comportamiento value from the nested tipoComportamiento enum. The fields sit behind
' pass-through properties, and three further flags are auto-properties with their own storage.
' Initialize resets the fourteen backing fields, setting Comportamiento to Ninguno, but leaves the
' auto-properties untouched.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSubDocumento
    Private _Emp_Id As Integer
    Private _Doc_Id As Integer
    Private _SubDoc_Id As Integer
    Private _Nombre As String
    Private _Comportamiento As tipoComportamiento
    Private _TipoConsecutivo As String
    Private _Control_Resolucion As Boolean
    Private _Id_Referencia As Long
    Private _EsAnulacion As Boolean
    ''' <summary>
    ''' Consecutivo is only stored on the record; nothing here increments it, so the caller must
    ''' advance the number when it is used.
    ''' </summary>
    Private _Consecutivo As Long
    Private _Solicita_Identificacion_PV As Boolean
    Private _Solicita_Identificacion_Preventa As Boolean
    ''' <summary>
    ''' SubDoc_EsFacturaElectronica and GeneraFE are separate flags with no link between their
    ''' setters, so each must be set on its own.
    ''' </summary>
    Private _SubDoc_EsFacturaElectronica As Boolean
    Private _GeneraFE As Boolean

    ''' <summary>
    ''' The four base values run from 0 to 3, and the extra names below are aliases of them. Any
    ''' stored value from 0 to 3 maps to a named member.
    ''' </summary>
    Public Enum tipoComportamiento
        Ninguno = 0
        Devolver_Bod_Origen = 1
        Devolver_Bod_Danado = 2
        Movimiento_Salida = 3
        ' Other names part 020 uses: a return or credit note brings goods back; a loan or order
        ' takes them out.
        Devolución = Devolver_Bod_Origen
        ''' <summary>
        ''' Aliases share a numeric value, so once set, Comportamiento cannot tell
        ''' Devolver_Bod_Origen from Comportamiento_NotaCredito. The two compare equal, and ToString
        ''' on value 1 may return any of the names that share it.
        ''' </summary>
        Comportamiento_NotaCredito = Devolver_Bod_Origen
        Préstamo = Movimiento_Salida
        ''' <summary>
        ''' Préstamo and Comportamiento_Pedido both equal Movimiento_Salida, which is 3.
        ''' Devolver_Bod_Danado, 2, has no alias.
        ''' </summary>
        Comportamiento_Pedido = Movimiento_Salida
    End Enum

    Public Property Emp_Id As Integer
        Set(value As Integer)
            _Emp_Id = value
        End Set
        Get
            Return _Emp_Id
        End Get
    End Property
    Public Property Doc_Id As Integer
        Set(value As Integer)
            _Doc_Id = value
        End Set
        Get
            Return _Doc_Id
        End Get
    End Property
    Public Property SubDoc_Id As Integer
        Set(value As Integer)
            _SubDoc_Id = value
        End Set
        Get
            Return _SubDoc_Id
        End Get
    End Property
    Public Property Nombre As String
        Set(value As String)
            _Nombre = value
        End Set
        Get
            Return _Nombre
        End Get
    End Property
    Public Property Comportamiento As tipoComportamiento
        Set(value As tipoComportamiento)
            _Comportamiento = value
        End Set
        Get
            Return _Comportamiento
        End Get
    End Property
    Public Property TipoConsecutivo As String
        Set(value As String)
            _TipoConsecutivo = value
        End Set
        Get
            Return _TipoConsecutivo
        End Get
    End Property
    Public Property Control_Resolucion As Boolean
        Set(value As Boolean)
            _Control_Resolucion = value
        End Set
        Get
            Return _Control_Resolucion
        End Get
    End Property
    Public Property Id_Referencia As Long
        Set(value As Long)
            _Id_Referencia = value
        End Set
        Get
            Return _Id_Referencia
        End Get
    End Property
    Public Property EsAnulacion As Boolean
        Set(value As Boolean)
            _EsAnulacion = value
        End Set
        Get
            Return _EsAnulacion
        End Get
    End Property
    Public Property Consecutivo As Long
        Set(value As Long)
            _Consecutivo = value
        End Set
        Get
            Return _Consecutivo
        End Get
    End Property

    Public Property Solicita_Identificacion_PV As Boolean
        Set(value As Boolean)
            _Solicita_Identificacion_PV = value
        End Set
        Get
            Return _Solicita_Identificacion_PV
        End Get

    End Property
    Public Property Solicita_Identificacion_Preventa As Boolean
        Set(value As Boolean)
            _Solicita_Identificacion_Preventa = value
        End Set
        Get
            Return _Solicita_Identificacion_Preventa
        End Get

    End Property
    Public Property SubDoc_EsFacturaElectronica As Boolean
        Set(value As Boolean)
            _SubDoc_EsFacturaElectronica = value
        End Set
        Get
            Return _SubDoc_EsFacturaElectronica
        End Get

    End Property
    Public Property GeneraFE As Boolean
        Set(value As Boolean)
            _GeneraFE = value
        End Set
        Get
            Return _GeneraFE
        End Get
    End Property
    Public Sub Initialize()
        _Emp_Id = 0
        _Doc_Id = 0
        _SubDoc_Id = 0
        _Nombre = ""
        _Comportamiento = tipoComportamiento.Ninguno
        _TipoConsecutivo = ""
        _Control_Resolucion = False
        _Id_Referencia = 0
        _EsAnulacion = False
        _Consecutivo = 0
        _Solicita_Identificacion_PV = False
        _Solicita_Identificacion_Preventa = False
        _SubDoc_EsFacturaElectronica = False
        _GeneraFE = False
    End Sub

    ' Members part 011 (TSubDocumento) reads and writes.
    Public Property DevuelveFP As Boolean
    ''' <summary>
    ''' Solicita_Identificacion is distinct from Solicita_Identificacion_PV and
    ''' Solicita_Identificacion_Preventa, and setting it changes neither. Like the other
    ''' auto-properties, Initialize does not reset it.
    ''' </summary>
    Public Property Solicita_Identificacion As Boolean
    Public Property Solicita_Identificacion_Monto As Boolean
End Class
End Namespace
