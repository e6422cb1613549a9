' Reads and writes an article's placement in branch warehouses: which warehouses it is associated
' with and active in, its A1–B3 position codes, and its purchase rotation limits. The two position
' readers replace the inherited _Data with one result table, set _Eof when that table is empty and
' clear _MsgError, so callers read results through the class's own table state. Every method
' reports failure by logging it through MENSAJES.Metodos.Save_Msg and returning False with the
' text in _MsgError. ActualizarPosicionesArticulo expects a row shaped like the one
' ObtenerPosicionesArticulo returns, plus key columns. SalvarLocalizacionXArticulo is the only
' method that begins and commits its own transaction.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio
Imports WELVAVEX.Parametros

Partial Public Class TArticuloXBodega
    Inherits TManagerTable

    ''' <summary>
    ''' Marks which branch/warehouse pairs already have an Articulo_X_Bodega record for
    ''' Param.Articulo, working on the level rows that ObtenerNiveles leaves in _Data. For a
    ''' matching row, Activo takes the record's Axb_Activo and Asociado becomes True. Rows without a
    ''' record keep whatever ObtenerNiveles put there. The rows are changed in place, so the caller
    ''' reads the result from that same table.
    ''' </summary>
    Public Function ObtenerLocalizacion(ByVal Param As ParamFilter) As Boolean
        Try

            If ObtenerNiveles(Param) Then
                If Not _Eof Then
                    ' One query object is reused for every row, and Clear at the top of each pass
                    ' makes every pass build its select, source and filters from scratch.
                    Dim Q1 As New TQuery(_Transaccion.Conexion)
                    For Each renglon As DataRow In _Data.Tables(0).Rows
                        ' A failure on one branch/warehouse row is logged and ends the method
                        ' with False, with the row error in _MsgError.
                        Try
                            Q1.Clear()
                            Q1.Selected(New TField("A", "Axb_Activo"))
                            Q1.From(New TFrom("Articulo_X_Bodega", "A"))
                            Q1.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                            ' Branch and warehouse come from the current level row, while company
                            ' and article are fixed by Param for every pass.
                            Q1.Where(New TField("A", "Suc_Id"), , New TValue(renglon("Suc_id")))
                            Q1.Where(New TField("A", "Bodega_Id"), , New TValue(renglon("Bodega_id")))
                            Q1.Where(New TField("A", "Articulo_Id"), , New TValue(Param.Articulo))

                            If Q1.Open Then
                                If Q1.RowCount > 0 Then
                                    ' Only the first returned record is read, since the four keys
                                    ' are expected to identify a single record.
                                    renglon.Item("Activo") = Q1.Data.Rows(0).Item("Axb_Activo")
                                    renglon.Item("Asociado") = True
                                End If
                            Else
                                'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
                                MENSAJES.Metodos.Save_Msg(Me, Q1.MSG_Error, "ObtenerLocalizacion")
                                _MsgError = Q1.MSG_Error
                                Return False
                            End If

                        Catch ex As Exception
                            'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
                            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                            _MsgError = ex.Message
                            Return False
                        End Try
                    Next

                End If
            Else
                ' A failure of ObtenerNiveles also makes this method return False. An empty level
                ' list (_Eof) returns True with nothing changed.
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Salva la localización del artículo, se asocia todos los articulos hijos que tengan la misma localizacion.
    ''' </summary>
    Public Function SalvarLocalizacionXArticulo(pDt As DataTable) As Boolean
        Try
            ' Everything below runs in one transaction, and any failure throws to the Catch, which
            ' rolls back. Either the article and all its set members are associated with the
            ' locations in pDt, or none of them are.
            _Transaccion.BeginTransaction()
            Dim Art As New TArticulo(_Transaccion.Conexion)
            ' The article key is taken from the first row of pDt only. An empty table throws here
            ' and is rolled back like any other failure.
            Art.Col.Emp_Id = pDt.Rows(0).Item("Emp_Id")
            Art.Col.Articulo_Id = pDt.Rows(0).Item("Articulo_Id")
            If Art.ListKey Then
                ' Asociar_Articulo_Sucursales reports failure through _MsgError, which is rethrown
                ' so the rollback covers it.
                If Asociar_Articulo_Sucursales(Art.Col, pDt) Then
                    ' Only the head of a variable set passes its locations on, meaning an article
                    ' flagged Variable whose own id equals its Variable_Conjunto. For example,
                    ' article 100 with Variable_Conjunto 100 propagates to articles 101 and 102
                    ' whose Articulo_Variable_Conjunto is 100. Article 101 saved alone affects
                    ' only itself.
                    If Art.Col.Variable AndAlso Art.Col.Articulo_Id = Art.Col.Variable_Conjunto Then
                        Dim q As New TQuery(_Transaccion.Conexion)
                        q.Selected(New TField("A", "Emp_Id"))
                        q.Selected(New TField("A", "Articulo_Id"))
                        q.From(New TFrom("Articulo", "A"))
                        q.Where(New TField("A", "Emp_Id"), , New TValue(Art.Col.Emp_Id))
                        ' Excluding the head's own id keeps it from being associated a second
                        ' time.
                        q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(Art.Col.Articulo_Id))
                        q.Where(New TField("A", "Articulo_Variable_Conjunto"), , New TValue(Art.Col.Variable_Conjunto))

                        If q.Open Then
                            If q.RowCount > 0 Then
                                For Each renglon As DataRow In q.Data.Rows
                                    ' A fresh TArticulo is loaded for each member, so ListKey
                                    ' fills Col with that member's data before association. The
                                    ' same pDt is applied to every member.
                                    Art = New TArticulo(_Transaccion.Conexion)
                                    Art.Col.Emp_Id = renglon.Item("Emp_Id")
                                    Art.Col.Articulo_Id = renglon.Item("Articulo_Id")
                                    If Art.ListKey Then
                                        If Not Asociar_Articulo_Sucursales(Art.Col, pDt) Then
                                            Throw New Exception(_MsgError)
                                        End If
                                    Else
                                        Throw New Exception(Art.MSG_Error)
                                    End If
                                Next
                            End If
                        Else
                            Throw New Exception(q.MSG_Error)
                        End If
                    End If
                Else
                    Throw New Exception(_MsgError)
                End If
            Else
                Throw New Exception(Art.MSG_Error)
            End If
            ' Commit is reached only when the head and every member were associated.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one article's warehouse positions and purchase rotation settings for the single
    ''' company, branch, warehouse and article in Param. It joins Articulo_X_Compra and
    ''' Articulo_X_Bodega on all four keys. An article lacking a row in either table yields an empty
    ''' result with _Eof True, and the method still returns True.
    ''' </summary>
    Public Function ObtenerPosicionesArticulo(Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            ' The aliases A1–B3, Activo, Dias, Max, Min and CantMin are the column names
            ' ActualizarPosicionesArticulo reads back.
            Q.Selected(New TField("B", "AxB_Posicion_A1", "A1"))
            Q.Selected(New TField("B", "AxB_Posicion_A2", "A2"))
            Q.Selected(New TField("B", "AxB_Posicion_A3", "A3"))
            Q.Selected(New TField("B", "AxB_Posicion_B1", "B1"))
            Q.Selected(New TField("B", "AxB_Posicion_B2", "B2"))
            Q.Selected(New TField("B", "AxB_Posicion_B3", "B3"))
            Q.Selected(New TField("B", "AxB_Activo", "Activo"))

            Q.Selected(New TField("A", "AxC_Rotacion_Dias", "Dias"))
            Q.Selected(New TField("A", "AxC_Rotacion_Maximo", "Max"))
            Q.Selected(New TField("A", "AxC_Rotacion_Minimo", "Min"))
            Q.Selected(New TField("A", "AxC_Cantidad_Minima", "CantMin"))

            ' The two sources, together with the key equalities below, form an inner join.
            Q.From(New TFrom("Articulo_X_Compra", "A"))
            Q.From(New TFrom("Articulo_X_Bodega", "B"))

            Q.Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
            Q.Where(New TField("A", "Suc_Id"), , New TValue(Param.Sucursal))
            Q.Where(New TField("A", "Bodega_Id"), , New TValue(Param.Bodega))
            Q.Where(New TField("A", "Articulo_Id"), , New TValue(Param.Articulo))

            Q.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Q.Where(New TField("B", "Suc_Id"), , New TField("A", "Suc_Id"))
            Q.Where(New TField("B", "Bodega_Id"), , New TField("A", "Bodega_Id"))
            Q.Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))

            If Q.Open Then
                _Eof = (Q.RowCount <= 0)
                ' Clear runs before the new table is added, so the previous result is dropped and
                ' Tables(0) holds this query's data.
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
                MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "ObtenerPosicionesArticulo")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes back one edited line in two updates, both matched on the four keys. The first sends
    ''' positions and the active flag to Articulo_X_Bodega. The second sends rotation limits,
    ''' minimum quantity and the same active flag to Articulo_X_Compra.
    ''' </summary>
    Public Function ActualizarPosicionesArticulo(ByVal pLinea As DataTable) As Boolean
        Try
            ' Only the first row is used. Besides the columns named by ObtenerPosicionesArticulo's
            ' aliases, the row must carry EmpId, SucId, BodegaId and ArticuloId. An empty table
            ' ends in the Catch.
            Dim R As DataRow = pLinea.Rows(0)
            Dim U As New TUpdate(_Transaccion.Conexion)

            U.Table = "Articulo_X_Bodega"
            U.SetValue("AxB_Posicion_A1", New TValue(R("A1")))
            U.SetValue("AxB_Posicion_A2", New TValue(R("A2")))
            U.SetValue("AxB_Posicion_A3", New TValue(R("A3")))
            U.SetValue("AxB_Posicion_B1", New TValue(R("B1")))
            U.SetValue("AxB_Posicion_B2", New TValue(R("B2")))
            U.SetValue("AxB_Posicion_B3", New TValue(R("B3")))
            U.SetValue("AxB_Activo", New TValue(R("Activo")))

            U.Where(New TField("Emp_Id"), , New TValue(R("EmpId")))
            U.Where(New TField("Suc_Id"), , New TValue(R("SucId")))
            U.Where(New TField("Bodega_Id"), , New TValue(R("BodegaId")))
            U.Where(New TField("Articulo_Id"), , New TValue(R("ArticuloId")))

            If U.Execute() Then
                ' Clear drops the first statement's set values and filters, so the second update
                ' starts empty and the key filters are added again below.
                U.Clear()

                U.Table = "Articulo_X_Compra"

                U.SetValue("AxC_Rotacion_Maximo", New TValue(R("Max")))
                U.SetValue("AxC_Rotacion_Minimo", New TValue(R("Min")))
                U.SetValue("AxC_Rotacion_Dias", New TValue(R("Dias")))
                U.SetValue("AxC_Cantidad_Minima", New TValue(R("CantMin")))
                ' One Activo value drives both AxB_Activo and AxC_Activo, keeping the two tables'
                ' flags equal.
                U.SetValue("AxC_Activo", New TValue(R("Activo")))

                U.Where(New TField("Emp_Id"), , New TValue(R("EmpId")))
                U.Where(New TField("Suc_Id"), , New TValue(R("SucId")))
                U.Where(New TField("Bodega_Id"), , New TValue(R("BodegaId")))
                U.Where(New TField("Articulo_Id"), , New TValue(R("ArticuloId")))

                ' No transaction is begun here. If this second update fails, the first has already
                ' run on the connection and the method returns False.
                If Not U.Execute() Then
                    'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
                    MENSAJES.Metodos.Save_Msg(Me, U.MSG_Error, "ActualizarPosicionesArticulo")
                    _MsgError = U.MSG_Error
                    Return False
                End If
            Else
                'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
                MENSAJES.Metodos.Save_Msg(Me, U.MSG_Error, "ActualizarPosicionesArticulo")
                _MsgError = U.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists each article of Param.Articulos that has an Articulo_X_Bodega row for one company,
    ''' branch and warehouse, with its six position codes folded into two strings. Articles without
    ''' a row are simply absent from the result.
    ''' </summary>
    Public Function ObtenerPosicionesConjArticulos(Param As ParamFilter) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("B", "Articulo_Id"))

            ' The inner TConcat joins A1 and A2 under the intermediate alias A12, and the outer
            ' one appends A3 as Posicion1, each with "-" as the separator. For example, A1 "3", A2
            ' "B" and A3 "07" give "3-B-07". Posicion2 is built the same way from B1–B3.
            Q.Selected(New TConcat(New TConcat(New TField("B", "AxB_Posicion_A1", "A1"),
                                               New TField("B", "AxB_Posicion_A2", "A2"), "A12", "-"),
                                               New TField("B", "AxB_Posicion_A3", "A3"), "Posicion1", "-"))

            Q.Selected(New TConcat(New TConcat(New TField("B", "AxB_Posicion_B1", "B1"),
                                               New TField("B", "AxB_Posicion_B2", "B2"), "B12", "-"),
                                               New TField("B", "AxB_Posicion_B3", "B3"), "Posicion2", "-"))

            Q.From(New TFrom("Articulo_X_Bodega", "B"))

            Q.Where(New TField("B", "Emp_Id"), , New TValue(Param.Empresa))
            Q.Where(New TField("B", "Suc_Id"), , New TValue(Param.Sucursal))
            Q.Where(New TField("B", "Bodega_Id"), , New TValue(Param.Bodega))
            ' The En operator with a TConjunto turns Param.Articulos into a set-membership filter,
            ' so one query covers the whole list.
            Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(Param.Articulos))

            If Q.Open Then
                ' As in ObtenerPosicionesArticulo, an empty result still returns True, and only
                ' _Eof tells the caller that nothing matched.
                _Eof = (Q.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Q.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
                MENSAJES.Metodos.Save_Msg(Me, Q.MSG_Error, "ObtenerPosicionesConjArticulos")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            'Desde el metodo SAVE_MSG. Descripcion de la función en la cuál se produjo el error
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
