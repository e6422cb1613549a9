' For the article held in _Cols, reads every warehouse of every branch of the article's company
' and writes one CU_Cola_Articulo row per branch and warehouse pair. Each row is marked for
' insertion and active and carries six margins and six prices. Branches whose Suc_Tipo is 2 get
' the Simp variants. The read and all inserts go through the connection of the shared
' _Transaccion. The first failure stores its message in _MsgError and makes the method return
' False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True when every queue insert succeeds, and also when the company has no branch with
    ''' a warehouse; otherwise it returns False with _MsgError set.
    ''' </summary>
    Private Function Asociar_Articulo_Sucursales() As Boolean
        Try
            Dim query_sucursales As New TQuery(_Transaccion.Conexion)
            query_sucursales.Selected(New TField("S", "Suc_Id"))
            query_sucursales.Selected(New TField("S", "Suc_Tipo"))
            query_sucursales.Selected(New TField("B", "Bodega_Id"))
            ' Both tables are listed plainly, and the join comes from the Where conditions on
            ' Emp_Id and Suc_Id. For example, branch 1 with warehouses 10 and 11 plus branch 2
            ' with warehouse 20 gives three rows and so three inserts.
            query_sucursales.From(New TFrom("Sucursal", "S", True))
            query_sucursales.From(New TFrom("Bodega", "B", True))
            ' Limits the branches to the article's own company; the Bodega side is tied to it
            ' through the next condition.
            query_sucursales.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query_sucursales.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            query_sucursales.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' Sorting by Suc_Id sets the order in which queue rows are inserted.
            query_sucursales.OrdenBy("S", "Suc_Id", TipoOrden.Ascendente)


            If query_sucursales.Open() Then
                ' An empty result is not treated as an error: nothing is queued and the method
                ' reports success.
                If query_sucursales.RowCount > 0 Then

                    Dim fila As DataRow = Nothing
                    ' One insert builder is reused for every row, so it must be cleared after each
                    ' execution or the next row's columns would pile onto the previous ones.
                    Dim ins_cola As TInsert = New TInsert(Me._Transaccion.Conexion)

                    For Each fila In query_sucursales.Data.Rows
                        ins_cola.Table = "CU_Cola_Articulo"
                        ins_cola.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        ins_cola.Into("Suc_Id", New TValue(fila("Suc_Id")))
                        ins_cola.Into("Bodega_Id", New TValue(fila("Bodega_Id")))
                        ins_cola.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                        ins_cola.Into("Cola_Insertar", New TValue(True))
                        ins_cola.Into("Cola_Activo", New TValue(True))
                        ' Type 2 branches take the Margen_Simp and Precio_Simp values, and every
                        ' other type takes the regular Margen and Precio values, in the same six
                        ' queue columns.
                        If fila("Suc_Tipo") <> 2 Then
                            ins_cola.Into("Cola_Margen1", New TValue(_Cols.Margen1))
                            ins_cola.Into("Cola_Margen2", New TValue(_Cols.Margen2))
                            ins_cola.Into("Cola_Margen3", New TValue(_Cols.Margen3))
                            ins_cola.Into("Cola_Margen4", New TValue(_Cols.Margen4))
                            ins_cola.Into("Cola_Margen5", New TValue(_Cols.Margen5))
                            ins_cola.Into("Cola_Margen6", New TValue(_Cols.Margen6))
                            ins_cola.Into("Cola_Precio1", New TValue(_Cols.Precio1))
                            ins_cola.Into("Cola_Precio2", New TValue(_Cols.Precio2))
                            ins_cola.Into("Cola_Precio3", New TValue(_Cols.Precio3))
                            ins_cola.Into("Cola_Precio4", New TValue(_Cols.Precio4))
                            ins_cola.Into("Cola_Precio5", New TValue(_Cols.Precio5))
                            ins_cola.Into("Cola_Precio6", New TValue(_Cols.Precio6))
                        Else
                            ins_cola.Into("Cola_Margen1", New TValue(_Cols.Margen_Simp1))
                            ins_cola.Into("Cola_Margen2", New TValue(_Cols.Margen_Simp2))
                            ins_cola.Into("Cola_Margen3", New TValue(_Cols.Margen_Simp3))
                            ins_cola.Into("Cola_Margen4", New TValue(_Cols.Margen_Simp4))
                            ins_cola.Into("Cola_Margen5", New TValue(_Cols.Margen_Simp5))
                            ins_cola.Into("Cola_Margen6", New TValue(_Cols.Margen_Simp6))
                            ins_cola.Into("Cola_Precio1", New TValue(_Cols.Precio_Simp1))
                            ins_cola.Into("Cola_Precio2", New TValue(_Cols.Precio_Simp2))
                            ins_cola.Into("Cola_Precio3", New TValue(_Cols.Precio_Simp3))
                            ins_cola.Into("Cola_Precio4", New TValue(_Cols.Precio_Simp4))
                            ins_cola.Into("Cola_Precio5", New TValue(_Cols.Precio_Simp5))
                            ins_cola.Into("Cola_Precio6", New TValue(_Cols.Precio_Simp6))
                        End If


                        ' On failure it returns at once, and rows already inserted for earlier
                        ' branches are not undone here.
                        If ins_cola.Execute Then
                            ins_cola.Clear()
                        Else
                            Me._MsgError = ins_cola.MSG_Error
                            Return False
                        End If
                    Next

                    Return True

                Else
                    Return True
                End If
            Else
                ' The branch query could not be opened, so its message is passed on.
                Me._MsgError = query_sucursales.MSG_Error
                Return False

            End If
        Catch ex As Exception
            ' Any exception is turned into a False result with its message instead of being thrown
            ' on.
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function


    
End Class
