' Manages rows of the Articulo_Bonificacion table, where each row pairs a quantity threshold with
' a bonus for one company, article and provider. Commands are built from TInsert, TUpdate, TDelete
' and TQuery objects over _Transaccion.Conexion. They read their key and value columns from the
' shared _Cols record, so callers set Col before calling any command. Single-row reads fill _Data
' and copy the first row into _Cols through Record_Load, while list reads leave _Cols initialized.
' GuardarBonificaciones replaces the whole set of tiers for one key by deleting them and then
' calling Insert once per table row.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TArticuloBonificacion : Inherits TManagerTable
    ''' <summary>
    ''' The current record. Every command reads its keys and values from here and the read methods
    ''' overwrite it, so it is state shared across calls rather than a per-call parameter.
    ''' </summary>
    Private _Cols As New TRegArticuloBonificacion
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegArticuloBonificacion
        Get
            Return _Cols
        End Get
        Set(value As TRegArticuloBonificacion)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one tier row from _Cols. Emp_Id, Articulo_id, Prov_Id and Cantidad together identify
    ''' the row, since Modify, Remove and ListKey match on those four. Database errors and
    ''' exceptions both end in Save_Msg and _MsgError, so the caller only sees False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim oins As New TInsert(_Transaccion.Conexion)
            oins.Table = "Articulo_Bonificacion"
            oins.Into("emp_id", New TValue(_Cols.Emp_Id))     'Requerido
            oins.Into("Articulo_id", New TValue(_Cols.Articulo_id))     'Req
            oins.Into("Prov_Id", New TValue(_cols.Prov_Id))      'req
            oins.Into("Bonificacion_Cantidad", New TValue(_cols.Cantidad))      'req
            oins.Into("Bonificacion_Bonificacion", New TValue(_cols.Bonificacion))    'req
            ' The update stamp comes from Now on the machine running this code, not from the
            ' database server.
            oins.Into("Bonificacion_Fec_Actualizacion", New TValue(Now))      'req
            If oins.Execute Then
                Return True
            Else
                Save_Msg(Me, oins.MSG_Error, "Insert")
                _MsgError = oins.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the bonus of the tier matched by all four key values in _Cols, and refreshes
    ''' its stamp. The quantity cannot be changed here because it is part of the match, so moving a
    ''' threshold takes a Remove followed by an Insert.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim oupd As New TUpdate(_Transaccion.Conexion)
            oupd.Table = "Articulo_Bonificacion"
            oupd.SetValue("Bonificacion_Bonificacion", New TValue(_cols.Bonificacion))    'req
            oupd.SetValue("Bonificacion_Fec_Actualizacion", New TValue(Now))      'req
            oupd.Where(New TField("emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))     'Requerido

            oupd.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))     'Req
            oupd.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_cols.Prov_Id))      'req
            oupd.Where(New TField("Bonificacion_Cantidad"), OperadoresFiltros.Igual, New TValue(_cols.Cantidad))      'req
            If oupd.Execute Then
                Return True
            Else
                Save_Msg(Me, oupd.MSG_Error, "Modify")
                _MsgError = oupd.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single tier matching all four key values. GuardarBonificaciones matches on only
    ''' three keys to clear every tier of an article.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim odel As New TDelete(_Transaccion.Conexion)
            odel.Table = "Articulo_Bonificacion"
            odel.Where(New TField("emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))     'Requerido
            odel.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))     'Req
            odel.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_cols.Prov_Id))      'req
            odel.Where(New TField("Bonificacion_Cantidad"), OperadoresFiltros.Igual, New TValue(_cols.Cantidad))      'req
            If odel.Execute Then
                Return True
            Else
                Save_Msg(Me, odel.MSG_Error, "Remove")
                _MsgError = odel.MSG_Error
                Return False
            End If
        Catch Ex As Exception
            Save_Msg(Me, Ex.Message, Ex.Source)
            _MsgError = Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one tier by its four key values and, when it is found, replaces _Data with the
    ''' result and copies the row into _Cols. The columns are selected under their own names because
    ''' Record_Load reads them by those names.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim olist As New TQuery(_Transaccion.Conexion)
            olist.Selected(New TField("A", "emp_id"))     'Requerido
            olist.Selected(New TField("A", "Articulo_id"))     'Req
            olist.Selected(New TField("A", "Prov_Id"))      'req
            olist.Selected(New TField("A", "Bonificacion_Cantidad"))      'req
            olist.Selected(New TField("A", "Bonificacion_Bonificacion"))    'req
            olist.From(New TFrom("Articulo_Bonificacion", "A", True))

            olist.Where(New TField("A", "emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))     'Requerido
            olist.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))     'Req
            olist.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_cols.Prov_Id))      'req
            olist.Where(New TField("A", "Bonificacion_Cantidad"), OperadoresFiltros.Igual, New TValue(_cols.Cantidad))      'req
            If olist.Open Then
                If olist.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(olist.Data)
                    Record_Load()
                    Return True
                Else
                    ' On no match _Eof is set, _Cols is reset and the result is False with "No hay
                    ' datos", so False here does not always mean a database error.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, olist.MSG_Error, "ListKey")
                _MsgError = olist.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the tier list for one company and provider, exposing the columns as
    ''' Cantidad and Bonificación. GuardarBonificaciones reads those same names, so an edited copy
    ''' of this table can be saved back. Record_Load is not called because these aliases do not
    ''' match its column names.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim olist As New TQuery(_Transaccion.Conexion)
            olist.Selected(New TField("A", "Bonificacion_Cantidad", "Cantidad"))      'req
            olist.Selected(New TField("A", "Bonificacion_Bonificacion", "Bonificación"))    'req
            olist.From(New TFrom("Articulo_Bonificacion", "A", True))

            olist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))     'Requerido
            olist.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))      'req
            ' With TipoFiltro parAnyo the list narrows to one article, and with parNombre it
            ' narrows by Articulo_Nombre. Any other value leaves only company and provider as
            ' filters, listing the tiers of every article.
            If Param.TipoFiltro = TParam.parAnyo Then
                olist.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))     'Req
            ElseIf Param.TipoFiltro = TParam.parNombre Then
                olist.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Igual, New TValue(Param.Nombre))     'Req
            End If
            If olist.Open Then
                ' An empty result still returns True, so callers check Eof to tell an empty list
                ' from a failure.
                _Eof = (olist.RowCount <= 0)
                Clear()
                _Data.Tables.Add(olist.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, olist.MSG_Error, "List")
                _MsgError = olist.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs the same query as List but returns new records holding only Cantidad and Bonificacion,
    ''' leaving the key fields unset. On failure it returns Nothing rather than an empty list, and
    ''' sets _MsgError without calling Save_Msg.
    ''' </summary>
    Function Lista(ByVal Param As ParamFilter) As List(Of TRegArticuloBonificacion)
        Try


            Dim olist As New TQuery(_Transaccion.Conexion)
            Dim ListReg As New List(Of TRegArticuloBonificacion)
            olist.Selected(New TField("A", "Bonificacion_Cantidad", "Cantidad"))      'req
            olist.Selected(New TField("A", "Bonificacion_Bonificacion", "Bonificación"))    'req
            olist.From(New TFrom("Articulo_Bonificacion", "A", True))


            olist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))     'Requerido
            olist.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))      'req
            If Param.TipoFiltro = TParam.parAnyo Then
                olist.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))     'Req
            ElseIf Param.TipoFiltro = TParam.parNombre Then
                olist.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Igual, New TValue(Param.Nombre))     'Req
            End If
            If olist.Open Then
                ListReg = (From A In olist.Data.Rows
                           Select New TRegArticuloBonificacion With {.Cantidad = A("Cantidad"), .Bonificacion = A("Bonificación")}).ToList
            Else
                Throw New Exception(olist.MSG_Error)
            End If
            Return ListReg
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces all tiers of the company, article and provider in _Cols with the rows of pData,
    ''' which needs Cantidad and Bonificación columns. The delete matches three keys, not four, so
    ''' every existing tier is removed before the inserts.
    ''' </summary>
    Public Function GuardarBonificaciones(pData As DataTable) As Boolean
        Try
            ' The delete and the inserts share one transaction, so a failed insert keeps the old tiers.
            _Transaccion.BeginTransaction()
            Dim odel As New TDelete(_Transaccion.Conexion)
            odel.Table = "Articulo_Bonificacion"
            odel.Where(New TField("emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))     'Requerido
            odel.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))     'Req
            odel.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(_cols.Prov_Id))      'req
            If odel.Execute Then
                For Each Reg As DataRow In pData.Rows
                    ' _Cols is overwritten for each row, so after the call it holds the last row's
                    ' values rather than what the caller set.
                    _Cols.Cantidad = Reg("Cantidad")
                    _Cols.Bonificacion = Reg("Bonificación")
                    ' A failed Insert is turned into an exception so that the Catch below rolls
                    ' back the delete as well.
                    If Not Insert() Then Throw New Exception(_MsgError)
                Next
                ' The result is False as soon as one Insert fails. That Insert records its own
                ' failure in _MsgError.
                _Transaccion.Commit()
                Return True
            Else
                Save_Msg(Me, odel.MSG_Error, "GuardarBonificaciones")
                _MsgError = odel.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Inserts each row of pData through Insert without deleting existing tiers and without
    ''' beginning, committing or rolling back a transaction. It stops at the first failed row, and
    ''' rows inserted before that are not undone here.
    ''' </summary>
    Public Function GuardarBonificacionesPorRegistro(pData As DataTable) As Boolean
        Try
            For Each Reg As DataRow In pData.Rows
                _Cols.Cantidad = Reg("Cantidad")
                _Cols.Bonificacion = Reg("Bonificación")
                If Not Insert() Then Return False
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Finds the smallest tier whose threshold is at least _Cols.Cantidad and loads it into _Cols
    ''' through Record_Load. The bonus column is replaced by the expression X, which is aliased back
    ''' to Bonificacion_Bonificacion so that Record_Load stores it in _Cols.Bonificacion.
    ''' </summary>
    Public Function ObtieneSiguienteBonificacion() As Boolean
        Try
            Dim olist As New TQuery(_Transaccion.Conexion)
            ' X is Cantidad Mod the tier threshold, passed through TRound with the arguments
            ' shown, plus the tier bonus. Example: Cantidad 7 with tiers at 5 and 10 (bonus 2)
            ' skips 5 and picks 10. That gives 7 Mod 10 = 7, a whole number, plus 2 = 9.
            Dim X As New TExpOperation(New TRound(New TExpOperation(New TValue(_cols.Cantidad), OperacionExp.Mod, New TField("A", "Bonificacion_Cantidad")), 0, 1), OperacionExp.Suma, New TField("A", "Bonificacion_Bonificacion"), "Bonificacion_Bonificacion")
            ' Top 1 together with the ascending order on the threshold is what picks the smallest
            ' qualifying tier. Without the order, any qualifying row could come back.
            olist.Top = 1
            olist.Selected(New TField("A", "Emp_id"))     'Requerido
            olist.Selected(New TField("A", "Articulo_id"))     'Req
            olist.Selected(New TField("A", "Prov_Id"))      'req
            olist.Selected(New TField("A", "Bonificacion_Cantidad"))      'req
            olist.Selected(X)    'req
            olist.From(New TFrom("Articulo_Bonificacion", "A", True))

            olist.Where(New TField("A", "emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))     'Requerido
            olist.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))     'Req
            olist.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_cols.Prov_Id))      'req
            olist.Where(New TField("A", "Bonificacion_Cantidad"), OperadoresFiltros.MayorOIgual, New TValue(_cols.Cantidad))      'req
            olist.OrdenBy(New TField("A", "Bonificacion_Cantidad"), TipoOrden.Ascendente)
            If olist.Open Then
                If olist.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(olist.Data)
                    Record_Load()
                    Return True
                Else
                    ' When no tier reaches the quantity, _Cols is reset, so the Cantidad the
                    ' caller set is lost as well.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, olist.MSG_Error, "ObtieneSiguienteBonificacion")
                _MsgError = olist.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data's first table into _Cols by column name. Callers must first
    ''' fill _Data with at least one row from a query that selects emp_id, Articulo_id, Prov_Id,
    ''' Bonificacion_Cantidad and Bonificacion_Bonificacion under those names.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("emp_id")     'Requerido
            _Cols.Articulo_id = .Item("Articulo_id")     'Req
            _Cols.Prov_Id = .Item("Prov_Id")      'req
            _Cols.Cantidad = .Item("Bonificacion_Cantidad")      'req
            _Cols.Bonificacion = .Item("Bonificacion_Bonificacion")    'req
        End With
    End Sub

    ''' <summary>
    ''' Always returns 1. Insert takes every key column from _Cols and does not call it.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1      'Secuencial
    End Function

End Class
