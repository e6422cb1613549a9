' Copies rows from tables on the origin connection into tables on the destination (ecommerce)
' connection. The copy is driven by configuration rows in Eco_Sincroniza_Tablas and by per-branch
' progress rows in Eco_Sincroniza_Tablas_Sucursal. The public entry point loops over branch ids
' and sets the shared company, branch and call-center fields. For each configured table it selects
' the columns both tables share, filters by the last sync date and optional joins, and upserts the
' rows one by one. A configuration row named BIT_TABLA_BORRAR instead deletes destination rows
' listed in a deletion log, and errors are logged and kept in _MsgError rather than thrown.
Imports WELVAVEX.AccesoDatos


Public Class TEcoSincronizacion

    ''' <summary>
    ''' Current batch read by Sincronizar_Tablas_Datos. It is set to Nothing before each read and
    ''' after each table, so it only holds rows between a read and its upsert.
    ''' </summary>
    Protected _Data As New DataTable
    ''' <summary>
    ''' Origin connection: the configuration table, the progress table, the deletion log and the
    ''' source tables are all read or written through it.
    ''' </summary>
    Protected _ConexionOrigen As Acceso_Generico
    ''' <summary>
    ''' Destination connection: it receives the upserts and deletes, and is also read for
    ''' destination column names and branch parameters.
    ''' </summary>
    Protected _ConexionDestino As Acceso_Generico

    ''' <summary>
    ''' Last error text. Each step overwrites it and Sincronizar_Tablas_Datos empties it before
    ''' every read, so it reflects the latest failure rather than all of them.
    ''' </summary>
    Protected _MsgError As String

    ''' <summary>
    ''' Company, branch and call-center ids of the branch being processed. The entry loop sets them,
    ''' and the filter builder and both progress-table updates read them, so the private methods
    ''' only work after the entry point has set them.
    ''' </summary>
    Protected _Emp_Id As Integer
    Protected _Suc_Id As Integer
    Protected _CC_Id As Integer
    ''' <summary>
    ''' Constructor de clase 
    ''' </summary>
    ''' <param name="pConexionOrigen">Cadena de conexion hacia el servidor default</param>
    ''' <param name="pConexionDestino">Cadena de conexión hacia el servidor ecommerce</param>
    Public Sub New(ByVal pConexionOrigen As Acceso_Generico, ByVal pConexionDestino As Acceso_Generico)
        _ConexionOrigen = pConexionOrigen
        _ConexionDestino = pConexionDestino
        ' _MsgError starts empty so MSG_Error reads as empty when nothing has failed.
        _MsgError = ""
    End Sub

#Region " Get/Set "

    ''' <summary>
    ''' Retorna los datos de la consulta
    ''' </summary>
    Public Property Data() As DataTable
        Get
            Return _Data
        End Get
        Set(ByVal value As DataTable)
            ' A table assigned here is replaced or cleared by the next synchronized table, because
            ' the private methods overwrite _Data freely.
            _Data = value
        End Set
    End Property

    ''' <summary>
    ''' Retorna el mensaje de error
    ''' </summary>
    Public ReadOnly Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
    End Property

#End Region

#Region " Metodos "


#Region " SINCRONIZAR SERVER >> ECOMMERCE "

    ''' <summary>
    ''' Sincroniza los datos de las tablas de acuerdos a la configuración sugerida
    ''' </summary>
    ''' <param name="pTabla_Nombre">Nombre de la tabla a sincronizar</param>
    ''' <param name="pEmp_Id">Identificador de la empresa</param>
    ''' <param name="pSucursales_Id">Lista de identificadores de sucursales</param>
    ''' <param name="pFecha">Hora del servidor al iniciar el proceso </param>
    Public Sub Sincronizar_ServerToEcommerce(ByVal pTabla_Nombre As String, ByVal pEmp_Id As Integer, ByVal pSucursales_Id As String, ByVal pFecha As DateTime)
        ' The single Try wraps the whole loop, so an exception on one branch stops the remaining
        ' branches as well.
        Try
            _Emp_Id = pEmp_Id

            ' pSucursales_Id is a comma-separated list. For example, with "3,abc,0,7" the entry
            ' "abc" fails TryParse and leaves 0, so only branches 3 and 7 are synchronized.
            For Each _Suc_Id_Unico As String In pSucursales_Id.Split(",")
                ' Both ids are reset so a value from the previous branch is never reused when
                ' parsing or the parameter lookup fails.
                _Suc_Id = 0
                _CC_Id = 0
                Integer.TryParse(_Suc_Id_Unico, _Suc_Id)
                If _Suc_Id > 0 Then
                    Dim _Regs As WELVAVEX.AccesoTablas.TRegEcoParametro = Nothing
                    ' Branch parameters come from the destination connection. Their Call_Center
                    ' text becomes _CC_Id, which the CC_ID filter requires to be positive.
                    Dim obj As New TEcoParametro(_ConexionDestino)
                    If obj.Load(pEmp_Id, _Suc_Id) Then
                        If Not String.IsNullOrEmpty(obj.Param.Call_Center) Then
                            Integer.TryParse(obj.Param.Call_Center, _CC_Id)
                        End If
                    End If

                    'proceso para sincronizar información del servidor al ecommerce
                    Sincronizar_ServerToLocal_Tablas(pTabla_Nombre, pFecha)

                End If
            Next


        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' Only the exception message is kept. The caller reads it through MSG_Error.
            _MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Runs every matching configuration row for the current branch, in ascending Tabla_Orden. It
    ''' returns False when the configuration query fails or finds no rows.
    ''' </summary>
    Private Function Sincronizar_ServerToLocal_Tablas(ByVal pTabla_Nombre As String, ByVal pFecha As DateTime) As Boolean
        Try
            Dim _TablaConfiguracion As DataTable
            ' An empty name returns every configured table. The filter compares the
            ' upper-cased column with the upper-cased pTabla_Nombre, so the name matches in
            ' any case.
            _TablaConfiguracion = Sincronizar_Tablas_ConsultarTablas(pTabla_Nombre, TipoOrden.Ascendente)

            If Not IsNothing(_TablaConfiguracion) AndAlso _TablaConfiguracion.Rows.Count > 0 Then
                ' Clearing _Data makes sure no batch left from a previous branch or table is
                ' reused.
                _Data = Nothing
                For Each _Row_Tabla As DataRow In _TablaConfiguracion.Rows
                    ' The row's Error_Mensaje is blanked before processing. A failed read, or the
                    ' message left after the upsert, is written back later by the helpers.
                    Sincronizar_Tablas_RegistroMensaje(_Row_Tabla("Tabla_Origen_Nombre"), String.Empty)

                    ' A configuration row named BIT_TABLA_BORRAR, in any case, runs the delete
                    ' pass instead of a copy. Its Tabla_Orden decides whether deletions happen
                    ' before or after the other tables.
                    If _Row_Tabla("Tabla_Origen_Nombre").ToString.ToUpper <> "BIT_TABLA_BORRAR" Then
                        Sincronizar_Tablas_Proceso(_Row_Tabla("Tabla_Origen_Nombre"), _Row_Tabla("Tabla_Origen_Llaves"), _Row_Tabla("Tabla_Origen_Filtro"), _Row_Tabla("Tabla_Maximo"), _Row_Tabla("Tabla_Nombre_Consecutivo"), _Row_Tabla("Tabla_Join1_Nombre"), _Row_Tabla("Tabla_Join1_Llaves"), _Row_Tabla("Tabla_Join1_Filtro"), _Row_Tabla("Tabla_Join2_Nombre"), _Row_Tabla("Tabla_Join2_Llaves"), _Row_Tabla("Tabla_Join2_Filtro"), _Row_Tabla("Tabla_Destino_Nombre"), pFecha, True)
                    Else
                        Sincronizar_Tablas_BorrarTablas(_Row_Tabla("Tabla_Origen_Nombre"), pFecha)
                    End If
                Next
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one batch and upserts it. It then either recurses for the next page or records pFecha
    ''' as the table's last sync date. Returns True on every path that does not throw; failures
    ''' surface only through _MsgError and Error_Mensaje.
    ''' </summary>
    Private Function Sincronizar_Tablas_Proceso(ByVal pTabla_Origen_Nombre As String, ByVal pTabla_Origen_Llaves As String, ByVal pTabla_Origen_Filtros As String, ByVal pMaximo As Integer, ByVal pNombre_Consecutivo As String, ByVal pTabla_Join1_Nombre As String, ByVal pTabla_Join1_Llaves As String, ByVal pTabla_Join1_Filtros As String, ByVal pTabla_Join2_Nombre As String, ByVal pTabla_Join2_Llaves As String, ByVal pTabla_Join2_Filtros As String, ByVal pTabla_Destino_Nombre As String, ByVal pFecha As DateTime, ByVal pPrimeraVerificacion As Boolean) As Boolean

        ' A composite key list splits into several elements. The same split later becomes the
        ' primary-key columns in Sincronizar_Tablas_Datos.
        Dim ConsecutivosUnicos As String() = pNombre_Consecutivo.Split(",")

        ' Paging applies only with one sequence column. With Tabla_Nombre_Consecutivo "Id" and
        ' Tabla_Maximo 500, a page of 500 rows recurses, while a page of 320 ends the loop and
        ' updates the date. A composite key such as "Emp_Id,Id" passes a maximum of 0 instead, so
        ' no paging is set up and the filtered set is read in one pass.
        If Sincronizar_Tablas_Datos(pTabla_Origen_Nombre, pTabla_Origen_Llaves, pTabla_Origen_Filtros, If(ConsecutivosUnicos.Length = 1, pMaximo, 0), pNombre_Consecutivo, pTabla_Join1_Nombre, pTabla_Join1_Llaves, pTabla_Join1_Filtros, pTabla_Join2_Nombre, pTabla_Join2_Llaves, pTabla_Join2_Filtros, pTabla_Destino_Nombre, pFecha, pPrimeraVerificacion) Then
            ' _Data stays Nothing when the read found no rows. In that case
            ' Sincronizar_Tablas_Datos has already moved the date.
            If Not IsNothing(_Data) Then
                'enviar la información a sincronizar al sistema
                Sincronizar_Datos_Local(_Data)

                ' A full page recurses with pPrimeraVerificacion False, so the next read starts
                ' from the stored maximum sequence. The date is only moved once a short page ends
                ' the table.
                If pMaximo > 0 AndAlso pMaximo = _Data.Rows.Count AndAlso ConsecutivosUnicos.Length = 1 Then
                    Return Sincronizar_Tablas_Proceso(pTabla_Origen_Nombre, pTabla_Origen_Llaves, pTabla_Origen_Filtros, pMaximo, pNombre_Consecutivo, pTabla_Join1_Nombre, pTabla_Join1_Llaves, pTabla_Join1_Filtros, pTabla_Join2_Nombre, pTabla_Join2_Llaves, pTabla_Join2_Filtros, pTabla_Destino_Nombre, pFecha, False)
                Else
                    'proceso para actualizar la fecha de la ultima sincronizacion
                    Sincronizar_Tablas_ActualizarFecha(pTabla_Origen_Nombre, pFecha)
                End If
            End If
        Else
            ' On a failed read the error is stored in the configuration row. The date is left
            ' unchanged, so the same changes are read again next time.
            Sincronizar_Tablas_RegistroMensaje(pTabla_Origen_Nombre, _MsgError)
        End If

        _Data = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Builds and runs the source query for one table and leaves its rows in _Data. It returns True
    ''' whenever the query ran, even with no rows, and False when the query failed or a filter could
    ''' not be built.
    ''' </summary>
    Private Function Sincronizar_Tablas_Datos(ByVal pTabla_Origen_Nombre As String, ByVal pTabla_Origen_Llaves As String, ByVal pTabla_Origen_Filtros As String, ByVal pMaximo As Integer, ByVal pNombre_Consecutivo As String, ByVal pTabla_Join1_Nombre As String, ByVal pTabla_Join1_Llaves As String, ByVal pTabla_Join1_Filtros As String, ByVal pTabla_Join2_Nombre As String, ByVal pTabla_Join2_Llaves As String, ByVal pTabla_Join2_Filtros As String, ByVal pTabla_Destino_Nombre As String, ByVal pFecha As DateTime, ByVal pPrimeraVerificacion As Boolean) As Boolean
        Dim _Resultado As Boolean = False
        Try
            _MsgError = ""
            _Data = Nothing

            Dim ArrayFiltros As String() = pTabla_Origen_Filtros.Split(",")

            ' The 1900 default stays when no progress row exists. Every date filter then takes all
            ' rows, and for ARTICULO it also turns on the first-load filters below.
            Dim _Fecha_Ultima_Sincronizacion As DateTime = "1900/01/01"
            Dim _Consecutivo As Int64 = 0
            'obtenemos la fecha y consecutivo de la ultima sincronizacion
            Sincronizar_Tablas_ObtenerDatosSincronizacion(pTabla_Origen_Nombre, pPrimeraVerificacion, _Fecha_Ultima_Sincronizacion, _Consecutivo)

            Dim Queryx As New TQuery(_ConexionOrigen)

            'Obtenemos los nombres de los campos que son comunes entre tablas
            Dim TranxOrigen As New TTransaction(_ConexionOrigen)
            ' Column names are read through a transaction on each connection, one after the other.
            Dim ColumnasTablaOrigen As List(Of String) = Rutinas.Obtener_Columnas_Tabla(TranxOrigen, pTabla_Origen_Nombre)
            TranxOrigen = New TTransaction(_ConexionDestino)
            Dim ColumnasTablaDestino As List(Of String) = Rutinas.Obtener_Columnas_Tabla(TranxOrigen, pTabla_Destino_Nombre)

            ' Only names present in both tables, compared ignoring case, are selected. Extra
            ' source columns are dropped, and destination columns missing from the source are
            ' never written.
            Dim CamposComunes As IEnumerable(Of String) = ColumnasTablaOrigen.Intersect(ColumnasTablaDestino, StringComparer.OrdinalIgnoreCase)

            For Each CampoComun As String In CamposComunes
                ' Every shared column is taken from alias A, the source table, even when joins are
                ' added.
                Queryx.Selected(New TField("A", CampoComun))
            Next

            ' For ARTICULO a computed column Articulo_Estado is added. It is "A" when
            ' Articulo_Activo_Venta bitwise-AND Articulo_Venta_Ecommerce equals 1 and "I"
            ' otherwise; for example, values 1 and 0 give 0, hence "I".
            If pTabla_Origen_Nombre.ToUpper = "ARTICULO" Then
                'Si es la tabla artículos, se necesita obtener el estado del artículo fuera del Datacenter, para informar a la WEB
                Dim ArticuloEstado As New TCase(Nothing, New TValue("I"), "Articulo_Estado")

                'The Articulo_Estado is Valid Venta inside the Datacenter and can be sale on line
                ArticuloEstado.AddWhen(New TExpOperation(New TField("A", "Articulo_Activo_Venta"), OperacionExp.BitAnd, New TField("A", "Articulo_Venta_Ecommerce")), OperadoresFiltros.IGUAL, New TValue(1), New TValue("A"))

                Queryx.Selected(ArticuloEstado)
            End If

            With Queryx
                .From(New TFrom(pTabla_Origen_Nombre, "A", True))

                ' A join is added only when both its name and its keys are set. DISTINCT then
                ' removes the duplicate source rows that the join can produce.
                If Not String.IsNullOrEmpty(pTabla_Join1_Nombre) AndAlso Not String.IsNullOrEmpty(pTabla_Join1_Llaves) Then
                    .Distinct = True

                    ' Key text uses "|" to separate the join1 key list from an optional second
                    ' list used by join2, and "," between columns. For example, origin keys
                    ' "Art_Id|Marca_Id" with join1 keys "Art_Id" give B.Art_Id = A.Art_Id, and
                    ' Marca_Id becomes the A-side column for join C.
                    Dim JoinCampos1 As String() = pTabla_Origen_Llaves.Split("|") 'Campo de la tabla
                    Dim JoinCampos2 As String() = pTabla_Join1_Llaves.Split("|") 'Campo de la tabla2
                    Dim _Llave1 As String() = JoinCampos1(0).Split(",")
                    Dim _Llave2 As String() = JoinCampos2(0).Split(",")

                    ' This is a RIGHT join with B on the right, and the key columns pair by
                    ' position. _Llave1 must have at least as many entries as _Llave2.
                    Dim xJoin1 As New TJoin(TTipoJoin.Right, pTabla_Join1_Nombre, "B", True)
                    For i As Integer = 0 To _Llave2.Count - 1
                        xJoin1.Where(New TField("B", _Llave2(i)), OperadoresFiltros.IGUAL, New TField("A", _Llave1(i)))
                    Next
                    .From(xJoin1)

                    'Agregar un segundo JOIN del ALIAS "B"
                    If Not String.IsNullOrEmpty(pTabla_Join2_Nombre) AndAlso Not String.IsNullOrEmpty(pTabla_Join2_Llaves) Then

                        Dim _SegundoJoin As String = ""
                        Dim _SegundoAlias() As String = {}

                        ' The columns for the C join come from the second part of the origin keys
                        ' (alias A) when it is present, otherwise from the second part of the
                        ' join1 keys (alias B).
                        If JoinCampos1.Count > 1 AndAlso Not String.IsNullOrEmpty(JoinCampos1(1)) Then
                            _SegundoAlias = JoinCampos1(1).Split(",")
                            _SegundoJoin = "A"

                        ElseIf JoinCampos2.Count > 1 AndAlso Not String.IsNullOrEmpty(JoinCampos2(1)) Then
                            _SegundoAlias = JoinCampos2(1).Split(",")
                            _SegundoJoin = "B"
                        End If


                        ' Only the first "|" part of the join2 keys is used, paired by position
                        ' with the chosen second-part columns.
                        Dim _Llave3 As String() = pTabla_Join2_Llaves.Split("|")(0).Split(",")

                        Dim xJoin2 As New TJoin(TTipoJoin.Right, pTabla_Join2_Nombre, "C", True)
                        For i As Integer = 0 To _Llave3.Count - 1
                            xJoin2.Where(New TField("C", _Llave3(i)), OperadoresFiltros.IGUAL, New TField(_SegundoJoin, _SegundoAlias(i)))
                        Next
                        .From(xJoin2)

                        ' Join filters are comma-separated. "Campo=Valor" becomes an equality on
                        ' alias C, while a bare name goes through Sincronizar_Tablas_SetWhere,
                        ' where Emp_Id, Suc_Id and CC_Id match the current ids and any other name
                        ' is a date no earlier than the last sync.
                        If Not String.IsNullOrEmpty(pTabla_Join2_Filtros) Then
                            For Each Value As String In pTabla_Join2_Filtros.Split(",")
                                Dim Campos As String() = Value.Split("=")
                                ' An entry with more than one "=" splits into three or more parts
                                ' and is silently ignored.
                                If Campos.Count = 2 Then
                                    .Where(New TField("C", Campos(0)), OperadoresFiltros.IGUAL, New TValue(Campos(1)))
                                ElseIf Campos.Count = 1 Then
                                    'Si solo envió 1 elementomas, obtenemos el campo fecha de join_filtro
                                    If Not Sincronizar_Tablas_SetWhere(Queryx, "C", Campos(0), _Fecha_Ultima_Sincronizacion) Then
                                        ' A missing call-center id aborts the read. _MsgError is
                                        ' already set, and _Resultado is still False.
                                        Return False
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' Join1 filters follow the same rules as the join2 filters above, but on alias
                    ' B.
                    If Not String.IsNullOrEmpty(pTabla_Join1_Filtros) Then
                        For Each Value As String In pTabla_Join1_Filtros.Split(",")
                            Dim Campos As String() = Value.Split("=")
                            If Campos.Count = 2 Then
                                .Where(New TField("B", Campos(0)), OperadoresFiltros.IGUAL, New TValue(Campos(1)))
                            ElseIf Campos.Count = 1 Then
                                'Si solo envió 1 elementomas, obtenemos el campo fecha de join_filtro
                                If Not Sincronizar_Tablas_SetWhere(Queryx, "B", Campos(0), _Fecha_Ultima_Sincronizacion) Then
                                    Return False
                                End If
                            End If
                        Next
                    End If

                End If

                ' Each source filter entry goes through SetWhere. For example, "Emp_Id,Tipo=W"
                ' plus a bare date column name becomes A.Emp_Id equal to the current company,
                ' A.Tipo equal to W, and that date column on or after the last sync date.
                If Not String.IsNullOrEmpty(pTabla_Origen_Filtros) Then
                    For Each Value As String In ArrayFiltros
                        If Not Sincronizar_Tablas_SetWhere(Queryx, "A", Value, _Fecha_Ultima_Sincronizacion) Then
                            Return False
                        End If
                    Next
                End If

                'cuando es la tabla articulo y es la primera verificación, obligamos que no puedan ingresarse artículos no activos o que no puedan venderse por ecommerce
                If pTabla_Origen_Nombre.ToUpper = "ARTICULO" AndAlso _Fecha_Ultima_Sincronizacion.ToString("yyyy/MM/dd") = "1900/01/01" Then
                    ' The year-1900 date means no progress row was found for this branch, so the
                    ' first load sends only active articles that can be sold online. Later runs
                    ' send changes to all articles, which lets the store see deactivated ones
                    ' through Articulo_Estado "I".
                    .Where(New TField("A", "Articulo_Activo_Venta"), OperadoresFiltros.IGUAL, New TValue(1))
                    .Where(New TField("A", "Articulo_Venta_Ecommerce"), OperadoresFiltros.IGUAL, New TValue(1))
                End If

            End With

            ' Paging needs exactly one non-empty sequence column and a positive maximum. It then
            ' reads rows with a sequence at or above the stored value, in ascending order, limited
            ' to pMaximo rows. Otherwise Top is reset to 0 and no sequence filter or ordering is
            ' added.
            Dim ConsecutivosUnicos As String() = pNombre_Consecutivo.Split(",")
            If pMaximo > 0 AndAlso ConsecutivosUnicos.Count = 1 AndAlso Not String.IsNullOrEmpty(ConsecutivosUnicos(0)) Then
                ' The condition is >= rather than >, so the row holding the stored maximum is read
                ' again at the start of the next page and simply updated again.
                Queryx.Where(New TField("A", ConsecutivosUnicos(0)), OperadoresFiltros.MayorOIgual, New TValue(_Consecutivo))
                Queryx.Top = pMaximo
                Queryx.OrdenBy("A", ConsecutivosUnicos(0), TipoOrden.Ascendente)
            Else
                Queryx.Top = 0
            End If

            If Queryx.Open() Then

                If Queryx.RowCount > 0 Then

                    ' TableName carries "origin#destination" so Sincronizar_Datos_Local can split
                    ' it back into both names, for example "Articulo#Eco_Articulo".
                    Queryx.Data.TableName = String.Format("{0}#{1}", pTabla_Origen_Nombre, pTabla_Destino_Nombre)

                    'para realizacion de upsert, verificamos que tenga definido la llave primaria, 
                    'es importante hacerlo en el datatable antes de remplazar al datatable GLOBAL
                    Dim lstLLaves As New List(Of DataColumn)
                    ' Every name in Tabla_Nombre_Consecutivo becomes a primary-key column. The
                    ' upsert uses these columns as its WHERE terms, and a single key also yields
                    ' the maximum stored as the next page start.
                    For Each nombre As String In ConsecutivosUnicos
                        lstLLaves.Add(Queryx.Data.Columns(nombre))
                    Next
                    Queryx.Data.PrimaryKey = lstLLaves.ToArray

                    _Data = Queryx.Data
                Else
                    ' An empty result still counts as success and moves the last sync date to
                    ' pFecha.
                    Sincronizar_Tablas_ActualizarFecha(pTabla_Origen_Nombre, pFecha)
                End If
                _Resultado = True
            Else
                _MsgError = Queryx.MSG_Error
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError & " (" & pTabla_Origen_Nombre & ")", "Sincronizar_Tablas_Datos")
            End If
        Catch ex As Exception
            ' ToString includes the stack trace, unlike the other handlers. Error_Mensaje later
            ' keeps only its first 200 characters.
            _MsgError = ex.ToString
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _MsgError & " (" & pTabla_Origen_Nombre & ")", "Sincronizar_Tablas_Datos")
        End Try

        Return _Resultado
    End Function

    ''' <summary>
    ''' Adds one filter entry to pQuery on alias pAlias. It returns False only when CC_Id is
    ''' requested and the branch has no positive call-center id.
    ''' </summary>
    Private Function Sincronizar_Tablas_SetWhere(ByRef pQuery As TQuery, ByVal pAlias As String, ByVal pFiltroNombre As String, ByVal pFechaUltimaSinc As DateTime) As Boolean


        ' "Tipo=W" gives an equality with the text after "=", and a bare name goes to the Select
        ' below. Three or more parts add nothing and still return True.
        Dim ArrayValores As String() = pFiltroNombre.Split("=")

        If ArrayValores.Count = 1 Then

            'sin hace la igualacion para saber la validacion de cada caso
            'ejemplo Emp_Id=Emp_Id
            'ejmplo Suc_Id=Suc_Id
            'ejemplo Fecha=2000-01-01       <<--  identicador default para identificar que el valor no 
            '                                   existe en la modific
            Select Case pFiltroNombre.ToUpper
                ' The names are matched after ToUpper, so "emp_id" or "Emp_Id" both take the
                ' company filter, while the field name itself is passed unchanged.
                Case "EMP_ID"
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.IGUAL, New TValue(_Emp_Id))
                Case "SUC_ID"
                    'debe existir un filtro en la tabla Eco_Sincroniza_Tablas de lo contrario no se puede hacer una filtro del datacenter
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.IGUAL, New TValue(_Suc_Id))

                Case "CC_ID"
                    If _CC_Id > 0 Then
                        'debe existir un filtro en la tabla Eco_Sincroniza_Tablas de lo contrario no se puede hacer una filtro del datacenter
                        pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.IGUAL, New TValue(_CC_Id))
                    Else
                        _MsgError = "Es requerido un CC_Id en parámetros de sucursal."
                        Return False
                    End If

                ' Any other bare name is taken as a date column, so it selects rows changed on or
                ' after the last sync date.
                Case Else
                    pQuery.Where(New TField(pAlias, pFiltroNombre), OperadoresFiltros.MayorOIgual, New TValue(pFechaUltimaSinc))
            End Select
        ElseIf ArrayValores.Count = 2 Then
            pQuery.Where(New TField(pAlias, ArrayValores(0)), OperadoresFiltros.IGUAL, New TValue(ArrayValores(1)))
        End If

        Return True
    End Function


    ''' <summary>
    ''' Splits the "origin#destination" name set in Sincronizar_Tablas_Datos and then writes
    ''' _MsgError to the origin configuration row. When no step after the read failed, that text is
    ''' the empty one left by Sincronizar_Tablas_Datos, which clears the row's message.
    ''' </summary>
    Private Sub Sincronizar_Datos_Local(ByVal pTabla As DataTable)
        Try
            Dim _Table_Name As String() = pTabla.TableName.Split("#")
            Sincronizar_Tabla_Local(pTabla, _Table_Name(0), _Table_Name(1))
            Sincronizar_Tablas_RegistroMensaje(_Table_Name(0), _MsgError)

        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me.GetType.ToString, ex.Message, ex.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Upserts each row: an UPDATE keyed on the table's primary-key columns, followed by an INSERT
    ''' of the same values when the update touched no rows. A failing row is logged and kept in
    ''' _MsgError, and the loop continues with the next row.
    ''' </summary>
    Private Function Sincronizar_Tabla_Local(ByVal pDatos As DataTable, ByVal pTabla_Origen_Nombre As String, ByVal pTabla_Destino_Nombre As String) As Boolean

        Dim Update As TUpdate
        Dim Insert As TInsert

        Try
            If Not IsNothing(pDatos) AndAlso pDatos.Rows.Count > 0 Then
                Dim _Consecutivo As Int64 = 0
                ' With a single key column, the batch maximum is computed before the loop. For ids
                ' 501 through 1000 it is 1000, and it is stored after the loop regardless of any
                ' per-row failures.
                If pDatos.PrimaryKey.Count = 1 Then
                    Dim _Filtro As Object = pDatos.Compute(String.Format("MAX({0})", pDatos.PrimaryKey(0).ColumnName), "")
                    ' TryParse leaves 0 for a non-numeric key, and 0 skips the progress update
                    ' below.
                    Int64.TryParse(_Filtro.ToString, _Consecutivo)
                End If
                For Each _Row As DataRow In pDatos.Rows

                    ' Both statements are rebuilt for each row so no SET, INTO or WHERE term
                    ' carries over from the previous row.
                    Update = New TUpdate(_ConexionDestino)
                    With Update
                        .Table = pTabla_Destino_Nombre

                        Insert = New TInsert(_ConexionDestino)
                        With Insert
                            .Table = pTabla_Destino_Nombre
                            For Each Columna As DataColumn In _Row.Table.Columns
                                ' Every selected column, key columns included, goes into both the
                                ' SET list and the INSERT list.
                                Update.SetValue(Columna.ColumnName, New TValue(_Row.Item(Columna.Ordinal)))
                                Insert.Into(Columna.ColumnName, New TValue(_Row.Item(Columna.Ordinal)))
                            Next
                        End With

                        For Each _Column As DataColumn In pDatos.PrimaryKey
                            Update.Where(New TField(_Column.ColumnName), OperadoresFiltros.IGUAL, New TValue(_Row.Item(_Column.ColumnName)))
                        Next

                        If Update.Execute Then
                            ' Zero affected rows means the key is absent at the destination, so
                            ' the row is inserted.
                            If Update.RowAfected = 0 Then
                                If Not Insert.Execute Then
                                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insert.MSG_Error, "Sincronizar_Tabla_Local_Auto")
                                    _MsgError = Insert.MSG_Error
                                End If
                            End If
                        Else
                            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Update.MSG_Error, "Sincronizar_Tabla_Local_Auto")
                            _MsgError = Update.MSG_Error
                        End If
                    End With
                Next
                If _Consecutivo > 0 Then
                    'proceso para actualizar el consecutivo de la ultima sincronizacion
                    Sincronizar_Tablas_ActualizarConsecutivo(pTabla_Origen_Nombre, _Consecutivo)
                End If
            End If
            ' Returns True even when some rows failed. Only an exception returns False.
            Return True
        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pTabla_Nombre is the BIT_TABLA_BORRAR configuration name, used as the key of its own
    ''' progress row. The date is moved to pFecha afterwards even when the log is empty.
    ''' </summary>
    Private Sub Sincronizar_Tablas_BorrarTablas(ByVal pTabla_Nombre As String, ByVal pFecha As DateTime)
        Try

            'proceso para borrar los registros de las tablas que fueron eliminadas
            Dim _Fecha_Ultima_Sincronizacion As DateTime = "1900/01/01"
            Dim _Consecutivo As Int64 = 0

            'obtenemos la fecha y consecutivo de la ultima sincronizacion
            Sincronizar_Tablas_ObtenerDatosSincronizacion(pTabla_Nombre, False, _Fecha_Ultima_Sincronizacion, _Consecutivo)

            'este proceso obtendra los registros que fueron eliminados del datacenter para borrarlos de la tabla ecommerce
            Dim Tabla As New WELVAVEX.Catalogos.TBitTablaBorrar(_ConexionOrigen)
            ' Log entries are requested from the last sync date onward, passing
            ' Eco_Sincroniza_Tablas and its Tabla_Origen_Nombre column as arguments.
            Dim _Lista As List(Of WELVAVEX.AccesoTablas.TRegBitTablaBorrar) = Tabla.ListaPorSincronizar(String.Empty, "Eco_Sincroniza_Tablas", "Tabla_Origen_Nombre", _Fecha_Ultima_Sincronizacion)

            If Not IsNothing(_Lista) AndAlso _Lista.Count > 0 Then

                ' Groups the entries by table into a comma list of sequence values. For example,
                ' entries (Articulo,5), (Articulo,9) and (Marca,2) give Articulo "5,9" and Marca
                ' "2".
                Dim _dic As Dictionary(Of String, String) = _Lista.GroupBy(Function(tb) tb.Tabla_Nombre).ToDictionary(Function(group) group.Key, Function(group) String.Join(",", group.Select(Function(lstConsecutivos) lstConsecutivos.Consecutivo)))

                Dim _TablaConfiguracion As DataTable
                ' Configuration rows are read in descending Tabla_Orden, the reverse of the copy
                ' order.
                _TablaConfiguracion = Sincronizar_Tablas_ConsultarTablas(String.Empty, TipoOrden.Descendente)

                If Not IsNothing(_TablaConfiguracion) AndAlso _TablaConfiguracion.Rows.Count > 0 Then
                    _Data = Nothing
                    For Each _Row_Tabla As DataRow In _TablaConfiguracion.Rows

                        ' Only tables with log entries are touched. The dictionary uses its
                        ' default comparer, so the log's table name must match Tabla_Origen_Nombre
                        ' exactly, case included.
                        If _dic.ContainsKey(_Row_Tabla("Tabla_Origen_Nombre")) Then
                            'proceso para borrar los registros encontrados en la tabla de bit y actualizar pTabla_Destino_Nombre
                            Sincronizar_Tablas_BorrarDatosTabla(_Row_Tabla("Tabla_Destino_Nombre"),
                                                                _Row_Tabla("Tabla_Nombre_Consecutivo"),
                                                                _dic(_Row_Tabla("Tabla_Origen_Nombre")))
                        End If
                    Next
                End If
            End If

            'proceso para actualizar la fecha de la ultima sincronizacion
            Sincronizar_Tablas_ActualizarFecha(pTabla_Nombre, pFecha)

        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
    End Sub


    Private Function Sincronizar_Tablas_BorrarDatosTabla(ByVal pTabla_Nombre As String, ByVal Tabla_Nombre_Consecutivo As String, ByVal Consecutivos As String) As Boolean
        Try
            'la tabla web debe de tener cuando menos un campo key primary
            Dim Delete As New TDelete(_ConexionDestino)
            ' The delete targets Tabla_Destino_Nombre on the destination connection, so the
            ' store table must carry the sequence column.
            Delete.Table = pTabla_Nombre
            ' Deletes every destination row whose sequence column is in the list, for example Id
            ' IN (5,9), with one statement per table.
            Delete.Where(New TField(Tabla_Nombre_Consecutivo), OperadoresFiltros.En, New TConjunto(Consecutivos))
            If Delete.Execute Then
                Return True
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Delete.MSG_Error, "Sincronizar_Tablas_BorrarDatosTabla")
            _MsgError = Delete.MSG_Error
            Return False
        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads configuration rows from the origin connection ordered by Tabla_Orden. It returns
    ''' Nothing when the query fails, and both callers then skip their work.
    ''' </summary>
    Private Function Sincronizar_Tablas_ConsultarTablas(ByVal pTabla_Nombre As String, ByVal pTipoOrden As TipoOrden) As DataTable
        Dim _Tabla_Aplicaciones As DataTable = Nothing
        Try
            Dim _QueryAplicaciones As New TQuery(_ConexionOrigen)
            With _QueryAplicaciones

                .Selected(New TField("A", "Tabla_Origen_Nombre"))
                .Selected(New TField("A", "Tabla_Orden"))
                .Selected(New TField("A", "Tabla_Origen_Llaves"))
                .Selected(New TField("A", "Tabla_Origen_Filtro"))
                .Selected(New TField("A", "Tabla_Maximo"))
                .Selected(New TField("A", "Tabla_Nombre_Consecutivo"))
                .Selected(New TField("A", "Tabla_Join1_Nombre"))
                .Selected(New TField("A", "Tabla_Join1_Llaves"))
                .Selected(New TField("A", "Tabla_Join1_Filtro"))
                .Selected(New TField("A", "Tabla_Join2_Nombre"))
                .Selected(New TField("A", "Tabla_Join2_Llaves"))
                .Selected(New TField("A", "Tabla_Join2_Filtro"))
                .Selected(New TField("A", "Tabla_Destino_Nombre"))

                .From(New TFrom("Eco_Sincroniza_Tablas", "A", True))

                If Not String.IsNullOrEmpty(pTabla_Nombre) Then
                    .Where(New TUpper(New TField("A", "Tabla_Origen_Nombre")), OperadoresFiltros.IGUAL, New TValue(pTabla_Nombre.ToUpper))
                End If

                .OrdenBy("A", "Tabla_Orden", pTipoOrden)

            End With

            If _QueryAplicaciones.Open Then
                _Tabla_Aplicaciones = _QueryAplicaciones.Data
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _QueryAplicaciones.MSG_Error, "Sincronizar_Tablas_ConsultarTablas")
                _MsgError = _QueryAplicaciones.MSG_Error
            End If

        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

        Return _Tabla_Aplicaciones
    End Function

    ''' <summary>
    ''' Writes Error_Mensaje on every configuration row with that origin name, cut to 200
    ''' characters; an empty message clears it. The row is not per branch, so the last branch
    ''' processed leaves its message.
    ''' </summary>
    Private Sub Sincronizar_Tablas_RegistroMensaje(ByVal pTabla_Nombre As String, ByVal pMensaje As String)
        Dim Tran As New TUpdate(_ConexionOrigen)
        With Tran
            .Table = "Eco_Sincroniza_Tablas"
            .SetValue("Error_Mensaje", New TValue(If(pMensaje.Length > 200, pMensaje.Substring(0, 200), pMensaje)))
            .Where(New TField("Tabla_Origen_Nombre"), OperadoresFiltros.IGUAL, New TValue(pTabla_Nombre))
        End With

        If Tran.Execute Then
            Tran.Clear()
        Else
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tran.MSG_Error, "Sincronizar_Tablas_RegistroMensaje")
            _MsgError = Tran.MSG_Error
        End If
    End Sub

    ''' <summary>
    ''' Reads this branch's progress row; when none exists or the query fails, the caller's defaults
    ''' of year 1900 and 0 remain. The stored sequence is taken only when pPrimeraVerificacion is
    ''' False, so the first page of each run starts from sequence 0.
    ''' </summary>
    Private Sub Sincronizar_Tablas_ObtenerDatosSincronizacion(ByVal pTabla_Origen_Nombre As String, ByVal pPrimeraVerificacion As Boolean, ByRef _Fecha_Ultima_Sincronizacion As DateTime, ByRef _Consecutivo As Int64)
        Try
            Dim _Tabla As New TQuery(_ConexionOrigen)
            With _Tabla
                .Selected(New TField("A", "Tabla_Fec_Sincroniza"))
                .Selected(New TField("A", "Tabla_Consecutivo"))

                .From(New TFrom("Eco_Sincroniza_Tablas_Sucursal", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(_Suc_Id))
                .Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.IGUAL, New TValue(pTabla_Origen_Nombre))

            End With

            If _Tabla.Open Then
                If _Tabla.RowCount > 0 Then
                    _Fecha_Ultima_Sincronizacion = _Tabla.Data.Rows(0).Item("Tabla_Fec_Sincroniza")

                    If Not pPrimeraVerificacion Then
                        _Consecutivo = _Tabla.Data.Rows(0).Item("Tabla_Consecutivo")
                    End If
                End If
            End If
        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Upserts the last sync date on the progress row keyed by company, branch and table name. A
    ''' new row gets only the ids and the date, leaving Tabla_Consecutivo unset.
    ''' </summary>
    Private Function Sincronizar_Tablas_ActualizarFecha(ByVal pTabla_Nombre As String, ByVal pFecha As DateTime) As Boolean
        Try
            Dim Tran As New TUpdate(_ConexionOrigen)
            With Tran
                .Table = "Eco_Sincroniza_Tablas_Sucursal"
                .SetValue("Tabla_Fec_Sincroniza", New TValue(pFecha))

                .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.IGUAL, New TValue(_Suc_Id))
                .Where(New TField("Tabla_Nombre"), OperadoresFiltros.IGUAL, New TValue(pTabla_Nombre))

            End With

            If Tran.Execute Then

                ' Zero updated rows means this branch has no progress row for the table yet, so
                ' one is inserted.
                If Tran.RowAfected = 0 Then
                    Dim Insert As New TInsert(_ConexionOrigen)

                    With Insert
                        .Table = "Eco_Sincroniza_Tablas_Sucursal"
                        .Into("Emp_Id", New TValue(_Emp_Id))
                        .Into("Suc_Id", New TValue(_Suc_Id))
                        .Into("Tabla_Nombre", New TValue(pTabla_Nombre))
                        .Into("Tabla_Fec_Sincroniza", New TValue(pFecha))
                    End With

                    If Not Insert.Execute Then
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insert.MSG_Error, "Sincronizar_Tablas_ActualizarFecha_Auto")
                        _MsgError = Insert.MSG_Error
                        Return False
                    End If
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tran.MSG_Error, "Sincronizar_Tablas_ActualizarFecha_Auto")
                _MsgError = Tran.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts the highest sequence read so far, keyed like the date. The stored value only guides
    ''' later pages within the same run, because each run's first read ignores it.
    ''' </summary>
    Private Function Sincronizar_Tablas_ActualizarConsecutivo(ByVal pTabla_Nombre As String, ByVal pConsecutivo As Int64) As Boolean
        Try
            Dim Tran As New TUpdate(_ConexionOrigen)
            With Tran
                .Table = "Eco_Sincroniza_Tablas_Sucursal"
                .SetValue("Tabla_Consecutivo", New TValue(pConsecutivo))

                .Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.IGUAL, New TValue(_Suc_Id))
                .Where(New TField("Tabla_Nombre"), OperadoresFiltros.IGUAL, New TValue(pTabla_Nombre))

            End With

            If Tran.Execute Then

                If Tran.RowAfected = 0 Then
                    Dim Insert As New TInsert(_ConexionOrigen)

                    With Insert
                        .Table = "Eco_Sincroniza_Tablas_Sucursal"
                        .Into("Emp_Id", New TValue(_Emp_Id))
                        .Into("Suc_Id", New TValue(_Suc_Id))
                        .Into("Tabla_Nombre", New TValue(pTabla_Nombre))
                        .Into("Tabla_Fec_Sincroniza", New TValue("1900-01-01")) 'Lo definimos para que en la próxima ocasión vuelva a enviar el lote
                        .Into("Tabla_Consecutivo", New TValue(pConsecutivo))
                    End With

                    If Not Insert.Execute Then
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Insert.MSG_Error, "Sincronizar_Tablas_ActualizarConsecutivo_Auto")
                        _MsgError = Insert.MSG_Error
                        Return False
                    End If
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Tran.MSG_Error, "Sincronizar_Tablas_ActualizarConsecutivo_Auto")
                _MsgError = Tran.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            'mensaje
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function



#End Region


#End Region


End Class
