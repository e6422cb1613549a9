Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Partial Public Class TCargaXTabla
    Inherits TManagerTable


#Region "Magic Happens - Aquí es donde se hace la carga masiva de los archivos"

    'Magic Happens - Aquí es donde se hace la carga masiva de los archivos

#Region "Carga Masiva Sobre la Tabla"

    ''' <summary>
    ''' Ejecuta las acciones masivas establecidas en la tabla de una base de datos.
    ''' </summary>
    ''' <param name="pBD">Identificador de la Base de Datos</param>
    ''' <param name="pTabla">Identificador de la Tabla</param>
    ''' <param name="pTablaBase">Nombre de la Tabla Base de la BD</param>
    ''' <param name="pTablaTemp">Nombre de la Tabla Temporal que contiene los valores o que se van a ejecutar</param>
    ''' <param name="pAcccion">0=Sustitucion, 1=Actualizar, 2=Insertar</param>
    ''' <returns>Boolean</returns>
    Private Function Ejecutar_Acciones_Sobre_Excel_Metas(ByVal pBD As Integer, _
                                                         ByVal pTabla As Integer, _
                                                         ByVal pTablaBase As String, _
                                                         ByVal pTablaTemp As String, _
                                                         ByVal pAcccion As Integer, _
                                                         ByVal pLlaveTabla As String, _
                                                         ByVal pColumnasTabla As String, _
                                                         ByVal pUsuario As Integer, _
                                                         ByVal pEmpresaId As Integer) As Boolean
        ' Both lists come from the bulk-load configuration. An empty one stops the load before
        ' any delete or write.
        If pLlaveTabla = "" Then Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        If pColumnasTabla = "" Then Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")

        ' Split does not trim, so the configured key must have no spaces after the commas. For
        ' example, "Emp_Id,Articulo_Id" gives two conditions, A.Emp_Id = B.Emp_Id and
        ' A.Articulo_Id = B.Articulo_Id. "Emp_Id, Articulo_Id" would look for a column named "
        ' Articulo_Id".
        Dim Tablas() As String = pLlaveTabla.Split(","c)

        ' Only action 0 deletes anything. Any other value skips this block, and the update and
        ' insert below run the same way for every action value.
        If pAcccion = 0 Then
            ''SUSTITUIR 
            Dim cns As New TQuery(_Transaccion.Conexion)
            ' Only the Periodo of the first staging row drives the delete, so the file is
            ' expected to hold a single period. Rows for other periods stay in the base table.
            ' If the staging table is empty, nothing is deleted and the load goes on. A failed
            ' read stops the load.
            With cns
                .Selected(New TField("top(1) Periodo"))
                .From(New TFrom(pTablaTemp, True))

                If .Open Then
                    If .RowCount > 0 Then
                        ' CStr throws if the first row's Periodo is DBNull, which aborts the
                        ' whole load before any update.
                        If Not Eliminar_Metas_X_Periodo(CStr(.Data.Rows(0)("Periodo")), pEmpresaId) Then
                            Throw New Exception("Se produjo un error eliminando los articulos asociados a la aseguradora.")
                        End If
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

        End If


        'Creamos el Join con los campos de Join de la tabla actual
        Dim _OB_Join1 As New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        With _OB_Join1
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        ' The update runs before the insert and after any delete. Rows removed by substitution
        ' no longer match this inner join, so they come back through the insert step instead.
        Dim _OB_Update As New TUpdate(_Transaccion.Conexion)
        ' pBD and pTabla are used only for this lookup, which decides how the update columns
        ' are built.
        Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Update, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With _OB_Update
            .Table = pTablaBase

            .From(New TFrom(pTablaTemp, "A", True))

            .From(_OB_Join1)
            ' Staging rows that carry a validation message are skipped by both the update and
            ' the insert, so only rows with an empty MsgError reach the base table.
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ''INSERTAR los que no existen en la tabla temporal
        Dim _OB_Join As New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        With _OB_Join
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        'Creamos el query con el que obtendremos los valores
        Dim _OB_Query As New TQuery(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Query, "A", "B")
        With _OB_Query
            .From(New TFrom(pTablaTemp, "A", True))
            .From(_OB_Join)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
        End With

        'Creamos el Insert con las columnas
        Dim _OB_Insert As New TInsert(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Insert, "Tmp", pUsuario)
        With _OB_Insert
            .Table = pTablaBase

            ' The insert reads from the query above under the alias "Tmp". That alias must
            ' match the prefix given to Crear_Columnas_Insert_Temp.
            .From(New TFrom(_OB_Query, "Tmp"))

            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ' Every failure is raised as an exception, so this method never returns False.
        Return True
    End Function

    Private Function Ejecutar_Acciones_Sobre_Excel_Aseguradora_Articulo(ByVal pBD As Integer, _
                                                                        ByVal pTabla As Integer, _
                                                                        ByVal pTablaBase As String, _
                                                                        ByVal pTablaTemp As String, _
                                                                        ByVal pAcccion As Integer, _
                                                                        ByVal pLlaveTabla As String, _
                                                                        ByVal pColumnasTabla As String, _
                                                                        ByVal pUsuario As Integer) As Boolean
        If pLlaveTabla = "" Then Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        If pColumnasTabla = "" Then Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")

        Dim Tablas() As String = pLlaveTabla.Split(","c)

        If pAcccion = 0 Then
            ''SUSTITUIR 
            Dim cns As New TQuery(_Transaccion.Conexion)
            ' Only the first row's Aseguradora_Id is used, so the file is expected to cover
            ' one insurer. CInt throws if that value is DBNull.
            With cns
                .Selected(New TField("top(1) Aseguradora_Id"))
                .From(New TFrom(pTablaTemp, True))

                If .Open Then
                    If .RowCount > 0 Then
                        If Not Eliminar_Articulos_X_Aseguradora(CInt(.Data.Rows(0)("Aseguradora_Id"))) Then
                            Throw New Exception("Se produjo un error eliminando los articulos asociados a la aseguradora.")
                        End If
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

        End If


        'Creamos el Join con los campos de Join de la tabla actual
        Dim _OB_Join1 As New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        With _OB_Join1
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        Dim _OB_Update As New TUpdate(_Transaccion.Conexion)
        Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Update, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With _OB_Update
            .Table = pTablaBase

            .From(New TFrom(pTablaTemp, "A", True))

            .From(_OB_Join1)
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ''INSERTAR los que no existen en la tabla temporal
        Dim _OB_Join As New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        With _OB_Join
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        'Creamos el query con el que obtendremos los valores
        Dim _OB_Query As New TQuery(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Query, "A", "B")
        With _OB_Query
            .From(New TFrom(pTablaTemp, "A", True))
            .From(_OB_Join)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
        End With

        'Creamos el Insert con las columnas
        Dim _OB_Insert As New TInsert(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Insert, "Tmp", pUsuario)
        With _OB_Insert
            .Table = pTablaBase

            .From(New TFrom(_OB_Query, "Tmp"))


            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        Return True
    End Function

    ''' <summary>
    ''' Ejecuta las acciones masivas establecidas para crear Articulo x Proveedor Agencia en base al Articulo x Proveedor y la Tabla de Agencias
    ''' </summary>
    ''' <param name="pTablaTempAgencia">Tabla Temporal que contiene la relacion de las agencias</param>
    ''' <param name="pTablaTempArtProv">Tabla Temporal que contiene los articulos y sus relaciones de proveedor</param>
    ''' <param name="pTablaTempArtProvAgencia">Tabla Temporal que se esta utilizando para crear las relaciones de articulo por proveedor y agencia</param>
    ''' <returns>Boolean</returns>
    Private Function Ejecutar_Acciones_Crear_ArticuloXProveedorAgencia(ByVal pTablaTempAgencia As String, ByVal pTablaTempArtProv As String, ByVal pTablaTempArtProvAgencia As String) As Boolean
        'Creamos el Join con los campos de Join de la tabla actual
        Dim _OB_Join1 As New TJoin(TTipoJoin.Inner, pTablaTempAgencia, "B", True)
        ' An inner join on company and supplier repeats each item–supplier row once per agency
        ' of that supplier. For example, 3 items and 4 agencies give 12 rows. Items whose
        ' supplier has no agency produce none.
        With _OB_Join1
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TField("B", "Prov_Id"))
        End With


        ' Every column read by the insert loop below must appear in this select under the same
        ' name.
        Dim _QueryResults As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        With _QueryResults
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Prov_Id"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Prov_Parte"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Prov_Costo"))
            .Selected(New WELVAVEX.AccesoDatos.TField("A", "Prov_Factor_Empaque"))

            .Selected(New WELVAVEX.AccesoDatos.TField("B", "Agencia_Id"))
            .From(New WELVAVEX.AccesoDatos.TFrom(pTablaTempArtProv, "A", True))
            .From(_OB_Join1)

        End With

        ' Unlike the other loads, this method reports errors through _MsgError and a False
        ' result instead of throwing. Callers must check the return value.
        If _QueryResults.Open Then
            If (_QueryResults.RowCount > 0) Then

                Dim Columns As DataRow = Nothing
                Dim _Item As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)

                ' Rows are inserted one by one through a single TInsert. It is cleared after
                ' each successful row so the next row's Into values start fresh.
                For Each Columns In _QueryResults.Data.Rows
                    With _Item
                        .Table = pTablaTempArtProvAgencia
                        .Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(Columns("Emp_Id")))
                        .Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(Columns("Articulo_Id")))
                        .Into("Prov_Id", New WELVAVEX.AccesoDatos.TValue(Columns("Prov_Id")))
                        .Into("Agencia_Id", New WELVAVEX.AccesoDatos.TValue(Columns("Agencia_Id")))
                        ' The supplier's part, cost and packing factor are copied unchanged
                        ' into the AxPA_ columns of every agency row.
                        .Into("AxPA_Parte", New WELVAVEX.AccesoDatos.TValue(Columns("Prov_Parte")))
                        .Into("AxPA_Costo", New WELVAVEX.AccesoDatos.TValue(Columns("Prov_Costo")))
                        .Into("AxPA_Factor_Empaque", New WELVAVEX.AccesoDatos.TValue(Columns("Prov_Factor_Empaque")))
                        If .Execute Then
                            .Clear()
                        Else
                            _MsgError = _Item.MSG_Error
                            ' Rows inserted before the failing one stay in the current
                            ' transaction. They are only undone if the caller rolls it back.
                            Return False
                        End If
                    End With
                Next

                Return True

            Else
                ' No item–supplier–agency match counts as success with nothing inserted.
                Return True
            End If
        Else
            _MsgError = _QueryResults.MSG_Error
            Return False
        End If

    End Function

    Private Function Ejecutar_Acciones_Sobre_Excel_Proveedor_Articulo(ByVal pBD As Integer, _
                                                                      ByVal pTabla As Integer, _
                                                                      ByVal pTablaBase As String, _
                                                                      ByVal pTablaTemp As String, _
                                                                      ByVal pAcccion As Integer, _
                                                                      ByVal pLlaveTabla As String, _
                                                                      ByVal pColumnasTabla As String, _
                                                                      ByVal pUsuario As Integer) As Boolean
        If pLlaveTabla = "" Then Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        If pColumnasTabla = "" Then Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")

        Dim Tablas() As String = pLlaveTabla.Split(","c)

        If pAcccion = 0 Then
            ''SUSTITUIR
            Dim cns As New TQuery(_Transaccion.Conexion)
            ' Only the first row's Prov_Id is used, so the file is expected to cover one
            ' supplier. Other suppliers' rows are neither deleted nor protected.
            With cns
                .Selected(New TField("top(1) Prov_Id"))
                .From(New TFrom(pTablaTemp, True))

                If .Open Then
                    If .RowCount > 0 Then
                        ' The supplier's agency and bonus rows are removed before its
                        ' supplier–item rows. If the base tables enforce references between
                        ' them, reversing this order would make the last delete fail.
                        If Not Eliminar_Articulos_X_Proveedor_Agencia(CInt(.Data.Rows(0)("Prov_Id"))) Then
                            Throw New Exception("Se produjo un error eliminando los articulos asociados al proveedor.")
                        End If

                        If Not Eliminar_Articulos_X_Proveedor_Bonificacion(CInt(.Data.Rows(0)("Prov_Id"))) Then
                            Throw New Exception("Se produjo un error eliminando los articulos asociados al proveedor.")
                        End If

                        If Not Eliminar_Articulos_X_Proveedor(CInt(.Data.Rows(0)("Prov_Id"))) Then
                            Throw New Exception("Se produjo un error eliminando los articulos asociados al proveedor.")
                        End If
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

        End If


        'Creamos el Join con los campos de Join de la tabla actual
        Dim _OB_Join1 As New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        With _OB_Join1
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        Dim _OB_Update As New TUpdate(_Transaccion.Conexion)
        Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Update, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With _OB_Update
            .Table = pTablaBase

            .From(New TFrom(pTablaTemp, "A", True))

            .From(_OB_Join1)
            .Where(New TField("MsgError"), OperadoresFiltros.Igual, New TValue(""))

            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ''INSERTAR los que no existen en la tabla temporal
        Dim _OB_Join As New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        With _OB_Join
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        'Creamos el query con el que obtendremos los valores
        Dim _OB_Query As New TQuery(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Query, "A", "B")
        With _OB_Query
            .From(New TFrom(pTablaTemp, "A", True))
            .From(_OB_Join)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.Igual, New TValue(""))
        End With

        'Creamos el Insert con las columnas
        Dim _OB_Insert As New TInsert(_Transaccion.Conexion)
        Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, _OB_Insert, "Tmp", pUsuario)
        With _OB_Insert
            .Table = pTablaBase

            .From(New TFrom(_OB_Query, "Tmp"))


            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        Return True
    End Function

    ''' <summary>
    ''' Ejecuta las acciones masivas establecidas en la tabla de una base de datos.
    ''' </summary>
    ''' <param name="pBD">Identificador de la Base de Datos</param>
    ''' <param name="pTabla">Identificador de la Tabla</param>
    ''' <param name="pTablaBase">Nombre de la Tabla Base de la BD</param>
    ''' <param name="pTablaTemp">Nombre de la Tabla Temporal que contiene los valores o que se van a ejecutar</param>
    ''' <param name="pAcccion">0=Sustitucion, 1=Actualizar, 2=Insertar</param>
    ''' <returns>Boolean</returns>
    Private Function Ejecutar_Acciones_Sobre_ProveedorAgencia_Articulo(ByVal pBD As Integer, _
                                                                        ByVal pTabla As Integer, _
                                                                        ByVal pTablaBase As String, _
                                                                        ByVal pTablaTemp As String, _
                                                                        ByVal pAcccion As Integer, _
                                                                        ByVal pLlaveTabla As String, _
                                                                        ByVal pColumnasTabla As String, _
                                                                        ByVal pUsuario As Integer) As Boolean
        If pLlaveTabla = "" Then Throw New Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        If pColumnasTabla = "" Then Throw New Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")

        Dim Tablas() As String = pLlaveTabla.Split(","c)

        ' Substitution does nothing here, so action 0 behaves like the other actions for this
        ' table.
        If pAcccion = 0 Then
            ''SUSTITUIR
        End If


        'Creamos el Join con los campos de Join de la tabla actual
        Dim _OB_Join1 As New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        With _OB_Join1
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        Dim _OB_Update As New TUpdate(_Transaccion.Conexion)
        ' The join uses the configured key, but the update columns here are fixed. The
        ' configured key has to be the same four fields, Emp_Id, Articulo_Id, Prov_Id and
        ' Agencia_Id, for each staging row to match exactly one base row.
        Crear_Columnas_Update(pTablaBase, "Emp_Id,Articulo_Id,Prov_Id,Agencia_Id", "AxPA_Parte,AxPA_Costo,AxPA_Factor_Empaque", _OB_Update, "A", "B", Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With _OB_Update
            .Table = pTablaBase

            .From(New TFrom(pTablaTemp, "A", True))

            ' No MsgError filter is applied in this load, so every staging row is used by both
            ' the update and the insert.
            .From(_OB_Join1)

            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        ''INSERTAR los que no existen en la tabla temporal
        Dim _OB_Join As New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        With _OB_Join
            For Each _Tabla As String In Tablas
                .Where(New TField("A", _Tabla), OperadoresFiltros.Igual, New TField("B", _Tabla))
            Next
        End With

        'Creamos el query con el que obtendremos los valores
        Dim _OB_Query As New TQuery(_Transaccion.Conexion)
        ' The key and column lists passed here differ from the ones given to the update. They
        ' must stay identical to the lists passed to Crear_Columnas_Insert_Temp below so the
        ' selected and inserted columns line up.
        Crear_Columnas_Insert_Temp_With_Null(pTablaBase, "Emp_Id,Prov_Id", "articulo_Id,Agencia_Id,AxPA_Parte,AxPA_Costo,Emp_Id,Prov_Id,AxPA_Factor_Empaque", _OB_Query, "A", "B")
        With _OB_Query
            .From(New TFrom(pTablaTemp, "A", True))
            .From(_OB_Join)

        End With

        'Creamos el Insert con las columnas
        Dim _OB_Insert As New TInsert(_Transaccion.Conexion)
        ' Same lists as the query above. A change to one without the other misaligns the
        ' INSERT ... SELECT.
        Crear_Columnas_Insert_Temp(pTablaBase, "Emp_Id,Prov_Id", "articulo_Id,Agencia_Id,AxPA_Parte,AxPA_Costo,Emp_Id,Prov_Id,AxPA_Factor_Empaque", _OB_Insert, "Tmp", pUsuario)
        With _OB_Insert
            .Table = pTablaBase

            .From(New TFrom(_OB_Query, "Tmp"))

            If Not .Execute Then Throw New Exception(.MSG_Error)
        End With

        Return True
    End Function
#End Region
#End Region

End Class
