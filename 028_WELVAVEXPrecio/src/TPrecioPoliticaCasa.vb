' Keeps the links between a price policy and the houses it applies to in table
' Precio_Politica_X_Casa, one row per company, policy and house. The `Col` record carries the key
' values: `Insert`, `Modify`, `Remove` and `ListKey` read them, and `ListKey` writes them back
' through `Record_Load`. `List` fills the shared `_Data` set with every house of one policy for
' browsing but leaves `Col` blank. `Modify` only works as intended after `ListKey` has loaded a
' row, because that load records the house that the update searches for. Every failure is logged
' with `Save_Msg` and copied to `_MsgError`, and the method returns False instead of throwing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos
Imports Filtros = WELVAVEX.AccesoDatos.OperadoresFiltros


Public Class TPrecioPoliticaCasa
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

    ''' <summary>
    ''' Current record; its Emp_Id, Politica_Id and Casa_Id are both the input key for every
    ''' operation and the output of ListKey.
    ''' </summary>
    Private _Cols As New TRegPrecioPoliticaCasa
    ' House of the last loaded record, so Modify can find the row whose house is changed.
    Private _Casa_Id_Cargada As Object

    Public Property Col() As TRegPrecioPoliticaCasa
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPrecioPoliticaCasa)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one company/policy/house link; a duplicate key or any other database error comes back
    ''' as False with the message in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim InsertT As New TInsert(_Transaccion.Conexion)
            InsertT.Table = "Precio_Politica_X_Casa"
            InsertT.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            InsertT.Into("Politica_Id", New TValue(_Cols.Politica_Id))
            InsertT.Into("Casa_Id", New TValue(_Cols.Casa_Id))
            ' The modification date is the local clock of the machine running this code, not the
            ' database server's.
            InsertT.Into("Politica_Casa_Fecha_Modificacion", New TValue(Now))

            If InsertT.Execute() = False Then
                Call Save_Msg(Me, InsertT.MSG_Error, "Insert")
                _MsgError = InsertT.MSG_Error
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves a loaded link to another house: only Casa_Id is set, and the row is found by company,
    ''' policy and the house read by the last ListKey.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim UpdateT As New TUpdate(_Transaccion.Conexion)

            UpdateT.Table = "Precio_Politica_X_Casa"
            UpdateT.SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
            UpdateT.Where(New TField("Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            UpdateT.Where(New TField("Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            ' Example: ListKey loads house 3, the caller sets Col.Casa_Id to 5, and the update
            ' runs with WHERE Casa_Id = 3 and SET Casa_Id = 5.
            UpdateT.Where(New TField("Casa_Id"), Filtros.Igual, New TValue(_Casa_Id_Cargada))
            If UpdateT.Execute = False Then
                Call Save_Msg(Me, UpdateT.MSG_Error, "Update")
                _MsgError = UpdateT.MSG_Error
                Return False
            Else
                ' Keeps the remembered house in step with the row, so a second Modify (5 to 7)
                ' filters on 5 and not on the stale 3.
                _Casa_Id_Cargada = _Cols.Casa_Id
                Return True
            End If

        Catch ex As Exception
            ' Failures are logged under the label "Update", not "Modify".
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The filter has no Casa_Id, so this deletes every house link of the policy for the company,
    ''' not just the current one.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim RemoveT As New TDelete(_Transaccion.Conexion)
            RemoveT.Table = "Precio_Politica_X_Casa"
            RemoveT.Where(New TField("Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            RemoveT.Where(New TField("Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            If RemoveT.Execute = False Then
                Call Save_Msg(Me, RemoveT.MSG_Error, "Remove")
                _MsgError = RemoveT.MSG_Error
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the exact company/policy/house row held in Col and loads it back into Col and
    ''' _Data.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim SelectT As New TQuery(_Transaccion.Conexion)
            SelectT.Selected(New TField("A", "Emp_Id"))
            SelectT.Selected(New TField("A", "Politica_Id"))
            SelectT.Selected(New TField("A", "Casa_Id"))
            SelectT.From(New TFrom("Precio_Politica_X_Casa", "A", True))
            SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            SelectT.Where(New TField("A", "Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            SelectT.Where(New TField("A", "Casa_Id"), Filtros.Igual, New TValue(_Cols.Casa_Id))

            If SelectT.Open = True Then
                ' Clear must run before the new table is added, because Record_Load always reads
                ' table 0, row 0.
                If SelectT.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SelectT.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On no match Col is reset, so callers cannot mistake the old key values for a
                    ' found row.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, SelectT.MSG_Error, "ListKey")
                _MsgError = SelectT.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the houses of policy Param.Id in company Param.Empresa; an empty result still returns
    ''' True with _Eof set.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim SelectT As New TQuery(_Transaccion.Conexion)
            SelectT.Selected(New TField("A", "Politica_Id", "Politica_Id"))
            SelectT.Selected(New TField("A", "Casa_Id", "Casa_Id"))
            SelectT.From(New TFrom("Precio_Politica_X_Casa", "A", True))
            SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(Param.Empresa))
            SelectT.Where(New TField("A", "Politica_Id"), Filtros.Igual, New TValue(Param.Id))

            ' With the Codigo filter type, Param.Nombre is passed as the set for an IN filter on
            ' Casa_Id, narrowing the list to those houses.
            If Param.TipoFiltro = TParam.Codigo Then
                SelectT.Where(New TField("Casa_Id"), Filtros.En, New TConjunto(Param.Nombre))
            End If

            If SelectT.Open = True Then
                _Eof = SelectT.RowCount <= 0
                Clear()
                _Data.Tables.Add(SelectT.Data)
                _MsgError = ""
                ' Col is blanked after a list, so a following Modify or Remove works on whatever
                ' key the caller puts in Col.
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, SelectT.MSG_Error, "List")
                _MsgError = SelectT.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the loaded table into Col and remembers its house for Modify;
    ''' callers must make sure a row exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Politica_Id = .Item("Politica_Id")
            _Cols.Casa_Id = .Item("Casa_Id")
            _Casa_Id_Cargada = .Item("Casa_Id")
        End With
    End Sub

    ''' <summary>
    ''' Next policy number for the company in this table: the highest Politica_Id plus one, e.g. 7
    ''' gives 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SelectT As New TQuery(_Transaccion.Conexion)
        SelectT.Selected(New TMax(New TField("A", "Politica_Id"), "Maximo"))
        SelectT.From(New TFrom("Precio_Politica_X_Casa", "A", True))
        SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))

        If SelectT.Open() Then
            ' MAX over no rows is NULL, so a company with no links starts at 1; a failed query
            ' also returns 1.
            If IsDBNull(SelectT.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return SelectT.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Return 1
        End If
    End Function

End Class
