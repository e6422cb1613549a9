''' <summary>
''' Reads and writes the Pv_Format_Doc_Encabezado table, with one row per Documento holding Width,
''' Height and Incremento, through the generic query objects on the connection given to the
''' constructor. The record in Col is the shared state: callers fill it before Insert, Modify or
''' Remove, each of which works on Col.Documento, and ListKey fills it back from the database.
''' ListKey runs in two steps. It first loads the header row into Col through Record_Load, then
''' calls Carga_Detalle, which attaches the matching Pv_Format_Doc_Detalle rows to Col.Detalle. Each
''' method reports failure by returning False, logging through Save_Msg and keeping the text in
''' _MsgError.
''' </summary>
Public Class TFormat_Doc_Encabezado
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "    Definiciones"

    ''' <summary>
    ''' Current record that every query reads its values or key from; the Col setter can replace it
    ''' wholesale with a record built elsewhere.
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegFormat_Doc_Encabezado

#End Region

    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        ' Starts with an empty record so Col can be filled and used before any query runs.
        _Cols = New WELVAVEX.AccesoTablas.TRegFormat_Doc_Encabezado
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegFormat_Doc_Encabezado
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegFormat_Doc_Encabezado)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' A failure reported by the database comes back from Execute as False with its text in
    ''' Q1.MSG_Error, while anything thrown goes to the Catch; both paths end in False with
    ''' _MsgError set.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Q1.Table = "Pv_Format_Doc_Encabezado"
            Q1.Into("Documento", New WELVAVEX.AccesoDatos.TValue(_Cols.Documento))
            Q1.Into("Width", New WELVAVEX.AccesoDatos.TValue(_Cols.Width))
            Q1.Into("Height", New WELVAVEX.AccesoDatos.TValue(_Cols.Height))
            Q1.Into("Incremento", New WELVAVEX.AccesoDatos.TValue(_Cols.Incremento))
            If Q1.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Insert")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Q1.Table = "Pv_Format_Doc_Encabezado"
            Q1.SetValue("Documento", New WELVAVEX.AccesoDatos.TValue(_Cols.Documento))
            Q1.SetValue("Width", New WELVAVEX.AccesoDatos.TValue(_Cols.Width))
            Q1.SetValue("Height", New WELVAVEX.AccesoDatos.TValue(_Cols.Height))
            Q1.SetValue("Incremento", New WELVAVEX.AccesoDatos.TValue(_Cols.Incremento))
            ' Documento is both written and used as the filter, so it is rewritten with the value
            ' it was matched by; changing a document's key needs Remove followed by Insert.
            Q1.Where(New WELVAVEX.AccesoDatos.TField("Documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Documento))
            If Q1.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Modify")
                _MsgError = Q1.MSG_Error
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
            Dim Q1 As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Q1.Table = "Pv_Format_Doc_Encabezado"
            ' Deletes only the header row for Col.Documento; rows in Pv_Format_Doc_Detalle are not
            ' touched here.
            Q1.Where(New WELVAVEX.AccesoDatos.TField("Documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Documento))
            If Q1.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Remove")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Documento"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Width"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Height"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Incremento"))

            Q1.From(New WELVAVEX.AccesoDatos.TFrom("Pv_Format_Doc_Encabezado", "A", True))

            ' Col.Documento must be set before the call, since it is the only filter.
            Q1.Where(New WELVAVEX.AccesoDatos.TField("Documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Documento))
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' A copy of the result table is added, so _Data holds its own table rather
                    ' than the one owned by Q1.
                    _Data.Tables.Add(Q1.Data.Copy)

                    ' Record_Load reads row 0, which this branch has just checked exists.
                    Record_Load()

                    ' The result also depends on the detail. A header with no non-ignored detail
                    ' rows returns False with "No hay datos", even though Col already holds the
                    ' header values.
                    If Carga_Detalle() Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On a miss Col is reinitialized instead of keeping the key that was searched
                    ' for.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "ListKey")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns all header rows with no filter. The table stays in _Data for the caller, _Eof tells
    ''' whether it is empty, and Col is reinitialized so it does not describe any listed row.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Documento"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Width"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Height"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Incremento"))

            Q1.From(New WELVAVEX.AccesoDatos.TFrom("Pv_Format_Doc_Encabezado", "A", True))

            If Q1.Open Then
                ' An empty result still returns True; only _Eof signals it.
                _Eof = (Q1.RowCount <= 0)

                Clear()
                _Data.Tables.Add(Q1.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "List")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Precondition: the first table in _Data has at least one row with the four header columns, as
    ''' the ListKey result has.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim DR As DataRow

        _Cols.Initialize()
        DR = _Data.Tables(0).Rows(0)
        _Cols.Documento = DR("Documento")
        _Cols.Width = DR("Width")
        _Cols.Height = DR("Height")
        _Cols.Incremento = DR("Incremento")
        DR = Nothing
    End Sub

    ''' <summary>
    ''' Always returns a fixed 1; no next key is computed here.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

#Region "   MÉTODOS PRIVADOS"

    ''' <summary>
    ''' Loads the printable detail lines of Col.Documento. It is called by ListKey only after
    ''' Record_Load has set the key.
    ''' </summary>
    Private Function Carga_Detalle() As Boolean
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Documento"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Datos"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "X"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Y"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Font"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Size"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Align"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Incremento"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Ignorar"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Imprimir_Contenido"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Contenido"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Campo_BD"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Formato"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Longitud"))
            Q1.Selected(New WELVAVEX.AccesoDatos.TField("A", "Observ_Id"))
            Q1.From(New WELVAVEX.AccesoDatos.TFrom("Pv_Format_Doc_Detalle", "A", True))
            Q1.Where(New WELVAVEX.AccesoDatos.TField("Documento"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Documento))
            ' Lines flagged Ignorar are left out of the detail entirely.
            Q1.Where(New WELVAVEX.AccesoDatos.TField("Ignorar"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(False))
            ' Sorted by Y, then X. For example, points (10,5), (2,8) and (1,5) come back as (1,5),
            ' (10,5), (2,8).
            Q1.OrdenBy("A", "Y", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            Q1.OrdenBy("A", "X", WELVAVEX.AccesoDatos.TipoOrden.Ascendente)
            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    _Eof = False
                    ' The header has already been copied into Col, so _Data is reused for the
                    ' detail table, and Col.Detalle is set to that same DataSet rather than to a
                    ' separate one.
                    Clear()
                    _Data.Tables.Add(Q1.Data)
                    _Cols.Detalle = _Data
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "Carga_Detalle")
                _MsgError = Q1.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
