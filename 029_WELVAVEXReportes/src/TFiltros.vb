' Works out report date ranges from ISO week numbers by asking SQL Server for the current ISO week
' and year and for a week's dates. ListaFecha uses GetAnnoActual and GetSemanaActual to refuse the
' current or future weeks, then queries the Monday-to-Sunday range. It returns that range in a
' TRegFiltroReporte together with Valida and Mensaje. Each result replaces _Data after Clear.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TFiltros
    Inherits TManagerTable

    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Protected Overrides Function GetNext_Identity() As Long

    End Function

    Public Overrides Function Insert() As Boolean

    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean

    End Function

    Public Overrides Function Modify() As Boolean

    End Function

    Protected Overrides Sub Record_Load()

    End Sub

    Public Overrides Function Remove() As Boolean

    End Function

    ''' <summary>
    ''' Returns the ISO week of the server's current date, or 0 when the query fails or yields no
    ''' row.
    ''' </summary>
    Public Function GetSemanaActual() As Integer

        Try
            Dim _Query As New TQuery(Me._Transaccion.Conexion)

            _Query.Selected(New TField("DATEPART (ISO_WEEK,getdate())"))
            Dim _Resul As Integer = 0
            If _Query.Open Then

                If _Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)
                    With Me._Data.Tables(0).Rows(0)
                        _Resul = CInt(.Item(0))
                    End With
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                End If

            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                Me._MsgError = _Query.MSG_Error
            End If

            Return _Resul
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return 0
        End Try

    End Function
    Public Function ListaFecha(pSemana As Integer, pAnno As Double) As TRegFiltroReporte
        Try

            Dim _FechaInicio As Date
            Dim _FechaFinal As Date

            Dim _Semanas As Integer
            Dim _SemanaValudda As Integer

            Dim _Rep As New TRegFiltroReporte()

            ' Current ISO year for the client date Now. A failed call yields 0, which makes every
            ' positive pAnno count as future and be refused.
            _SemanaValudda = CInt(GetAnnoActual(Now, Now))

            ' In the current year only earlier weeks pass: with the server in week 10, week 9 is
            ' accepted and week 10 or later is refused.
            If pAnno = _SemanaValudda Then
                _Semanas = GetSemanaActual()
                If Not (pSemana < _Semanas) Then
                    _Rep.Valida = False
                    _Rep.Mensaje = "No se puede consultar datos de la semana actual o futuras"
                    Return _Rep
                End If
            End If
            If pAnno > _SemanaValudda Then
                _Rep.Valida = False
                _Rep.Mensaje = "No se puede consultar datos de la semana actual o futuras"
                Return _Rep
            End If

            Dim _Query As New TQuery(Me._Transaccion.Conexion)

            ' The DATEADD/DATEDIFF pair gives the Monday on or before 01/04 of pAnno; read
            ' month-first, that date is 4 January, so the Monday starts ISO week 1. Adding
            ' (week-1)*7 days gives the start, and week*7-1 gives the Sunday six days later. For
            ' week 3 the range is that Monday plus 14 to plus 20 days.
            _Query.Selected(New TField("DATEADD(wk,DATEDIFF(wk,0,DATEADD(day,-1,'01/04/" + pAnno.ToString + "')),0)+((" + pSemana.ToString + "-1)*7) as StartDate"))
            _Query.Selected(New TField("DATEADD(wk,DATEDIFF(wk,0,DATEADD(day,-1,'01/04/" + pAnno.ToString + "')),0)+((" + pSemana.ToString + ")*7)-1 as EndDate"))

            If _Query.Open Then

                If _Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)

                    With Me._Data.Tables(0).Rows(0)
                        _FechaInicio = CDate(.Item("StartDate"))
                        _FechaFinal = CDate(.Item("EndDate"))

                        _Rep.Valida = True
                        _Rep.Mensaje = ""

                        _Rep.FechaInicio = _FechaInicio
                        _Rep.FechaFinal = _FechaFinal
                    End With
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                End If

            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                Me._MsgError = _Query.MSG_Error
                Return _Rep
            End If

            ' With no rows, _Rep returns without Valida or the dates set here. Only the Catch
            ' returns Nothing.
            Return _Rep

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gives the ISO year by shifting pFechaFinal by (26 minus the ISO week of pFechaInicio) days,
    ''' landing mid-year. An early-January day in ISO week 53 moves back 27 days into the previous
    ''' year. Returns 0 on failure.
    ''' </summary>
    Public Function GetAnnoActual(pFechaInicio As Date, pFechaFinal As Date) As Double
        Try
            Dim _Resul As Double
            Dim _Query As New TQuery(Me._Transaccion.Conexion)

            _Query.Selected(New TField("YEAR(DATEADD(day, 26 - DATEPART(isoww,'" + pFechaInicio.ToString("yyyy-MM-dd") + "'),'" + pFechaFinal.ToString("yyyy-MM-dd") + "')) as Year"))

            If _Query.Open Then

                If _Query.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()
                    Me._Data.Tables.Add(_Query.Data)
                    With Me._Data.Tables(0).Rows(0)
                        _Resul = CDbl(.Item("Year"))
                    End With
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                End If

            Else
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                Me._MsgError = _Query.MSG_Error
            End If

            Return _Resul
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return 0.0
        End Try
    End Function


End Class
