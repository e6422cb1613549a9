' Adds the payroll filter fields to the shared ParamFilter class, so one filter object carries
' payroll criteria beside its other fields. The fields are plain public fields with no
' initialisers: a new instance holds 0, False or Nothing until the caller sets them.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' The payroll filters (part 026): a zero number or an empty text means no filter on that column.
    ''' </summary>
    Partial Public Class ParamFilter
        Public Anno As Integer
        Public Anno2 As Integer
        Public Apellido1 As String
        Public Aplica As String
        Public Area As Integer
        Public Cedula As String
        Public Centro_Costo As Integer
        Public ClaseStr As String
        Public CtaBancaria As Integer
        Public CtaContable As Integer
        Public Depto As Integer
        Public Descripcion As String
        Public DesdeR As Integer
        Public Dia As Integer
        Public Empleado As Integer
        Public EstadoDoc As String
        Public EstadoHoras As String
        Public HastaR As Integer
        Public Hora As Integer
        Public Ingreso As Integer
        Public Mensual As Boolean
        Public Mes As Integer
        Public Mes2 As Integer
        ''' <summary>
        ''' Module is a Visual Basic keyword, so the field name has to be written in brackets here
        ''' and wherever it is used.
        ''' </summary>
        Public [Module] As String
        Public NumNomina As Integer
        Public Numero As String
        Public Oficina As Integer
        Public Poliza As Integer
        ''' <summary>
        ''' Porcentaje is Decimal, so it can hold fractions exactly.
        ''' </summary>
        Public Porcentaje As Decimal
        Public Provision As Integer
        Public Puesto As Integer
        Public Seccion As Integer
        Public Tipo As String
        Public TipoColilla As String
        Public TipoPlanilla As Integer
        ''' <summary>
        ''' Despite the str prefix, this is a Boolean that holds True or False, not text.
        ''' </summary>
        Public strAsientoConta As Boolean
    End Class
End Namespace
