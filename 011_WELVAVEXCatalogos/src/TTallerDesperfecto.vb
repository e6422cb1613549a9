' Stores, updates, deletes and reads rows of the Taller_Desperfecto table, where each row is
' identified by the five columns Emp_Id, Categoria_Id, Subcategoria_Id, Marca_Id and
' Desperfecto_Id. The current record lives in _Cols: Insert, Modify, Remove and ListKey all build
' their statements from it on the inherited transaction's connection, and ListKey fills it back
' through Record_Load. List filters by a ParamFilter instead and leaves its rows in _Data. On
' failure each public method logs through Save_Msg, copies the text to _MsgError and returns False
' rather than throwing. Before Insert, callers must set the four parent keys in Col, because the
' new Desperfecto_Id is numbered within that scope.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TTallerDesperfecto : Inherits TManagerTable

    ''' <summary>
    ''' This single record is the input for every write and key lookup, and the output of ListKey.
    ''' </summary>
    Private _Cols As New TRegTallerDesperfecto

#Region "PROPIEDADES"

    Public Property Col() As TRegTallerDesperfecto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTallerDesperfecto)
            _Cols = value
        End Set
    End Property

#End Region


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "METODOS ESTANDARES"

    Public Overrides Function Insert() As Boolean
        Try
            Dim ins As New TInsert(_Transaccion.Conexion)
            ' Any Desperfecto_Id the caller set is overwritten here. It is computed before the
            ' statement is built, within the same Emp, Categoria, Subcategoria and Marca, so
            ' existing ids 1, 2 and 5 give 6. If that lookup fails it throws, and the Catch below
            ' turns this into a False result.
            _Cols.Desperfecto_Id = Me.GetNext_Identity()
            ins.Table = "Taller_Desperfecto"
            ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ins.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            ins.Into("Subcategoria_Id", New TValue(_Cols.Subcategoria_Id))
            ins.Into("Marca_Id", New TValue(_Cols.Marca_Id))
            ins.Into("Desperfecto_Id", New TValue(_Cols.Desperfecto_Id))
            ins.Into("Desperfecto_Nombre", New TValue(_Cols.Nombre))
            ' The update timestamp comes from the local clock through Now(), not from the
            ' database, and is not copied back into _Cols.
            ins.Into("Desperfecto_Fec_Actualizacion", New TValue(Now()))

            ' On success _MsgError is left as it was, so it may still hold text from an earlier
            ' failure.
            If ins.Execute() = True Then
                Return True
            Else
                Me.Save_Msg(ins.MSG_Error, "Insert")
                _MsgError = ins.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Me.Save_Msg(ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name and the timestamp are written. The five key columns serve solely to find the
    ''' row and cannot be changed through this method.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim upt As New TUpdate(_Transaccion.Conexion)
            upt.Table = "Taller_Desperfecto"
            upt.SetValue("Desperfecto_Nombre", New TValue(_Cols.Nombre))
            upt.SetValue("Desperfecto_Fec_Actualizacion", New TValue(Now()))


            ' Each of the five key columns is matched by equality against the values currently in
            ' _Cols.
            upt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            upt.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            upt.Where(New TField("Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Subcategoria_Id))
            upt.Where(New TField("Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))
            upt.Where(New TField("Desperfecto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Desperfecto_Id))

            If upt.Execute = True Then
                Return True
            Else
                Me.Save_Msg(upt.MSG_Error, "Update")
                _MsgError = upt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Me.Save_Msg(ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The row to delete is selected by the full five-part key taken from _Cols, as in Modify.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim del As New TDelete(_Transaccion.Conexion)
            del.Table = "Taller_Desperfecto"
            del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            del.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            del.Where(New TField("Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Subcategoria_Id))
            del.Where(New TField("Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))
            del.Where(New TField("Desperfecto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Desperfecto_Id))

            If del.Execute = True Then
                Return True
            Else
                Me.Save_Msg(del.MSG_Error, "Remove")
                _MsgError = del.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Me.Save_Msg(ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the single row matching all five keys in _Cols and, when found, reloads every field
    ''' of _Cols from it.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Emp_Id"))
            qry.Selected(New TField("A", "Categoria_Id"))
            qry.Selected(New TField("A", "Subcategoria_Id"))
            qry.Selected(New TField("A", "Marca_Id"))
            qry.Selected(New TField("A", "Desperfecto_Id"))
            qry.Selected(New TField("A", "Desperfecto_Nombre"))
            qry.Selected(New TField("A", "Desperfecto_Fec_Actualizacion"))
            qry.From(New TFrom("Taller_Desperfecto", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qry.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
            qry.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Subcategoria_Id))
            qry.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))
            qry.Where(New TField("A", "Desperfecto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Desperfecto_Id))

            If qry.Open Then
                ' When no rows come back, _Eof is set and _Cols is reset by Initialize so no stale
                ' values remain. The method then returns False with a message but without logging
                ' through Save_Msg.
                If qry.RowCount > 0 Then
                    _Eof = False
                    ' Clear comes before the add, so _Data.Tables(0) is this result, which is the
                    ' table Record_Load reads.
                    Me.Clear()
                    _Data.Tables.Add(qry.Data)
                    Me.Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Me.Save_Msg(qry.MSG_Error, "ListKey")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Me.Save_Msg(ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns only the aliased columns Id and Nombre, always restricted to the four parent keys
    ''' carried by Param.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim qry As New TQuery(_Transaccion.Conexion)
            qry.Selected(New TField("A", "Desperfecto_Id", "Id"))
            qry.Selected(New TField("A", "Desperfecto_Nombre", "Nombre"))
            qry.From(New TFrom("Taller_Desperfecto", "A", True))
            qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            qry.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
            qry.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
            qry.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TValue(Param.Marca))

            ' TipoFiltro Id adds an exact id match, and TipoFiltro Nombre adds a Parecido match on
            ' the name through TConjunto. Any other value returns every row in the parent scope.
            If Param.TipoFiltro = TParam.Id Then
                qry.Where(New TField("A", "Desperfecto_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                qry.Where(New TField("A", "Desperfecto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            If qry.Open Then
                ' Unlike ListKey, an empty result still returns True, so callers must check _Eof
                ' to tell that nothing matched.
                _Eof = qry.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(qry.Data)
                _MsgError = ""
                ' _Cols is reset rather than loaded, because these rows carry only Id and Nombre
                ' and would lack the columns Record_Load expects.
                _Cols.Initialize()
                Return True
            Else
                Me.Save_Msg(qry.MSG_Error, "List")
                _MsgError = qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Me.Save_Msg(ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads only the first row of _Data.Tables(0) and needs all seven columns present. ListKey
    ''' calls it only after checking that RowCount is greater than zero.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim r As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = r("Emp_Id")
        _Cols.Categoria_Id = r("Categoria_Id")
        _Cols.Subcategoria_Id = r("Subcategoria_Id")
        _Cols.Marca_Id = r("Marca_Id")
        _Cols.Desperfecto_Id = r("Desperfecto_Id")
        _Cols.Nombre = r("Desperfecto_Nombre")
        _Cols.Fec_Actualizacion = r("Desperfecto_Fec_Actualizacion")
        r = Nothing
    End Sub

    ''' <summary>
    ''' Numbers ids per Emp, Categoria, Subcategoria and Marca scope, using the MAX of
    ''' Desperfecto_Id over the rows in that scope. A failed query throws instead of returning a
    ''' flag.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qry As New TQuery(_Transaccion.Conexion)
        qry.Selected(New TMax(New TField("A", "Desperfecto_Id"), "Maximo"))
        qry.From(New TFrom("Taller_Desperfecto", "A", True))
        qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        qry.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Categoria_Id))
        qry.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Subcategoria_Id))
        qry.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Marca_Id))
        If qry.Open Then
            ' With no rows in the scope, MAX yields DBNull, so the first id in a new scope is 1.
            If Not IsDBNull(qry.Data.Rows(0)("Maximo")) Then
                ' The value is taken through late binding on the row object, so a Maximo of 7
                ' returns 8.
                Return qry.Data.Rows(0)("Maximo") + 1
            Else
                Return 1
            End If
        Else
            Throw New Exception(qry.MSG_Error)
        End If
    End Function

#End Region

End Class
