' Maps a member's favourites in the Socio_Frecuente_Favorito table onto the TManagerTable pattern.
' The caller fills Col with a TRegSocioFrecuenteFavoritos record, then calls Insert, Modify or
' Remove, each of which builds one statement on the connection of the inherited _Transaccion and
' executes it. ListKey reads matching rows into _Data and copies the first into Col through
' Record_Load, while Lista returns every favourite of one member as new records and leaves Col
' untouched. Each data-access method catches exceptions, logs through Save_Msg and stores the text
' in _MsgError, so failure shows up as False or Nothing rather than as an exception.
Imports WELVAVEX.AccesoDatos
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas


Namespace WELVAVEX.PlanLealtad
Public Class TSocioFrecuenteFavoritos
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Record that the write methods take their values from and that ListKey fills; the constructor
    ''' creates it empty, so Col can be used before any assignment.
    ''' </summary>
    Dim _Cols As WELVAVEX.AccesoTablas.TRegSocioFrecuenteFavoritos
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)

        _Cols = New WELVAVEX.AccesoTablas.TRegSocioFrecuenteFavoritos
    End Sub

    ''' <summary>
    ''' Assigning Col replaces the record that the later Insert, Modify and Remove calls read.
    ''' </summary>
    Public Property Col As WELVAVEX.AccesoTablas.TRegSocioFrecuenteFavoritos
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegSocioFrecuenteFavoritos)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes all six data columns from Col and stamps the update date, returning False with
    ''' _MsgError set when execution fails or throws.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim query As New TInsert(_Transaccion.Conexion)
            query.Table = "Socio_Frecuente_Favorito"
            query.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            query.Into("Socio_Id", New TValue(_Cols.Socio_Id))
            query.Into("Servicio_Id", New TValue(_Cols.Servicio_Id))
            query.Into("Favorito_Referencia", New TValue(_Cols.Favorito_Referencia))
            query.Into("Favorito_Mes", New TValue(_Cols.Favorito_Mes))
            query.Into("Favorito_Dia", New TValue(_Cols.Favorito_Dia))
            ' The update date is passed as a TField expression rather than a TValue, so
            ' Col.Favorito_Fec_Actualizacion is never written and the database's Getdate()
            ' supplies it.
            query.Into("Favorito_Fec_Actualizacion", New TField("Getdate()"))

            If query.Execute Then
                Return True
            Else
                ' A failed Execute is logged with the fixed method name, while the Catch branch
                ' passes ex.Source instead.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Insert")
                _MsgError = query.MSG_Error
                Return False
            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The key columns are also set, but from the same values the filter matches, so they stay as
    ''' they are; only Servicio_Id, Favorito_Mes, Favorito_Dia and the update date actually change.
    ''' For example, Col with Emp_Id 1, Socio_Id 5 and reference "X" rewrites only row (1, 5, "X").
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim query As New TUpdate(_Transaccion.Conexion)
            query.Table = "Socio_Frecuente_Favorito"
            query.SetValue("Emp_Id", New TValue(_Cols.Emp_Id))
            query.SetValue("Socio_Id", New TValue(_Cols.Socio_Id))
            query.SetValue("Servicio_Id", New TValue(_Cols.Servicio_Id))
            query.SetValue("Favorito_Referencia", New TValue(_Cols.Favorito_Referencia))
            query.SetValue("Favorito_Mes", New TValue(_Cols.Favorito_Mes))
            query.SetValue("Favorito_Dia", New TValue(_Cols.Favorito_Dia))
            query.SetValue("Favorito_Fec_Actualizacion", New TField("Getdate()"))

            ' Rows are matched by Emp_Id, Socio_Id and Favorito_Referencia, so only this member's
            ' row of that company with that reference is rewritten.
            query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))
            query.Where(New TField("Favorito_Referencia"), OperadoresFiltros.Igual, New TValue(_Cols.Favorito_Referencia))

            If query.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Modify")
                _MsgError = query.MSG_Error
                Return False
            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            ' Only Emp_Id, Socio_Id and Favorito_Referencia of Col matter here; the other fields
            ' are ignored.
            Dim query As New TDelete(_Transaccion.Conexion)
            query.Table = "Socio_Frecuente_Favorito"
            ' Same filter as Modify: only this member's row of the company with this reference is
            ' deleted.
            query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))
            query.Where(New TField("Favorito_Referencia"), OperadoresFiltros.Igual, New TValue(_Cols.Favorito_Referencia))

            If query.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Remove")
                _MsgError = query.MSG_Error
                Return False
            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Filters on Emp_Id and Favorito_Referencia only, not on Socio_Id, so rows of several members
    ''' can match; _Data keeps them all, and Col gets just the first row returned, with no ordering
    ''' requested.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Socio_Id"))
            query.Selected(New TField("A", "Servicio_Id"))
            query.Selected(New TField("A", "Favorito_Referencia"))
            query.Selected(New TField("A", " Favorito_Mes"))
            query.Selected(New TField("A", "Favorito_Dia"))
            query.Selected(New TField("A", "Favorito_Fec_Actualizacion"))
            query.From(New TFrom("Socio_Frecuente_Favorito", "A", True))
            query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("Favorito_Referencia"), OperadoresFiltros.Igual, New TValue(_Cols.Favorito_Referencia))

            ' There are three outcomes: rows found gives True with _Eof False; no rows gives False
            ' with _Eof True, Col reset and the text "No hay datos", and nothing is logged; a
            ' failed open gives False with the query's error, which is logged.
            If query.Open Then
                If query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads _Data.Tables(0), so the new result must end up as the
                    ' first table, after Clear.
                    _Data.Tables.Add(query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "ListKey")
                _MsgError = query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns all favourites of one member in one company as fresh records, independent of Col and
    ''' _Data. An open with no rows yields an empty list, while failure yields Nothing, so callers
    ''' must tell the two apart.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, pSocio_Id As Integer) As List(Of WELVAVEX.AccesoTablas.TRegSocioFrecuenteFavoritos)
        Try
            Dim Media As WELVAVEX.AccesoTablas.TRegSocioFrecuenteFavoritos
            Dim query As New TQuery(_Transaccion.Conexion)
            Dim res As New List(Of WELVAVEX.AccesoTablas.TRegSocioFrecuenteFavoritos)
            query.Selected(New TField("A", "Emp_Id"))
            query.Selected(New TField("A", "Socio_Id"))
            query.Selected(New TField("A", "Servicio_Id"))
            query.Selected(New TField("A", "Favorito_Referencia"))
            query.Selected(New TField("A", " Favorito_Mes"))
            query.Selected(New TField("A", "Favorito_Dia"))
            query.Selected(New TField("A", "Favorito_Fec_Actualizacion"))
            query.From(New TFrom("Socio_Frecuente_Favorito", "A", True))
            query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            query.Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocio_Id))

            If query.Open() Then
                For Each rw As DataRow In query.Data.Rows
                    Media = New TRegSocioFrecuenteFavoritos
                    ' A DBNull in any of these columns but the update date makes the conversion
                    ' throw, and the whole call then returns Nothing.
                    Media.Emp_Id = CInt(rw.Item("Emp_Id"))
                    Media.Socio_Id = CInt(rw.Item("Socio_Id"))
                    Media.Servicio_Id = CInt(rw.Item("Servicio_Id"))
                    Media.Favorito_Referencia = CStr(rw.Item("Favorito_Referencia"))
                    Media.Favorito_Mes = CInt(rw.Item("Favorito_Mes"))
                    Media.Favorito_Dia = CInt(rw.Item("Favorito_Dia"))
                    ' The update date is the only column allowed to be null; when it is, the field
                    ' keeps the new record's default.
                    If Not IsDBNull(rw.Item("Favorito_Fec_Actualizacion")) Then Media.Favorito_Fec_Actualizacion = CDate(rw.Item("Favorito_Fec_Actualizacion"))
                    res.Add(Media)
                Next
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Lista")
                _MsgError = query.MSG_Error
                Return Nothing
            End If
            ' This is reached with an empty list when the query opens but matches nothing.
            Return res
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resets Col, then copies row 0 of the first table in _Data. It needs at least one row, which
    ''' ListKey ensures by calling it only when RowCount &gt; 0; with no rows, Rows(0) would throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)

            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Socio_Id = CInt(.Item("Socio_Id"))
            _Cols.Servicio_Id = CInt(.Item("Servicio_Id"))
            _Cols.Favorito_Referencia = CStr(.Item("Favorito_Referencia"))
            _Cols.Favorito_Mes = CInt(.Item("Favorito_Mes"))
            _Cols.Favorito_Dia = CInt(.Item("Favorito_Dia"))
            ' With a null date, the value left by Initialize above stays, so a date from a
            ' previously loaded row is not carried over.
            If Not IsDBNull(.Item("Favorito_Fec_Actualizacion")) Then _Cols.Favorito_Fec_Actualizacion = CDate(.Item("Favorito_Fec_Actualizacion"))

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
End Namespace
