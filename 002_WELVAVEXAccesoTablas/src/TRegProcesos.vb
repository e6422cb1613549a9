' Holds one scheduled process definition: where its data comes from and goes (type, assembly and
' class on each side), timing fields for start, frequency, recurrence, monthly and daily patterns
' and end, run state and a recipient. Initialize puts every field back to a known value, and the
' Dias indexer reads and writes the week-day flags packed into DiasSemana.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProcesos
    Public Property ID As Long
    Public Property Nombre As String
    Public Property Descripcion As String
    Public Property Tipo_Origen As String
    Public Property Assembly_Origen As String
    Public Property Clase_Origen As String
    Public Property Tipo_Destino As String
    Public Property Assembly_Destino As String
    Public Property Clase_Destino As String
    Public Property Tipo As Integer
    Public Property Alerta As Integer
    Public Property Activo As Boolean
    Public Property FechaHoraInicia As DateTime
    Public Property TipoHorario As Integer
    Public Property Frecuencia As Integer
    Public Property Recurrencia As Integer
    Public Property DiasSemana As String
    Public Property TipoFrecuenciaMensual As Integer
    Public Property DiaMes As Integer
    Public Property TipoDiaEventoMensual As Integer
    Public Property DiaEvento As Integer
    Public Property FrecuenciaDia As Integer
    Public Property RecurrenciaDia As Integer
    Public Property TipoRecurrenciaDia As Integer
    Public Property FechaHoraFinaliza As DateTime
    Public Property NoFinaliza As Boolean
    Public Property FechaHoraUltimaEjecucion As DateTime
    Public Property FechaHoraSiguienteEjecucion As DateTime
    Public Property EnEjecucion As Boolean
    Public Property Destinatario As String
    ''' <summary>
    ''' Clears strings to empty, numbers to zero and every date to 1 January 1900; Activo is the
    ''' only flag left True.
    ''' </summary>
    Public Sub Initialize()
        ID = 0
        Nombre = ""
        Descripcion = ""
        Tipo_Origen = ""
        Assembly_Origen = ""
        Clase_Origen = ""
        Tipo_Destino = ""
        Assembly_Destino = ""
        Clase_Destino = ""
        Tipo = 0
        Alerta = 0
        Activo = True
        FechaHoraInicia = New DateTime(1900, 1, 1)
        TipoHorario = 0
        Frecuencia = 0
        Recurrencia = 0
        DiasSemana = ""
        TipoFrecuenciaMensual = 0
        DiaMes = 0
        TipoDiaEventoMensual = 0
        DiaEvento = 0
        FrecuenciaDia = 0
        RecurrenciaDia = 0
        TipoRecurrenciaDia = 0
        FechaHoraFinaliza = New DateTime(1900, 1, 1)
        NoFinaliza = False
        FechaHoraUltimaEjecucion = New DateTime(1900, 1, 1)
        FechaHoraSiguienteEjecucion = New DateTime(1900, 1, 1)
        EnEjecucion = False
        Destinatario = ""
    End Sub
    ''' <summary>
    ''' Default indexer, so a record can be read as reg(DayOfWeek.Monday); DiasSemana must already
    ''' hold at least seven characters, one per day, since Initialize leaves it empty and Substring
    ''' would then throw.
    ''' </summary>
    Default Public Property Dias(ByVal Cual As DayOfWeek) As Boolean
        Get
            ' DayOfWeek counts Sunday as 0 through Saturday as 6, so this character position is
            ' the day, and only "1" reads as True.
            Return DiasSemana.Substring(Cual, 1) = "1"
        End Get
        Set(ByVal value As Boolean)
            If Cual = DayOfWeek.Sunday Then
                ' Sunday replaces the first character and keeps everything after it.
                DiasSemana = IIf(value, "1", "0") & DiasSemana.Substring(1)
            Else
                If Cual = DayOfWeek.Saturday Then
                    ' Saturday keeps the first six characters, so anything past the seventh is
                    ' dropped.
                    DiasSemana = DiasSemana.Substring(0, 6) & IIf(value, "1", "0")
                Else
                    ' For a middle day the string is rebuilt around that one position, e.g.
                    ' Wednesday (3) joins characters 0 to 2, the new flag and characters 4 to 6.
                    DiasSemana = DiasSemana.Substring(0, Cual) & IIf(value, "1", "0") & DiasSemana.Substring(Cual + 1, 6 - Cual)
                End If
            End If

        End Set
    End Property
End Class
End Namespace
