' Validation helpers for a bulk load that stages uploaded rows in a temporary table, where each
' row carries a linea number and, in one check, a MsgError column. Duplicate checks group the
' staging table by its key columns and join the repeated groups back to list the offending lines.
' Dependency checks left-join to each parent table listed in cx_tabla_dependencia. Promotion
' checks compare overlapping date ranges among promotions of the same company. Messages take the
' form "Fila: n. ..." ending with "|" so results can be concatenated, and all queries use the
' shared _Transaccion.Conexion.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Imports Welvavex.Parametros

Partial Public Class TCargaXTabla
    Inherits TManagerTable

    ''' <summary>
    ''' Returns one message per staging line whose key values repeat inside the staging table,
    ''' dropping that table first. The message reads dr.Item("Articulo_Id"), so pLlaveTabla must
    ''' include an Articulo_Id column. A drop failure notice is appended after the row messages.
    ''' </summary>
    Private Function Validar_Duplicados_Descuento_Articulo(ByVal pTabla As String, ByVal pLlaveTabla As String) As String
        Dim mensaje = ""

        ' Keys are lowercased and split on commas with no trimming, e.g. "Emp_Id,Articulo_Id"
        ' gives {"emp_id","articulo_id"}; a space after a comma would stay in the column name.
        Dim columnas() As String = pLlaveTabla.ToLower().Split(",")

        Dim subquery As New TQuery(_Transaccion.Conexion)
        With subquery
            ' String.Join only puts the alias between names, e.g. "emp_id , B.articulo_id", and
            ' the whole list is passed as a single field expression.
            .Selected(New TField(String.Join(" , B.", columnas)))
            .From(New TFrom(pTabla, "B", True))
            ' The HAVING clause rides on the group-by text, so only key combinations occurring
            ' more than once survive the subquery.
            .GroupBy("B", String.Join(" ,B.", columnas) & " HAVING COUNT(*) > 1")
        End With

        ' Inner-joining on every key column keeps only staging rows belonging to a repeated
        ' combination, so every copy is listed, including the first occurrence.
        Dim dup As New tjoin(TTipoJoin.Inner, subquery, "tmp")
        For Each item As String In columnas
            dup.Where(New TField("tmp", item), OperadoresFiltros.Igual, New TField("A", item))
        Next

        Dim Query As New TQuery(_Transaccion.Conexion)
        With Query
            .Selected(New TField("tmp", String.Join(" , tmp.", columnas)))
            .Selected(New TField("A", "linea"))
            .From(New TFrom(pTabla, "A", True))
            .From(dup)
            .OrdenBy(New TField("A", "linea"))
        End With

        If Query.Open Then
            If Query.RowCount > 0 Then
                If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTabla) Then
                    mensaje &= "Se produjo un error al eliminar la estructura de la tabla temporal " & pTabla & " se debe eliminar dicha tabla de forma manual."
                End If

                ' Distinct removes identical messages; each one ends with "|" and String.Join adds
                ' no separator of its own.
                Return String.Join("", (From dr In Query.Data.Rows
                                        Select "Fila: " & dr.Item("linea") & ". No se pueden aplicar cambios en los datos asociados al articulo: " & dr.Item("Articulo_Id") & ", porque existe más de un registro en la promoción con esta fecha de inicio y fin en el sistema." & "|").Distinct().ToArray()) & mensaje

            End If
        Else
            ' A failed query raises an exception carrying the query's error text instead of
            ' returning a message.
            Throw New Exception(Query.MSG_Error)
        End If

        Return mensaje
    End Function

    ''' <summary>
    ''' Returns False when pArticuloId already belongs to another promotion of company pEmpId whose
    ''' dates overlap [pFecha_Inicial, pFecha_Final]; pPromo is set to the label "id-name" of the
    ''' promotion examined. Query failures and exceptions also return False, so callers must check
    ''' _MsgError to tell an error from a conflict.
    ''' </summary>
    Private Function Se_Puede_Agregar(ByVal pEmpId As Integer, ByVal pPromoId As Integer, ByVal pArticuloId As String, ByVal pFecha_Inicial As String, ByVal pFecha_Final As String, ByRef pPromo As String) As Boolean
        Try

            Dim promo As Integer = 0
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim q2 As New TQuery(_Transaccion.Conexion)

            With Query
                .Selected(New TField("A", "Promocion_Cupon_Id"))
                .Selected(New TConcat("A", "Promocion_Cupon_Id", "A", "Promocion_Nombre", "Promocion", "-"))

                .From(New TFrom("Promocion_Cupon", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField(pEmpId))
                ' Excludes the promotion being edited, so a promotion never conflicts with itself.
                .Where(New TField("", "convert(int,Promocion_Cupon_Id)"), OperadoresFiltros.Diferente, New TField(pPromoId))
                ' Together with the next condition this is an overlap test: an existing 1–10 range
                ' and a requested 5–20 range pass because 1 <= 20 and 10 >= 5.
                .Where(New TField("A", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
                .Where(New TField("A", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            End With

            If Query.Open Then
                If Query.RowCount > 0 Then

                    For Each dr As DataRow In Query.Data.Rows
                        ' pPromo is overwritten for every promotion examined, so on a True result
                        ' it may hold the label of the last non-conflicting promotion, or stay
                        ' unchanged when none overlap.
                        promo = dr.Item("Promocion_Cupon_Id")
                        pPromo = dr.Item("Promocion")

                        With q2
                            ' Clear resets the reused query so conditions from the previous
                            ' promotion do not accumulate.
                            .Clear()
                            .Selected(New TField("A", "Articulo_id"))
                            .From(New TFrom("Promocion_Cupon_Articulo", "A", True))
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
                            .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(promo))
                            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticuloId))
                        End With

                        If q2.Open Then
                            If q2.RowCount > 0 Then
                                Return False
                            End If

                        Else
                            ' A failed lookup returns False just like a conflict; _MsgError is
                            ' what tells the two apart.
                            _MsgError = q2.MSG_Error
                            Return False
                        End If

                    Next dr

                End If
                Return True
            Else
                _MsgError = Query.MSG_Error
                Return False
            End If


        Catch ex As Exception
            ' Exceptions are logged through Save_Msg and reported as "cannot add".
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks staging rows whose Articulo_Id already belongs to another promotion of the same
    ''' company whose dates overlap promotion pPromoid. Findings are written into the staging
    ''' table's MsgError column, not returned; the returned string is never changed from its empty
    ''' start.
    ''' </summary>
    Private Function Validar_Articulos_En_Promociones(ByVal pTabla As String, ByVal pPromoid As Integer, ByVal pEmpId As Integer) As String
        Dim mensaje As String = ""
        Dim fecha_inicial As String = ""
        Dim fecha_Final As String = ""

        Dim Update As New TInsert(_Transaccion.Conexion)
        Dim subquery As New TQuery(_Transaccion.Conexion)

        Dim pTmp_Articulos As String = ""

        Dim Qrelacion As New TQuery(_Transaccion.Conexion)
        With Qrelacion
            .Selected(New TField("", "Articulo_Id", "Articulo_Id"))
            .From(New TFrom(pTabla, True))
        End With


        With subquery
            ' Style 112 renders the dates as yyyymmdd text, and these strings are later compared
            ' against the date columns of other promotions.
            .Selected(New TConvertToString(New TField("A", "Promocion_Fecha_Inicio"), "112", "Inicio"))
            .Selected(New TConvertToString(New TField("A", "Promocion_Fecha_Final"), "112", "Fin"))
            .From(New TFrom("Promocion_Cupon", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TValue(pPromoid))
        End With

        If subquery.Open Then
            If subquery.RowCount > 0 Then
                ' Only the first row is read; Emp_Id and Promocion_Cupon_Id together are expected
                ' to identify one promotion.
                fecha_inicial = subquery.Data.Rows(0).Item("Inicio")
                fecha_Final = subquery.Data.Rows(0).Item("Fin")
            End If
        Else
            ' The error is both stored in _MsgError and raised, so callers catching the exception
            ' still find the text in the field.
            _MsgError = subquery.MSG_Error
            Throw New Exception(subquery.MSG_Error)
        End If

        Dim Query As New TQuery(_Transaccion.Conexion)

        ' Ids of the company's other promotions whose range overlaps the one just loaded, using
        ' the same start <= end and end >= start test as Se_Puede_Agregar.
        With Query
            .Selected(New TField("A", "Promocion_Cupon_Id", "Promocion_Cupon_Id"))
            .From(New TFrom("Promocion_Cupon", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            .Where(New TField("", "convert(int,Promocion_Cupon_Id)"), OperadoresFiltros.Diferente, New TField(pPromoid))

            .Where(New TField("A", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(fecha_Final))

            .Where(New TField("A", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(fecha_inicial))
        End With

        Const nameTMP As String = "Promocion_Cupon"
        ' Joining Promocion_Cupon as C on TMP.Promocion_Cupon_Id supplies the promotion name for
        ' the message.
        Dim Fromtmp As New TJoin(TTipoJoin.Inner, nameTMP, "C", True)
        Fromtmp.Where(New TField("C", "Promocion_Cupon_Id"), OperadoresFiltros.Igual, New TField("TMP", "Promocion_Cupon_Id"))

        ' Yields (article, promotion) pairs where an article in the staging table is already
        ' linked to one of the overlapping promotions.
        Dim subquery_ValidarExiste As New TQuery(_Transaccion.Conexion)
        With subquery_ValidarExiste
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("A", "Promocion_Cupon_Id", "Promocion_Cupon_Id"))

            .From(New TFrom("Promocion_Cupon_Articulo", "A", True))
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
            .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.Diferente, New TField(pPromoid))

            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, Nothing, Qrelacion)
            .Where(New TField("A", "Promocion_Cupon_Id"), OperadoresFiltros.En, Nothing, Query)
        End With

        Dim Actualizar As New TUpdate(_Transaccion.Conexion)
        With Actualizar

            .Table = pTabla
            ' The raw CONCAT builds text like "Fila: 7. El código del artículo X se encuentra en
            ' una promoción 12 -Name.|" from the staging row, the pair and the name.
            .SetValue("MsgError", New TField("CONCAT('Fila: ', Linea, '. El código del artículo ', A.Articulo_Id, ' se encuentra en una promoción ', TMP.Promocion_Cupon_Id,' -', C.Promocion_Nombre, '.|')"))

            .From(New TFrom(pTabla, "A", True))
            .From(New TFrom(subquery_ValidarExiste, "TMP"))
            .From(Fromtmp)

            ' Only rows whose MsgError is still empty are updated, so an earlier error on a row is
            ' kept and not overwritten.
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))

            ' A failed update raises an exception with the update's error text.
            If Not .Execute Then
                Throw New Exception(.MSG_Error)
            End If

        End With

        Return mensaje
    End Function

    ''' <summary>
    ''' Same grouping and join as Validar_Duplicados_Descuento_Articulo, but with a generic message
    ''' and no Articulo_Id requirement. If dropping the staging table fails, only the drop notice is
    ''' returned and the row list is lost.
    ''' </summary>
    Private Function Validar_Duplicados_En_Datos(ByVal pTabla As String, ByVal pLlaveTabla As String) As String
        Dim mensaje = ""

        Dim columnas() As String = pLlaveTabla.ToLower().Split(",")

        Dim subquery As New TQuery(_Transaccion.Conexion)
        With subquery
            .Selected(New TField(String.Join(" , B.", columnas)))
            .From(New TFrom(pTabla, "B", True))
            .GroupBy("B", String.Join(" ,B.", columnas) & " HAVING COUNT(*) > 1")
        End With

        Dim dup As New TJoin(TTipoJoin.Inner, subquery, "tmp")
        For Each item As String In columnas
            dup.Where(New TField("tmp", item), OperadoresFiltros.Igual, New TField("A", item))
        Next

        Dim Query As New TQuery(_Transaccion.Conexion)
        With Query
            .Selected(New TField("tmp", String.Join(" , tmp.", columnas)))
            .Selected(New TField("A", "linea"))
            .From(New TFrom(pTabla, "A", True))
            .From(dup)
            .OrdenBy(New TField("A", "linea"))
        End With

        If Query.Open Then
            If Query.RowCount > 0 Then
                If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTabla) Then
                    Return "Se produjo un error al eliminar la estructura de la tabla temporal " & pTabla & " se debe eliminar dicha tabla de forma manual."
                End If

                Return String.Join("", (From dr In Query.Data.Rows
                                        Select "Fila: " & dr.Item("linea") & ". Los datos de dicha fila ya existen en la estructura que se desea cargar y se encuentran repetidos en el archivo." & "|").Distinct().ToArray())

            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If

        ' An empty string means no repeated key combination was found.
        Return ""
    End Function

    ''' <summary>
    ''' Checks each dependency of table pTablaId in database pBDId and reports staging rows whose
    ''' key values have no match in the parent table. It stops at the first dependency with missing
    ''' rows, because the staging table is dropped at that point.
    ''' </summary>
    Private Function Validar_Dependencias(ByVal pBDId As Integer, ByVal pTablaId As Integer, ByVal pTablaTemp As String) As String
        Dim mensaje As String = ""

        Dim ParamGen As New TRegParamGenerales
        ' Only table 62 needs the general parameters; if Load fails, the default
        ' TRegParamGenerales created above is used.
        If pTablaId = 62 Then

            Dim ParamG As New TParametrosGeneral(_Transaccion.Conexion)

            If ParamG.Load Then
                ParamGen = ParamG.Param
            End If
        End If

        Dim Query As New TQuery(_Transaccion.Conexion)
        With Query
            .Selected(New TField("a", "tabla_dep_nombre", "Tabla"))
            .Selected(New TField("a", "tabla_dep_llave", "Llave"))

            .From(New TFrom("cx_tabla_dependencia", "a", True))

            .Where(New TField("a", "bd_id"), OperadoresFiltros.Igual, New TValue(pBDId))
            .Where(New TField("a", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTablaId))

        End With

        If Query.Open Then
            If Query.RowCount > 0 Then
                Dim ARealizar As Boolean = True
                For Each dr As DataRow In Query.Data.Rows
                    Dim llave() As String = dr.Item("Llave").ToString().Split(",")

                    Dim Tabla As String = dr.Item("Tabla")

                    ARealizar = True
                    ' Subcategory levels beyond the configured depth are not checked: with
                    ' SubNivelesCategoria = 2, SubCategoria2_Articulo is checked (2 < 2 is false),
                    ' while levels 3 and 4 are skipped.
                    Select Case Tabla.ToString()
                        Case "SubCategoria2_Articulo"
                            If pTablaId = 62 Then
                                If ParamGen.SubNivelesCategoria < 2 Then
                                    ARealizar = False
                                End If
                            End If

                        Case "SubCategoria3_Articulo"
                            If pTablaId = 62 Then
                                If ParamGen.SubNivelesCategoria < 3 Then
                                    ARealizar = False
                                End If
                            End If


                        Case "SubCategoria4_Articulo"
                            If pTablaId = 62 Then
                                If ParamGen.SubNivelesCategoria < 4 Then
                                    ARealizar = False
                                End If
                            End If

                        Case Else
                            ARealizar = True

                    End Select

                    If ARealizar Then
                        ' A left join followed by a null test on every key column of B acts as an
                        ' anti-join, keeping staging rows with no parent record.
                        Dim x As New TJoin(TTipoJoin.Left, CStr(dr.Item("Tabla")), "B", True)
                        For Each item As String In llave
                            x.Where(New TField("A", item), OperadoresFiltros.Igual, New TField("B", item))
                        Next

                        Dim Query2 As New TQuery(_Transaccion.Conexion)
                        With Query2
                            .Selected(New TField("A", "linea"))
                            .Selected(New TField("A", String.Join(" , A.", llave)))
                            .From(New TFrom(pTablaTemp, "A", True))
                            .From(x)

                            For Each item As String In llave
                                .Where(New TField("B", item), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                            Next
                        End With

                        If Query2.Open Then
                            If Query2.RowCount > 0 Then
                                ' Unlike the duplicate checks, these messages are not passed
                                ' through Distinct.
                                mensaje &= String.Join("", (From dr2 In Query2.Data.Rows
                                                            Select "Fila: " & dr2.Item("linea") & ". El registro NO puede ser insertado en ésta tabla(" & pTablaTemp & "), porque no existen los datos asociados " & "|").ToArray())

                                If Not Drop_Tabla_Temporal_Carga_Masiva(_Transaccion.Conexion.StringDeConexion, pTablaTemp) Then
                                    mensaje &= "Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTemp & " se debe eliminar dicha tabla de forma manual." & "|"
                                End If
                                ' The staging table has just been dropped, so the remaining
                                ' dependencies are not queried.
                                Exit For
                            End If
                        Else
                            Throw New Exception(Query2.MSG_Error)
                        End If

                    End If

                Next dr
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If

        Return mensaje

    End Function

    ''' <summary>
    ''' True when the column catalog marks an articulo_id column of table pTabla in database pBd_Id
    ''' for loading (columna_cargar = 1).
    ''' </summary>
    Private Function Tiene_Columna_Articulo(ByVal pBd_Id As Integer, ByVal pTabla As Integer) As Boolean
        Dim Qrelacion As New TQuery(_Transaccion.Conexion)

        With Qrelacion
            .Selected(New TField("A", "Tabla_id"))
            .From(New TFrom("CX_Tabla_Columna", "A", True))

            .Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBd_Id))
            .Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
            ' TLower makes the name comparison case-insensitive, so "Articulo_Id" also matches.
            .Where(New TLower(New TField("A", "columna_nombre_tabla")), OperadoresFiltros.Igual, New TValue("articulo_id"))
            .Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
        End With

        If Qrelacion.Open Then
            Return Qrelacion.RowCount > 0
        End If

        ' A failed query also returns False, with no error recorded, so it looks the same as a
        ' missing column.
        Return False
    End Function

End Class
