' Keeps an article's status consistent across related tables when its per-branch record changes.
' Actualizar_Estado reads the stored active and sales-active flags for the current company, branch
' and article. It compares them with the new values held in _Cols. Only the flags that differ are
' pushed down: the active flag goes to the per-warehouse and per-purchase rows, and the sales flag
' goes to the per-supplier and per-supplier-agency rows. All statements run on the connection of
' _Transaccion, and any failure is reported through _MsgError and a False result.
Imports WELVAVEX.AccesoTablas
Imports System.Data
Imports WELVAVEX.AccesoDatos

Partial Public Class TArticuloXSucursal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Lógica de Negocios"

    ''' <summary>
    ''' Returns True when nothing needed changing or every needed update succeeded. The check
    ''' compares against the stored row, so it detects a change only while Articulo_x_Sucursal still
    ''' holds the old values. If the branch row is written first, nothing propagates.
    ''' </summary>
    Private Function Actualizar_Estado() As Boolean
        Try
            'Averiguamos cuales están en nuevo estado
            Dim ConsultaSql As New TQuery(_Transaccion.Conexion)
            With ConsultaSql
                .Selected(New TField("AxS_Activo"))
                .Selected(New TField("AxS_Activo_Venta"))
                .From(New TFrom("Articulo_x_Sucursal", True))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

                ' A failed open is an error, not an empty result; the query's own message is
                ' passed on.
                If .Open Then
                    ' With no stored row there is no previous state to compare against, so the
                    ' method reports success without touching other tables.
                    If .RowCount > 0 Then
                        ' A single update builder is reused for up to four statements, and it is
                        ' cleared before each one.
                        Dim Act_Concretas As New TUpdate(_Transaccion.Conexion)
                        ' For example, if the stored AxS_Activo differs from the new _Cols.Activo,
                        ' both the warehouse and purchase rows of this article in this branch
                        ' receive the new value and a fresh update time.
                        If ConsultaSql.Data.Rows(0).Item("AxS_Activo") <> _Cols.Activo Then
                            With Act_Concretas
                                'Actualizamos los estados en Artículos por Bodega
                                .Clear()
                                .Table = "Articulo_x_Bodega"
                                .SetValue("AxB_Activo", New TValue(_Cols.Activo))
                                .SetValue("AxB_Fec_Actualizacion", New TValue(Now))
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                                ' Stops at the first failed statement; updates already executed
                                ' earlier in this method are not undone here.
                                If Not .Execute Then
                                    _MsgError = .MSG_Error
                                    Return False
                                End If

                                'Actualizamos los estados en Artículos por Compra
                                .Clear()
                                .Table = "Articulo_x_Compra"
                                .SetValue("AxC_Activo", New TValue(_Cols.Activo))
                                .SetValue("AxC_Fec_Actualizacion", New TValue(Now))
                                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                                If Not .Execute Then
                                    _MsgError = .MSG_Error
                                    Return False
                                End If
                            End With
                        End If


                        ' This check is independent of the active-flag check, so either, both or
                        ' neither group of updates may run.
                        If ConsultaSql.Data.Rows(0).Item("AxS_Activo_Venta") <> _Cols.Activo_Venta Then
                            'Actualizamos los estados en Artículos por Proveedor
                            With Act_Concretas
                                .Clear()
                                .Table = "Articulo_x_Proveedor"
                                .SetValue("Prov_Disponible", New TValue(_Cols.Activo_Venta))
                                ' Supplier rows carry no branch column, so they are joined to
                                ' Proveedor_Cedi_x_Cadena on company and supplier to find the
                                ' suppliers tied to this branch.
                                .From(New TFrom("Articulo_x_Proveedor", "A", True))
                                .From(New TFrom("Proveedor_Cedi_x_Cadena", "B", True))
                                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
                                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                ' The branch id is matched against Cedi_Id, so the branch is
                                ' treated as the distribution-center key of the supplier link.
                                .Where(New TField("B", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                                If Not .Execute Then
                                    _MsgError = .MSG_Error
                                    Return False
                                End If

                                'Actualizamos los estados en Artículos por Proveedor y Agencia
                                .Clear()
                                ' Applies the same join and filters as the supplier update, this
                                ' time setting the agency-level availability flag.
                                .Table = "Articulo_x_Proveedor_Agencia"
                                .SetValue("AxPA_Disponible", New TValue(_Cols.Activo_Venta))
                                .From(New TFrom("Articulo_x_Proveedor_Agencia", "A", True))
                                .From(New TFrom("Proveedor_Cedi_x_Cadena", "B", True))
                                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                                .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
                                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                .Where(New TField("B", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                                If Not .Execute Then
                                    _MsgError = .MSG_Error
                                    Return False
                                End If
                            End With
                        End If
                        ' Reached when every required update succeeded, including when no flag had
                        ' changed.
                        Return True
                    Else
                        Return True
                    End If
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Any unexpected exception, such as a failed comparison of the stored values, is
            ' turned into a False result with its message.
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region

End Class
