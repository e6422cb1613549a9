' Maintains the Autorizador_X_Sucursal table, which links an authorizer of a company to a branch
' and stores a branch code for that pairing. The key of every write and keyed read is taken from
' the Col record, so callers fill Col before calling Insert, Modify, Remove or ListKey. Insert
' acts as a save: it checks whether the company, authorizer and branch row exists, then adds,
' updates or deletes it depending on whether a branch code was given. List and Lista read all
' authorizers of a company left-joined to their row for one branch. List puts the result into the
' inherited data set, and Lista returns it as a typed list.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES

Public Class TAutorizadorXSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' _Cols holds the key and values used by every query here, and ListKey fills it back from the
    ''' first row it finds.
    ''' </summary>
    Private _Cols As TRegAutorizadorXSucursal = New TRegAutorizadorXSucursal
    Private _Bitacora As TBitacoraSQL = New TBitacoraSQL

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegAutorizadorXSucursal
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegAutorizadorXSucursal)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses among four outcomes from two facts: whether the key row exists and whether
    ''' AxS_Sucursal_Codigo is filled. A missing row with a code is inserted, and a missing row
    ''' without a code writes nothing but still returns True. An existing row without a code is
    ''' deleted, and an existing row with a code is updated. If ValidarInsert's query fails it
    ''' throws, and the Catch below returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            If ValidarInsert() Then 'No existe esta sucursal
                If Not String.IsNullOrEmpty(_Cols.AxS_Sucursal_Codigo) Then 'Si viene el Codigo de sucursal
                    Dim Ins As New TInsert(_Transaccion.Conexion)
                    Ins.Table = "Autorizador_X_Sucursal"
                    Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    Ins.Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                    Ins.Into("Suc_Id", New TValue(_Cols.Suc_id))
                    Ins.Into("AxS_Sucursal_Codigo", New TValue(_Cols.AxS_Sucursal_Codigo))
                    ' The update timestamp comes from the application machine's clock, not the
                    ' database server.
                    Ins.Into("AxS_Fec_Actualizacion", New TValue(Now))
                    If Ins.Execute() Then
                        Return True 'Se guardo la sucursal'
                    Else
                        Call Save_Msg(Me, Ins.MSG_Error, "Insert")
                        _MsgError = Ins.MSG_Error
                        Return False
                    End If
                Else
                    Return True 'si viene sin datos de sucursal, no se agrega,  una fila '
                End If
            Else  'Ya existe esta sucursal
                ' An empty code on an existing row removes only this branch's row through
                ' Remove_Sucursal, leaving the authorizer's other branches untouched.
                If String.IsNullOrEmpty(_Cols.AxS_Sucursal_Codigo) Then 'si no viene el codigo de sucursal, se tiene que eliminar
                    Return Remove_Sucursal()
                Else
                    Return Modify() 'para modificarlo
                End If
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the branch code and timestamp. The three key columns of _Cols pick the row, so
    ''' the key itself cannot be changed here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Autorizador_X_Sucursal"
            update.SetValue("AxS_Sucursal_Codigo", New TValue(_Cols.AxS_Sucursal_Codigo))
            update.SetValue("AxS_Fec_Actualizacion", New TValue(Now))
            update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            update.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If update.Execute = True Then
                Return True
            Else
                Call Save_Msg(Me, update.MSG_Error, "Modify")
                _MsgError = update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters only on company and authorizer, so it deletes every branch row of that authorizer.
    ''' Remove_Sucursal is the single-branch variant.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Delete As New TDelete(_Transaccion.Conexion)
            _Delete.Table = "Autorizador_X_Sucursal"
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            If _Delete.Execute Then
                Return True
            Else
                Call Save_Msg(Me, _Delete.MSG_Error, "Remove")
                _MsgError = _Delete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the row for the full three-part key. When a row is found, the previous data set is
    ''' cleared, the result becomes its only table, and Record_Load copies the first row into _Cols.
    ''' When no row is found, _Cols is reset, _Eof is set and False is returned with a message.
    ''' False here therefore means either no row or an error.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Autorizador_Id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "AxS_NumeroSession"))
            Query.Selected(New TField("A", "AxS_Sucursal_Codigo"))
            Query.Selected(New TField("A", "AxS_VerificadorActivo"))
            Query.From(New TFrom("Autorizador_X_Sucursal", "A", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    _Data.Tables.Add(Query.Data)
                    Call Record_Load()
                    Return True  'si hay datos
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False 'No hay datos
                End If
            Else
                Call Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False  'Si Hubo Error
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try

            ' The branch filter sits in the join condition rather than the WHERE clause, so
            ' authorizers with no row for Param.Sucursal still appear, with null ID and
            ' Sucursal_Codigo. For example, a company with three authorizers, only one linked to
            ' the branch, yields three rows, two of them with nulls.
            Dim JoinTmp As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Autorizador_X_Sucursal", "B", True)
            JoinTmp.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JoinTmp.Where(New TField("B", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("A", "Autorizador_Id"))
            JoinTmp.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id", "Emp_Id"))
            Query.Selected(New TField("A", "Autorizador_id", "Autorizador_id"))
            Query.Selected(New TField("A", "Autorizador_Nombre", "Autorizador_Nombre"))
            Query.Selected(New TField("B", "Suc_Id", "ID"))
            Query.Selected(New TField("B", "AxS_Sucursal_Codigo", "Sucursal_Codigo"))
            Query.From(New TFrom("Autorizador_Tarjeta", "A", True))
            Query.From(JoinTmp)
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.OrdenBy(New TField("A", "Autorizador_Nombre"), TipoOrden.Ascendente) 'Ordena de forma Ascendente 
            If Query.Open Then
                ' Unlike ListKey, an empty result still returns True; only _Eof tells the caller
                ' nothing was found.
                _Eof = IIf(Query.RowCount > 0, False, True)
                Call Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' _Cols is reset because a list selects no single current row.
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same join as List, adds Autorizador_Activo, and maps each row into a new record
    ''' instead of storing the table. It returns an empty list when the company has no authorizers
    ''' and Nothing when the query or the mapping fails, so callers must check for Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAutorizadorXSucursal)
        Try
            Dim mLista As New List(Of TRegAutorizadorXSucursal)
            Dim JoinTmp As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Autorizador_X_Sucursal", "B", True)
            JoinTmp.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JoinTmp.Where(New TField("B", "Autorizador_Id"), OperadoresFiltros.Igual, New TField("A", "Autorizador_Id"))
            JoinTmp.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_id", "Emp_Id"))
            Query.Selected(New TField("A", "Autorizador_id", "Autorizador_id"))
            Query.Selected(New TField("A", "Autorizador_Nombre", "Autorizador_Nombre"))
            Query.Selected(New TField("A", "Autorizador_Activo", "Autorizador_Activo"))
            Query.Selected(New TField("B", "Suc_Id", "ID"))
            Query.Selected(New TField("B", "AxS_Sucursal_Codigo", "Sucursal_Codigo"))
            Query.From(New TFrom("Autorizador_Tarjeta", "A", True))
            Query.From(JoinTmp)
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.OrdenBy(New TField("A", "Autorizador_Nombre"), TipoOrden.Ascendente) 'Ordena de forma Ascendente 
            If Query.Open Then
                ' Null join columns become 0 for Suc_id and an empty string for the code, so an
                ' authorizer not linked to the branch comes back with Suc_id 0.
                mLista =
                    (From A In Query.Data.Rows
                     Select New TRegAutorizadorXSucursal With
                         {
                          .Emp_Id = (CInt(A("Emp_Id"))),
                          .Autorizador_Id = (CInt(A("Autorizador_Id"))),
                          .Autorizador_Nombre = (CStr(A("Autorizador_Nombre"))),
                          .Autorizador_Activo = (CBool(A("Autorizador_Activo"))),
                          .Suc_id = (CInt(IIf(Not IsDBNull(A("ID")), A("ID"), 0))),
                          .AxS_Sucursal_Codigo = (CStr(IIf(Not IsDBNull(A("Sucursal_Codigo")), A("Sucursal_Codigo"), "")))
                         }).ToList()
            Else
                Throw New Exception(Query.MSG_Error)
            End If
            Return mLista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no row yet exists for the company, authorizer and branch in _Cols, which
    ''' lets Insert add one. A failed query throws instead of returning False, so an error is not
    ''' mistaken for an existing row.
    ''' </summary>
    Private Function ValidarInsert() As Boolean
        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TField("A", "Emp_Id"))
        _Query.From(New TFrom("Autorizador_X_Sucursal", "A", True))
        _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Query.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
        _Query.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))

        If _Query.Open Then
            If _Query.RowCount = 0 Then 'no Existe
                Return True
            Else  'Ya Existe 
                Return False
            End If
        Else
            Throw New Exception(_Query.MSG_Error)

        End If

    End Function

    ''' <summary>
    ''' Reads only row 0 of table 0, so it must run after a query has put at least one row into
    ''' _Data, as ListKey checks first. Columns selected by ListKey beyond these four are not
    ''' copied.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Call _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Autorizador_Id = CInt(.Item("Autorizador_Id"))
            _Cols.Suc_id = CInt(IIf(Not IsDBNull(.Item("Suc_Id")), .Item("Suc_Id"), ""))
            _Cols.AxS_Sucursal_Codigo = CStr(IIf(Not IsDBNull(.Item("AxS_Sucursal_Codigo")), .Item("AxS_Sucursal_Codigo"), ""))

        End With
    End Sub

    ''' <summary>
    ''' The key is supplied by the caller through _Cols, so no identity is computed and the constant
    ''' 1 is returned.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Deletes just the row for the full key in _Cols; Insert uses it when an existing pairing
    ''' arrives without a branch code. A failed delete is turned into an exception so the Catch
    ''' records it under this method's name.
    ''' </summary>
    Private Function Remove_Sucursal() As Boolean
        Try
            Dim _Delete As New TDelete(_Transaccion.Conexion)
            _Delete.Table = "Autorizador_X_Sucursal"
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))
            _Delete.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            If _Delete.Execute Then
                Return True
            Else
                Throw New Exception(_Delete.MSG_Error)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Remove_Sucursal")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class
