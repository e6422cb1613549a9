' Keeps one supplier's negotiated terms for a suggestion in the Sugerido_Negociacion_Proveedor
' table, keyed by company, suggestion and supplier. The Col record is shared state: callers fill
' its key and value fields before Insert, Modify or Remove, and ListKey writes the found row back
' into it through Record_Load. Each method builds its statement with the query builders on the
' connection of the current _Transaccion. On failure it returns False and leaves the reason in
' _MsgError. List returns every supplier row of one company and suggestion in _Data instead of
' Col.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TSugeridoNegociacionProveedor
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' _Cols is both the input for keys and values and the output of Record_Load, so replacing it
    ''' through Col discards whatever was loaded.
    ''' </summary>
    Dim _Cols As New TRegSugeridoNegociacionProveedor
    Public Property Col() As TRegSugeridoNegociacionProveedor
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegSugeridoNegociacionProveedor)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            ' All eight columns are written, including the three key columns taken from Col, so
            ' the caller must set Emp_id, Sugerido_id and Prov_id first; no key is generated here.
            Dim SqlInsert As TInsert = New TInsert(Me._Transaccion.Conexion)
            SqlInsert.Table = "Sugerido_Negociacion_Proveedor"
            SqlInsert.Into("Emp_ID", New TValue(_Cols.Emp_id))
            SqlInsert.Into("Sugerido_ID", New TValue(_Cols.Sugerido_id))
            SqlInsert.Into("Prov_ID", New TValue(_Cols.Prov_id))
            SqlInsert.Into("Prov_distribuye", New TValue(_Cols.distribuye))
            SqlInsert.Into("Sugerido_Cedi", New TValue(_Cols.Sugerido_Cedi))
            SqlInsert.Into("Sugerido_Fecha_Entrada_Estimada", New TValue(_Cols.Fecha_Entrada_Estimada))
            SqlInsert.Into("Sugerido_Descuento_Financiero", New TValue(_Cols.Descuento_Financiero))
            SqlInsert.Into("Sugerido_Dias_Descuento_Financiero", New TValue(_Cols.Dias_Descuento_Financiero))


            If (Not SqlInsert.Execute()) Then
                ' A failed execute returns False with the builder's message, while an exception
                ' lands in the Catch below; callers see both the same way, through _MsgError.
                Me._MsgError = SqlInsert.MSG_Error

                Return False
            Else
                Return True

            End If


        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try

            Dim SqlUpdate As TUpdate = New TUpdate(Me._Transaccion.Conexion)
            SqlUpdate.Table = "Sugerido_Negociacion_Proveedor"

            ' Only the five non-key columns are set, and the key fields of Col act solely as the
            ' filter below, so changing a key takes Remove followed by Insert.
            SqlUpdate.SetValue("Prov_distribuye", New TValue(_Cols.distribuye))
            SqlUpdate.SetValue("Sugerido_Cedi", New TValue(_Cols.Sugerido_Cedi))
            SqlUpdate.SetValue("Sugerido_Fecha_Entrada_Estimada", New TValue(_Cols.Fecha_Entrada_Estimada))
            SqlUpdate.SetValue("Sugerido_Descuento_Financiero", New TValue(_Cols.Descuento_Financiero))
            SqlUpdate.SetValue("Sugerido_Dias_Descuento_Financiero", New TValue(_Cols.Dias_Descuento_Financiero))


            ' The three equality filters together pick the single row of one company, suggestion
            ' and supplier.
            SqlUpdate.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SqlUpdate.Where(New TField("Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_id))
            SqlUpdate.Where(New TField("Prov_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_id))

            If (Not SqlUpdate.Execute()) Then
                Me._MsgError = SqlUpdate.MSG_Error

                Return False
            Else
                Return True
            End If


        Catch ex As Exception

            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes only the terms of the supplier in Col, filtered by Emp_ID, Sugerido_ID and Prov_ID.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim SqlDelete As TDelete = New TDelete(Me._Transaccion.Conexion)
            SqlDelete.Table = "Sugerido_Negociacion_Proveedor"

            ' All three filters must stay, or the delete reaches other suppliers, suggestions or companies.
            SqlDelete.Where(New TField("Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SqlDelete.Where(New TField("Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_id))
            SqlDelete.Where(New TField("Prov_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_id))


            If (Not SqlDelete.Execute()) Then
                Me._MsgError = SqlDelete.MSG_Error

                Return False
            Else
                Return True
            End If


        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads only the first matching row into Col, filtered by Emp_ID, Sugerido_ID and Prov_ID.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim SqlSelect As TQuery = New TQuery(Me._Transaccion.Conexion)
            SqlSelect.Selected(New TField("A", "Emp_ID"))
            SqlSelect.Selected(New TField("A", "Sugerido_ID"))
            SqlSelect.Selected(New TField("A", "Prov_ID"))
            SqlSelect.Selected(New TField("A", "Prov_distribuye"))
            SqlSelect.Selected(New TField("A", "Sugerido_Cedi"))
            SqlSelect.Selected(New TField("A", "Sugerido_Fecha_Entrada_Estimada"))
            SqlSelect.Selected(New TField("A", "Sugerido_Descuento_Financiero"))
            SqlSelect.Selected(New TField("A", "Sugerido_Dias_Descuento_Financiero"))

            SqlSelect.From(New TFrom("Sugerido_Negociacion_Proveedor", "A", True))

            SqlSelect.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            SqlSelect.Where(New TField("A", "Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_id))
            SqlSelect.Where(New TField("A", "Prov_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_id))

            If (Not SqlSelect.Open()) Then
                Me._MsgError = SqlSelect.MSG_Error

                Return False
            Else

                ' An empty result returns False like an error, but with _MsgError set to "No hay
                ' datos" and Col reset, so callers tell it apart only by that message or by _Eof.
                If SqlSelect.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear comes before the new table is added and Record_Load runs last, because
                    ' Record_Load reads Tables(0).Rows(0); the RowCount check above keeps that row
                    ' present.
                    Me.Clear()
                    _Data.Tables.Add(SqlSelect.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    Me._MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If


            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            Dim SqlSelect As TQuery = New TQuery(Me._Transaccion.Conexion)
            SqlSelect.Selected(New TField("A", "Emp_ID"))
            SqlSelect.Selected(New TField("A", "Sugerido_ID"))
            SqlSelect.Selected(New TField("A", "Prov_ID"))
            SqlSelect.Selected(New TField("A", "Prov_distribuye"))
            SqlSelect.Selected(New TField("A", "Sugerido_Cedi"))
            SqlSelect.Selected(New TField("A", "Sugerido_Fecha_Entrada_Estimada"))
            SqlSelect.Selected(New TField("A", "Sugerido_Descuento_Financiero"))
            SqlSelect.Selected(New TField("A", "Sugerido_Dias_Descuento_Financiero"))

            SqlSelect.From(New TFrom("Sugerido_Negociacion_Proveedor", "A", True))

            SqlSelect.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            ' Unlike ListKey there is no Prov_ID filter, so the result holds every supplier row
            ' for this company and suggestion; for example, three negotiated suppliers give three
            ' rows.
            SqlSelect.Where(New TField("A", "Sugerido_ID"), OperadoresFiltros.Igual, New TValue(_Cols.Sugerido_id))

            If (Not SqlSelect.Open()) Then
                Me._MsgError = SqlSelect.MSG_Error

                Return False
            Else
                ' An empty result still returns True; only _Eof shows that no rows came back.
                _Eof = SqlSelect.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(SqlSelect.Data)
                Me._MsgError = ""
                ' Col is reset rather than loaded, so callers read the listed rows from _Data, not
                ' from Col.
                _Cols.Initialize()
                Return True
            End If


        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Sub Record_Load()
        ' Initialize runs first so no field keeps a value from an earlier record; each column is
        ' then copied from the first row of the first table, which ListKey only calls for after
        ' confirming a row exists.
        _Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)

            Me._Cols.Emp_id = .Item("Emp_ID")
            Me._Cols.Sugerido_id = .Item("Sugerido_ID")
            Me._Cols.Prov_id = .Item("Prov_id")

            Me._Cols.distribuye = .Item("Prov_distribuye")
            Me._Cols.Sugerido_Cedi = .Item("Sugerido_Cedi")
            Me._Cols.Fecha_Entrada_Estimada = .Item("Sugerido_Fecha_Entrada_Estimada")
            Me._Cols.Descuento_Financiero = .Item("Sugerido_Descuento_Financiero")
            Me._Cols.Dias_Descuento_Financiero = .Item("Sugerido_Dias_Descuento_Financiero")

        End With
    End Sub


    Protected Overrides Function GetNext_Identity() As Long
        ' Insert here takes the whole key from Col and does not call this method; it returns a
        ' fixed 0.
        Return 0
    End Function

End Class
