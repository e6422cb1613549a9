' Validates a list of article codes and costs for a cost adjustment and reports each rejected row
' with a message that quotes its row number. The incoming rows are copied into uniquely named
' database tables. A fixed sequence of SQL updates then runs, and each one writes MsgError only on
' rows that are still free of errors, so a row keeps the first problem found. If capture errors
' exist, the run stops early; otherwise the affected branches are chosen from a company parameter
' and the catalog checks follow. Result tables are added to the class's _Data set, and the work
' tables are dropped on both the success path and the failure path.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports System.Text
Imports System.Guid
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXSucursal : Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Reads its rows from the first table of pDsArticulos_Ajuste_Costo and works for the company
    ''' and branch held in _Cols. True only means the checks ran to the end, not that the rows are
    ''' valid. Rejected rows come back inside _Data as a table named "Errores" or
    ''' "ErroresInconsistencias", plus any table returned by Validacion_Articulos, so callers must
    ''' inspect _Data. False means a step threw, and the message is then in _MsgError.
    ''' </summary>
    Public Function Verifica_Articulos_Ajuste_Costos(ByVal pDsArticulos_Ajuste_Costo As DataSet) As Boolean

        ' The first 8 characters of a new GUID become a shared suffix for the three work table
        ' names, so runs at the same time normally get different tables. For example, a GUID
        ' starting "3f2a9c1b" yields Temp_Articulos_Ajuste_Costo_3f2a9c1b. The names are set
        ' before the Try because the Catch needs them to drop the tables.
        Dim _FisicaTemp_Art As String = Guid.NewGuid.ToString()
        Dim _TablaTemp_Art As String = "Temp_Articulos_Ajuste_Costo_" & Mid(_FisicaTemp_Art, 1, 8)
        ' The branch and article-by-branch names append the suffix with no separating underscore,
        ' as in Temp_Articulos_Ajuste_Costo_Suc3f2a9c1b. Both drop batches rebuild their SQL from
        ' these same variables, so any change of name must stay in these three lines.
        Dim _TablaTempSuc As String = "Temp_Articulos_Ajuste_Costo_Suc" & Mid(_FisicaTemp_Art, 1, 8)
        Dim _TablaTempAxB As String = "Temp_Articulos_Ajuste_Costo_AxB" & Mid(_FisicaTemp_Art, 1, 8)

        Try

            Dim _Table As DataTable = Nothing

            Dim _Sql As StringBuilder
            Dim _cmd As SqlCommand
            Dim _Upd As TUpdate

            ' Volcamos la hoja de excel a una tabla física temporal en la BDD
            '------------------------------------------------------------------------------------------------------------
            Using _cnn = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)

                Try
                    ' These are ordinary tables. Every later step opens its own connection (the
                    ' bulk copy, each ALTER and insert, and the TUpdate and TQuery objects), and a
                    ' session-scoped table would not be visible across them, so these tables must
                    ' be dropped explicitly. Linea is Identity(2,1): the first inserted row gets
                    ' 2, the next 3, and so on, and every message quotes that number as the row.
                    _cmd = New SqlClient.SqlCommand("Create Table " & _TablaTemp_Art & " (Articulo_Id Varchar(25), Costo Money, Linea Int Identity(2,1)) " &
                                                    "Create Table " & _TablaTempSuc & " (Emp_Id SmallInt, Suc_Id SmallInt) " &
                                                    "Create NonClustered Index IX_" & _TablaTempSuc & " On " & _TablaTempSuc & " (Emp_Id, Suc_Id) " &
                                                    "Create Table " & _TablaTempAxB & " (Emp_Id SmallInt, Articulo_Id Varchar(13), Existencia decimal(12,3) ) " &
                                                    "Create NonClustered Index IX_" & _TablaTempAxB & " On " & _TablaTempAxB & " (Emp_Id, Articulo_Id) ", _cnn)

                    _cmd.Connection.Open()
                    _cmd.ExecuteNonQuery()

                Catch ex As Exception

                    ' The wrapper adds a stage prefix to the message. The outer Catch still drops
                    ' whichever tables were already created, because each drop is guarded by an
                    ' existence check.
                    Throw New Exception("Error al crear la tabla física-temporal: " & ex.Message)

                End Try

            End Using

            ' Volcamos la tabla de excel a la tabla física de la BDD
            '------------------------------------------------------------------------------------------------------------
            Using _cpy = New SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)

                _cpy.DestinationTableName = _TablaTemp_Art
                _cpy.BulkCopyTimeout = 30

                Try

                    ' No column mappings are set, so SqlBulkCopy matches source columns to
                    ' destination columns by position. The first column of the incoming table must
                    ' therefore hold the article code and the second the cost, while Linea is
                    ' filled by the identity.
                    _cpy.WriteToServer(pDsArticulos_Ajuste_Costo.Tables(0))

                Catch ex As Exception

                    Throw New Exception("Error al insertar los datos provenientes del archivo excel: " & ex.Message)

                End Try

            End Using

            'Actualizamos el Emp_Id en la fisica temporal
            '------------------------------------------------------------------------------------------------------------
            _Sql = New StringBuilder("")
            ' Adding a NOT NULL column with a default fills every existing row with that default.
            ' As a result, all copied rows get the current company's Emp_Id and an empty
            ' Equivalente_Id, Articulo_Codigo_Hijo and MsgError. An empty MsgError is the marker
            ' that every later check tests to see whether a row is still error-free.
            _Sql.Append("Alter Table " & _TablaTemp_Art & " add Emp_Id SmallInt not null default " & _Cols.Emp_Id.ToString())
            _Sql.Append("Alter Table " & _TablaTemp_Art & " add Equivalente_Id Varchar(25) not null default '' ")
            _Sql.Append("Alter Table " & _TablaTemp_Art & " add Articulo_Codigo_Hijo Varchar(13) not null default '' ")
            _Sql.Append("Alter Table " & _TablaTemp_Art & " add MsgError Varchar(250) not null default '' ")
            ' The index covers (Emp_Id, Articulo_Id), the pair used by the later joins against
            ' Articulo.
            _Sql.Append("Create NonClustered Index IX_" & _TablaTemp_Art & " On " & _TablaTemp_Art & " (Emp_Id, Articulo_Id)")

            Using _Cnx = New SqlConnection(_Transaccion.Conexion.StringDeConexion)

                ' The whole ALTER batch runs only if the table is found in sys.objects.
                _cmd = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _TablaTemp_Art & "') Begin " & _Sql.ToString() & "  End", _Cnx)

                _cmd.Connection.Open()
                _cmd.ExecuteNonQuery()

            End Using

            '------------------------------------------------------------------------------------------------------------
            '         LIMPIEZA DE LOS DATOS EN LAS FÍSICAS-TEMPORALES
            '------------------------------------------------------------------------------------------------------------

            ' Código del artículo vacío
            _Upd = New TUpdate(_Transaccion.Conexion)
            ' Rows with a null code get the "must indicate the article" message. These first two
            ' checks do not test MsgError because nothing has been written to it yet.
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TValue(" debe indicar el artículo."), " "), " "))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TValue(" debe indicar el artículo."), " "), " "))
                ' The same message is given for a code that is an empty string rather than null,
                ' so both forms of a missing code are reported alike.
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(""))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Elimina el costo del articulo con mas de 25 carácteres
            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("Articulo_Id"), New TValue(" excede los 25 caracteres."), " "), " "), " "), " "))
                ' The field text Len(Articulo_Id) is passed as an expression. The second filter,
                ' on an empty MsgError, keeps any message already set by the previous checks.
                .Where(New TField("Len(Articulo_Id)"), OperadoresFiltros.Mayor, New TValue(25))
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            ' Equivalente_Id
            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                ' Every row, including rows already rejected, first records the code as read into
                ' Equivalente_Id, so the original code survives the replacement below.
                .SetValue("Equivalente_Id", New TField("Articulo_Id"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Dim _Join1 = New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "AE", True)
            With _Join1
                .Where(New TField("TAAC", "Emp_Id"), OperadoresFiltros.Igual, New TField("AE", "Emp_Id"))
                .Where(New TField("TAAC", "Equivalente_Id"), OperadoresFiltros.Igual, New TField("AE", "Equivalente_Id"))
            End With

            ' Rows whose Emp_Id and Equivalente_Id appear in Articulo_Equivalente get Articulo_Id
            ' replaced by the article it maps to. Rows without a match keep their code, because an
            ' inner join only reaches matched rows. Example: if AE lists X as an equivalent of
            ' article Y, a row read as X now carries Y, and Equivalente_Id still holds X.
            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("Articulo_Id", New TField("AE", "Articulo_Id"))
                ' The target table is named again in From under alias TAAC so that the join
                ' conditions can refer to it.
                .From(New TFrom(_TablaTemp_Art, "TAAC", True))
                .From(_Join1)
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With


            '------------------------------------------------------------------------------------------------------------
            '
            ' Validación de Artículos Duplicados
            '
            '------------------------------------------------------------------------------------------------------------
            Dim _Qry As TQuery
            ' Builds a subquery listing each Articulo_Id that appears more than once; the having
            ' clause travels inside the GroupBy text.
            _Qry = New TQuery(_Transaccion.Conexion)

            _Qry.Clear()
            _Qry.Selected(New TField("Articulo_Id"))
            _Qry.From(New TFrom(_TablaTemp_Art, "A", True))
            _Qry.GroupBy("A", "Articulo_Id having count(1)>1 ")

            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                ' Codes were already replaced by their equivalents, so two different codes that
                ' map to the same article count as duplicates. For example, row 2 (Y) and row 5
                ' (X, an equivalent of Y) are both flagged. Every copy of a duplicate is flagged,
                ' not only the later ones, unless it already has a message.
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" ó su equivalente se encuentra mas de una vez en el archivo."), " "), " "), " "), " "))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .From(New TFrom(_Qry, "TMP"))
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                ' Rows with a null code never satisfy this equality, since a comparison with null
                ' is not true; those rows already carry the missing-code message.
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("TMP", "Articulo_Id"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            '------------------------------------------------------------------------------------------------------------
            ' Elimina el costo del articulo vacio
            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el costo del artículo "), New TConcat(New TField("Articulo_Id"), New TValue(" esta vacío."), " "), " "), " "), " "))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                ' A null cost gets the "cost is empty" message.
                .Where(New TField("A", "Costo"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el costo del artículo "), New TConcat(New TField("Articulo_Id"), New TValue(" esta vacío."), " "), " "), " "), " "))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("A", "Costo"), OperadoresFiltros.Igual, New TValue(""))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            '------------------------------------------------------------------------------------------------------------
            ' Elimina el costo del articulo cuando es igual a 0
            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el costo del artículo "), New TConcat(New TField("Articulo_Id"), New TValue(" tiene costo menor o igual a 0."), " "), " "), " "), " "))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                ' Costs of zero or below are rejected. Each filter also requires an empty
                ' MsgError, so a row with both a bad code and a bad cost reports only the code
                ' problem.
                .Where(New TField("A", "Costo"), OperadoresFiltros.MenorOIgual, New TValue(0))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With


            ' Si ya hay errores de captura se devuelven sin continuar
            _Qry = New TQuery(_Transaccion.Conexion)
            ' Capture errors short-circuit the run. If any row has a message, the rows are
            ' returned as table "Errores" with columns Articulo and Descripcion_Error, and GoTo
            ' Finalizar skips the branch and catalog checks while still dropping the tables and
            ' returning True. Articulo shows the code after the equivalence replacement.
            With _Qry
                .Selected(New TField("A", "Articulo_Id", "Articulo"))
                .Selected(New TField("A", "MsgError", "Descripcion_Error"))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                If .Open Then
                    If .RowCount > 0 Then
                        _Qry.Data.TableName = "Errores"
                        _Data.Tables.Add(_Qry.Data)
                        GoTo Finalizar
                    End If
                End If
            End With


            ' Obtiene la Plantilla de la tabla de sucursales en la cual se este realizando el ajuste
            ' Incertar en la tabla temp de sucursales del ajuste deacuerdo a la configuracion del parametro UXC
            ' -----------------------------------------------------------------------------------------------------------------
            Dim _Sucursal As New TSucursal(_Transaccion.Conexion)
            ' The branch is loaded by company and branch key to learn its Tipo and Cadena_Id,
            ' which decide which branches the adjustment reaches. A failed load aborts through the
            ' Catch.
            _Sucursal.Col.Emp_Id = _Cols.Emp_Id
            _Sucursal.Col.Suc_Id = _Cols.Suc_Id
            If Not _Sucursal.ListKey Then
                Throw New Exception(_Sucursal.MSG_Error)
            End If

            Dim _Param_Emp As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            ' Per-branch costs count as on only when the company parameter Costo_X_Sucursal equals
            ' the exact text "SI".
            Dim bParametroUXC As Boolean = IIf(_Param_Emp.ParametroValor(_Cols.Emp_Id, "Costo_X_Sucursal") = "SI", True, False)

            ' Builds the insert for the branch table. Example: with the parameter off and a
            ' non-Cabina branch in chain 3, every branch of the company in chain 3 with Suc_Tipo 0
            ' or 1 is inserted. With the parameter on, or for a Cabina branch, only the current
            ' (Emp_Id, Suc_Id) pair goes in.
            Dim _Inser As New StringBuilder("")

            ' si la empresa no maneja costos por sucursal y la sucursal no es tipo cabina
            If (bParametroUXC = False) And (_Sucursal.Col.Tipo <> TTipo_Suc.Cabina) Then

                ' todas las sucursales de la misma cadena y de tipos 0 y 1

                _Inser.Append("Insert into " & _TablaTempSuc & " (Emp_Id, Suc_Id) " & _
                              " Select Emp_Id, Suc_Id " & _
                              " From Sucursal " & _
                              " Where Emp_Id = " & _Cols.Emp_Id.ToString() & " and Cadena_Id = " & _Sucursal.Col.Cadena_Id & " and Suc_Tipo in (0,1)")

            Else

                ' solo la sucursal por la cual se aplica el ajuste

                _Inser.Append("Insert into " & _TablaTempSuc & " (Emp_Id, Suc_Id) " & _
                              " values (" & _Cols.Emp_Id.ToString() & "," & _Cols.Suc_Id.ToString() & ")")

            End If

            Using _Cnx = New SqlConnection(_Transaccion.Conexion.StringDeConexion)

                ' The insert runs in its own connection and is guarded by the table's existence,
                ' so the branch list is in place before the table's name is passed to
                ' Validacion_Articulos.
                _cmd = New SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _TablaTempSuc & "') Begin " & _Inser.ToString() & "  End", _Cnx)

                _cmd.Connection.Open()
                _cmd.ExecuteNonQuery()

            End Using

            '------------------------------------------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------------
            '
            '         INCONSISTENCIAS RESPECTO A LAS FISICAS-TEMPORALES
            '
            '------------------------------------------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------------


            ' Artículos que no existen en el catálogo
            '------------------------------------------------------------------------------------------------------------
            Dim _Join8 = New TJoin(TTipoJoin.Left, "Articulo", "B", True)
            ' This left join to the catalog leaves B.Emp_Id null for any row whose resolved code
            ' has no Articulo entry for the company, and the next update marks such rows as not
            ' existing. Codes known only through Articulo_Equivalente were already resolved, so
            ' they pass.
            With _Join8
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" no existe."), " "), " "), " "), " "))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .From(_Join8)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Es_Nulo, New TValue("NULL"))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With


            ' Se obtienen todos lo artículos que dependen de una presentación y no de un hijo y se pasan directo a la tabla de errores
            '------------------------------------------------------------------------------------------------------------
            Dim _Join1x = New TJoin(TTipoJoin.Inner, "Articulo", "B", True)
            ' This inner join is shared by the next three updates, and only rows that match a
            ' catalog article are touched.
            With _Join1x
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            End With

            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                ' A child article that takes its price from a package (non-empty
                ' Articulo_Codigo_Padre and Articulo_Hijo_Hereda_Precio = 1) is rejected. The
                ' message names the parent code in B.Articulo_Codigo_Padre so the user can adjust
                ' that article instead.
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TConcat(New TValue(". El costo del artículo depende del empaque al que está relacionado, para cambiar su costo, seleccione el artículo "), New TField("B", "Articulo_Codigo_Padre"), " "), " "), " "), " "), " "))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .From(_Join1x)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("B", "Articulo_Codigo_Padre"), OperadoresFiltros.Diferente, New TValue(""))
                .Where(New TField("B", "Articulo_Hijo_Hereda_Precio"), OperadoresFiltros.Igual, New TValue(1))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With


            ' Sí el artículo es Servicio Externo no se actualiza su precio
            '------------------------------------------------------------------------------------------------------------
            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                ' Articles with Articulo_Servicio_Externo = 1 are rejected.
                .SetValue("MsgError", New TConcat(New TValue("En la fila "), New TConcat(New TConvertToString(New TField("Linea")), New TConcat(New TValue(" el código del artículo "), New TConcat(New TField("A", "Articulo_Id"), New TValue(" es de tipo Servicio Externo. "), " "), " "), " "), " "))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .From(_Join1x)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("B", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(1))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With


            _Upd = New TUpdate(_Transaccion.Conexion)
            With _Upd
                .Table = _TablaTemp_Art
                ' For rows that are still valid and whose catalog article names a child (non-empty
                ' Articulo_Codigo_Hijo) with the inherit flag set, the child code is copied into
                ' the work table. No error is written, so these rows stay valid and carry the
                ' child code forward.
                .SetValue("Articulo_Codigo_Hijo", New TField("B", "Articulo_Codigo_Hijo"))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .From(_Join1x)
                .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))
                .Where(New TField("B", "Articulo_Codigo_Hijo"), OperadoresFiltros.Diferente, New TValue(""))
                .Where(New TField("B", "Articulo_Hijo_Hereda_Precio"), OperadoresFiltros.Igual, New TValue(1))
                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If
            End With

            Dim _Tabla1 As DataTable = Nothing

            ' Validacion_Articulos receives the names of all three work tables. A non-empty table
            ' it returns is added to _Data as it stands, while a Nothing or empty result adds
            ' nothing. This method itself never writes the article-by-branch table.
            _Tabla1 = Validacion_Articulos(_TablaTemp_Art, _TablaTempSuc, _TablaTempAxB)
            If Not IsNothing(_Tabla1) Then
                If _Tabla1.Rows.Count > 0 Then
                    _Data.Tables.Add(_Tabla1)
                End If
            End If

            '------------------------------------------------------------------------------------------------------------
            ' Se obtienen todos los articulos con error
            '------------------------------------------------------------------------------------------------------------

            _Qry.Clear()
            With _Qry
                .Selected(New TField("A", "Articulo_Id", "Articulo"))
                .Selected(New TField("A", "MsgError", "Descripcion_Error"))
                .From(New TFrom(_TablaTemp_Art, "A", True))
                .Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))
                If .Open Then
                    If .RowCount > 0 Then
                        ' The early exit happens only when capture errors exist, so a single run
                        ' adds either "Errores" or this table, never both.
                        _Qry.Data.TableName = "ErroresInconsistencias"
                        _Data.Tables.Add(_Qry.Data)
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With

' Reached both by falling through and through the GoTo above.
Finalizar:

            '------------------------------------------------------------------------------------------------------------
            ' Se eliminan las tablas temporales
            '------------------------------------------------------------------------------------------------------------

            Using _Cnx = New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                Try
                    ' Each table is dropped only if it is present in sys.objects. A failure here
                    ' is rethrown with its own prefix and lands in the outer Catch, which retries
                    ' the same drops and returns False.
                    Dim _cmd_Delete As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _TablaTemp_Art & "') Begin Drop Table " & _TablaTemp_Art & " End If Exists(Select 1 From sys.objects Where Name = '" & _TablaTempSuc & "') Begin Drop Table " & _TablaTempSuc & " End If Exists(Select 1 From sys.objects Where Name = '" & _TablaTempAxB & "') Begin Drop Table " & _TablaTempAxB & " End ", _Cnx)
                    _cmd_Delete.Connection.Open()
                    _cmd_Delete.ExecuteNonQuery()
                Catch ex As Exception
                    Throw New Exception("Error al eliminar la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            Return True

        Catch ex As Exception

            ' The Catch repeats the drop batch because control can arrive from any step, with
            ' some, all or none of the tables created.
            Try
            Using _Cnx = New SqlConnection(_Transaccion.Conexion.StringDeConexion)
                ' A failure of this drop is ignored, so the message below is still saved
                ' and False is returned.
                Dim _cmd_Delete As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = '" & _TablaTemp_Art & "') Begin Drop Table " & _TablaTemp_Art & " End If Exists(Select 1 From sys.objects Where Name = '" & _TablaTempSuc & "') Begin Drop Table " & _TablaTempSuc & " End If Exists(Select 1 From sys.objects Where Name = '" & _TablaTempAxB & "') Begin Drop Table " & _TablaTempAxB & " End ", _Cnx)
                _cmd_Delete.Connection.Open()
                _cmd_Delete.ExecuteNonQuery()
            End Using
            Catch
            End Try

            ' The stored message carries either the stage prefix added by an inner Try (table
            ' creation, bulk copy, dropping) or the MSG_Error text of a failed TUpdate or
            ' TSucursal. It is logged with the method name and kept in _MsgError for the caller.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Verifica_Articulos_Ajuste_Costos")
            Me._MsgError = ex.Message
            Return False

        End Try

    End Function


End Class
