' Keeps the links between a price policy and the branches it applies to in table
' Precio_Politica_X_Sucursal, one row per company, policy and branch. The key values travel in the
' `Col` record: `Insert`, `Modify`, `Remove` and `ListKey` read them, and `ListKey` writes them
' back through `Record_Load`. `List` fills the shared `_Data` set with every branch of one policy
' for browsing and leaves `Col` blank. No exception leaves the data methods: each logs through
' `Save_Msg`, copies the text to `_MsgError` and returns False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos
Imports Filtros = WELVAVEX.AccesoDatos.OperadoresFiltros


Public Class TPrecioPoliticaSucursal
    Inherits TManagerTable

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub

    ''' <summary>
    ''' Current record; its Emp_Id, Politica_Id and Suc_Id are both the input key for every
    ''' operation and the output of ListKey.
    ''' </summary>
    Private _Cols As New TRegPrecioPoliticaSucursal

    Public Property Col() As TRegPrecioPoliticaSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPrecioPoliticaSucursal)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one company/policy/branch link; a duplicate key or any other database error comes back
    ''' as False with the message in _MsgError.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim InsertT As New TInsert(_Transaccion.Conexion)
            InsertT.Table = "Precio_Politica_X_Sucursal"
            InsertT.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            InsertT.Into("Politica_Id", New TValue(_Cols.Politica_Id))
            InsertT.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            ' The modification date is taken from the local clock of the machine running this
            ' code.
            InsertT.Into("Politica_Sucursal_Fecha_Modificacion", New TValue(Now))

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
    ''' Sets Suc_Id on the row found by company, policy and Suc_Id, where both the filter value and
    ''' the new value are read from Col.Suc_Id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim UpdateT As New TUpdate(_Transaccion.Conexion)

            UpdateT.Table = "Precio_Politica_X_Sucursal"
            UpdateT.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            UpdateT.Where(New TField("Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            UpdateT.Where(New TField("Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            UpdateT.Where(New TField("Suc_Id"), Filtros.Igual, New TValue(_Cols.Suc_Id))
            If UpdateT.Execute = False Then
                ' Failures are logged under the label "Update", not "Modify".
                Call Save_Msg(Me, UpdateT.MSG_Error, "Update")
                _MsgError = UpdateT.MSG_Error
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Without a Suc_Id filter, this deletes every branch link of the policy for the company at
    ''' once.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim RemoveT As New TDelete(_Transaccion.Conexion)
            RemoveT.Table = "Precio_Politica_X_Sucursal"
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
    ''' Looks up the exact company/policy/branch row held in Col and, when found, refills Col from
    ''' the database row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim SelectT As New TQuery(_Transaccion.Conexion)
            SelectT.Selected(New TField("A", "Emp_Id"))
            SelectT.Selected(New TField("A", "Politica_Id"))
            SelectT.Selected(New TField("A", "Suc_Id"))
            SelectT.From(New TFrom("Precio_Politica_X_Sucursal", "A", True))
            SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))
            SelectT.Where(New TField("A", "Politica_Id"), Filtros.Igual, New TValue(_Cols.Politica_Id))
            SelectT.Where(New TField("A", "Suc_Id"), Filtros.Igual, New TValue(_Cols.Suc_Id))

            If SelectT.Open = True Then
                ' Clear runs before the table is added so that Record_Load, which reads table 0
                ' row 0, sees this result.
                If SelectT.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SelectT.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' A miss resets Col and sets _MsgError to "No hay datos", so callers can tell
                    ' it apart from a query failure by the text.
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
    ''' Lists every branch of policy Param.Id in company Param.Empresa; unlike the house list there
    ''' is no filter on a set of codes.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim SelectT As New TQuery(_Transaccion.Conexion)
            SelectT.Selected(New TField("A", "Politica_Id", "Politica_Id"))
            SelectT.Selected(New TField("A", "Suc_Id", "Suc_Id"))
            SelectT.From(New TFrom("Precio_Politica_X_Sucursal", "A", True))
            SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(Param.Empresa))
            SelectT.Where(New TField("A", "Politica_Id"), Filtros.Igual, New TValue(Param.Id))

            If SelectT.Open = True Then
                ' An empty result is not an error: the method still returns True and only _Eof
                ' shows that nothing came back.
                _Eof = SelectT.RowCount <= 0
                Clear()
                _Data.Tables.Add(SelectT.Data)
                _MsgError = ""
                ' Col is blanked after a list, so a following operation uses only the key the
                ' caller sets.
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
    ''' Copies the first row of the loaded table into Col; it assumes a row exists, which ListKey
    ''' checks before calling it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Politica_Id = .Item("Politica_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
        End With
    End Sub

    ''' <summary>
    ''' Next policy number for the company in this table: the highest Politica_Id plus one, e.g. a
    ''' maximum of 12 gives 13.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim SelectT As New TQuery(_Transaccion.Conexion)
        SelectT.Selected(New TMax(New TField("A", "Politica_Id"), "Maximo"))
        SelectT.From(New TFrom("Precio_Politica_X_Sucursal", "A", True))
        SelectT.Where(New TField("A", "Emp_Id"), Filtros.Igual, New TValue(_Cols.Emp_Id))

        If SelectT.Open() Then
            ' MAX over no rows is NULL, so the first policy of a company gets 1; a failed query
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
