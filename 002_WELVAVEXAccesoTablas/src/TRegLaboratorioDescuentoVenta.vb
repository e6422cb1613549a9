' Holds one sale-discount record as plain auto-implemented properties: company and house ids, a
' name and an amount, a date range, a time range, seven day flags, and active, global and update
' fields. Initialize gives the first group of properties fixed defaults.
Namespace WELVAVEX.AccesoTablas
Public Class TRegLaboratorioDescuentoVenta

    Public Property Id As Integer
    Public Property Emp_Id As Integer
    Public Property Nombre As String
    Public Property Monto As Double
    Public Property Fecha_Inicio As DateTime
    Public Property Fecha_Final As DateTime
    Public Property Hora_Inicio As DateTime
    Public Property Hora_Final As DateTime
    Public Property Dia1 As Boolean
    Public Property Dia2 As Boolean
    Public Property Dia3 As Boolean
    Public Property Dia4 As Boolean
    Public Property Dia5 As Boolean
    Public Property Dia6 As Boolean
    Public Property Dia7 As Boolean
    Public Property CasaId As Integer
    Public Property Activo As Boolean
    Public Property GlobalDescuento As Boolean
    Public Property Fec_Actualizacion As DateTime


    ''' <summary>
    ''' Resets the record by writing the hidden backing fields that VB creates for auto properties
    ''' (each property Xxx has a field _Xxx), not the properties themselves. The text "1900/01/01"
    ''' becomes a DateTime only by implicit conversion, which compiles only with Option Strict Off.
    ''' </summary>
    Public Sub Initialize()
        Me.Id = 0
        Me._Emp_Id = 0
        Me._Nombre = ""
        Me._Monto = 0.0
        Me._Fecha_Inicio = "1900/01/01"
        Me._Fecha_Final = "1900/01/01"
        ' The hour fields are full DateTime values, so their reset value is midnight of that 1900
        ' date rather than a bare time.
        Me._Hora_Inicio = "1900/01/01"
        Me._Hora_Final = "1900/01/01"
        Me._Dia1 = False
        Me._Dia2 = False
        Me._Dia3 = False
        Me._Dia4 = False
        Me._Dia5 = False
        Me._Dia6 = False
        Me._Dia7 = False
        Me._CasaId = 0
        Me._GlobalDescuento = False
        Me._Activo = False
        Me._Fec_Actualizacion = "1900/01/01"

    End Sub

    ' Members part 011 (TLaboratorioDescuentoVenta) reads and writes.
    Public Property AcumulaMonedero As Boolean
    Public Property Cliente_Id As Integer
    Public Property RequiereRequisitos As Boolean
End Class
End Namespace
