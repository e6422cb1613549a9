' Loads the observations recorded for the current document into the report data, so that reprints
' show them. Rows from the given table are joined to the observation catalogue and filtered by the
' document key held in _Cols. For each observation of type "Multiple", two further queries fill in
' the chosen custom option's name and the observation's column names. The finished table is added
' to _RegFactura.Detalle. Any query failure is logged and stored in _MsgError instead of being
' raised to the caller.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TDevolucion
    Inherits TManagerTable

#Region "Configuracion Reportes"



    ''' <summary>
    ''' pTabla names the table holding the per-document observation values. Returns True only when
    ''' at least one observation row was found and added; it returns False both when there are no
    ''' rows and on error.
    ''' </summary>
    Private Function Carga_Observaciones_Reimpresion(ByVal pTabla As String) As Boolean
        _MsgError = ""
        Try
            ' Custom and cols are created once and cleared before each use, so the same objects
            ' are reused for every observation row.
            Dim Qrs As New TQuery(_Transaccion.Conexion)
            Dim Custom As New TQuery(_Transaccion.Conexion)
            Dim cols As New TQuery(_Transaccion.Conexion)

            Qrs.Selected(New TField("A", "Emp_Id"))
            Qrs.Selected(New TField("A", "TipoDoc_id"))
            Qrs.Selected(New TField("A", "Suc_Id"))
            Qrs.Selected(New TField("A", "Caja_Id"))
            Qrs.Selected(New TField("A", "Factura_Id"))
            Qrs.Selected(New TField("A", "Observ_Id"))
            Qrs.Selected(New TField("A", "FacObs_Valor"))
            Qrs.Selected(New TField("A", "GrupoObs_Tipo"))
            Qrs.Selected(New TField("B", "Observ_Nombre"))
            Qrs.Selected(New TField("B", "Observ_Tipo"))
            Qrs.Selected(New TField("B", "Observ_Imprime"))
            ' These three placeholder columns only reserve space in the result table, because the
            ' loop below writes into them row by row.
            Qrs.Selected(New TValue("", "Observ_Custom_Nombre"))
            Qrs.Selected(New TValue("", "Texto_RFT"))
            Qrs.Selected(New TValue("", "NombreColumna"))
            Qrs.From(New TFrom(pTabla, "A", True))
            Qrs.From(New TFrom("Factura_observacion", "B", True))
            ' The five key fields from _Cols pick out a single document, and the Observ_Id
            ' condition joins each value to its catalogue entry.
            Qrs.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qrs.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Qrs.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qrs.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Qrs.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            Qrs.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TField("B", "Observ_Id"))
            If Qrs.Open Then
                If Qrs.RowCount > 0 Then
                    ' The report reads this table by the name "Observaciones" once it is added to
                    ' Detalle.
                    Qrs.Data.TableName = "Observaciones"
                    'Recupera valores personalizados de campos 
                    For Each row As DataRow In Qrs.Data.Rows
                        ' For "Multiple" observations, FacObs_Valor holds the id of the selected
                        ' custom option rather than free text.
                        If row("Observ_Tipo") = "Multiple" Then

                            Custom.Clear()
                            Custom.Selected(New TField("A", "Observ_Custom_Nombre", "Nombre"))
                            Custom.From(New TFrom("Factura_Observacion_Custom", "A", True))
                            Custom.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(row("Emp_Id")))
                            Custom.Where(New TField("A", "Observ_Id"), OperadoresFiltros.Igual, New TValue(row("Observ_Id")))
                            Custom.Where(New TField("A", "Observ_Custom_Id"), OperadoresFiltros.Igual, New TValue(row("FacObs_Valor")))
                            If Custom.Open Then
                                If Custom.RowCount > 0 Then
                                    ' Only the first matching custom row supplies the name.
                                    row("Observ_Custom_Nombre") = Custom.Data.Rows(0).Item("Nombre")
                                    'Se consulta el nombre de la columna 
                                    cols.Clear()
                                    ' Distinct is needed because joining custom rows to column
                                    ' rows repeats each column once per custom option of the
                                    ' observation.
                                    cols.Distinct = True
                                    cols.Selected(New TField("C", "Observ_Columna_Id", "Id"))
                                    cols.Selected(New TField("C", "Observ_Columna_Nombre", "Columna"))
                                    cols.From(New TFrom("Factura_Observacion_Custom", "F", True))
                                    cols.From(New TFrom("Factura_Observacion_Columna", "C", True))
                                    cols.Where(New TField("F", "Observ_Id"), OperadoresFiltros.Igual, New TField("C", "Observ_Id"))
                                    cols.Where(New TField("F", "Observ_Id"), OperadoresFiltros.Igual, New TValue(row("Observ_Id")))
                                    If cols.Open Then
                                        If cols.RowCount > 0 Then
                                            For Each fila As DataRow In cols.Data.Rows
                                                ' The first column name replaces the placeholder,
                                                ' and later ones are appended after a pipe. For
                                                ' example, columns Ancho then Alto give
                                                ' "Ancho|Alto".
                                                If row("NombreColumna") = "" Then
                                                    row("NombreColumna") = fila("Columna")
                                                Else
                                                    row("NombreColumna") = row("NombreColumna") & "|" & fila("Columna")
                                                End If
                                            Next
                                        End If
                                    Else
                                        ' Raising here sends the query's error text to the shared
                                        ' handler below.
                                        Throw New Exception(cols.MSG_Error)
                                    End If
                                End If
                            Else
                                Throw New Exception(Custom.MSG_Error)
                            End If

                        End If
                    Next

                    ' The table is attached only after every Multiple row has been filled in.
                    _RegFactura.Detalle.Tables.Add(Qrs.Data)
                    Return True
                Else
                    ' With no rows, the method returns False without logging anything, and
                    ' _MsgError stays cleared.
                    Return False
                End If
            Else
                Throw New Exception(Qrs.MSG_Error)
            End If
        Catch ex As Exception
            ' Every failure is logged through MENSAJES with its source, and its message is kept in
            ' _MsgError for the caller.
            Call MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


#End Region

End Class
