' Stores and reads the maximum amount allowed per expense type at each company branch in the
' Tipo_Gasto_X_Sucursal table, keyed by Emp_Id, Suc_Id and TipoGasto_Id. Callers fill Col with the
' key and amount, then call Insert, Modify, ListKey or Remove, all of which run on the inherited
' transaction's connection. List and Lista take the company and branch from a ParamFilter instead
' of Col. On failure each method logs through Save_Msg, keeps the text in _MsgError and returns
' False, or Nothing for Lista.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Public Class TTipoGastoXSucursal
    Inherits TManagerTable
    ''' <summary>
    ''' The single record buffer that Insert, Modify, ListKey and Remove read their key from and
    ''' that Record_Load fills.
    ''' </summary>
    Private _Cols As New TRegTipoGastoXSucursal
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegTipoGastoXSucursal
        Get
            Return _Cols
        End Get
        Set(value As TRegTipoGastoXSucursal)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Inserts one row whose three key columns all come from Col. No identity value is generated.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim obj As New TInsert(_Transaccion.Conexion)

            obj.Table = "Tipo_Gasto_X_Sucursal"
            obj.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            obj.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            obj.Into("TipoGasto_Id", New TValue(_Cols.TipoGasto_Id))
            obj.Into("TGS_MontoMaximo", New TValue(_Cols.MontoMaximo))
            ' The update date is taken from the application's clock at call time, not from Col.
            obj.Into("TGS_Fec_Actualizacion", New TValue(Now))


            If obj.Execute Then
                Return True
            Else
                Save_Msg(Me, obj.MSG_Error, "Insert")
                _MsgError = obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the maximum amount and the update date change. The three key columns in Col select the
    ''' row, so changing a key means Remove plus Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim obj As New TUpdate(_Transaccion.Conexion)
            obj.Table = "Tipo_Gasto_X_Sucursal"
            obj.SetValue("TGS_MontoMaximo", New TValue(_Cols.MontoMaximo))
            obj.SetValue("TGS_Fec_Actualizacion", New TValue(Now))

            obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            obj.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            obj.Where(New TField("TipoGasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_Id))

            If obj.Execute Then
                Return True
            Else
                Save_Msg(Me, obj.MSG_Error, "Update")
                _MsgError = obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes in two passes: first the rows of Tipo_Gasto_X_Sucursal_Acumulado for the company and
    ''' branch, then the main rows. If the first delete fails, the second is never attempted.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim obj As New TDelete(_Transaccion.Conexion)
            obj.Table = "Tipo_Gasto_X_Sucursal_Acumulado"
            obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            obj.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If obj.Execute Then
                ' The same TDelete object is cleared before it is reused for the second table.
                obj.Clear()
            Else
                Save_Msg(Me, obj.MSG_Error, "Remove")
                _MsgError = obj.MSG_Error
                Return False
            End If


            ' Only Emp_Id and Suc_Id filter this delete. For Emp_Id 1 and Suc_Id 2, every expense
            ' type of that branch is removed, whatever Col.TipoGasto_Id holds.
            obj.Table = "Tipo_Gasto_X_Sucursal"
            obj.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            obj.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If obj.Execute Then
                Return True
            Else
                Save_Msg(Me, obj.MSG_Error, "Remove")
                _MsgError = obj.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the one row matching the full key in Col and copies it back into Col.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qModule As New TQuery(_Transaccion.Conexion)

            qModule.Selected(New TField("A", "Emp_Id"))
            qModule.Selected(New TField("A", "Suc_Id"))
            qModule.Selected(New TField("A", "TipoGasto_Id"))
            qModule.Selected(New TField("A", "TGS_MontoMaximo"))
            qModule.Selected(New TField("A", "TGS_Fec_Actualizacion"))

            qModule.From(New TFrom("Tipo_Gasto_X_Sucursal", "A"))
            qModule.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qModule.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qModule.Where(New TField("A", "TipoGasto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoGasto_Id))

            ' An empty result returns False with _Eof set and Col reset. So False can mean "not
            ' found" as well as a query error, and _Eof tells them apart.
            If qModule.Open Then
                If qModule.RowCount > 0 Then
                    _Eof = False
                    ' The earlier result set is cleared before the new table is added, so
                    ' Record_Load reads table 0 of this query.
                    Clear()
                    _Data.Tables.Add(qModule.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, qModule.MSG_Error, "ListKey")
                _MsgError = qModule.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Joins with Tipo_Gasto on both Emp_Id and TipoGasto_Id to add each type's name. It filters by
    ''' the company and branch in Param.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim qModule As New TQuery(_Transaccion.Conexion)

            qModule.Selected(New TField("A", "Emp_Id"))
            qModule.Selected(New TField("A", "Suc_Id"))
            qModule.Selected(New TField("A", "TipoGasto_Id"))
            qModule.Selected(New TField("B", "TipoGasto_Nombre"))
            qModule.Selected(New TField("A", "TGS_MontoMaximo"))

            qModule.From(New TFrom("Tipo_Gasto_X_Sucursal", "A", True))
            qModule.From(New TFrom("Tipo_Gasto", "B", True))

            qModule.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            qModule.Where(New TField("A", "TipoGasto_Id"), OperadoresFiltros.Igual, New TField("B", "TipoGasto_Id"))
            qModule.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            qModule.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            If qModule.Open Then
                ' Unlike ListKey, this returns True even when nothing matched. Emptiness is
                ' reported only through _Eof, and Col is reset rather than loaded with a row.
                _Eof = qModule.RowCount <= 0
                Clear()
                _Data.Tables.Add(qModule.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, qModule.MSG_Error, "List")
                _MsgError = qModule.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same joined query as List but returns typed records and leaves _Data and Col
    ''' untouched. A query with no matches gives an empty list, while an error gives Nothing.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegTipoGastoXSucursal)
        Try
            Dim qModule As New TQuery(_Transaccion.Conexion)
            Dim lstResultado As New List(Of TRegTipoGastoXSucursal)

            qModule.Selected(New TField("A", "Emp_Id"))
            qModule.Selected(New TField("A", "Suc_Id"))
            qModule.Selected(New TField("A", "TipoGasto_Id"))
            qModule.Selected(New TField("B", "TipoGasto_Nombre"))
            qModule.Selected(New TField("A", "TGS_MontoMaximo"))

            qModule.From(New TFrom("Tipo_Gasto_X_Sucursal", "A", True))
            qModule.From(New TFrom("Tipo_Gasto", "B", True))

            qModule.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            qModule.Where(New TField("A", "TipoGasto_Id"), OperadoresFiltros.Igual, New TField("B", "TipoGasto_Id"))
            qModule.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            qModule.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            If qModule.Open Then
                ' Each DataRow is mapped field by field, including TipoGasto_Nombre from the
                ' joined table, which Record_Load never reads.
                lstResultado = (From A In qModule.Data.Rows Select New TRegTipoGastoXSucursal() With {.Emp_Id = A("Emp_Id"), .Suc_Id = A("Suc_Id"), .TipoGasto_Id = A("TipoGasto_Id"), .TipoGasto_Nombre = A("TipoGasto_Nombre"), .MontoMaximo = A("TGS_MontoMaximo")}).ToList
            Else
                ' The query error is thrown so that the single Catch below logs it and returns
                ' Nothing.
                Throw New Exception(qModule.MSG_Error)
            End If
            Return lstResultado
        Catch ex As Exception
            ' The log tag here is the exception's Source rather than the method name used
            ' elsewhere.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Requires at least one row in table 0. ListKey calls it only after checking RowCount &gt; 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Only the first row is read. This is enough because ListKey filters on the full
        ' three-column key.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.TipoGasto_Id = .Item("TipoGasto_Id")
            _Cols.MontoMaximo = .Item("TGS_MontoMaximo")
        End With
    End Sub
    ''' <summary>
    ''' Returns 0 because the table's key is fully supplied by the caller through Col.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function
End Class
