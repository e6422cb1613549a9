' Works out two values for an invoice line from the Monedero plan and bonus tables: the Monedero
' percentage earned on an article, and the bonuses a client can get. Determinar_Porc_Monedero
' finds the Monedero through Determina_Monedero and gets the best category-level percentage from
' Determina_Categoria_Porcentaje. It then compares that with any article-level percentage and
' stores the larger in _Cols.Porc_Monedero. Determinar_Bonificaciones stores a DataSet of active
' bonuses, or Nothing, in _Cols.Bonificaciones. All queries run on _Transaccion.Conexion, and each
' method catches its own errors and logs them through Save_Msg instead of raising them to the
' caller.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES

Partial Public Class TFacturaLinea
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the highest category percentage configured for the Monedero that applies to this
    ''' article at this branch. Each of the five category levels must match either exactly or
    ''' through a 0 wildcard, and the article must not be excluded.
    ''' </summary>
    Private Function Determina_Categoria_Porcentaje(ByVal pEmp_Id As Integer,
                                                    ByVal pCategoria_Id As Integer,
                                                    ByVal pSuc_Id As Integer,
                                                    ByVal pMonedero_Id As Integer,
                                                    ByVal pArt_id As String,
                                                    ByVal pSubCategoria_Id As Integer,
                                                    ByVal pSubCategoria2_Id As Integer,
                                                    ByVal pSubCategoria3_Id As Integer,
                                                    ByVal pSubCategoria4_Id As Integer) As Double
        ' Starts at 0, so a failed query, an exception or no matching row all return 0, which
        ' means no category percentage.
        Dim porcentaje As Double = 0
        Try

            Dim SqlJoin1 As TJoin
            Dim SqlJoin2 As TJoin
            Dim SqlJoin3 As Object
            Dim qrySqlMonederoCategoria As New TQuery(_Transaccion.Conexion)

            ' The inner join keeps only plans that have a row for branch pSuc_Id, so a plan not
            ' assigned to the branch yields no percentage.
            SqlJoin1 = New TJoin(TTipoJoin.Inner, "Monedero_Plan_Sucursal", "B", True)
            With SqlJoin1
                .Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
                .Where(New TField("B", "Monedero_id"), OperadoresFiltros.igual, New TField("A", "Monedero_id"))
                .Where(New TField("B", "Suc_id"), OperadoresFiltros.igual, New TValue(pSuc_Id))
            End With

            ' Category rows are tied to pMonedero_Id here, while A itself is filtered only by
            ' company, state and dates.
            SqlJoin2 = New TJoin(TTipoJoin.Full, "Monedero_Plan_Categorias", "C", True)
            With SqlJoin2
                .Where(New TField("C", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
                .Where(New TField("C", "Monedero_id"), OperadoresFiltros.igual, New TField("A", "Monedero_id"))
                .Where(New TField("C", "Monedero_Id"), OperadoresFiltros.igual, New TValue(pMonedero_Id))
            End With

            ' Left join to the exclusion list; together with the Es_Nulo filter further down it
            ' keeps only plans where this article is not excluded.
            SqlJoin3 = New TJoin(TTipoJoin.Left, "Monedero_Plan_Articulo_Excluido", "D", True)
            With SqlJoin3
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "Monedero_id"), OperadoresFiltros.igual, New TField("D", "Monedero_id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.igual, New TValue(pArt_id))
            End With

            With qrySqlMonederoCategoria
                .Selected(New TField("C", "Monedero_Porcentaje"))
                .From(New TFrom("Monedero_Plan", "A", True))
                .From(SqlJoin1)
                .From(SqlJoin2)
                .From(SqlJoin3)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                ' Only active plans whose Desde/Hasta window includes the current date count; both
                ' bounds are inclusive.
                .Where(New TField("A", "Monedero_Estado"), OperadoresFiltros.igual, New TValue(True))
                'se agrega el de Desde ya que se necesita que lo pagado por el Cliente tambien aplique en casos Extraordinarios
                'Se corrige para que Monedero sea Valido desde la fecha programada en el Plan.
                .Where(New TField("A", "Monedero_Desde"), OperadoresFiltros.MenorOIgual, New TValue(GetDate(Now)))

                .Where(New TField("A", "Monedero_Hasta"), OperadoresFiltros.MayorOIgual, New TValue(GetDate(Now)))
                ' Each level accepts a category row whose id is 0 (any) or equals the article's
                ' id. Example: rows (Cat 0, Sub 0, 3%) and (Cat 5, Sub 2, 7%); an article with Cat
                ' 5, Sub 2 matches both, while one with Cat 5, Sub 9 matches only the 3% row.
                .WhereOR(True,
                         New TWhere(New TField("C", "Categoria_id"), OperadoresFiltros.igual, New TValue(0), Nothing),
                         New TWhere(New TField("C", "Categoria_id"), OperadoresFiltros.igual, New TValue(pCategoria_Id), Nothing))

                .WhereOR(True,
                        New TWhere(New TField("C", "SubCategoria_Id"), OperadoresFiltros.igual, New TValue(0), Nothing),
                        New TWhere(New TField("C", "SubCategoria_Id"), OperadoresFiltros.igual, New TValue(pSubCategoria_Id), Nothing))

                .WhereOR(True,
                        New TWhere(New TField("C", "SubCategoria2_Id"), OperadoresFiltros.igual, New TValue(0), Nothing),
                        New TWhere(New TField("C", "SubCategoria2_Id"), OperadoresFiltros.igual, New TValue(pSubCategoria2_Id), Nothing))


                .WhereOR(True,
                        New TWhere(New TField("C", "SubCategoria3_Id"), OperadoresFiltros.igual, New TValue(0), Nothing),
                        New TWhere(New TField("C", "SubCategoria3_Id"), OperadoresFiltros.igual, New TValue(pSubCategoria3_Id), Nothing))


                .WhereOR(True,
                        New TWhere(New TField("C", "SubCategoria4_Id"), OperadoresFiltros.igual, New TValue(0), Nothing),
                        New TWhere(New TField("C", "SubCategoria4_Id"), OperadoresFiltros.igual, New TValue(pSubCategoria4_Id), Nothing))


                ' A null D.Emp_Id means the left join found no exclusion row for pArt_id.
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))
                ' Descending order puts the largest matching percentage in Rows(0); in the example
                ' above the article with Cat 5, Sub 2 gets 7.
                .OrdenBy(New TField("C", "Monedero_Porcentaje"), TipoOrden.Descendente)


            End With

            If qrySqlMonederoCategoria.Open Then
                If qrySqlMonederoCategoria.RowCount > 0 Then
                    porcentaje = qrySqlMonederoCategoria.Data.Rows(0)("Monedero_Porcentaje")
                End If
            Else
                ' Throwing routes the query error into the Catch below, so it is logged and 0 is
                ' returned.
                Throw New Exception(qrySqlMonederoCategoria.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Determina_Categoria_Porcentaje")
            Return porcentaje
        End Try

        Return porcentaje
    End Function

    ''' <summary>
    ''' Sets _Cols.Porc_Monedero for the line: 0 when no Monedero applies, otherwise the larger of
    ''' the article-specific and category percentages.
    ''' </summary>
    Protected Sub Determinar_Porc_Monedero(pEmp_id As Integer,
                                           pSuc_id As Integer,
                                           pArt_id As String,
                                           pCategoria_Id As Integer,
                                           pSubCategoria_Id As Integer,
                                           pSubCategoria2_Id As Integer,
                                           pSubCategoria3_Id As Integer,
                                           pSubCategoria4_Id As Integer,
                                           Optional ByVal pMonederoTarj_Id As String = "0")
        Try

            Dim Monedero As Integer
            Dim qrySqlMonederoCategoria As TQuery
            Dim SqlJoin1 As TJoin
            Dim SqlJoin2 As TJoin
            Dim SqlJoin3 As Object

            ' pMonederoTarj_Id defaults to "0" when the caller passes no card.
            Monedero = Determina_Monedero(pEmp_id, pMonederoTarj_Id)

            ' A Monedero of 0 means none applies; the percentage is cleared and no query runs.
            If Monedero = 0 Then
                _Cols.Porc_Monedero = 0
                Exit Sub
            End If

            ' Computed first because it is the fallback and the comparison value for the
            ' article-level result.
            Dim porcCat As Double = Determina_Categoria_Porcentaje(pEmp_id, pCategoria_Id, pSuc_id, Monedero, pArt_id, pSubCategoria_Id, pSubCategoria2_Id, pSubCategoria3_Id, pSubCategoria4_Id)   'se optiene el monedero por categoria

            SqlJoin1 = New TJoin(TTipoJoin.Inner, "Monedero_Plan_Sucursal", "B", True)
            With SqlJoin1
                .Where(New TField("B", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
                .Where(New TField("B", "Monedero_id"), OperadoresFiltros.igual, New TField("A", "Monedero_id"))
                .Where(New TField("B", "Suc_id"), OperadoresFiltros.igual, New TValue(pSuc_id))
            End With

            ' Article-level percentages for pArt_id; same branch join and exclusion join as the
            ' category query.
            SqlJoin2 = New TJoin(TTipoJoin.Full, "Monedero_Plan_Articulos", "C", True)
            With SqlJoin2
                .Where(New TField("C", "Emp_id"), OperadoresFiltros.igual, New TField("A", "Emp_id"))
                .Where(New TField("C", "Monedero_id"), OperadoresFiltros.igual, New TField("A", "Monedero_id"))
                .Where(New TField("C", "Articulo_id"), OperadoresFiltros.igual, New TValue(pArt_id))
            End With

            SqlJoin3 = New TJoin(TTipoJoin.Left, "Monedero_Plan_Articulo_Excluido", "D", True)
            With SqlJoin3
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TField("D", "Emp_Id"))
                .Where(New TField("A", "Monedero_id"), OperadoresFiltros.igual, New TField("D", "Monedero_id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.igual, New TValue(pArt_id))

            End With
            qrySqlMonederoCategoria = New TQuery(_Transaccion.Conexion)
            With qrySqlMonederoCategoria
                .Selected(New TField("C", "Monedero_Porcentaje"))
                .From(New TFrom("Monedero_Plan", "A", True))
                .From(SqlJoin1)
                .From(SqlJoin2)
                .From(SqlJoin3)
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.igual, New TValue(pEmp_id))
                .Where(New TField("A", "Monedero_Estado"), OperadoresFiltros.igual, New TValue(True))
                ' Unlike the category query, A is pinned directly to the resolved Monedero.
                .Where(New TField("A", "Monedero_Id"), OperadoresFiltros.igual, New TValue(Monedero))
                .Where(New TField("A", "Monedero_Desde"), OperadoresFiltros.MenorOIgual, New TValue(GetDate(Now)))
                .Where(New TField("A", "Monedero_Hasta"), OperadoresFiltros.MayorOIgual, New TValue(GetDate(Now)))
                ' The category query applies the same exclusion, so an excluded article ends with
                ' 0 from both paths.
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue(""))
            End With

            If qrySqlMonederoCategoria.Open Then
                ' No ordering is set, so Rows(0) is whichever matching row the database returns
                ' first.
                If qrySqlMonederoCategoria.RowCount > 0 Then

                    ' Example: article 10% vs category 7% stores 10; article 5% vs category 7%
                    ' stores 7; on a tie the category value is stored, which is the same number.
                    If qrySqlMonederoCategoria.Data.Rows(0)("Monedero_Porcentaje") > porcCat Then    'si el porcentaje del monedero por articulo es mayor al del monedero por categoria se deja el del articulo sino se que el de la categoria

                        _Cols.Porc_Monedero = qrySqlMonederoCategoria.Data.Rows(0)("Monedero_Porcentaje")
                    Else
                        _Cols.Porc_Monedero = porcCat
                    End If
                Else
                    ' No article-level row, so the category percentage (possibly 0) is used.
                    _Cols.Porc_Monedero = porcCat
                End If
            Else
                Throw New Exception(qrySqlMonederoCategoria.MSG_Error)
            End If

        Catch ex As Exception
            ' On failure the method leaves _Cols.Porc_Monedero as it was, because the assignments
            ' come last.
            Save_Msg(Me, ex.Message, "Determinar_Porc_Monedero")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Loads the bonuses the client can receive when buying pArt_id at this branch and warehouse:
    ''' one row per bonus article with its threshold, dates, name, bonus quantity and stock.
    ''' </summary>
    Private Sub Determinar_Bonificaciones(pEmp_id As Integer,
                                          pSuc_Id As Integer,
                                          pBodega_Id As Integer,
                                          pCliente_id As Integer,
                                          pArt_id As String)
        Try
            Dim qrySql As New TQuery(_Transaccion.Conexion)

            With qrySql
                ' Distinct collapses identical rows the five-table join can produce.
                .Distinct = True
                .Selected(New TField("B", "Bonificacion_Cantidad", "Cantidad"))
                ' Start and end dates are returned as YYYYMMdd strings under the Inicio and Fin
                ' aliases.
                .Selected(New TDateTOString(New TField("B", "Bonificacion_Fecha_Inicio"), FormatoFechas.YYYYMMdd, "Inicio"))
                .Selected(New TDateTOString(New TField("B", "Bonificacion_Fecha_Fin"), FormatoFechas.YYYYMMdd, "Fin"))
                .Selected(New TField("C", "Articulo_ID", "Id"))
                .Selected(New TField("D", "Articulo_Nombre", "Nombre"))
                .Selected(New TField("C", "Detalle_Cantidad_Bonificada", "Bonificación"))
                .Selected(New TField("E", "Axb_Existencia", "Existencia"))

                ' The listed tables are joined through the equality conditions in the Where
                ' clauses below.
                .From(New TFrom("PV_Bonificacion_Cliente", "A", True))
                .From(New TFrom("PV_Bonificacion_Encabezado", "B", True))
                .From(New TFrom("PV_Bonificacion_Detalle", "C", True))
                .From(New TFrom("Articulo_Info", "D", True))
                .From(New TFrom("Articulo_x_Bodega", "E", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_id))
                .Where(New TField("A", "Cliente_Id"), OperadoresFiltros.igual, New TValue(pCliente_id))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                ' The header's article is the one being sold; C holds the articles given as bonus.
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.igual, New TValue(pArt_id))
                ' Compares against Now with its time part, unlike the GetDate(Now) comparisons in
                ' the Monedero queries; both bounds are inclusive.
                .Where(New TField("B", "Bonificacion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now))
                .Where(New TField("B", "Bonificacion_Fecha_Fin"), OperadoresFiltros.MayorOIgual, New TValue(Now))

                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
                .Where(New TField("C", "Bonificacion_Id"), OperadoresFiltros.igual, New TField("B", "Bonificacion_Id"))

                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.igual, New TField("C", "Articulo_Id"))

                ' Stock of each bonus article in pSuc_Id/pBodega_Id; a bonus article with no
                ' Articulo_x_Bodega row there drops out of the result.
                .Where(New TField("E", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), OperadoresFiltros.igual, New TValue(pSuc_Id))
                .Where(New TField("E", "Bodega_Id"), OperadoresFiltros.igual, New TValue(pBodega_Id))
                .Where(New TField("E", "Articulo_Id"), OperadoresFiltros.igual, New TField("C", "Articulo_Id"))

                ' Rows come ordered by bonus threshold quantity, then by bonus article id.
                .OrdenBy("B", "Bonificacion_Cantidad", TipoOrden.Ascendente)
                .OrdenBy("C", "Articulo_Id", TipoOrden.Ascendente)
            End With

            If qrySql.Open Then
                If qrySql.RowCount > 0 Then

                    Dim dsDatos As New DataSet("Bonificaciones")

                    ' Naming the table lets consumers reach it as Tables("Bonificaciones") inside
                    ' the DataSet of the same name.
                    qrySql.Data.TableName = "Bonificaciones"

                    dsDatos.Tables.Add(qrySql.Data)

                    _Cols.Bonificaciones = dsDatos
                Else
                    ' Nothing means no bonuses, so consumers must check for it before reading the
                    ' DataSet.
                    _Cols.Bonificaciones = Nothing
                End If
            Else
                Save_Msg(Me, qrySql.MSG_Error, "Determinar_Bonificaciones")
                ' A failed query is logged and treated the same as having no bonuses.
                _Cols.Bonificaciones = Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            ' Exceptions also leave Bonificaciones as Nothing; this log entry uses ex.Source as
            ' its location.
            _Cols.Bonificaciones = Nothing
        End Try
    End Sub

End Class
