' Bulk-maintains a supplier's article associations for the company and supplier held in _Cols,
' reading and writing through the connection of _Transaccion. The mass-association routine walks
' an input table and, for each article, uses the private existence and association checks to
' decide between updating the supplier row and its agency rows, associating anew, or writing an
' error line to a message table. Other public routines query the lowest-numbered supplier per
' article into _Data, delete one article-supplier association together with its dependent rows,
' and apply costs and discounts inside one transaction. Helpers pass failures upward through
' _MsgError, which callers read after a False or Nothing result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Partial Public Class TArticuloXProveedor
  Inherits TManagerTable

  ''' <summary>
  ''' Asocia articulos masivamente
  ''' </summary>
  ''' <param name="pActualizarExistentes">Indica sie deben actualizarse artculos existentes</param>
  ''' <param name="pDsArticulos">Dataset de artculos</param>
  ''' <returns>Informe de la carga masiva de artculos</returns>
  ''' <remarks>
  ''' Creado:     01/09/2020
  ''' </remarks>
  Public Function Asociar_Articulos_Masivamente(pActualizarExistentes As Boolean, pDsArticulos As DataSet) as DataSet
    Dim ldsMessages As DataSet
    Dim ldtMessages As DataTable
    Dim ldrNewRow As DataRow
    Dim lintArtsAsociados As Integer
    Dim lintArtsActualizados As Integer

    Try
      ldsMessages = New DataSet("Mensajes")
      ldtMessages = New DataTable("Mensajes")
      ldrNewRow = Nothing
      lintArtsAsociados = 0
      lintArtsActualizados = 0

      ' ------------------------------
      ' Define estructura de mensajes
      ' ------------------------------
      ldtMessages.Columns.Add("Mensaje")

      ' Each row of the first table must carry an Articulo column, and rows that get updated also
      ' need Parte, Factor and Costo. Every row produces at most one error line, while successes
      ' only raise the two counters.
      For Each r As DataRow In pDsArticulos.Tables(0).Rows
        ' ---------------------------------------------
        ' Verifica que existe el articulo en Articulos
        ' ---------------------------------------------
        If Verificar_Articulo_Existe(r("Articulo")) Then
          ' ------------------------------------------------------
          ' Verifica que el articulo ya esta asociado al proveedor
          ' ------------------------------------------------------
          _MsgError = ""
          ' _MsgError was emptied just above, so after this call any text in it comes from the
          ' association check itself. An already associated article is silently skipped, with no
          ' count and no message, when pActualizarExistentes is False.
          If Verificar_Articulo_Asociado_Prov(r("Articulo")) Then
            ' ------------------
            ' Actualiza asociado
            ' ------------------
            If pActualizarExistentes Then
              ' The update writes the supplier row first and then every agency row of the
              ' supplier, and the text that goes into the message is whatever the failing step
              ' left in _MsgError.
              If Not Actualizar_Articulo_Asociado(r) Then
                ldrNewRow = ldtMessages.NewRow
                ldrNewRow("Mensaje") = "Error: El artículo " & r("Articulo") & " no fue actualizado. " & _MsgError
                ldtMessages.Rows.Add(ldrNewRow)
              Else
                ' lo cuento como actualizado
                lintArtsActualizados += 1
              End If
            End If
          ElseIf _MsgError <> "" Then
            ' The association check returned False but left text, so the lookup failed and the
            ' article is not associated as new, to avoid a duplicate association.
            ldrNewRow = ldtMessages.NewRow
            ldrNewRow("Mensaje") = "Error: El artículo " & r("Articulo") & " no fue asociado. " & _MsgError
            ldtMessages.Rows.Add(ldrNewRow)
          Else
            ' -------------------
            ' Asocia nuevo
            ' -------------------
            If Not Asociar_Nuevo_Articulo(r) Then
              ldrNewRow = ldtMessages.NewRow
              ldrNewRow("Mensaje") = "Error: El artículo " & r("Articulo") & " no fue asociado. " & _MsgError
              ldtMessages.Rows.Add(ldrNewRow)
            Else
              ' lo cuento como asociado
              lintArtsAsociados += 1
            End If
          End If
        Else
          ' Verificar_Articulo_Existe also returns False, with no error text, when its query does
          ' not open, so that case is reported here as a missing article too.
          ldrNewRow = ldtMessages.NewRow
          ldrNewRow("Mensaje") = "Error: El artículo " & r("Articulo") & " no existe en el catálogo"
          ldtMessages.Rows.Add(ldrNewRow)
        End If
      Next

      ' ----------------------------------------------
      ' Define estructura total de artculos modificados
      ' ----------------------------------------------
      ldrNewRow = ldtMessages.NewRow
      ' Both summary lines are inserted at position 0, so the one inserted last ends up first.
      ldrNewRow("Mensaje") = "Info: En total se modificaron " & lintArtsActualizados.ToString & " artículos asociados al proveedor"
      ldtMessages.Rows.InsertAt(ldrNewRow,0)

      ' ----------------------------------------------
      ' Define estructura total de artculos afectados
      ' ----------------------------------------------
      ldrNewRow = ldtMessages.NewRow
      ' Example: with 3 new, 1 updated and 2 failures the table reads "se asociaron 3", then "se
      ' modificaron 1", then the two error lines in input order.
      ldrNewRow("Mensaje") = "Info: En total se asociaron " & lintArtsAsociados.ToString & " nuevos artículos al proveedor"
      ldtMessages.Rows.InsertAt(ldrNewRow,0)

      ldsMessages.Tables.Add(ldtMessages)
      Asociar_Articulos_Masivamente = ldsMessages
    Catch ex As Exception
      ' On an exception the caller receives Nothing instead of a partial report and must read
      ' _MsgError for the cause.
      _MsgError = ex.Message
      Asociar_Articulos_Masivamente = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Finds, for each article in pArticulos, the supplier with the smallest Prov_Id among suppliers
  ''' whose Prov_Extranjero equals pProvId, and stores Articulo_Id, Prov_Id and Prov_Costo as a new
  ''' table in _Data. It returns False with _MsgError set when the query fails.
  ''' </summary>
  Public Function PrimerProveedorxArticulo(ByVal pEmpId As Integer, ByVal pProvId As Integer, ByVal pArticulos As String) As Boolean
    Try
      Dim lqryQuery As New TQuery(_Transaccion.Conexion)

      lqryQuery.Selected(New TField("P", "Articulo_Id"))
      lqryQuery.Selected(New TField("P", "Prov_Id"))
      ' The window function numbers each article's rows by ascending Prov_Id. For example,
      ' suppliers 7, 3 and 12 for one article get Numero 2, 1 and 3 respectively.
      lqryQuery.Selected(New TField("P", "Prov_Costo, Row_Number() Over(Partition by P.Articulo_Id Order by P.Prov_Id Asc) Numero"))
      lqryQuery.From(New TFrom("Articulo_x_Proveedor", "P", True))
      lqryQuery.From(New TFrom("Proveedor", "R", True))
      lqryQuery.Where(New TField("P", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEmpId))
      ' pArticulos is passed whole to TConjunto as the set for the IN filter, so it must already
      ' be in the form TConjunto accepts.
      lqryQuery.Where(New TField("P", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pArticulos))
      ' These two conditions join the association rows to Proveedor on company and supplier, which
      ' lets the next filter test a Proveedor column.
      lqryQuery.Where(New TField("P", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("R", "Emp_Id"))
      lqryQuery.Where(New TField("P", "Prov_Id"), OperadoresFiltros.IGUAL, New TField("R", "Prov_Id"))
      lqryQuery.Where(New TField("R", "Prov_Extranjero"), OperadoresFiltros.IGUAL, New TValue(pProvId))

      Dim lqryPrincipal As New TQuery(_Transaccion.Conexion)
      lqryPrincipal.Selected(New TField("A", "Articulo_Id"))
      lqryPrincipal.Selected(New TField("A", "Prov_Id"))
      lqryPrincipal.Selected(New TField("A", "Prov_Costo"))
      lqryPrincipal.From(New TFrom(lqryQuery, "A"))
      ' Keeping only Numero 1 leaves exactly one row per article; in the example that is supplier
      ' 3 together with its cost.
      lqryPrincipal.Where(New TField("A", "Numero"), OperadoresFiltros.IGUAL, New TValue(1))

      ' ------------------------------------------------------------------
      ' Abre la consulta, si esta tiene error sale y marca que hubo error
      ' ------------------------------------------------------------------
      If lqryPrincipal.Open Then
        ' Me.Clear runs before the result table is added, so _Data receives the new table right
        ' after the clear.
        Me.Clear()
        _Data.Tables.Add(lqryPrincipal.Data)
        _MsgError = ""
        Return True
      Else
        _MsgError = lqryPrincipal.MSG_Error
        Return False
      End If
    Catch ex As Exception
      Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes the association identified by _Cols.Emp_Id, _Cols.Prov_Id and _Cols.Articulo_Id.
  ''' Bonuses, the supplier's discounts, agency rows and finally the main association are removed in
  ''' that order, and the method stops at the first failure. No transaction is started here, so
  ''' deletes that already ran stay in place when a later one fails.
  ''' </summary>
  Public Function Eliminar_Articulo_Proveedor() As Boolean
    Dim ldltDelete As TDelete
    Try
      ldltDelete = New TDelete(_Transaccion.Conexion)

      ' ---------------------------
      ' Elimina bonificaciones
      ' ---------------------------
      With ldltDelete
        ' A single TDelete is reused for all three deletes, so its table and conditions must be
        ' reset before each use.
        .Clear()
        .Table = "Articulo_Bonificacion"
        .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Prov_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
        .Where(New TField("Articulo_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Articulo_Id))

        If Not .Execute Then
          Call Metodos.Save_Msg(Me, ldltDelete.MSG_Error, "Eliminar_Articulo_Proveedor")
          _MsgError = ldltDelete.MSG_Error
          Return False
        End If
      End With

      ' ---------------------------
      ' Elimina descuentos proveedor
      ' ---------------------------
      If Not Eliminar_Descuentos_Proveedor(_Cols.Prov_Id) Then
        ' Eliminar_Descuentos_Proveedor receives only the supplier id. This line logs the text
        ' that the call left in _MsgError.
        Call Metodos.Save_Msg(Me, _MsgError, "Eliminar_Articulo_Proveedor")
        Return False
      End If

      ' ---------------------------
      ' Elimina asociaciones proveedor agencia
      ' ---------------------------
      With ldltDelete
        .Clear()
        .Table = "Articulo_x_Proveedor_Agencia"
        .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Prov_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
        .Where(New TField("Articulo_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Articulo_Id))

        If .Execute Then
          ' Clearing after success is what empties the command for the final block, which sets its
          ' table and conditions without calling Clear itself.
          .Clear()
        Else
          Call Metodos.Save_Msg(Me, ldltDelete.MSG_Error, "Eliminar_Articulo_Proveedor")
          _MsgError = ldltDelete.MSG_Error
          Return False
        End If
      End With

      ' ---------------------------
      ' Elimina asociaciones proveedor
      ' ---------------------------
      With ldltDelete
        ' The main association row is deleted last, after every dependent row keyed by the same
        ' company, supplier and article.
        .Table = "Articulo_x_Proveedor"
        .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Prov_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
        .Where(New TField("Articulo_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Articulo_Id))

        If .Execute Then
          .Clear()
        Else
          Call Metodos.Save_Msg(Me, ldltDelete.MSG_Error, "Eliminar_Articulo_Proveedor")
          _MsgError = ldltDelete.MSG_Error
          Return False
        End If
      End With

      ' True means all four deletion steps reported success.
      Return True
    Catch ex As Exception
      Call Metodos.Save_Msg(Me, ex.Message, ex.Source)
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Asocia el costo y descuento de artículos
  ''' </summary>
  ''' <remarks>
  ''' Creada 20/05/2022
  ''' </remarks>
  Public Function AxP_Asociar_Costo_Descuento(pArticulos As DataSet) As Boolean
    Dim ldtAgencias As DataTable = Nothing
    Dim lDSMensajes As New DataSet
    Try
      ' All rows share one transaction: an exception at any row rolls back every earlier row, and
      ' Commit runs only after the whole loop.
      _Transaccion.BeginTransaction
      For Each r As DataRow In pArticulos.Tables(0).Rows
        ' With this format "05/03/2022" converts to 5 March 2022, day first, regardless of the
        ' current culture.
        Dim dtfi = New System.Globalization.DateTimeFormatInfo()
        dtfi.ShortDatePattern = "dd/MM/yyyy"
        dtfi.DateSeparator = "/"
        ' Rows whose Mensajes column is non-empty are skipped entirely, with no discount, no cost
        ' change and no agency lookup.
        If r("Mensajes") = "" Then
          ' Agencies are looked up by the row's columns at positions 0 and 2, not by name, so
          ' column order in the input table matters.
          ldtAgencias = Obtener_Agencias(r(0), r(2))
          '  ============================ INICIO DESCUENTO
          If r("ActDesc") = 1 Then
            ' ActDesc and ActCosto act as independent flags: a row may update the discount, the
            ' cost, both or neither. The Boolean results of these calls are not checked, so only
            ' an exception causes a rollback.
            Guardar_Descuento(_Cols.Emp_Id, r("IDProve"), r("id"), r("DescID"), r("DescPorc"), Convert.ToDateTime(r("FecIni"), dtfi), Convert.ToDateTime(r("FecFin"), dtfi), ldtAgencias)
          End If
          '  ============================ FIN DESCUENTO
          '  ============================ INICIO COSTO
          If r("ActCosto") = 1 Then
            Actualizar_Costo(_Cols.Emp_Id, r("IDProve"), r("id"), CType(r("Costo"), Double), ldtAgencias)
          End If
        End If
      Next

      ' Reached only when no exception occurred, so the method returns True even if an individual
      ' save reported False.
      _Transaccion.Commit()
      AxP_Asociar_Costo_Descuento = True
    Catch ex As Exception
      _MsgError = ex.Message
      _Transaccion.RollBack()
      AxP_Asociar_Costo_Descuento = False
    End Try
  End Function

#Region "Metodos Privados"
  ''' <summary>
  ''' Verifica que el artculo exista en el catlogo
  ''' </summary>
  ''' <param name="pArticulo_Id">Cdigo del artculo a verificar</param>
  ''' <returns>Verdadero si el artculo existe, falso en caso contrario</returns>
  ''' <remarks>
  ''' Creado:     01/09/2020
  ''' </remarks>
  Private Function Verificar_Articulo_Existe(pArticulo_Id As String) as Boolean
    Try
      Dim lqry As New TQuery(_Transaccion.Conexion)

      With lqry
        .Selected(New TField("Articulo_Nombre"))
        .From(New TFrom("Articulo_Info", True))
        .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Articulo_Id"), OperadoresFiltros.IGUAL, New TValue(pArticulo_Id))
      End With

      ' False comes back both when the article has no Articulo_Info row for the company and when
      ' the query does not open, which leaves the function's default value.
      If lqry.Open Then
        Verificar_Articulo_Existe = (lqry.RowCount > 0)
      End If
    Catch ex As Exception
      _MsgError = ex.Message
      Verificar_Articulo_Existe = False
    End Try
  End Function

  ''' <summary>
  ''' Verifica que el artculo ya est asociado al proveedor
  ''' </summary>
  ''' <param name="pArticulo_Id">Cdigo del artculo a verificar</param>
  ''' <returns>Verdadero si el articulo ya fue asociado, falso en caso contrario</returns>
  ''' <remarks>
  ''' Creado:     01/09/2020
  ''' </remarks>
  Private Function Verificar_Articulo_Asociado_Prov(pArticulo_Id As String) as Boolean
    Try
      Dim lqry As New TQuery(_Transaccion.Conexion)
      
      With lqry
        .Selected(New TField("Prov_Id"))
        .From(New TFrom("Articulo_x_Proveedor", True))
        .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Prov_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
        .Where(New TField("Articulo_Id"), OperadoresFiltros.IGUAL, New TValue(pArticulo_Id))
      End With

      If lqry.Open Then
        ' If the query fails to open, this returns False and leaves the query error in
        ' _MsgError, so the caller reports it instead of associating the article as new.
        Verificar_Articulo_Asociado_Prov = (lqry.RowCount > 0)
      Else
        _MsgError = lqry.MSG_Error
      End If
    Catch ex As Exception
      _MsgError = ex.Message
      Verificar_Articulo_Asociado_Prov = false
    End Try
  End Function

  ''' <summary>
  ''' Verifica que el articulo ya est asociado a la agencia
  ''' </summary>
  ''' <param name="pAgencia_Id">Cdigo de agencia a verificar</param>
  ''' <param name="pArticulo_Id">Cdigo del artculo a verificar</param>
  ''' <returns>Verdadero si el articulo ya fue asociado, falso en caso contrario</returns>
  ''' <remarks>
  ''' Creado:     01/09/2020
  ''' </remarks>
  Private Function Verificar_Articulo_Asociado_Agencia(pAgencia_Id As Integer, pArticulo_Id As String) as Boolean
    Try
      Dim lqry As New TQuery(_Transaccion.Conexion)
      
      With lqry
        .Selected(New TField("Prov_Id"))
        .From(New TFrom("Articulo_x_Proveedor_Agencia", True))
        .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Prov_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
        .Where(New TField("Agencia_Id"), OperadoresFiltros.IGUAL, New TValue(pAgencia_Id))
        .Where(New TField("Articulo_Id"), OperadoresFiltros.IGUAL, New TValue(pArticulo_Id))
      End With

      ' Matches on company, supplier, agency and article. It returns False when no row is found,
      ' when the query does not open, or on an exception, and only the exception sets _MsgError.
      If lqry.Open Then
        Verificar_Articulo_Asociado_Agencia = (lqry.RowCount > 0)
      End If
    Catch ex As Exception
      _MsgError = ex.Message
      Verificar_Articulo_Asociado_Agencia = false
    End Try
  End Function

  ''' <summary>
  ''' Actualiza las asociaciones de un artculo
  ''' </summary>
  ''' <param name="pDrArticulo">Datarow con datos correctos</param>
  ''' <returns>Verdadero si es exitosa, falso en caso contrario</returns>
  ''' <remarks>
  ''' Creado:     02/09/2020
  ''' </remarks>
  Private Function Actualizar_Articulo_Asociado_Agencia(pDrArticulo As DataRow) as Boolean
    Try
      Dim lupd = New TUpdate(_Transaccion.Conexion)
      Dim lqry As New TQuery(_Transaccion.Conexion)

      ' -------------------------------------------------
      ' Busca todas las agencias del proveedor
      ' -------------------------------------------------
      With lqry
        ' Every agency listed for the supplier in Proveedor_Agencia gets an update, whether or not
        ' the article is already associated with that agency. An UPDATE that matches no row is not
        ' treated as a failure here.
        .Selected(New TField("Agencia_Id"))
        .From(New TFrom("Proveedor_Agencia", True))
        .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Prov_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
      End With
      If lqry.Open Then
        ' -------------------------------------------------
        ' Actualiza la configuracin de la agencia
        ' -------------------------------------------------
        If lqry.RowCount > 0 Then
          For Each dr As DataRow In lqry.Data.Rows
            With lupd
              .Table = "Articulo_x_Proveedor_Agencia"
              .SetValue("AxPA_Parte",            New TValue(pDrArticulo("Parte")))
              .SetValue("AxPA_Factor_Empaque",   New TValue(pDrArticulo("Factor")))
              .SetValue("AxPA_Costo",            New TValue(pDrArticulo("Costo")))
              .SetValue("AxPA_Disponible",       New TValue(True))
              .SetValue("AxPA_Fec_Actualizacion",New TValue(Now))

              .Where(New TField("Emp_Id"),       OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
              .Where(New TField("Prov_Id"),      OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
              .Where(New TField("Agencia_Id"),   OperadoresFiltros.IGUAL, New TValue(dr("Agencia_Id")))
              .Where(New TField("Articulo_Id"),  OperadoresFiltros.IGUAL, New TValue(pDrArticulo("Articulo")))

              If .Execute Then
                ' Clearing after each execution stops one agency's conditions and values from
                ' piling up into the next iteration's statement.
                .Clear
              Else
                _MsgError = .MSG_Error
                Return False
              End If
            End With
          Next
        End If
      End If

      ' True is also returned when the supplier has no agencies or the agency query does not open,
      ' in which case nothing is updated.
      Return True
    Catch ex As Exception
      _MsgError = ex.Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Actualiza las asociaciones de un artculo
  ''' </summary>
  ''' <param name="pDrArticulo">Datarow con datos correctos</param>
  ''' <returns>Verdadero si es exitosa, falso en caso contrario</returns>
  ''' <remarks>
  ''' Creado:     01/09/2020
  ''' </remarks>
  Private Function Actualizar_Articulo_Asociado(pDrArticulo As DataRow) as Boolean
    Try
      ' The supplier row is updated first and the agency rows afterwards. If the supplier update
      ' fails the agencies are not touched, and the agency step's result becomes this method's
      ' result.
      Dim lupd = New TUpdate(_Transaccion.Conexion)
      
      ' --------------------------------
      ' Proveedor
      ' --------------------------------
      With lupd
        .Table = "Articulo_x_Proveedor"
        .SetValue("Prov_Parte",           New TValue(pDrArticulo("Parte")))
        .SetValue("Prov_Factor_Empaque",  New TValue(pDrArticulo("Factor")))
        .SetValue("Prov_Costo",           New TValue(pDrArticulo("Costo")))
        .SetValue("Prov_Disponible",      New TValue(True))
        .SetValue("Prov_Fec_Actualizacion", New TValue(Now))

        .Where(New TField("Emp_Id"),      OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
        .Where(New TField("Prov_Id"),     OperadoresFiltros.IGUAL, New TValue(_Cols.Prov_Id))
        .Where(New TField("Articulo_Id"), OperadoresFiltros.IGUAL, New TValue(pDrArticulo("Articulo")))

        ' A failed supplier update returns at once with the command's error in _MsgError, which
        ' the mass-association loop appends to its message.
        If Not .Execute Then
          _MsgError = .MSG_Error
          Return False
        End If
      End With

      ' --------------------------------
      ' Agencias
      ' --------------------------------
      Return Actualizar_Articulo_Asociado_Agencia(pDrArticulo)
    Catch ex As Exception
      _MsgError = ex.Message
      Return False
    End Try
  End Function
#End Region

End Class
