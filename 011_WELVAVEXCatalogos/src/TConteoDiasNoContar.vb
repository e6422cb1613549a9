' Keeps the per-company list of day-and-month pairs stored in Inv_Conteo_DiasNoContar, with Col
' holding the working record whose Emp_id, Dia and Mes fields feed the statements. Insert writes
' those three values, and Remove and ListKey filter on all three together, so the caller fills Col
' before each call. ListKey copies the matched row back into Col through Record_Load, while List
' fills the inherited _Data for display and resets Col. On failure each method returns False, logs
' through Save_Msg and leaves the text in _MsgError instead of raising.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TConteoDiasNoContar
    Inherits TManagerTable

    ''' <summary>
    ''' The one record that every operation reads from or loads into; the Col setter swaps the whole
    ''' instance, so a caller still holding the old instance no longer sees what later calls load.
    ''' </summary>
    Private _Cols As TRegConteoDiasNoContar

    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegConteoDiasNoContar()
    End Sub

    Public Property Col() As TRegConteoDiasNoContar
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegConteoDiasNoContar)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' No identity is generated; the row is keyed by the company, day and month taken as they are
    ''' from Col, so all three must be set first.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim iSql As New TInsert(_Transaccion.Conexion)
            iSql.Table = "Inv_Conteo_DiasNoContar"
            iSql.Into("Emp_id", New TValue(_Cols.Emp_id))
            iSql.Into("NoCont_Dia", New TValue(_Cols.Dia))
            iSql.Into("NoCont_Mes", New TValue(_Cols.Mes))
            ' A False from Execute and a thrown exception end the same way: the message is logged,
            ' copied to _MsgError and the method returns False.
            If iSql.Execute Then
                Return True
            Else
                Save_Msg(Me, iSql.MSG_Error, "Insert")
                _MsgError = iSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim uSql As New TUpdate(_Transaccion.Conexion)
            uSql.Table = "Inv_Conteo_DiasNoContar"
            uSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            uSql.Where(New TField("NoCont_Dia"), OperadoresFiltros.Igual, New TValue(_Cols.Dia))
            uSql.Where(New TField("NoCont_Mes"), OperadoresFiltros.Igual, New TValue(_Cols.Mes))
            If uSql.Execute Then
                Return True
            Else
                Save_Msg(Me, uSql.MSG_Error, "Update")
                _MsgError = uSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the full key, so only the row matching company, day and month at once is removed.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim dSql As New TDelete(_Transaccion.Conexion)
            dSql.Table = "Inv_Conteo_DiasNoContar"
            dSql.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            dSql.Where(New TField("NoCont_Dia"), OperadoresFiltros.Igual, New TValue(_Cols.Dia))
            dSql.Where(New TField("NoCont_Mes"), OperadoresFiltros.Igual, New TValue(_Cols.Mes))
            If dSql.Execute Then
                Return True
            Else
                Save_Msg(Me, dSql.MSG_Error, "Remove")
                _MsgError = dSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim sSql As New TQuery(_Transaccion.Conexion)
            sSql.Selected(New TField("A", "Emp_id"))
            sSql.Selected(New TField("A", "NoCont_Dia"))
            sSql.Selected(New TField("A", "NoCont_Mes"))
            sSql.From(New TFrom("Inv_Conteo_DiasNoContar", "A", True))
            sSql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            sSql.Where(New TField("A", "NoCont_Dia"), OperadoresFiltros.Igual, New TValue(_Cols.Dia))
            sSql.Where(New TField("A", "NoCont_Mes"), OperadoresFiltros.Igual, New TValue(_Cols.Mes))
            ' Three outcomes: a failed query logs and returns False without touching _Eof; no
            ' match sets _Eof, resets Col and returns False with "No hay datos"; a match replaces
            ' _Data and loads Col.
            If sSql.Open Then
                If sSql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add because Record_Load reads table 0, row 0, so the
                    ' new result has to be the first table in _Data.
                    Clear()
                    _Data.Tables.Add(sSql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, sSql.MSG_Error, "ListKey")
                _MsgError = sSql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            ' Month numbers 1 to 11 map to names; any other value (12, but also 0 or 13) falls to
            ' the default "Diciembre", giving the column named "Mes".
            Dim Mes As New TCase(New TField("A", "NoCont_Mes"), New TValue("Diciembre"), "Mes")
            With Mes
                .AddWhen(New TValue(1), New TValue("Enero"))
                .AddWhen(New TValue(2), New TValue("Febrero"))
                .AddWhen(New TValue(3), New TValue("Marzo"))
                .AddWhen(New TValue(4), New TValue("Abril"))
                .AddWhen(New TValue(5), New TValue("Mayo"))
                .AddWhen(New TValue(6), New TValue("Junio"))
                .AddWhen(New TValue(7), New TValue("Julio"))
                .AddWhen(New TValue(8), New TValue("Agosto"))
                .AddWhen(New TValue(9), New TValue("Setiembre"))
                .AddWhen(New TValue(10), New TValue("Octubre"))
                .AddWhen(New TValue(11), New TValue("Noviembre"))
            End With

            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                ' Id joins day and month as text with "-", e.g. day 25 and month 12 give "25-12",
                ' so each row gets one string standing for its two-part key.
                .Selected(New TConcat(New TCast(New TField("A", "NoCont_Dia"), TypeField.Varchar), New TCast(New TField("A", "NoCont_Mes"), TypeField.Varchar), "Id", "-"))
                .Selected(New TField("A", "NoCont_Dia", "Día"))
                .Selected(Mes)
                .From(New TFrom("Inv_Conteo_DiasNoContar", "A", True))
                ' The company filter always applies, so rows of other companies never appear.
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' With the Nombre filter the text is cast to a number and compared with the month,
                ' so "3" selects March; with the Id filter Param.Id is matched against the day;
                ' any other filter type lists every day of the company.
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("NoCont_Mes"), OperadoresFiltros.Igual, New TCast(New TValue(Param.Nombre), TypeField.Float))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("NoCont_Dia"), OperadoresFiltros.Igual, New TValue(Param.Id))
                End If
                .OrdenBy(New TField("Mes"), TipoOrden.Ascendente)
                If .Open Then
                    ' Success returns True even with no rows, so callers test _Eof; Col is reset
                    ' because the result carries display aliases (Id, Día, Mes) that Record_Load
                    ' does not read.
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assumes at least one row in the first table, which ListKey checks before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Dia = .Item("NoCont_Dia")
            _Cols.Mes = .Item("NoCont_Mes")
        End With
    End Sub

    ''' <summary>
    ''' Insert in this class never calls it, since the key comes entirely from Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
