' Replaces the rows of Seg_Horario_Detalle with a caller-supplied list of day, entry-time and
' exit-time entries, and computes the next Horario_Id. SegHorarioDetalle_Inserta first calls
' Remove. It then copies each list item into the shared _Cols record and calls Insert, which
' builds its column values from _Cols, so the order is copy first, then insert. Each data method
' catches its own exceptions, logs them through Save_Msg and keeps the text in _MsgError,
' returning False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TDashSegHorarioDetalle
    Inherits TManagerTable

    ''' <summary>
    ''' This is the working record that Insert reads and Record_Load clears. Col exposes this same
    ''' object, so whatever a caller sets on it is what the next Insert writes.
    ''' </summary>
    Private _Cols As TRegSegHorarioDetalleDash = New TRegSegHorarioDetalleDash

    Private _Usuario As TRegSegUsuario

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegSegHorarioDetalleDash
        Get
            Return _Cols
        End Get
        Set(value As TRegSegHorarioDetalleDash)
            _Cols = value
        End Set
    End Property

    Property Usuario As TRegSegUsuario
        Get
            Return _Usuario
        End Get
        Set(value As TRegSegUsuario)
            _Usuario = value
        End Set

    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim lst As New TInsert(_Transaccion.Conexion)
            lst.Table = "Seg_Horario_Detalle"

            lst.Into("Horario_Dia", New TValue(_Cols.Dia))
            lst.Into("Horario_Id", New TValue(_Cols.Horario_Id))
            lst.Into("Horario_Hora_Entrada", New TValue(_Cols.Hora_Entrada))
            lst.Into("Horario_Hora_Salida", New TValue(_Cols.Hora_Salida))
            ' The update time is taken from the clock when each row is inserted, not from the
            ' record.
            lst.Into("Horario_Fec_Actualizacion", New TValue(Now))

            If lst.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, lst.MSG_Error, "Insert")
                _MsgError = lst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim lst As New TUpdate(_Transaccion.Conexion)

            If lst.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, lst.MSG_Error, "Modify")
                _MsgError = lst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim lst As New TDelete(_Transaccion.Conexion)

            ' The delete names only the table, and no row condition is added before Execute.
            lst.Table = "Seg_Horario_Detalle"

            If lst.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, lst.MSG_Error, "Remove")
                _MsgError = lst.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both listing overrides return True without querying, so they never load rows.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Remove has to succeed before any row is inserted, so an empty list leaves only the effect of
    ''' Remove and returns True. Entries are written in list order. The first failed Insert is
    ''' rethrown, which stops the loop there, and the Catch logs the error and returns False. Rows
    ''' inserted before the failure are not undone here.
    ''' </summary>
    Public Function SegHorarioDetalle_Inserta(ByVal pListaSegHorarioDetalle As List(Of TRegSegHorarioDetalleDash)) As Boolean
        Try
            If Me.Remove() Then
                For Each reg As TRegSegHorarioDetalleDash In pListaSegHorarioDetalle
                    Me._Cols.Horario_Id = reg.Horario_Id
                    Me._Cols.Dia = reg.Dia
                    Me._Cols.Hora_Entrada = reg.Hora_Entrada
                    Me._Cols.Hora_Salida = reg.Hora_Salida
                    If Not Me.Insert Then
                        Throw New Exception(Me.MSG_Error)
                    End If
                Next
            Else
                Throw New Exception(Me.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Metodo GetNextIdentity
    ''' Función que devuelve el siguiente valor de identity que le corresponde a la tabla
    ''' </summary>
    ''' <returns>Devuelve un valor LONG que contiene el valor del siguiente identity</returns>
    ''' <remarks>Función que devuelve el siguiente valor de identity</remarks>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qry As New TQuery(_Transaccion.Conexion)

        qry.Selected(New TMax(New TField("A", "Horario_Id"), "Maximo"))
        qry.From(New TFrom("Seg_Horario_Detalle", "A", True))
        If qry.Open() Then
            ' The aggregate always returns one row. Its value is NULL when the table has no rows,
            ' which gives 1. A maximum Horario_Id of 12 gives 13. If the query fails to open, the
            ' result is also 1.
            If IsDBNull(qry.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return qry.Data.Rows(0)("Maximo") + 1
            End If
        Else

            Return 1
        End If
    End Function

End Class
