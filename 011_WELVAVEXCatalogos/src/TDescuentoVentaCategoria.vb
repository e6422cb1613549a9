''' <summary>
''' Maps one record of the Descuento_Venta_Categoria table between the database and the in-memory
''' row `_Cols`, using the query builders from AccesoDatos on the inherited transaction's
''' connection. Callers fill `Col` first. Insert, Modify and Remove then write from it. ListKey,
''' List and Lista read rows filtered by its key values. ListKey copies the first match back into
''' `_Cols` through Record_Load, while List leaves the rows in the inherited `_Data` set. Every
''' method catches its own exceptions, logs them with Save_Msg, keeps the text in `_MsgError`, and
''' reports failure as False or Nothing instead of throwing.
''' </summary>
Public Class TDescuentoVentaCategoria : Inherits WELVAVEX.AccesoTablas.TManagerTable
  ''' <summary>
  ''' Single record shared by every method: writes take column values from it, queries take their
  ''' filter values from it, and ListKey, List and Record_Load overwrite or reset it.
  ''' </summary>
  Private _Cols As New WELVAVEX.AccesoTablas.TRegDescuentoVentaCategoria

  Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
    MyBase.new(pConexion)
  End Sub
  ''' <summary>
  ''' Assigning a new object here replaces the record that all later Insert, Modify, Remove and list
  ''' calls read, so set it before calling them.
  ''' </summary>
  Public Property Col() As WELVAVEX.AccesoTablas.TRegDescuentoVentaCategoria
    Get
      Return _Cols
    End Get
    Set(value As WELVAVEX.AccesoTablas.TRegDescuentoVentaCategoria)
      _Cols = value
    End Set
  End Property

  ''' <summary>
  ''' Builds one INSERT from `_Cols` covering every column except Consecutivo, which this method
  ''' never supplies, and stamps the update date.
  ''' </summary>
  Public Overrides Function Insert() As Boolean
    Dim Ok As Boolean
    Try
      Dim Tabla As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
      Tabla.Table = "Descuento_Venta_Categoria"

      Tabla.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
      Tabla.Into("Descuento_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Descuento_Id))
      Tabla.Into("Categoria_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
      Tabla.Into("SubCategoria_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.SubCategoria_Id))
      Tabla.Into("SubCategoria2_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.SubCategoria2_Id))
      Tabla.Into("SubCategoria3_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.SubCategoria3_Id))
      Tabla.Into("SubCategoria4_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.SubCategoria4_Id))
      ' The record property Porcentaje feeds the column Porcentaje_Contado; every read path in
      ' this class maps that column back to Porcentaje.
      Tabla.Into("Porcentaje_Contado", New WELVAVEX.AccesoDatos.TValue(_Cols.Porcentaje))
      Tabla.Into("Porcentaje_Credito", New WELVAVEX.AccesoDatos.TValue(_Cols.Porcentaje_Credito))
      ' Now is taken from the machine running this code, whereas Modify stamps the same column
      ' with the database's GetDate(), so the two writes can use different clocks.
      Tabla.Into("Descuento_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TValue(Now))


      ' A False from Execute is not an exception: the builder's message is logged and copied to
      ' `_MsgError`, and the method returns False.
      If Tabla.Execute Then
        Ok = True
      Else
        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Insert")
        _MsgError = Tabla.MSG_Error
        Ok = False
      End If

    Catch ex As Exception
      WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Ok = False
    End Try
    Return Ok
  End Function
  ''' <summary>
  ''' Updates only the two percentages and the date. The row is located by Emp_Id, Descuento_Id and
  ''' Consecutivo, so Consecutivo must already be in `_Cols`, for example from ListKey or Lista.
  ''' Category columns are left unchanged.
  ''' </summary>
  Public Overrides Function Modify() As Boolean
    Dim Ok As Boolean
    Try
      Dim Tabla As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
      With Tabla
        Tabla.Table = "Descuento_Venta_Categoria"
        .SetValue("Porcentaje_Contado", New WELVAVEX.AccesoDatos.TValue(_Cols.Porcentaje))
        .SetValue("Porcentaje_Credito", New WELVAVEX.AccesoDatos.TValue(_Cols.Porcentaje_Credito))
        ' Wrapped in TField, the form used for column names, rather than TValue, so GetDate() is
        ' handed to the builder as an expression and not as a data value.
        .SetValue("Descuento_Fec_Actualizacion", New WELVAVEX.AccesoDatos.TField("GetDate()"))
        .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("Descuento_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Descuento_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("Consecutivo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Consecutivo))
      End With
      ' Only the Execute result is checked here; no affected-row count is read, unlike Remove.
      If Tabla.Execute Then
        Ok = True
      Else
        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Modify")
        _MsgError = Tabla.MSG_Error
        Ok = False
      End If
    Catch ex As Exception
      WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Ok = False
    End Try
    Return Ok
  End Function
  ''' <summary>
  ''' Deletes by the same three-column key as Modify. If rows went away, it records the deletion
  ''' through TBitTablaBorrar with the table name and Consecutivo. Both failure paths throw, so a
  ''' single catch logs the message and returns False.
  ''' </summary>
  Public Overrides Function Remove() As Boolean
    Try
      Dim Tabla As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)

      With Tabla
        Tabla.Table = "Descuento_Venta_Categoria"
        .Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("Descuento_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Descuento_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("Consecutivo"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Consecutivo))
      End With
      If Tabla.Execute Then
        ' With zero rows deleted, no log entry is written and the method still returns True. For
        ' example, a Consecutivo that matches nothing gives RowAfected 0, which leads straight to
        ' Return True.
        If Tabla.RowAfected > 0 Then
          Dim oBitBorrar As New Catalogos.TBitTablaBorrar(Me._Transaccion.Conexion)
          oBitBorrar.Col.Tabla_Nombre = "Descuento_Venta_Categoria"
          oBitBorrar.Col.Consecutivo = _Cols.Consecutivo
          ' If this log insert fails after the delete has executed, the method returns False even
          ' though the DELETE already ran on the connection.
          If Not oBitBorrar.Insert() Then
            Throw New Exception(oBitBorrar.MSG_Error)
          End If
        End If
      Else
        Throw New Exception(Tabla.MSG_Error)
      End If
      Return True
    Catch ex As Exception
      WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Filters by Emp_Id, Descuento_Id and Categoria_Id taken from `_Cols`, then loads the first
  ''' matching row into `_Cols`. It selects all ten columns that Record_Load reads.
  ''' </summary>
  Public Overrides Function ListKey() As Boolean

    Try
      Dim Tabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
      With Tabla
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Descuento_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"))

        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria2_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria3_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria4_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Porcentaje_Contado"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Porcentaje_Credito"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))

        .From(New WELVAVEX.AccesoDatos.TFrom("Descuento_Venta_Categoria", "A", True))

        .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("A", "Descuento_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Descuento_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
      End With
      If Tabla.Open Then
        ' With 3 matches, `_Eof` becomes False, the result table is added to `_Data`, `_Cols`
        ' takes the first row, and the method returns True. With 0 matches, `_Eof` becomes True,
        ' `_MsgError` is set to "No hay datos", `_Cols` is reset, and it returns False, the same
        ' return value as a query error.
        If Tabla.RowCount > 0 Then
          _Eof = False
          MyBase.Clear()
          ' Record_Load reads Tables(0).Rows(0), so this table must be added before that call.
          _Data.Tables.Add(Tabla.Data)
          Record_Load()
          Return True
        Else
          _Eof = True
          _MsgError = "No hay datos"
          _Cols.Initialize()
          Return False
        End If
      Else
        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "ListKey")
        _MsgError = Tabla.MSG_Error
        Return False
      End If
    Catch ex As Exception
      WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Uses the same three filters as ListKey and does not read Param. It returns every match in
  ''' `_Data` but selects neither Porcentaje_Credito nor Consecutivo.
  ''' </summary>
  Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

    Try
      Dim Tabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
      With Tabla
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Descuento_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria2_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria3_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria4_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Porcentaje_Contado"))
        .From(New WELVAVEX.AccesoDatos.TFrom("Descuento_Venta_Categoria", "A", True))

        .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("A", "Descuento_ID"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Descuento_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Categoria_Id))
      End With
      If Tabla.Open Then
        ' An empty result is not a failure here. RowCount 0 sets `_Eof` to True, and the method
        ' still clears `_MsgError` and returns True.
        _Eof = CBool(IIf(Tabla.RowCount <= 0, True, False))
        MyBase.Clear()
        _Data.Tables.Add(Tabla.Data)
        _MsgError = ""
        ' `_Cols` is reset after the query, so the filter values used by this call are no longer
        ' held in it.
        _Cols.Initialize()
        Return True
      Else
        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "List")
        _MsgError = Tabla.MSG_Error
        Return False
      End If
    Catch ex As Exception
      WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try

  End Function
  ''' <summary>
  ''' Filters only by Emp_Id and Descuento_Id, ignores Param, and returns typed records instead of
  ''' filling `_Data`. Zero rows give an empty list, while a failed query or an exception gives
  ''' Nothing, so callers must check for both.
  ''' </summary>
  Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegDescuentoVentaCategoria)
    Try
      Dim Tabla As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
      Dim oLista As New List(Of WELVAVEX.AccesoTablas.TRegDescuentoVentaCategoria)
      With Tabla
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Descuento_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Categoria_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria2_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria3_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "SubCategoria4_Id"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Porcentaje_Contado"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Porcentaje_Credito"))
        .Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))

        .From(New WELVAVEX.AccesoDatos.TFrom("Descuento_Venta_Categoria", "A", True))

        .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id))
        .Where(New WELVAVEX.AccesoDatos.TField("A", "Descuento_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(_Cols.Descuento_Id))

      End With
      If Tabla.Open Then
        If Tabla.RowCount > 0 Then
          ' CInt and CDbl throw on a DBNull column value, and any such throw sends control to the
          ' catch, so the whole call returns Nothing rather than a partial list.
          oLista = (From A In Tabla.Data.Rows
                  Select New WELVAVEX.AccesoTablas.TRegDescuentoVentaCategoria With {
                       .Emp_Id = CInt(A("Emp_ID")),
                       .Descuento_Id = CInt(A("Descuento_ID")),
                       .Categoria_Id = CInt(A("Categoria_Id")),
                       .SubCategoria_Id = CInt(A("SubCategoria_Id")),
                        .SubCategoria2_Id = CInt(A("SubCategoria2_Id")),
                         .SubCategoria3_Id = CInt(A("SubCategoria3_Id")),
                          .SubCategoria4_Id = CInt(A("SubCategoria4_Id")),
                       .Porcentaje = CDbl(A("Porcentaje_Contado")),
                       .Consecutivo = CInt(A("Consecutivo")),
                       .Porcentaje_Credito = CDbl(A("Porcentaje_Credito"))
                  }).ToList
        End If
      Else
        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tabla.MSG_Error, "Lista")
        _MsgError = Tabla.MSG_Error
        oLista = Nothing
      End If
      Return oLista
    Catch ex As Exception
      WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Resets `_Cols` and copies the first row of the first table in `_Data` into it. The table must
  ''' contain all ten columns read here, as ListKey's result does; List's result lacks
  ''' Porcentaje_Credito and Consecutivo.
  ''' </summary>
  Protected Overrides Sub Record_Load()
    Call _Cols.Initialize()
    With _Data.Tables(0).Rows(0)

      _Cols.Emp_Id = CInt(.Item("Emp_Id"))
      _Cols.Descuento_Id = CInt(.Item("Descuento_Id"))
      _Cols.Categoria_Id = CInt(.Item("Categoria_Id"))
      _Cols.SubCategoria_Id = CInt(.Item("SubCategoria_Id"))
      _Cols.SubCategoria2_Id = CInt(.Item("SubCategoria2_Id"))
      _Cols.SubCategoria3_Id = CInt(.Item("SubCategoria3_Id"))
      _Cols.SubCategoria4_Id = CInt(.Item("SubCategoria4_Id"))
      _Cols.Porcentaje = CDbl(.Item("Porcentaje_Contado"))
      _Cols.Porcentaje_Credito = CDbl(.Item("Porcentaje_Credito"))
      _Cols.Consecutivo = CInt(.Item("Consecutivo"))
    End With
  End Sub

  ''' <summary>
  ''' Returns the constant 1 for every call; this override does not compute an identity from the
  ''' table.
  ''' </summary>
  Protected Overloads Overrides Function GetNext_Identity() As Long
    Return 1
  End Function

End Class
