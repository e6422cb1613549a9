Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data
Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Ejecuta las acciones necesarias para cargar el archivo excel relatico a proveedor agencia articulo.
    ''' </summary>
    ''' <param name="pBD">Identificador de la base de datos del esquema.</param>
    ''' <param name="pTabla">Identificador de la tabla.</param>
    ''' <param name="pTablaBase">Nombre base de la tabla en base de datos.</param>
    ''' <param name="pTablaTemp">Nombre temporal de la tabla en base de datos.</param>
    ''' <param name="pAcccion">Identificador de la accion a realizar. 0 - Sobre escribir la informacion cargada, 1 - Actualizar informacion cargada.</param>
    ''' <param name="pLlaveTabla">Llave primaria de la tabla temporal.</param>
    ''' <param name="pColumnasTabla">Columnas que participan en la tabla temporal.</param>
    ''' <param name="pUsuario">Id del usuario que ejecuta la carga.</param>
    ''' <returns>True si se ejecuto correctamente o en su defecto false.</returns>
    Private Function Ejecutar_Acciones_Sobre_Excel_Proveedor_Agencia_Articulo(ByVal pBD As Integer,
                                                                              ByVal pTabla As Integer,
                                                                              ByVal pTablaBase As System.String,
                                                                              ByVal pTablaTemp As System.String,
                                                                              ByVal pAcccion As Integer,
                                                                         ByVal pLlaveTabla As System.String,
                                                                              ByVal pColumnasTabla As System.String,
                                                                              ByVal pUsuario As Integer) As Boolean
        'Validar que se hallan ingresado las columnas del catalogo
        If pLlaveTabla = "" Then
            ' A missing key or column configuration stops the load before any data is cleared.
            Throw New System.Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If
        If pColumnasTabla = "" Then
            Throw New System.Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        ' Names are used exactly as split, so the configured key must list columns separated by
        ' commas with no surrounding spaces. A key without commas gives a single-column join.
        Dim Llaves As String() = pLlaveTabla.Split(",")

        ' Action 0 (overwrite) clears existing data before updating and inserting. Any other value
        ' keeps existing rows and only updates and inserts.
        If pAcccion = 0 Then
            ' All statements use the connection of _Transaccion, so clearing, update and insert go
            ' through the same connection.
            Dim xQueryP As New TQuery(_Transaccion.Conexion)
            With xQueryP
                ' Only the first row's Prov_Id is read, so overwrite assumes the whole file
                ' belongs to one supplier. Rows of any other supplier in the file are not cleared
                ' before loading.
                .Selected(New TField("top(1) Prov_Id"))
                .From(New TFrom(pTablaTemp, True))
                ' If the temp table is empty, nothing is cleared and the load continues with
                ' update and insert. A failed read stops the load.
                If .Open Then
                    If .RowCount > 0 Then
                        ' A failed delete throws, which stops the load before any row is updated
                        ' or inserted.
                        If Not Me.Eliminar_Articulos_X_Proveedor_Agencia(CInt(.Data.Rows(0).Item("Prov_Id"))) Then
                            Throw New System.Exception("Se produjo un error eliminando los articulos asociados al proveedor.")
                        End If
                    End If
                Else
                    Throw New System.Exception(.MSG_Error)
                End If
            End With
        End If

        'Actualizacion
        Dim xsJoinUpdate As TJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        Dim xsColumCadaLlave As String
        For Each xsColumCadaLlave In Llaves
            ' One equality is added per key column, joining temp alias A to base alias B. For the
            ' key "Prov_Id,Art_Id" the join is A.Prov_Id = B.Prov_Id and A.Art_Id = B.Art_Id.
            xsJoinUpdate.Where(New TField("A", xsColumCadaLlave), OperadoresFiltros.igual, New TField("B", xsColumCadaLlave))
        Next

        ' The aliases "A" and "B" given to the column builder must match the temp FROM alias and
        ' the join alias used below. Otherwise the generated columns refer to aliases that do not
        ' exist in the statement.
        Dim xUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)
        'Crear Columnas
        Me.Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, xUpdate, "A", "B", Me.Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With xUpdate
            .Table = pTablaBase
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinUpdate)
            ' Only rows whose MsgError is empty are applied. Rows flagged during validation are
            ' skipped here and again in the insert query, so they never reach the base table.
            .Where(New TField("MsgError"), OperadoresFiltros.igual, New TValue(""))
            If Not .Execute() Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        'Insercion
        Dim xsJoinInsert As TJoin = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        For Each xsColumCadaLlave In Llaves
            xsJoinInsert.Where(New TField("A", xsColumCadaLlave), OperadoresFiltros.igual, New TField("B", xsColumCadaLlave))
        Next
        ' This is a left join, so temp rows with no base match are kept and get nulls on the B
        ' side. The update above has already handled rows that do match.
        Dim xQuery As TQuery = New TQuery(_Transaccion.Conexion)
        'Crear Columnas
        Me.Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, xQuery, "A", "B")
        With xQuery
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinInsert)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.igual, New TValue(""))
        End With

        Dim xInsert As TInsert = New TInsert(_Transaccion.Conexion)
        ' The column list is built against alias "Tmp", which must match the alias given to the
        ' subquery in the FROM below.
        Me.Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, xInsert, "Tmp", pUsuario)
        With xInsert
            .Table = pTablaBase
            .From(New TFrom(xQuery, "Tmp"))
            If Not (.Execute) Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        ' Every failure above throws, so this method never returns False. Callers must catch
        ' exceptions rather than test the result.
        Return True
    End Function


    ''' <summary>
    ''' Ejecuta las acciones necesarias para cargar el archivo excel relatico a metas operativas.
    ''' </summary>
    ''' <param name="pBD">Identificador de la base de datos del esquema.</param>
    ''' <param name="pTabla">Identificador de la tabla.</param>
    ''' <param name="pTablaBase">Nombre base de la tabla en base de datos.</param>
    ''' <param name="pTablaTemp">Nombre temporal de la tabla en base de datos.</param>
    ''' <param name="pAcccion">Identificador de la accion a realizar. 0 - Sobre escribir la informacion cargada, 1 - Actualizar informacion cargada.</param>
    ''' <param name="pLlaveTabla">Llave primaria de la tabla temporal.</param>
    ''' <param name="pColumnasTabla">Columnas que participan en la tabla temporal.</param>
    ''' <param name="pUsuario">Id del usuario que ejecuta la carga.</param>
    ''' <returns>True si se ejecuto correctamente o en su defecto false.</returns>
    Private Function Ejecutar_Acciones_Sobre_Excel_Meta(ByVal pBD As Integer,
                                                        ByVal pTabla As Integer,
                                                        ByVal pTablaBase As System.String, ByVal pTablaTemp As System.String,
                                                        ByVal pAcccion As Integer, ByVal pLlaveTabla As System.String, ByVal pColumnasTabla As System.String,
                                                        ByVal pUsuario As Integer) As Boolean
        'Validar que se hallan ingresado las columnas del catalogo
        If pLlaveTabla = "" Then
            Throw New System.Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If
        If pColumnasTabla = "" Then
            Throw New System.Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        Dim Llaves As String() = pLlaveTabla.Split(",")

        If pAcccion = 0 Then
            Dim xQueryP As New TQuery(_Transaccion.Conexion)
            With xQueryP
                ' The top(1) text is part of the first field, so the select reads "top(1) Periodo,
                ' Emp_Id" and both values come from the same single row. Goals are cleared for
                ' that one period and company only.
                .Selected(New TField("top(1) Periodo"))
                .Selected(New TField("Emp_Id"))
                .From(New TFrom(pTablaTemp, True))
                If .Open Then
                    If .RowCount > 0 Then
                        ' A failed delete stops the load before the update, so goals of the period
                        ' are never half replaced by this method.
                        If Not Me.Eliminar_Metas_X_Periodo(CStr(.Data.Rows(0).Item("Periodo")), CInt(.Data.Rows(0).Item("Emp_Id"))) Then
                            Throw New System.Exception("Se produjo un error eliminando los articulos asociados a la aseguradora.")

                        End If
                    End If
                Else
                    Throw New System.Exception(.MSG_Error)
                End If
            End With
        End If

        'Actualizacion
        Dim xsJoinUpdate As TJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        For Each NCadaLlave In Llaves
            xsJoinUpdate.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next
        Dim xUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)

        'Crear Columnas
        Me.Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, xUpdate, "A", "B", Me.Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With xUpdate

            .Table = pTablaBase
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinUpdate)

            .Where(New TField("MsgError"), OperadoresFiltros.igual, New TValue(""))
            If Not .Execute() Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        'Insercion
        Dim xsJoinInsert As TJoin = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        ' These are the same key equalities as the update join. If the two loops differ, rows
        ' could be both updated and inserted, or neither.
        For Each NCadaLlave In Llaves
            xsJoinInsert.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next
        Dim xQuery As TQuery = New TQuery(_Transaccion.Conexion)
        'Crear Columnas
        Me.Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, xQuery, "A", "B")
        With xQuery
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinInsert)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.igual, New TValue(""))
        End With

        Dim xInsert As TInsert = New TInsert(_Transaccion.Conexion)
        Me.Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, xInsert, "Tmp", pUsuario)
        With xInsert
            .Table = pTablaBase
            ' The subquery is consumed as a derived table, so its filter on MsgError also limits
            ' what is inserted.
            .From(New TFrom(xQuery, "Tmp"))

            If Not (.Execute) Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With


        Return True
    End Function

    ''' <summary>
    ''' Ejecuta las acciones necesarias para cargar el archivo excel relatico a Convenios articulos.
    ''' </summary>
    ''' <param name="pBD">Identificador de la base de datos del esquema.</param>
    ''' <param name="pTabla">Identificador de la tabla.</param>
    ''' <param name="pTablaBase">Nombre base de la tabla en base de datos.</param>
    ''' <param name="pTablaTemp">Nombre temporal de la tabla en base de datos.</param>
    ''' <param name="pAcccion">Identificador de la accion a realizar. 0 - Sobre escribir la informacion cargada, 1 - Actualizar informacion cargada.</param>
    ''' <param name="pLlaveTabla">Llave primaria de la tabla temporal.</param>
    ''' <param name="pColumnasTabla">Columnas que participan en la tabla temporal.</param>
    ''' <param name="pUsuario">Id del usuario que ejecuta la carga.</param>
    ''' <returns>True si se ejecuto correctamente o en su defecto false.</returns>
    Private Function Ejecutar_Acciones_Sobre_Excel_Convenio_Articulo(ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pTablaBase As System.String, ByVal pTablaTemp As System.String, ByVal pAcccion As Integer, ByVal pLlaveTabla As System.String, ByVal pColumnasTabla As System.String, ByVal pUsuario As Integer) As Boolean
        'Validar que se hallan ingresado las columnas del catalogo
        If pLlaveTabla = "" Then
            Throw New System.Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If
        If pColumnasTabla = "" Then
            Throw New System.Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        Dim Llaves As String() = pLlaveTabla.Split(",")

        'Si el tipo de carga es 0 sobre escribir elimina todos los articulos del convenio segun el codigo del convenio cargado
        If pAcccion = 0 Then

            Dim xQueryP As New TQuery(_Transaccion.Conexion)
            With xQueryP
                ' Only the first row's Convenio_Id is used, so overwrite assumes the file holds
                ' articles of a single agreement.
                .Selected(New TField("top(1) Convenio_Id"))
                .From(New TFrom(pTablaTemp, True))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Eliminar_Articulos_Convenio reports failure through a non-empty message
                        ' instead of a Boolean. The message is appended to the exception text.
                        Dim Mensaje1 As String = Me.Eliminar_Articulos_Convenio(CInt(.Data.Rows(0).Item("Convenio_Id")))
                        If Mensaje1 <> "" Then
                            Throw New System.Exception("Se produjo un error eliminando los articulos asociados al convenio. " & Mensaje1)
                        End If
                    End If
                Else
                    Throw New System.Exception(.MSG_Error)
                End If
            End With
        End If

        'Actualizacion
        Dim xsJoinUpdate As TJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        For Each NCadaLlave In Llaves
            xsJoinUpdate.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next
        Dim xUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)

        'Crear Columnas
        Me.Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, xUpdate, "A", "B", Me.Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With xUpdate

            .Table = pTablaBase
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinUpdate)
            ' The update filter on MsgError must stay in step with the filter in the insert query.
            ' Otherwise rows skipped by one step would be applied by the other.
            .Where(New TField("MsgError"), OperadoresFiltros.igual, New TValue(""))
            If Not .Execute() Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        'Insercion
        Dim xsJoinInsert As TJoin = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        For Each NCadaLlave In Llaves
            xsJoinInsert.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next

        Dim xQuery As TQuery = New TQuery(_Transaccion.Conexion)
        'Crear Columnas
        Me.Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, xQuery, "A", "B")
        With xQuery
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinInsert)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.igual, New TValue(""))
        End With

        Dim xInsert As TInsert = New TInsert(_Transaccion.Conexion)
        Me.Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, xInsert, "Tmp", pUsuario)
        With xInsert
            .Table = pTablaBase
            ' Insert runs after the update, so rows it adds are not also updated in the same load.
            .From(New TFrom(xQuery, "Tmp"))

            If Not (.Execute) Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' Ejecuta las acciones necesarias para cargar el archivo excel relatico a Convenios Afiliados.
    ''' </summary>
    ''' <param name="pBD">Identificador de la base de datos del esquema.</param>
    ''' <param name="pTabla">Identificador de la tabla.</param>
    ''' <param name="pTablaBase">Nombre base de la tabla en base de datos.</param>
    ''' <param name="pTablaTemp">Nombre temporal de la tabla en base de datos.</param>
    ''' <param name="pAcccion">Identificador de la accion a realizar. 0 - Sobre escribir la informacion cargada, 1 - Actualizar informacion cargada.</param>
    ''' <param name="pLlaveTabla">Llave primaria de la tabla temporal.</param>
    ''' <param name="pColumnasTabla">Columnas que participan en la tabla temporal.</param>
    ''' <param name="pUsuario">Id del usuario que ejecuta la carga.</param>
    ''' <returns>True si se ejecuto correctamente o en su defecto false.</returns>
    Private Function Ejecutar_Acciones_Sobre_Excel_Convenio_Afiliado(ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pTablaBase As System.String, ByVal pTablaTemp As System.String, ByVal pAcccion As Integer, ByVal pLlaveTabla As System.String, ByVal pColumnasTabla As System.String, ByVal pUsuario As Integer) As Boolean
        'Validar que se hallan ingresado las columnas del catalogo
        If pLlaveTabla = "" Then
            Throw New System.Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If
        If pColumnasTabla = "" Then
            Throw New System.Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        Dim Llaves As String() = pLlaveTabla.Split(",")

        'Si el tipo de carga es 0 sobre escribir inactiva todos los afiliados segun el codigo del convenio cargado
        If pAcccion = 0 Then

            Dim xQueryP As New TQuery(_Transaccion.Conexion)
            With xQueryP
                ' Only the first row's Convenio_Id is used, so only affiliates of that one
                ' agreement are deactivated.
                .Selected(New TField("top(1) Convenio_Id"))
                .From(New TFrom(pTablaTemp, True))
                If .Open Then
                    If .RowCount > 0 Then
                        ' Affiliates are deactivated, not deleted, so they stay in the base table
                        ' and the update step below still matches them by key.
                        Dim Mensaje1 As String = Me.InactivarConveniosAfiliados(CInt(.Data.Rows(0).Item("Convenio_Id")))
                        If Mensaje1 <> "" Then
                            Throw New System.Exception("Se produjo un error eliminando los articulos asociados al convenio. " & Mensaje1)
                        End If
                    End If
                Else
                    Throw New System.Exception(.MSG_Error)
                End If
            End With
        End If

        'Actualizacion
        Dim xsJoinUpdate As TJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        For Each NCadaLlave In Llaves
            xsJoinUpdate.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next
        Dim xUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)

        'Crear Columnas
        Me.Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, xUpdate, "A", "B", Me.Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With xUpdate

            .Table = pTablaBase
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinUpdate)
            .Where(New TField("MsgError"), OperadoresFiltros.igual, New TValue(""))
            If Not .Execute() Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        'Insercion
        Dim xsJoinInsert As TJoin = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        For Each NCadaLlave In Llaves
            xsJoinInsert.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next

        Dim xQuery As TQuery = New TQuery(_Transaccion.Conexion)
        'Crear Columnas
        Me.Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, xQuery, "A", "B")
        With xQuery
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinInsert)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.igual, New TValue(""))
        End With

        Dim xInsert As TInsert = New TInsert(_Transaccion.Conexion)
        Me.Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, xInsert, "Tmp", pUsuario)
        With xInsert
            .Table = pTablaBase
            ' This extra column is added only to the insert. New affiliates start with
            ' Afiliado_Saldo equal to their Afiliado_Monto_Maximo, and affiliates already in the
            ' base table are not given this assignment.
            .Into("Afiliado_Saldo", New TField("tmp", "Afiliado_Monto_Maximo"))
            .From(New TFrom(xQuery, "Tmp"))

            If Not (.Execute) Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        Return True
    End Function

    ''' <summary>
    ''' Ejecuta las acciones necesarias para cargar el archivo excel relatico a Polizas.
    ''' </summary>
    ''' <param name="pBD">Identificador de la base de datos del esquema.</param>
    ''' <param name="pTabla">Identificador de la tabla.</param>
    ''' <param name="pTablaBase">Nombre base de la tabla en base de datos.</param>
    ''' <param name="pTablaTemp">Nombre temporal de la tabla en base de datos.</param>
    ''' <param name="pAcccion">Identificador de la accion a realizar. 0 - Sobre escribir la informacion cargada, 1 - Actualizar informacion cargada.</param>
    ''' <param name="pLlaveTabla">Llave primaria de la tabla temporal.</param>
    ''' <param name="pColumnasTabla">Columnas que participan en la tabla temporal.</param>
    ''' <param name="pUsuario">Id del usuario que ejecuta la carga.</param>
    ''' <returns>True si se ejecuto correctamente o en su defecto false.</returns>
    Private Function Ejecutar_Acciones_Sobre_Excel_Poliza(ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pTablaBase As System.String, ByVal pTablaTemp As System.String, ByVal pAcccion As Integer, ByVal pLlaveTabla As System.String, ByVal pColumnasTabla As System.String, ByVal pUsuario As Integer) As Boolean
        'Validar que se hallan ingresado las columnas del catalogo
        If pLlaveTabla = "" Then
            Throw New System.Exception("No se pudo cargar la llave primaria para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If
        If pColumnasTabla = "" Then
            Throw New System.Exception("No se pudo cargar las columnas para la tabla de la carga masiva. Favor revisar la configuración en base de datos de la misma.")
        End If

        Dim Llaves As String() = pLlaveTabla.Split(",")

        'Si el tipo de carga es 0 sobre escribir inactiva todas las polizas de la aseguradora cargada
        If pAcccion = 0 Then

            Dim xQueryP As New TQuery(_Transaccion.Conexion)
            With xQueryP
                ' No top(1) is used here, but only Rows(0) is read, so the insurer of the first
                ' row decides which policies are deactivated.
                .Selected(New TField("Aseguradora_Id"))
                .From(New TFrom(pTablaTemp, True))
                If .Open Then
                    If .RowCount > 0 Then
                        Dim Mensaje1 As String = Me.InactivarPoliza(CInt(.Data.Rows(0).Item("Aseguradora_Id")))
                        ' A null message counts as success, as does an empty one.
                        If Not String.IsNullOrEmpty(Mensaje1) Then
                            Throw New System.Exception(Mensaje1)
                        End If
                    Else
                        ' An empty temp table is an error for policies. The other loads skip the
                        ' clearing step and go on loading.
                        Throw New System.Exception("No se obtuvo el identificador de la aseguradora para inactivar las pólizas.")
                    End If
                Else
                    ' A failed read also stops the policy load, as it does the other loads.
                    Throw New System.Exception(.MSG_Error)
                End If
            End With
        End If

        'Actualizacion
        Dim xsJoinUpdate As TJoin = New TJoin(TTipoJoin.Inner, pTablaBase, "B", True)
        For Each NCadaLlave In Llaves
            xsJoinUpdate.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next
        Dim xUpdate As TUpdate = New TUpdate(_Transaccion.Conexion)

        'Crear Columnas
        Me.Crear_Columnas_Update(pTablaBase, pLlaveTabla, pColumnasTabla, xUpdate, "A", "B", Me.Consulta_Tiene_Columna_Fecha_Actualizacion(pBD, pTabla), pUsuario)
        With xUpdate

            .Table = pTablaBase
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinUpdate)
            .Where(New TField("MsgError"), OperadoresFiltros.igual, New TValue(""))
            If Not .Execute() Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        'Insercion
        Dim xsJoinInsert As TJoin = New TJoin(TTipoJoin.Left, pTablaBase, "B", True)
        For Each NCadaLlave In Llaves
            xsJoinInsert.Where(New TField("A", NCadaLlave), OperadoresFiltros.igual, New TField("B", NCadaLlave))
        Next

        Dim xQuery As TQuery = New TQuery(_Transaccion.Conexion)
        'Crear Columnas
        Me.Crear_Columnas_Insert_Temp_With_Null(pTablaBase, pLlaveTabla, pColumnasTabla, xQuery, "A", "B")
        With xQuery
            .From(New TFrom(pTablaTemp, "A", True))
            .From(xsJoinInsert)
            .Where(New TField("A", "MsgError"), OperadoresFiltros.igual, New TValue(""))
        End With

        Dim xInsert As TInsert = New TInsert(_Transaccion.Conexion)
        Me.Crear_Columnas_Insert_Temp(pTablaBase, pLlaveTabla, pColumnasTabla, xInsert, "Tmp", pUsuario)
        With xInsert
            .Table = pTablaBase
            ' Only temp rows with an empty MsgError arrive through this subquery, matching the
            ' rows the update step considered.
            .From(New TFrom(xQuery, "Tmp"))

            If Not (.Execute) Then
                Throw New System.Exception(.MSG_Error)
            End If
        End With

        Return True
    End Function
End Class
