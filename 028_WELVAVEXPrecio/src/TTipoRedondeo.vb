' Reads and writes rows of the Tipo_Redondeo table, keyed by company (Emp_Id) plus
' Tipo_Redondeo_Id, through the TManagerTable base and its shared transaction connection. The
' _Cols record is the single buffer every operation reads from or writes into, so callers set its
' key fields before calling Insert, Modify, Remove or ListKey. ListKey loads one row into _Cols
' through Record_Load, while List only fills _Data with an Id/Nombre grid and clears _Cols.
' Comprobar passes a company, type and decimal value to the spPrecioRedondeoSelect stored
' procedure and returns its Resultado column. Failures are logged through Save_Msg and copied to
' _MsgError rather than thrown.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TTipoRedondeo
  Inherits TManagerTable
  ''' <summary>
  ''' Current record buffer, replaced wholesale through Col and reset by Initialize in ListKey, List
  ''' and Record_Load.
  ''' </summary>
  Dim _Cols As New TRegTipoRedondeo
  Public Sub New(ByVal pConexion As Acceso_Generico)
    MyBase.New(pConexion)
  End Sub

  Public Property Col() As TRegTipoRedondeo
    Get
      Return _Cols
    End Get
    Set(ByVal value As TRegTipoRedondeo)
      _Cols = value
    End Set
  End Property

  Public Overrides Function Insert() As Boolean
    Try

      Dim mInsert As New TInsert(_Transaccion.Conexion)
      ' The new key is computed and written back into _Cols before the insert, so after success
      ' the caller can read the assigned id from Col; an exception from GetNext_Identity lands in
      ' the Catch below and yields False.
      Me._Cols.TipoRedondeo_Id = CInt(Me.GetNext_Identity)
      mInsert.Table = "Tipo_Redondeo"
      mInsert.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
      mInsert.Into("Tipo_Redondeo_Id", New TValue(Me._Cols.TipoRedondeo_Id))
      mInsert.Into("Tipo_Redondeo_Nombre", New TValue(Me._Cols.Nombre))
      mInsert.Into("Tipo_Redondeo_Escala_Inicial", New TValue(Me._Cols.TipoRedondeo_Escala_Inicial))
      mInsert.Into("Tipo_Redondeo_Escala_Final", New TValue(Me._Cols.TipoRedondeo_Escala_Final))
      mInsert.Into("Tipo_Redondeo_Tipo", New TValue(Me._Cols.TipoRedondeo_Tipo))
      ' The update timestamp comes from the application clock, not from any value in _Cols.
      mInsert.Into("Tipo_Redondeo_Fec_Actualizacion", New TValue(Now))
      If mInsert.Execute() Then
        Return True
      Else
        Save_Msg(Me, mInsert.MSG_Error, "Insert")
        _MsgError = mInsert.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  Public Overrides Function Modify() As Boolean
    Try

      Dim mUpdate As New TUpdate(_Transaccion.Conexion)
      mUpdate.Table = "Tipo_Redondeo"
      ' Only descriptive columns are set; Emp_Id and Tipo_Redondeo_Id stay untouched because they
      ' identify the row in the Where clauses.
      mUpdate.SetValue("Tipo_Redondeo_Nombre", New TValue(Me._Cols.Nombre))
      mUpdate.SetValue("Tipo_Redondeo_Escala_Inicial", New TValue(Me._Cols.TipoRedondeo_Escala_Inicial))
      mUpdate.SetValue("Tipo_Redondeo_Escala_Final", New TValue(Me._Cols.TipoRedondeo_Escala_Final))
      mUpdate.SetValue("Tipo_Redondeo_Tipo", New TValue(Me._Cols.TipoRedondeo_Tipo))
      mUpdate.SetValue("Tipo_Redondeo_Fec_Actualizacion", New TValue(Now))
      mUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
      mUpdate.Where(New TField("Tipo_Redondeo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoRedondeo_Id))
      If mUpdate.Execute() Then
        Return True
      Else
        Save_Msg(Me, mUpdate.MSG_Error, "Modify")
        _MsgError = mUpdate.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try
  End Function

  Public Overrides Function Remove() As Boolean
    Try

      Dim mDelete As New TDelete(_Transaccion.Conexion)
      mDelete.Table = "Tipo_Redondeo"
      ' Both key parts are filtered, so at most the one row of this company and id is deleted.
      mDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
      mDelete.Where(New TField("Tipo_Redondeo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoRedondeo_Id))
      If mDelete.Execute() Then
        Return True
      Else
        Save_Msg(Me, mDelete.MSG_Error, "Remove")
        _MsgError = mDelete.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  Public Overrides Function ListKey() As Boolean
    Try

      Dim mQuery As New TQuery(_Transaccion.Conexion)
      mQuery.Selected(New TField("A", "Emp_Id"))
      mQuery.Selected(New TField("A", "Tipo_Redondeo_Id"))
      mQuery.Selected(New TField("A", "Tipo_Redondeo_Nombre"))
      mQuery.Selected(New TField("A", "Tipo_Redondeo_Escala_Inicial"))
      mQuery.Selected(New TField("A", "Tipo_Redondeo_Escala_Final"))
      mQuery.Selected(New TField("A", "Tipo_Redondeo_Tipo"))
      mQuery.From(New TFrom("Tipo_Redondeo", "A"))
      mQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
      mQuery.Where(New TField("Tipo_Redondeo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoRedondeo_Id))

      If mQuery.Open Then
        ' An empty result is reported as False with Eof set and _Cols reset, so stale values from
        ' an earlier record cannot remain in Col.
        If Not mQuery.RowCount > 0 Then
          Me._Eof = True
          Me._MsgError = "No hay datos"
          Me._Cols.Initialize()
          Return False
        Else
          Me._Eof = False
          ' Clearing before adding makes the new result Tables(0), which is the table Record_Load
          ' reads.
          Me.Clear()
          Me._Data.Tables.Add(mQuery.Data)
          Me.Record_Load()
        End If
        Return True
      Else
        Save_Msg(Me, mQuery.MSG_Error, "ListKey")
        Me._MsgError = mQuery.MSG_Error
        Return False
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      Me._MsgError = ex.Message
      Return False
    End Try
  End Function

  Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
    Try

      Dim mQuery As New TQuery(_Transaccion.Conexion)
      ' Columns are aliased Id and Nombre, so consumers of this list bind to those names rather
      ' than the table column names.
      mQuery.Selected(New TField("A", "Tipo_Redondeo_Id", "Id"))
      mQuery.Selected(New TField("A", "Tipo_Redondeo_Nombre", "Nombre"))
      mQuery.From(New TFrom("Tipo_Redondeo", "A"))
      mQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
      ' The name filter uses a TConjunto value and the code filter a plain TValue; any other
      ' TipoFiltro lists every row of the company.
      If Param.TipoFiltro = TParam.Nombre Then
        mQuery.Where(New TField("Tipo_Redondeo_Nombre"), OperadoresFiltros.Igual, New TConjunto(Param.Nombre))
      ElseIf Param.TipoFiltro = TParam.Codigo Then
        mQuery.Where(New TField("Tipo_Redondeo_ID"), OperadoresFiltros.Igual, New TValue(Param.Id))
      End If
      mQuery.OrdenBy("A", "Tipo_Redondeo_Nombre", TipoOrden.Ascendente)

      If mQuery.Open Then
        ' Unlike ListKey, an empty result still returns True; callers must check Eof to know
        ' whether rows came back.
        Me._Eof = mQuery.RowCount <= 0
        Me.Clear()
        Me._Data.Tables.Add(mQuery.Data)
        Me._MsgError = ""
        Me._Cols.Initialize()
        Return True
      Else
        Save_Msg(Me, mQuery.MSG_Error, "List")
        Me._MsgError = mQuery.MSG_Error
        Return False
      End If

    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      Me._MsgError = ex.Message
      Return False
    End Try
  End Function

  Function Comprobar(pEmpresa As Integer, pTipo_Redondeo As Integer, pValor As Decimal) As Decimal
    Try

      Dim Verificar As Boolean = False
      Dim mStoreProcedure As New TStoreProcedure(_Transaccion.Conexion)
      mStoreProcedure.ResultData = True
      mStoreProcedure.SpName = "spPrecioRedondeoSelect"
      mStoreProcedure.Param(New TValue(pEmpresa), TTipoParamSP.Input)
      mStoreProcedure.Param(New TValue(pTipo_Redondeo), TTipoParamSP.Input)
      mStoreProcedure.Param(New TValue(pValor), TTipoParamSP.Input)


      If mStoreProcedure.Execute Then
        ' The result table is renamed and any earlier Redondeo table is dropped first, since a
        ' DataSet rejects two tables with the same name.
        mStoreProcedure.Data.TableName = "Redondeo"
        If Me._Data.Tables.Contains("Redondeo") Then Me._Data.Tables.Remove("Redondeo")
        Me._Data.Tables.Add(mStoreProcedure.Data)
        ' Only the first row's Resultado is used; if the procedure returns no rows, the index
        ' fails and the Catch returns -1.
        Return CDec(mStoreProcedure.Data.Rows(0).Item("Resultado"))
      Else
        Throw New Exception(mStoreProcedure.MSG_Error)
      End If
    Catch ex As Exception
      Save_Msg(Me, ex.Message, ex.Source)
      Me._MsgError = ex.Message
      ' A failure here rolls back the whole shared transaction, so work done earlier on the same
      ' connection is undone as well.
      Me._Transaccion.RollBack()
      ' -1 is the failure signal, so callers must not treat it as a computed result.
      Return -1
    End Try
  End Function

  Protected Overrides Sub Record_Load()
    _Cols.Initialize()
    With _Data.Tables(0).Rows(0)
      _Cols.Emp_Id = CInt(.Item("Emp_Id"))
      _Cols.TipoRedondeo_Id = CInt(.Item("Tipo_Redondeo_Id"))
      ' Only the name tolerates DBNull, becoming an empty string; a DBNull in any other column
      ' makes its CInt, CDec or CStr conversion throw.
      _Cols.Nombre = IIf(Not IsDBNull(.Item("Tipo_Redondeo_Nombre")), .Item("Tipo_Redondeo_Nombre"), "")
      _Cols.TipoRedondeo_Escala_Inicial = CDec(.Item("Tipo_Redondeo_Escala_Inicial"))
      _Cols.TipoRedondeo_Escala_Final = CDec(.Item("Tipo_Redondeo_Escala_Final"))
      _Cols.TipoRedondeo_Tipo = CStr(.Item("Tipo_Redondeo_Tipo"))
    End With
  End Sub

  'obtiene el siguiente codigo de incremento para la tabla 
  Protected Overrides Function GetNext_Identity() As Long
    ' The next id is the per-company maximum plus one, e.g. a highest Tipo_Redondeo_Id of 7 for
    ' the company gives 8, and a company with no rows gets MAX as DBNull and so 1.
    Dim mQuery As New TQuery(_Transaccion.Conexion)
    mQuery.Selected(New TMax(New TField("A", "Tipo_Redondeo_id"), "Maximo"))
    mQuery.From(New TFrom("Tipo_Redondeo", "A"))
    mQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
    If mQuery.Open Then
      If IsDBNull(mQuery.Data.Rows(0).Item("Maximo")) Then
        Return 1
      Else
        Return CLng(mQuery.Data.Rows(0).Item("Maximo") + 1)
      End If
    Else
      ' The error is thrown instead of returned so that Insert's Catch records it and aborts the
      ' insert.
      Throw New Exception(mQuery.MSG_Error)
    End If
  End Function

End Class
