' Part of TCargaXTabla (a TManagerTable) holding data-access helpers that build TUpdate, TDelete
' and TQuery statements on the shared _Transaccion.Conexion. ModificarRow builds an update for any
' named table from caller-supplied column/value pairs. It then adds the default values that
' ConsultarValorDefectoColumna reads from the CX_Tabla_Columna metadata, and finally adds the
' caller's where conditions. The other methods check that metadata for emp_id or usuario_id
' columns, deactivate or delete rows in related tables, and list non-CEDI branches. Every method
' catches exceptions, logs them with MENSAJES.Metodos.Save_Msg, stores the message in _MsgError
' and returns a failure value: False, Nothing, or the message text where success is "".
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros

Partial Public Class TCargaXTabla
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True only when the update executes. The SetValue calls come in a fixed order: caller
    ''' pairs first, then metadata defaults, then the where conditions. If pListaWheres is empty,
    ''' this method adds no filter at all.
    ''' </summary>
    Public Function ModificarRow(ByVal pBD_Id As Int32, ByVal pTabla_Id As Int32, ByVal pTabla As String, ByVal pListaUpdate As List(Of TRegCXTablaInsertUpdate), ByVal pListaWheres As List(Of TWhere)) As Boolean
        Try
            ' An empty result is treated as "the table has no identity column", which selects the
            ' second loop below.
            Dim lColId As String = Tabla_Contiene_Columna_Identity(pTabla)
            Dim lUpdate As New TUpdate(_Transaccion.Conexion)
            lUpdate.Table = pTabla
            'asigna los valores del registro
            If lColId <> "" Then
                For Each lCol As TRegCXTablaInsertUpdate In pListaUpdate
                    ' The identity column is never written, even if the caller includes it in
                    ' pListaUpdate.
                    If lColId <> lCol.Key Then
                        ' A Nothing value is sent as an empty string rather than as a null.
                        lUpdate.SetValue(lCol.Key, New TValue(IIf(IsNothing(lCol.Value), "", lCol.Value)))
                    End If
                Next
            Else
                For Each lCol As TRegCXTablaInsertUpdate In pListaUpdate
                    lUpdate.SetValue(lCol.Key, New TValue(IIf(IsNothing(lCol.Value), "", lCol.Value)))
                Next
            End If

            'valores etiquetas
            Dim lRegCols As List(Of TRegCXTablaColumna) = ConsultarValorDefectoColumna(pBD_Id, pTabla_Id)
            ' ConsultarValorDefectoColumna returns Nothing both when no columns match and when its
            ' query fails. Either way the update still runs, just without defaults.
            If Not IsNothing(lRegCols) Then
                If lRegCols.Count > 0 Then
                    For Each lCol As TRegCXTablaColumna In lRegCols
                        ' The text getdate() is compared after ToLower, so "GETDATE()" also
                        ' matches. It is passed as a TField so it goes in as an expression, while
                        ' any other default, e.g. "N/A", goes in as a literal TValue.
                        lUpdate.SetValue(lCol.Nombre_Tabla, IIf(lCol.ValorPorDefecto.ToLower = "getdate()", New TField(lCol.ValorPorDefecto), New TValue(lCol.ValorPorDefecto)))
                    Next
                End If
            End If

            'los where
            For Each pWhere As TWhere In pListaWheres
                lUpdate.Where(pWhere)
            Next

            ' A failed Execute is turned into an exception so it takes the same logging path as
            ' any other error.
            If lUpdate.Execute = False Then Throw New Exception(lUpdate.MSG_Error)
            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the columns of the given table that are not loaded from the source (Columna_Cargar =
    ''' 0) and have a non-empty default. It returns Nothing, never an empty list, when no row
    ''' matches, when Open fails, or on an exception.
    ''' </summary>
    Public Function ConsultarValorDefectoColumna(ByVal pBD_Id As Int32, ByVal pTabla_Id As Int32) As List(Of TRegCXTablaColumna)
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            With query
                .Selected(New TField("A", "Columna_Nombre_Tabla"))
                .Selected(New TField("A", "Columna_Tipo"))
                .Selected(New TField("A", "Columna_ValorxDefecto"))
                .From(New TFrom("CX_Tabla_Columna", "A", True))
                .Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(pBD_Id))
                .Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla_Id))
                .Where(New TField("A", "Columna_Cargar"), OperadoresFiltros.Igual, New TValue(0))
                .Where(New TField("A", "Columna_ValorxDefecto"), OperadoresFiltros.Diferente, New TValue(""))
                If .Open Then
                    If .RowCount > 0 Then
                        Dim lRetorno As New List(Of TRegCXTablaColumna)
                        ' Each row is read by column name into Tipo_Dato, Nombre_Tabla and
                        ' ValorPorDefecto.
                        lRetorno = .Data.Rows.Cast(Of Object).Select(Function(A) New TRegCXTablaColumna With {.Tipo_Dato = A("Columna_Tipo"), .Nombre_Tabla = A("Columna_Nombre_Tabla"), .ValorPorDefecto = A("Columna_ValorxDefecto")}).ToList
                        Return lRetorno
                    End If
                End If
            End With
            Return Nothing
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when the table's metadata lists a column named emp_id, compared in lower case, so
    ''' "Emp_Id" also matches. A failed query also yields False, so only _MsgError tells a failure
    ''' from a missing column.
    ''' </summary>
    Public Function ConsultaTablaTieneColumnaEmpresa(ByVal pBD_Id As Int32, ByVal pTabla_Id As Int32) As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            With query
                .Selected(New TField("A", "Columna_Nombre_Tabla"))
                .Selected(New TField("A", "Columna_Tipo"))
                .Selected(New TField("A", "Columna_ValorxDefecto"))
                .From(New TFrom("CX_Tabla_Columna", "A", True))
                .Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(pBD_Id))
                .Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla_Id))
                ' The field is given as a raw SQL expression so the lowering happens in the
                ' database.
                .Where(New TField("Lower(A.Columna_Nombre_Tabla)"), OperadoresFiltros.Igual, New TValue("emp_id"))
                If .Open Then
                    Return .RowCount > 0
                End If
            End With
            Return False
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same check as the emp_id one, but for a column named usuario_id, with the same False result
    ''' on failure.
    ''' </summary>
    Public Function ConsultaTablaTieneColumnaUsuarioId(ByVal pBD_Id As Int32, ByVal pTabla_Id As Int32) As Boolean
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            With query
                .Selected(New TField("A", "Columna_Nombre_Tabla"))
                .From(New TFrom("CX_Tabla_Columna", "A", True))
                .Where(New TField("A", "BD_id"), OperadoresFiltros.Igual, New TValue(pBD_Id))
                .Where(New TField("A", "Tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla_Id))
                .Where(New TField("Lower(A.Columna_Nombre_Tabla)"), OperadoresFiltros.Igual, New TValue("usuario_id"))
                If .Open Then
                    Return .RowCount > 0
                End If
            End With
            Return False
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Afiliado_Activo to 0 for every affiliate row of the given agreement. Returns "" on
    ''' success, otherwise the error message.
    ''' </summary>
    Public Function InactivarConveniosAfiliados(ByVal pConvenio_Id As Int32) As String
        Try
            Dim lQ As New TUpdate(_Transaccion.Conexion)
            lQ.Table = "Convenio_Afiliado"
            lQ.SetValue("Afiliado_Activo", New TValue(0))
            lQ.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(pConvenio_Id))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return ""

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' No Where is added, so the update applies to every row of Aseguradora_Poliza_Afiliado.
    ''' Returns "" on success or the error message.
    ''' </summary>
    Public Function InactivarPolizaAfiliados() As String
        Try
            Dim lQ As New TUpdate(_Transaccion.Conexion)
            lQ.Table = "Aseguradora_Poliza_Afiliado"
            lQ.SetValue("Afiliado_Activo", New TValue(0))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return ""

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Deletes all article rows linked to the given Convenio_Id. Returns "" on success or the error
    ''' message.
    ''' </summary>
    Public Function Eliminar_Articulos_Convenio(ByVal pId As Int32) As String
        Try
            Dim lQ As New TDelete(_Transaccion.Conexion)
            lQ.Table = "Convenio_x_Articulo"
            lQ.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(pId))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return ""

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sets Poliza_Activa to 0 on every policy of the given insurer. Returns "" on success or the
    ''' error message.
    ''' </summary>
    Public Function InactivarPoliza(ByVal pAseguradora_Id As Int32) As String
        Try
            Dim lQ As New TUpdate(_Transaccion.Conexion)
            lQ.Table = "Aseguradora_Poliza"
            lQ.SetValue("Poliza_Activa", New TValue(0))
            lQ.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(pAseguradora_Id))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return ""

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Deletes every Aseguradora_Articulo row of the insurer. True on success, False with _MsgError
    ''' set otherwise.
    ''' </summary>
    Public Function Eliminar_Articulos_X_Aseguradora(ByVal pAseguradora_Id As Int32) As Boolean
        Try
            Dim lQ As New TDelete(_Transaccion.Conexion)
            lQ.Table = "Aseguradora_Articulo"
            lQ.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(pAseguradora_Id))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every Articulo_x_Proveedor row whose Prov_Id matches. True on success, False with
    ''' _MsgError set otherwise.
    ''' </summary>
    Public Function Eliminar_Articulos_X_Proveedor(ByVal pProveedor_Id As Int32) As Boolean
        Try
            Dim lQ As New TDelete(_Transaccion.Conexion)
            lQ.Table = "Articulo_x_Proveedor"
            lQ.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProveedor_Id))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same as the plain supplier delete, but on the per-agency table Articulo_x_Proveedor_Agencia,
    ''' also keyed on Prov_Id.
    ''' </summary>
    Public Function Eliminar_Articulos_X_Proveedor_Agencia(ByVal pProveedor_Id As Int32) As Boolean
        Try
            Dim lQ As New TDelete(_Transaccion.Conexion)
            lQ.Table = "Articulo_x_Proveedor_Agencia"
            lQ.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProveedor_Id))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the supplier's rows from Articulo_Bonificacion by Prov_Id. True on success, False
    ''' otherwise.
    ''' </summary>
    Public Function Eliminar_Articulos_X_Proveedor_Bonificacion(ByVal pProveedor_Id As Int32) As Boolean
        Try
            Dim lQ As New TDelete(_Transaccion.Conexion)
            lQ.Table = "Articulo_Bonificacion"
            lQ.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProveedor_Id))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Both conditions are added, so only goals matching the period string and the company are
    ''' removed. For example, goals of the same period for another Emp_Id stay.
    ''' </summary>
    Public Function Eliminar_Metas_X_Periodo(ByVal pPeriodo As String, ByVal pEmpresa As Int32) As Boolean
        Try
            Dim lQ As New TDelete(_Transaccion.Conexion)
            lQ.Table = "Sucursal_Meta"
            lQ.Where(New TField("Periodo"), OperadoresFiltros.Igual, New TValue(pPeriodo))
            lQ.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            If lQ.Execute = False Then Throw New Exception(lQ.MSG_Error)
            Return True

        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the branches of the company whose ids are in pSucursal_Ids and whose Suc_Cedi is 0.
    ''' It returns Nothing when none match or the query fails.
    ''' </summary>
    Public Function Consultar_Sucursales_CEDI_Carga_Masiva(ByVal pEmp_Id As Int32, ByVal pSucursal_Ids As String) As List(Of TRegSucursal)
        Try
            Dim query As New TQuery(_Transaccion.Conexion)
            'selecciona campos
            With query
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Suc_Nombre"))
                .From(New TFrom("Sucursal", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                ' The id list is handed to TConjunto as a single string to build the En (in) set.
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(pSucursal_Ids))
                ' An En filter with the single value 0 keeps only rows with Suc_Cedi equal to 0.
                .Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.En, New TValue(0))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Columns are converted with CType, so Suc_Id must convert to Int32 and
                        ' Suc_Nombre to String.
                        Return .Data.Rows.Cast(Of Object).Select(Function(A) New TRegSucursal With {.Nombre = CType(A("Suc_Nombre"), String), .Suc_Id = CType(A("Suc_Id"), Int32)}).ToList
                    End If
                End If
            End With
            Return Nothing
        Catch ex As Exception
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
