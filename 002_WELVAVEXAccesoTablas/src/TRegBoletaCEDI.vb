' Holds one distribution-center receipt header as private fields behind plain read/write
' properties, with no validation, so callers fill it field by field and read it back. Initialize
' resets all nineteen fields in place, so one instance can be reused for another receipt. Nothing
' ties the fields to each other; any consistency between them is left to the caller.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Mutable header record for a distribution-center receipt with its costs, users, dates and state,
''' plus Initialize to reset them. Before Initialize, strings are Nothing and dates hold the Date
''' default of 0001-01-01.
''' </summary>
Public Class TRegBoletaCEDI

    ''' <summary>
    ''' Each private field backs exactly one property of the same name without the underscore, and
    ''' only Initialize writes the fields directly.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Boleta_Id As Integer
    ''' <summary>
    ''' Cedi, Estado and Observacion are the only strings; they stay Nothing until set or until
    ''' Initialize turns them into empty strings.
    ''' </summary>
    Private _Cedi As String
    Private _Pedido_Id As Integer
    Private _SubPedido_Id As Integer
    Private _Guia_Id As Integer
    Private _Usuario_Crea As Integer
    ''' <summary>
    ''' Date is a value type here, so an unset date cannot be Nothing and has to be told apart by a
    ''' fixed sentinel value.
    ''' </summary>
    Private _Fecha_Crea As Date
    Private _Usuario_Aplica As Integer
    Private _Fecha_Aplica As Date
    ''' <summary>
    ''' The four amounts are independent Doubles; no code derives Costo_Neto from Costo_Bruto,
    ''' Descuento and Impuesto, so the caller must keep them consistent. As binary floating point,
    ''' values such as 0.1 are not stored exactly, so equality tests on sums can fail.
    ''' </summary>
    Private _Costo_Bruto As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    Private _Costo_Neto As Double
    Private _Estado As String
    ''' <summary>
    ''' Defaults to False both before and after Initialize.
    ''' </summary>
    Private _Prov_distribuye As Boolean
    Private _Observacion As String

    Public Property Emp_Id() As Integer

        Get

            ' Assigning to the property's own name sets its return value, which is handed back at
            ' End Get.
            Emp_Id = _Emp_Id

        End Get

        Set(value As Integer)

            ' The setter stores any value unchecked, including zero or negative identifiers.
            _Emp_Id = value

        End Set

    End Property

    Public Property Suc_Id() As Integer

        Get

            Suc_Id = _Suc_Id

        End Get

        Set(value As Integer)

            _Suc_Id = value

        End Set

    End Property

    Public Property Bodega_Id() As Integer

        Get

            Bodega_Id = _Bodega_Id

        End Get

        Set(value As Integer)

            _Bodega_Id = value

        End Set

    End Property

    Public Property Boleta_Id() As Integer

        Get

            Boleta_Id = _Boleta_Id

        End Get

        Set(value As Integer)

            _Boleta_Id = value

        End Set

    End Property

    Public Property Cedi() As String

        Get

            Cedi = _Cedi

        End Get

        Set(value As String)

            _Cedi = value

        End Set

    End Property


    Public Property Pedido_Id() As Integer

        Get

            Pedido_Id = _Pedido_Id

        End Get

        Set(value As Integer)

            _Pedido_Id = value

        End Set

    End Property

    Public Property SubPedido_Id() As Integer

        Get

            SubPedido_Id = _SubPedido_Id

        End Get

        Set(value As Integer)

            _SubPedido_Id = value

        End Set

    End Property

    Public Property Guia_Id() As Integer

        Get

            Guia_Id = _Guia_Id

        End Get

        Set(value As Integer)

            _Guia_Id = value

        End Set

    End Property

    Public Property Usuario_Crea() As Integer

        Get

            Usuario_Crea = _Usuario_Crea

        End Get

        Set(value As Integer)

            _Usuario_Crea = value

        End Set

    End Property

    Public Property Fecha_Crea() As Date

        Get

            Fecha_Crea = _Fecha_Crea

        End Get

        Set(value As Date)

            _Fecha_Crea = value

        End Set

    End Property

    Public Property Usuario_Aplica() As Integer

        Get

            Usuario_Aplica = _Usuario_Aplica

        End Get

        Set(value As Integer)

            _Usuario_Aplica = value

        End Set

    End Property

    Public Property Fecha_Aplica() As Date

        Get

            Fecha_Aplica = _Fecha_Aplica

        End Get

        Set(value As Date)

            _Fecha_Aplica = value

        End Set

    End Property

    ''' <summary>
    ''' Stored as given, with no rounding or sign check on the way in or out.
    ''' </summary>
    Public Property Costo_Bruto() As Double

        Get

            Costo_Bruto = _Costo_Bruto

        End Get

        Set(value As Double)

            _Costo_Bruto = value

        End Set

    End Property

    Public Property Descuento() As Double

        Get

            Descuento = _Descuento

        End Get

        Set(value As Double)

            _Descuento = value

        End Set

    End Property

    Public Property Impuesto() As Double

        Get

            Impuesto = _Impuesto

        End Get

        Set(value As Double)

            _Impuesto = value

        End Set

    End Property

    ''' <summary>
    ''' Costo_Neto is kept as its own field rather than computed on read, so it can drift from the
    ''' other amounts if only some are updated.
    ''' </summary>
    Public Property Costo_Neto() As Double

        Get

            Costo_Neto = _Costo_Neto

        End Get

        Set(value As Double)

            _Costo_Neto = value

        End Set

    End Property

    Public Property Estado() As String

        Get

            Estado = _Estado

        End Get

        Set(value As String)

            _Estado = value

        End Set

    End Property

    Public Property Prov_distribuye() As Boolean

        Get

            Prov_distribuye = _Prov_distribuye

        End Get

        Set(value As Boolean)

            _Prov_distribuye = value

        End Set

    End Property

    Public Property Observacion() As String

        Get

            Observacion = _Observacion

        End Get

        Set(value As String)

            _Observacion = value

        End Set

    End Property

    ''' <summary>
    ''' Resets the receipt for reuse. Both dates get the 1900-01-01 value. Estado resets to an empty
    ''' string, unlike TRegPrefactura, which resets its state to "GU".
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Boleta_Id = 0
        ' Empty string rather than Nothing, so string methods on Cedi and Observacion do not fail
        ' after a reset.
        _Cedi = ""
        _Pedido_Id = 0
        _SubPedido_Id = 0
        _Guia_Id = 0
        ' The fields are reset in declaration order; a new field must be added here too, or it
        ' keeps its old value when the instance is reused.
        _Usuario_Crea = 0
        ' String-to-Date conversion on assignment, which needs Option Strict Off. After a reset,
        ' Fecha_Crea and Fecha_Aplica read 1900-01-01 until set, so tests for an unset date must
        ' compare against that value.
        _Fecha_Crea = "1900/01/01"
        _Usuario_Aplica = 0
        _Fecha_Aplica = "1900/01/01"
        ' The integer literal 0 widens to Double 0.0 for each cost field.
        _Costo_Bruto = 0
        _Descuento = 0
        _Impuesto = 0
        _Costo_Neto = 0
        ' Empty string rather than Nothing after a reset, so comparing with "" works once
        ' Initialize has run.
        _Estado = ""
        ' Reset to the same value the field holds on a fresh instance.
        _Prov_distribuye = False
        _Observacion = ""

    End Sub

End Class
End Namespace
