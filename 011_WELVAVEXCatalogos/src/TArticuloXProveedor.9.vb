' Updates supplier article costs and links an article to the suppliers in a loaded dataset.
' Actualizar_Costo writes a new cost and timestamp to the supplier row and then to each listed
' agency row, stopping at the first failed update. AsociarArticulo_Detalle first removes excluded
' suppliers, then feeds each supplier row through the shared _Cols into
' VerificarArticuloEnProveedor. Both return False on failure and leave the error text in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos.TGrupo
Imports WELVAVEX.PreciosCompra

Partial Public Class TArticuloXProveedor
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private Function Actualizar_Costo(ByVal pEmp_id As Integer, ByVal pProv_id As Integer, ByVal pArticulo_id As String, ByVal pCosto As Double, ByVal pAgencias As DataTable) As Boolean
        Try
            ' A non-empty equivalent code replaces the given article id, so both tables are
            ' updated under that code.
            Dim _Equivalente As String = Determina_Equivalente(pEmp_id, pArticulo_id)
            If Not _Equivalente.Equals(String.Empty) Then
                pArticulo_id = _Equivalente
            End If

            ' The updates run on the connection of the shared _Transaccion.
            Dim qUpdate As New TUpdate(_Transaccion.Conexion)
            qUpdate.Table = "Articulo_x_proveedor"
            qUpdate.SetValue("Prov_Fec_Actualizacion", New TValue(Now))
            qUpdate.SetValue("Prov_costo", New TValue(pCosto))
            qUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            qUpdate.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
            qUpdate.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
            If qUpdate.Execute() Then
                qUpdate.Clear()
            Else
                _MsgError = qUpdate.MSG_Error
                Return False
            End If

            ' One TUpdate is reused for every agency. Table, values and filters are set again on
            ' each pass, and the object is cleared after each successful execute.
            Dim qUpdateAgencias As New TUpdate(_Transaccion.Conexion)
            For Each _Rw As DataRow In pAgencias.Rows
                qUpdateAgencias.Table = "Articulo_x_Proveedor_Agencia"
                qUpdateAgencias.SetValue("AxPA_Costo", New TValue(pCosto))
                qUpdateAgencias.SetValue("AxPA_Fec_Actualizacion", New TValue(Now))
                qUpdateAgencias.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                qUpdateAgencias.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
                qUpdateAgencias.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
                ' Each agency row must have an "ID" column, which selects that agency's row.
                qUpdateAgencias.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Rw("ID")))
                If qUpdateAgencias.Execute() Then
                    qUpdateAgencias.Clear()
                Else
                    _MsgError = qUpdateAgencias.MSG_Error
                    ' Returning here leaves agencies that came earlier in the table already
                    ' holding the new cost.
                    Return False
                End If
            Next
            ' An empty agency table still returns True once the supplier row has been updated.
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Private Function AsociarArticulo_Detalle(ByVal pAsociar_Agencias As Boolean) As Boolean
        Try
            If Eliminar_Proveedores_Excluidos() Then
                ' When _Data is Nothing, nothing is associated, but the method still returns True.
                If Not IsNothing(_Data) Then
                    Dim _Rw As DataRow = Nothing

                    ' Disponible is set once before the loop and stays True for every row.
                    _Cols.Disponible = True

                    'A la fecha de la carga, el articulo se actualizo o agrego parte por empaque
                    For Each _Rw In _Data.Tables(0).Rows
                        _Cols.Prov_Id = _Rw("Id")
                        _Cols.Parte = _Rw("Parte")
                        _Cols.Factor_Empaque = _Rw("Factor")
                        _Cols.costo = _Rw("Costo")
                        VerificarArticuloEnProveedor(pAsociar_Agencias, _Cols.Articulo_Id)

                        If _Codigo_Hijo <> "" Then
                            'Se ingresa el articulo sin empaque
                            _Cols.Factor_Empaque = 1
                            ' The cost becomes a per-unit cost for the unpacked code. For example,
                            ' a cost of 120 with a factor of 12 gives 10, stored with factor 1.
                            _Cols.costo = _Rw("Costo") / _Rw("Factor")
                            VerificarArticuloEnProveedor(pAsociar_Agencias, _Codigo_Hijo)
                        End If
                    Next
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception, such as a failed conversion of a column value, ends the loop and
            ' returns False.
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
