' Carries one dispatch instruction as properties over private fields. These are the Emp_Id, Suc_Id
' and Caja_Id values, a document type id, type text and number, three Nivel ids, and the delivery
' note, date, time and contact, plus a last-update date. The class does no validation or lookup,
' and every setter stores its value as given. Initialize is the only method and sets every field
' back to a zero, empty-text or 1 Jan 1900 default, so a reused instance carries nothing from its
' previous record.
Namespace WELVAVEX.AccesoTablas
Public Class TRegInstruccionDespacho
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    Private _TipoDoc_Id As Integer
    Private _Tipo_Documento As String
    Private _Numero_Documento As Long
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Despacho_Observacion As String
    Private _Despacho_Fecha_Entrega As Date
    ''' <summary>
    ''' The delivery time is held as a full Date, not a TimeSpan, so a date part travels with it.
    ''' The default from Initialize is midnight of 1 Jan 1900.
    ''' </summary>
    Private _Despacho_Hora_Entrega As Date
    Private _Despacho_Contacto As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Emp_Id = Valor
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Suc_Id = Valor
        End Set
    End Property

    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Caja_Id = Valor
        End Set
    End Property

    Public Property TipoDoc_Id() As Integer
        Get
            Return Me._TipoDoc_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._TipoDoc_Id = Valor
        End Set
    End Property

    Public Property Tipo_Documento() As String
        Get
            Return Me._Tipo_Documento
        End Get
        Set(ByVal Valor As String)
            Me._Tipo_Documento = Valor
        End Set
    End Property

    Public Property Numero_Documento() As Long
        Get
            Return Me._Numero_Documento
        End Get
        Set(ByVal Valor As Long)
            Me._Numero_Documento = Valor
        End Set
    End Property

    Public Property Nivel1_Id() As Integer
        Get
            Return Me._Nivel1_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Nivel1_Id = Valor
        End Set
    End Property

    Public Property Nivel2_Id() As Integer
        Get
            Return Me._Nivel2_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Nivel2_Id = Valor
        End Set
    End Property

    Public Property Nivel3_Id() As Integer
        Get
            Return Me._Nivel3_Id
        End Get
        Set(ByVal Valor As Integer)
            Me._Nivel3_Id = Valor
        End Set
    End Property

    Public Property Despacho_Observacion() As String
        Get
            Return Me._Despacho_Observacion
        End Get
        Set(ByVal Valor As String)
            Me._Despacho_Observacion = Valor
        End Set
    End Property

    Public Property Despacho_Fecha_Entrega() As Date
        Get
            Return Me._Despacho_Fecha_Entrega
        End Get
        Set(ByVal Valor As Date)
            Me._Despacho_Fecha_Entrega = Valor
        End Set
    End Property

    Public Property Despacho_Hora_Entrega() As Date
        Get
            Return Me._Despacho_Hora_Entrega
        End Get
        Set(ByVal Valor As Date)
            Me._Despacho_Hora_Entrega = Valor
        End Set
    End Property

    Public Property Despacho_Contacto() As String
        Get
            Return Me._Despacho_Contacto
        End Get
        Set(ByVal Valor As String)
            Me._Despacho_Contacto = Valor
        End Set
    End Property


    ''' <summary>
    ''' A property declared in a class with no access modifier is Public in Visual Basic, so this
    ''' one is as visible as the others.
    ''' </summary>
    Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Caja_Id = 0
        Me._TipoDoc_Id = 0
        ' Text fields reset to empty strings rather than Nothing, so callers can read Length or
        ' concatenate them after a reset without a null check.
        Me._Tipo_Documento = ""
        Me._Numero_Documento = 0

        Me._Nivel1_Id = 0
        Me._Nivel2_Id = 0
        Me._Nivel3_Id = 0
        Me._Despacho_Observacion = ""
        ' These two dates use a #1/1/1900# literal, which is fixed at compile time.
        ' Fec_Actualizacion below is set from a string that is converted at run time under the
        ' current culture. Both end at 1 Jan 1900.
        Me._Despacho_Fecha_Entrega = #1/1/1900#
        Me._Despacho_Hora_Entrega = #1/1/1900#
        Me._Despacho_Contacto = ""
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub


End Class
End Namespace
