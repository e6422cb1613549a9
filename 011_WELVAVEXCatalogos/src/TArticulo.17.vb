' Looks up numeric suffixes and the variant consecutive for articles that share a variant set, and
' writes the link rows that attach an article to its company's taxes and to its providers and
' their agencies. Every query and insert runs on the connection of the shared _Transaccion and
' takes its company, article, provider, part and cost values from _Cols. Failures are reported
' through _MsgError together with a False or zero result rather than by throwing. The insert
' methods call the existence checks first so that existing provider and agency links are skipped.
' They reuse one TInsert per method and clear it between statements.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TArticulo
    Inherits TManagerTable

    
    ''' <summary>
    ''' Returns the largest text after the first hyphen of Articulo_Id among rows of the company
    ''' whose variant set and own id both equal the current article id. It returns 0 when no row
    ''' matches or the query does not open.
    ''' </summary>
    Protected Function GetNext_Id() As Long
        Dim SQl As New TQuery(_Transaccion.Conexion)

        
        ' In SQL Server, for an id of "100-7", LEN gives 5 and CHARINDEX gives 4, so RIGHT keeps 1
        ' character and yields "7". An id with no hyphen gets CHARINDEX 0, so the whole id is
        ' kept.
        SQl.Selected(New TField(" Max(RIGHT(A.Articulo_Id,LEN(A.Articulo_Id)-CHARINDEX('-',A.Articulo_Id)))"))
        SQl.From(New TFrom("Articulo", "A", True))
        SQl.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        SQl.Where(New TField("Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
        SQl.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

        If SQl.Open Then
            ' MAX over no rows yields a single NULL row rather than an empty result, so the null
            ' check is what produces 0 for a new article.
            If IsDBNull(SQl.Data.Rows(0)(0)) Then
                Return 0
            Else
                ' The database value is converted implicitly to the Long return type.
                Return SQl.Data.Rows(0)(0)
            End If

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Finds the largest numeric part after the first hyphen among the matching article ids,
    ''' working row by row in memory instead of with MAX in SQL. The filters come from _Cols, not
    ''' from the arguments.
    ''' </summary>
    Private Function ContadorHijos_Sig(ByVal pEmpresa As Integer, ByVal pArticuloId As String) As Integer
        Try
            Dim _result As Integer = 0

            Dim query As New TQuery(_Transaccion.Conexion)
            query.Selected(New TField("A", "Articulo_Id"))
            query.From(New TFrom("Articulo", "A", True))
            query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            query.Where(New TField("Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If query.Open = True Then

                If query.RowCount > 0 Then
                    For Each Registro As DataRow In query.Data.Rows
                        ' Split on "-" for "100-7" gives {"100", "7"}, so str(1) is "7". An id
                        ' without a hyphen gives a one-element array, and str(1) then throws into
                        ' the Catch below, which returns 0.
                        Dim str() As String = Split(Registro("Articulo_Id"), "-")
                        ' The String is compared with the Integer numerically through implicit
                        ' conversion. With ids "100-3" and "100-12", _result goes 0 → 3 → 12.
                        If str(1) > _result Then
                            _result = str(1)
                        End If
                    Next
                End If
            Else
                ' Throwing sends a failed query through the same logging path as any other error.
                Throw New Exception(query.MSG_Error)
            End If
            Return _result
        Catch ex As Exception
            ' Zero is returned both when no rows match and on failure. Only the _MsgError set here
            ' tells the two apart.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads Articulo_Variable_Consecutivo from the first row that belongs to the current article's
    ''' variant set. The result is 1 when there are no rows, when the value is NULL, or when the
    ''' query fails.
    ''' </summary>
    Protected Function GetConsecutivoVariable_Id() As Long
        Dim SQl As New TQuery(_Transaccion.Conexion)

        SQl.Selected(New TField("A", "Articulo_Variable_Consecutivo"))
        SQl.From(New TFrom("Articulo", "A", True))
        SQl.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        SQl.Where(New TField("Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

        If SQl.Open AndAlso SQl.RowCount > 0 Then
            If IsDBNull(SQl.Data.Rows(0)("Articulo_Variable_Consecutivo")) Then
                Return 1
            Else
                Return SQl.Data.Rows(0)("Articulo_Variable_Consecutivo")
            End If
        End If

        Return 1

    End Function

#Region "RelsCompraEmpresa"
    ''' <summary>
    ''' Builds an INSERT ... SELECT that adds one Impuesto_Articulo row per tax defined for the
    ''' company, all in a single statement.
    ''' </summary>
    Private Function Asociar_Articulo_Impuestos() As Boolean
        Try
            Dim SQL As New TInsert(_Transaccion.Conexion)

            SQL.Table = "Impuesto_Articulo"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            ' TField names a column of the selected Impuesto row, while TValue is a fixed value.
            ' Each inserted row therefore copies that tax's id, and its percentage becomes
            ' Impuesto_Monto.
            SQL.Into("Impuesto_Id", New TField("Impuesto_Id"))
            SQL.Into("Impuesto_Monto", New TField("Impuesto_Porcentaje"))
            SQL.Into("Impuesto_Fec_Actualizacion", New TValue(Now))

            SQL.From(New TFrom("Impuesto", True))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If SQL.Execute() Then
                Return True
            Else
                _MsgError = SQL.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same tax insert as Asociar_Articulo_Impuestos, but with an extra filter on the tax ids.
    ''' </summary>
    Private Function Asociar_Articulo_Impuestos_Ficha() As Boolean
        Try
            Dim SQL As New TInsert(_Transaccion.Conexion)

            SQL.Table = "Impuesto_Articulo"
            SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            SQL.Into("Impuesto_Id", New TField("Impuesto_Id"))
            SQL.Into("Impuesto_Monto", New TField("Impuesto_Porcentaje"))
            SQL.Into("Impuesto_Fec_Actualizacion", New TValue(Now))

            SQL.From(New TFrom("Impuesto", True))
            SQL.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Impuesto_Id is compared with Diferente against the set built from
            ' _Cols.Lista_Impuestos, so taxes matching that set are left out of the copy.
            SQL.Where(New TField("Impuesto_Id"), OperadoresFiltros.Diferente, New TConjunto(_Cols.Lista_Impuestos))

            If SQL.Execute() Then
                Return True
            Else
                _MsgError = SQL.MSG_Error
                Return False
            End If


        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links the article to every agency of _Cols.Prov_Id in Articulo_x_Proveedor_Agencia. It uses
    ''' the article's part and current cost, zero discounts, available set to True and pack factor
    ''' 1.
    ''' </summary>
    Private Function Asociar_Articulo_Proveedor_Agencia() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim _SQL As New TInsert(_Transaccion.Conexion)

            Query.Selected(New TField("Agencia_Id"))
            Query.From(New TFrom("Proveedor_Agencia", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))

            If Query.Open Then

                If Query.RowCount > 0 Then
                    For Each _reg As DataRow In Query.Data.Rows

                        ' Only agencies without an existing link row get an insert, so calling
                        ' this again does not duplicate rows.
                        If Not Esta_Articulo_Asociado_Proveedor_Agencia(_Cols.Prov_Id, _reg("Agencia_Id")) Then
                            ' The single TInsert is reused for each agency, so it must be cleared
                            ' before new values are added.
                            _SQL.Clear()
                            _SQL.Table = "Articulo_x_Proveedor_Agencia"
                            _SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            _SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                            _SQL.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                            _SQL.Into("Agencia_Id", New TValue(_reg("Agencia_Id")))
                            _SQL.Into("AxPA_Parte", New TValue(_Cols.Prov_Parte))
                            _SQL.Into("AxPA_Costo", New TValue(_Cols.Costo_Actual))
                            _SQL.Into("AxPA_Desc_Financiero", New TValue(0))
                            _SQL.Into("AxPA_Desc_Comercial", New TValue(0))
                            _SQL.Into("AxPA_Disponible", New TValue(True))
                            _SQL.Into("AxPA_Factor_Empaque", New TValue(1))
                            ' The loop stops at the first failed insert. Rows inserted for earlier
                            ' agencies stay in the current transaction.
                            If Not _SQL.Execute() Then
                                Me._MsgError = _SQL.MSG_Error
                                Return False
                            End If
                        End If

                    Next
                End If

            End If

            Return True

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reports whether Articulo_x_Proveedor already holds a row for this company, article and the
    ''' given provider.
    ''' </summary>
    Private Function Esta_Articulo_Asociado_Proveedor(ByVal pProv_Id As Integer) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("Prov_Id"))
            Query.From(New TFrom("Articulo_x_Proveedor", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            ' When the query does not open, the function runs to its end and returns False, the
            ' Boolean default. A failed check therefore reads as "not linked".
            If Query.Open Then

                If Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If

            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same existence check as Esta_Articulo_Asociado_Proveedor, narrowed to one agency in
    ''' Articulo_x_Proveedor_Agencia.
    ''' </summary>
    Private Function Esta_Articulo_Asociado_Proveedor_Agencia(ByVal pProv_Id As Integer, ByVal pAgencia_Id As Integer) As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("Prov_Id"))
            Query.From(New TFrom("Articulo_x_Proveedor_Agencia", True))
            Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_Id))
            Query.Where(New TField("Agencia_Id"), OperadoresFiltros.Igual, New TValue(pAgencia_Id))
            Query.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If Query.Open Then

                If Query.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If

            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the Articulo_x_Proveedor row for _Cols.Prov_Id as a non-principal provider, unless the
    ''' row already exists.
    ''' </summary>
    Private Function Asociar_Articulo_Proveedor() As Boolean
        Try

            If Not Esta_Articulo_Asociado_Proveedor(_Cols.Prov_Id) Then
                Dim _SQL As New TInsert(_Transaccion.Conexion)
                _SQL.Table = "Articulo_x_Proveedor"
                _SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                _SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                _SQL.Into("Prov_Id", New TValue(_Cols.Prov_Id))
                _SQL.Into("Prov_Parte", New TValue(_Cols.Prov_Parte))
                _SQL.Into("Prov_Principal", New TValue(False))
                _SQL.Into("Prov_Costo", New TValue(_Cols.Costo_Actual))
                _SQL.Into("Prov_Desc_Financiero", New TValue(0))
                _SQL.Into("Prov_Desc_Comercial", New TValue(0))
                _SQL.Into("Prov_Disponible", New TValue(True))
                _SQL.Into("Prov_Factor_Empaque", New TValue(1))

                ' A failed insert is turned into an exception so that the Catch records the
                ' message and returns False.
                If Not _SQL.Execute() Then
                    Throw New Exception(_SQL.MSG_Error)
                End If
            End If

            Return True

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds every distinct provider of the company's CEDI chains by joining branches to
    ''' Proveedor_Cedi_x_Cadena on company and chain. It then gives the article a provider link and
    ''' agency links for each of those providers that is not yet linked.
    ''' </summary>
    Private Function Asociar_Articulo_Proveedor_CEDI() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Distinct = True
            Query.Selected(New TField("P", "Prov_Id"))
            Query.From(New TFrom("Sucursal", "S", True))
            Query.From(New TFrom("Proveedor_Cedi_x_Cadena", "P", True))
            Query.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Both conditions compare columns, so they act as the join between Sucursal and
            ' Proveedor_Cedi_x_Cadena. Distinct removes a provider that appears through several
            ' branches.
            Query.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            Query.Where(New TField("P", "Cadena_Id"), OperadoresFiltros.Igual, New TField("S", "Cadena_Id"))
            Query.OrdenBy("P", "Prov_Id", TipoOrden.Ascendente)
            If Query.Open Then
                If Query.RowCount > 0 Then
                    Dim Reg As DataRow = Nothing
                    Dim _SQL As New TInsert(_Transaccion.Conexion)

                    For Each Reg In Query.Data.Rows
                        If Not Esta_Articulo_Asociado_Proveedor(Reg("Prov_Id")) Then
                            ' The TInsert is not cleared at this point. It relies on the Clear
                            ' after the agency insert in the previous iteration.
                            _SQL.Table = "Articulo_x_Proveedor"
                            _SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            _SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                            _SQL.Into("Prov_Id", New TValue(Reg("Prov_Id")))
                            _SQL.Into("Prov_Parte", New TValue(_Cols.Prov_Parte))
                            _SQL.Into("Prov_Principal", New TValue(False))
                            _SQL.Into("Prov_Costo", New TValue(_Cols.Costo_Actual))
                            _SQL.Into("Prov_Desc_Financiero", New TValue(0))
                            _SQL.Into("Prov_Desc_Comercial", New TValue(0))
                            _SQL.Into("Prov_Disponible", New TValue(True))
                            _SQL.Into("Prov_Factor_Empaque", New TValue(1))
                            If _SQL.Execute() Then
                                ' The provider insert has succeeded, so its columns are cleared
                                ' before the same object is rebuilt for the agency insert.
                                _SQL.Clear()
                                _SQL.Table = "Articulo_x_Proveedor_Agencia"
                                _SQL.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                                _SQL.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                                _SQL.Into("Prov_Id", New TValue(Reg("Prov_Id")))
                                ' This is an INSERT ... SELECT from Proveedor_Agencia, giving one
                                ' row per agency of the provider. Unlike
                                ' Asociar_Articulo_Proveedor_Agencia, it does not check for
                                ' existing agency links.
                                _SQL.Into("Agencia_Id", New TField("A", "Agencia_Id"))
                                _SQL.Into("AxPA_Parte", New TValue(_Cols.Prov_Parte))
                                _SQL.Into("AxPA_Costo", New TValue(_Cols.Costo_Actual))
                                _SQL.Into("AxPA_Desc_Financiero", New TValue(0))
                                _SQL.Into("AxPA_Desc_Comercial", New TValue(0))
                                _SQL.Into("AxPA_Disponible", New TValue(True))
                                _SQL.Into("AxPA_Factor_Empaque", New TValue(1))
                                _SQL.From(New TFrom("Proveedor_Agencia", "A", True))
                                _SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                                _SQL.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Reg("Prov_Id")))
                                If _SQL.Execute() Then
                                    ' This Clear leaves the TInsert empty for the next provider's
                                    ' insert at the top of the loop.
                                    _SQL.Clear()
                                Else
                                    Me._MsgError = _SQL.MSG_Error
                                    Return False
                                End If
                            Else
                                Me._MsgError = _SQL.MSG_Error
                                Return False
                            End If
                        End If
                    Next
                    Return True
                Else
                    ' No CEDI providers for the company is a success, not an error.
                    Return True
                End If

            Else
                Me._MsgError = Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
