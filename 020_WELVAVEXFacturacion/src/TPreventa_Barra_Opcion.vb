' Maps the PV_Preventa_Barra_Opcion table to and from one TRegBarra_Opcion record held in _Cols,
' building insert, update, delete and select statements on the base class's transaction
' connection. Callers fill Col before calling Insert, Modify or Remove. ListKey and List load
' query results into _Data, but only ListKey copies the first row back into Col through
' Record_Load. Each data-access method catches exceptions and reports failure by returning False,
' logging through Save_Msg and setting _MsgError.
Imports WELVAVEX.MENSAJES.Metodos

Public Class TPreventa_Barra_Opcion
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Record buffer shared by every method: the write methods read their values from it, ListKey
    ''' fills it through Record_Load, and List and an empty ListKey reset it.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegBarra_Opcion
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegBarra_Opcion
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegBarra_Opcion)
            _Cols = value
        End Set
    End Property


    ''' <summary>
    ''' Writes six columns from _Cols plus a timestamp. Enabled and BO_Padre, which List reads, are
    ''' not written here.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Ins As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Ins.Table = "PV_Preventa_Barra_Opcion"
            Ins.Into("Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            Ins.Into("FX", New WELVAVEX.AccesoDatos.TValue(_Cols.FX))
            Ins.Into("Barra", New WELVAVEX.AccesoDatos.TValue(_Cols.Barra))
            Ins.Into("Texto", New WELVAVEX.AccesoDatos.TValue(_Cols.Texto))
            Ins.Into("ImageIndex", New WELVAVEX.AccesoDatos.TValue(_Cols.ImageIndex))
            Ins.Into("ToolTip", New WELVAVEX.AccesoDatos.TValue(_Cols.ToolTip))
            ' The update timestamp is taken from the local clock when the statement is built, not
            ' from _Cols.
            Ins.Into("PBO_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            If Ins.Execute Then
                Return True
            Else
                Save_Msg(Me, Ins.MSG_Error, "Insert")
                _MsgError = Ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the same six columns and the timestamp for the row whose Nombre matches
    ''' _Cols.Nombre.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Upd As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Upd.Table = "PV_Preventa_Barra_Opcion"
            Upd.SetValue("Nombre", New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            Upd.SetValue("FX", New WELVAVEX.AccesoDatos.TValue(_Cols.FX))
            Upd.SetValue("Barra", New WELVAVEX.AccesoDatos.TValue(_Cols.Barra))
            Upd.SetValue("Texto", New WELVAVEX.AccesoDatos.TValue(_Cols.Texto))
            Upd.SetValue("ImageIndex", New WELVAVEX.AccesoDatos.TValue(_Cols.ImageIndex))
            Upd.SetValue("ToolTip", New WELVAVEX.AccesoDatos.TValue(_Cols.ToolTip))
            Upd.SetValue("PBO_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))
            ' Nombre is both set and filtered with the same value, so it acts as the key and this
            ' method cannot rename a row. Renaming needs Remove followed by Insert.
            Upd.Where(New WELVAVEX.AccesoDatos.TField("Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            If Upd.Execute Then
                Return True
            Else
                Save_Msg(Me, Upd.MSG_Error, "Modify")
                _MsgError = Upd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by Nombre only. The other values in _Cols are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Del As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Del.Table = "PV_Preventa_Barra_Opcion"
            Del.Where(New WELVAVEX.AccesoDatos.TField("Nombre"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Nombre))
            If Del.Execute Then
                Return True
            Else
                ' Failures are logged under the label "Delete", not "Remove".
                Save_Msg(Me, Del.MSG_Error, "Delete")
                _MsgError = Del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ignores any filter and selects every row, ordered by Barra and then by FX as stored. This
    ''' differs from the numeric FX ordering in List.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "FX"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Barra"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Texto"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "ImageIndex"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "ToolTip"))

            Query.From(New WELVAVEX.AccesoDatos.TFrom("PV_Preventa_Barra_Opcion", "A"))

            Query.OrdenBy("A", "Barra")
            Query.OrdenBy("A", "FX")

            If Query.Open Then
                ' An empty result counts as failure here: _Eof is set, _MsgError becomes "No hay
                ' datos", _Cols is reset, and the method returns False.
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first makes the query result Tables(0), which is the table
                    ' Record_Load reads.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The Param argument is not used. Enabled and BO_Padre are selected in addition to the other
    ''' columns, but they only reach callers through _Data, because _Cols has no fields for them.
    ''' </summary>
    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "FX"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Barra"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "ImageIndex"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "ToolTip"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Texto"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "Enabled"))
            Query.Selected(New WELVAVEX.AccesoDatos.TField("A", "BO_Padre"))
            Query.From(New WELVAVEX.AccesoDatos.TFrom("PV_Preventa_Barra_Opcion", "A"))

            Query.OrdenBy("A", "Barra")
            ' Sorts FX numerically by stripping "F" and converting the rest to an integer. For
            ' example, F2 becomes 2 and F10 becomes 10, so F2 comes before F10 within each Barra.
            Query.OrdenBy(New WELVAVEX.AccesoDatos.TConvertToInt(New WELVAVEX.AccesoDatos.TReplace(New WELVAVEX.AccesoDatos.TField("A", "FX"), "F", "")))
            If Query.Open Then
                ' Unlike ListKey, an empty result still returns True. Callers must check _Eof to
                ' detect that no rows came back.
                _Eof = IIf(Query.RowCount <= 0, True, False)
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' Resetting _Cols means that after List the record buffer matches no row. Row data
                ' must be read from _Data.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies only row 0 of table 0 into _Cols. It requires at least one row, which ListKey checks
    ''' before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Nombre = .Item("Nombre")
            _Cols.FX = .Item("FX")
            _Cols.Barra = .Item("Barra")
            _Cols.Texto = .Item("Texto")
            _Cols.ImageIndex = .Item("ImageIndex")
            _Cols.ToolTip = .Item("ToolTip")
        End With
    End Sub

    ''' <summary>
    ''' Always returns the fixed value 1, whatever the table holds.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class
