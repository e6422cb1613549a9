' Two bulk-load routines that move spreadsheet rows from DataTables into GUID-suffixed temporary
' tables, validate them there, and only then apply the chosen action to the real supplier-article
' tables. Each run follows the same order: create the temp tables, bulk-copy the rows, replace
' equivalent articles, then run the duplicate, dependency and article-type checks. After that,
' each configured column is checked for type, length and default, MsgError is read back, and only
' if no row reports a message are the destination tables written and the temp tables dropped. Both
' return an empty string on success and the error text otherwise. On any exception the catch drops
' the temp tables, saves the message through Save_Msg and stores it in _MsgError.
Imports WELVAVEX.AccesoDatos

Partial Public Class TCargaXTabla
    Inherits WELVAVEX.AccesoTablas.TManagerTable


    ''' <summary>
    ''' Loads supplier-article rows from pDt and their agency rows from pDtAgencies using three temp
    ''' tables: main, agencies ("A") and article-supplier-agency ("AP"). The main rows must reach
    ''' the destination table before the agency records are built, and those agency records are then
    ''' written to Articulo_x_Proveedor_Agencia. Validation rejections come back as the return value
    ''' rather than as exceptions, so callers must treat any non-empty result as failure.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_Proveedor_Articulo(ByVal pDt As DataTable, ByVal pDtAgencias As DataTable, ByVal pAccion As Integer, ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pColumnsAgencias As String(), ByVal pColumnas As String(), ByVal pAgencias As String(), ByVal pColumnasArtProvAgencia() As String) As String

        ' Only the first eight characters of the GUID are used as a suffix, so concurrent loads of
        ' the same table id get distinct temp table names; for pTabla = 12 the main name is
        ' "Temp_Carga_Masiva_TablaId12_" followed by those eight characters.
        Dim pGuid = System.Guid.NewGuid.ToString()

        Dim pTablaTempCarMas As String = "Temp_Carga_Masiva_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)
        ' Holds the same string as pTablaTempCarMas; both are passed to
        ' Crear_Tabla_Temporal_Carga_Masiva as separate arguments.
        Dim pTablaTemp As String = "Temp_Carga_Masiva_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)
        Dim pTablaTempCarMasA As String = "Temp_Carga_MasivaA_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)
        Dim pTablaTempA As String = "Temp_Carga_MasivaA_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)

        ' The "AP" pair is built the same way and likewise holds identical strings, so the three
        ' temp tables differ only by their prefix.
        Dim pTablaTempCarMasArtProvAg As String = "Temp_Carga_MasivaAP_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)
        Dim pTablaTempArtProvAg As String = "Temp_Carga_MasivaAP_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)

        ' Reads the configured primary key columns of the destination table; an empty result means
        ' no key is configured and aborts the load below.
        Dim pColumnLlave As String = Consultar_Llave_CXTabla(pBD, pTabla)
        ' Fixed key used for both agency-related temp tables, so every agency row must carry
        ' company, supplier and agency ids.
        Dim pColumnLlaveAgencias As String = "Emp_Id,Prov_Id,Agencia_Id"

        ' Key columns configured for table id 50, later passed as the key for the
        ' Articulo_x_Proveedor_Agencia action.
        Dim pColumnLlaveAp As String = Consultar_Llave_CXTabla(pBD, 50)

        Try

            ' Thrown inside the Try, so the catch still tries to drop all three temp tables and
            ' records the message.
            If pColumnLlave = "" Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If

            'Selecciona' si no existe la creará la tabla temporal, según la tabla para almacenar los datos de forma temporal
            Dim pExisteTablaTemp As Boolean = Crear_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas, pTablaTemp, pColumnLlave, pColumnas, -1)
            If Not pExisteTablaTemp Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            'Selecciona' si no existen la(s) columna(s) de agencias  cargado en la tabla temporal
            Dim pExisteTablaTempA As Boolean = Crear_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA, pTablaTempA, pColumnLlaveAgencias, pColumnsAgencias, -1)
            ' The agency temp table is built from pColumnsAgencias with the fixed three-column
            ' key, independent of the destination table's configured key.
            If Not pExisteTablaTempA Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            'Crear la tabla temporal para los campos que pertenecen a la tabla Articulo_x_Proveedor_Agencias
            Dim pExisteTablaTempAp As Boolean = Crear_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasArtProvAg, pTablaTempArtProvAg, pColumnLlaveAgencias, pColumnasArtProvAgencia, -1)
            If Not pExisteTablaTempAp Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            'Agrega los datos a la tabla temporal creada
            Dim pInsertado As Boolean = Execute_BulkCopy(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas, 30, pDt)
            If Not pInsertado Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If

            'Agrega los datos a la tabla temporal de agencias
            Dim pInsertadoA As Boolean = Execute_BulkCopy(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA, 30, pDtAgencias)
            If Not pInsertadoA Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If

            'Busca los artículos equivalentes y los actualiza con el que es
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                Dim pActualizoArtEqv = Actualizar_Articulos_Equivalentes(pTablaTempCarMas)
                If Not pActualizoArtEqv Then
                    Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
                End If
            End If

            'Buscar los cargos duplicados a crear 
            Dim pMsgError As String = Validar_Duplicados_Descuento_Articulo(pTablaTempCarMas, pColumnLlave)
            If Not String.IsNullOrEmpty(pMsgError) Then
                ' A False result is treated as a failed drop and turned into an exception, which
                ' sends control to the catch; the catch then retries all three drops and appends
                ' its own messages.
                Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
                If Not HayErrores Then
                    ' The leading pipe matches the separator the catch uses when appending
                    ' drop-failure messages.
                    Throw New Exception("|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual.")
                End If

                Dim HayErroresA = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA)
                If Not HayErroresA Then
                    Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasA & " se debe eliminar dicha tabla de forma manual.")
                End If

                Dim HayErroresAp = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasArtProvAg)
                If Not HayErroresAp Then
                    Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasArtProvAg & " se debe eliminar dicha tabla de forma manual.")
                End If

                Return pMsgError
            End If

            'Buscar las dependencias que existen sobre las columnas de la tabla temporal
            'Para asegurar que no exista columnas con el iden del detalle, ya que el campo que se debe enviar es el uno en ese caso
            Dim pMsgErrorDependencias As String = Validar_Dependencias(pBD, pTabla, pTablaTempCarMas)
            If Not String.IsNullOrEmpty(pMsgErrorDependencias) Then
                Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
                If Not HayErrores Then
                    Throw New Exception("|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual.")
                End If

                Dim HayErroresA = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA)
                If Not HayErroresA Then
                    Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasA & " se debe eliminar dicha tabla de forma manual.")
                End If

                Dim HayErroresAp = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasArtProvAg)
                If Not HayErroresAp Then
                    Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasArtProvAg & " se debe eliminar dicha tabla de forma manual.")
                End If

                Return pMsgErrorDependencias
            End If

            'Buscar el tipo de artículo que admite la tabla para cargar los artículos adecuados
            Dim pMsgErrorTipoArt As String = Validar_Tipo_Articulo(pTablaTempCarMas)
            If Not String.IsNullOrEmpty(pMsgErrorTipoArt) Then
                Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
                If Not HayErrores Then
                    Throw New Exception("|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual.")
                End If

                Dim HayErroresA = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA)
                If Not HayErroresA Then
                    Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasA & " se debe eliminar dicha tabla de forma manual.")
                End If

                Dim HayErroresAp = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasArtProvAg)
                If Not HayErroresAp Then
                    Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasArtProvAg & " se debe eliminar dicha tabla de forma manual.")
                End If

                Return pMsgErrorTipoArt
            End If

            'Obtiene las columnas que existen en la cx_tabla_columna
            Dim pQRY As TQuery
            ' Built query: select the load columns of cx_Tabla_columna joined to cx_tabla on bd_id
            ' and tabla_id, filtered to this database and table with columna_cargar = 1, ordered
            ' by columna_orden.
            Dim pJo As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            pJo.Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
            pJo.Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            pQRY = New TQuery(Me._Transaccion.Conexion)
            pQRY.Selected(New TField("A", "columna_nombre_tabla"))
            pQRY.Selected(New TField("A", "columna_tipo"))
            pQRY.Selected(New TField("A", "columna_largo"))
            pQRY.Selected(New TField("A", "columna_valorxdefecto"))
            pQRY.Selected(New TField("B", "tabla_nombre"))
            pQRY.From(New TFrom("cx_Tabla_columna", "A", True))
            pQRY.From(pJo)
            pQRY.Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
            pQRY.Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
            pQRY.Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
            pQRY.OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)

            ' A False from Open is reported with the type-validation message, even though the
            ' failure is in reading the column configuration.
            If pQRY.Open Then

                If pQRY.RowCount > 0 Then
                    ' Comma list of the configured column names in columna_orden order; rows X, Y,
                    ' Z give "X,Y,Z". It is passed on as the column list for the destination
                    ' action.
                    Dim pColumnasTabla As String = String.Join(",", pQRY.Data.Rows.Cast(Of Object).Select(Function(A) CType(A("columna_nombre_tabla"), String)).ToArray())

                    ' Every row shares the same bd_id and tabla_id through the join, so the first
                    ' row's table name stands for all of them.
                    Dim pTableName As String = CType(pQRY.Data.Rows(0)("tabla_nombre"), String)

                    'Se validan los tipos de datos de cada una de las columnas en la tabla temporal
                    Dim pRowTemp As DataRow
                    ' The per-column check's result is not read here; the query that follows reads
                    ' any problems back from the temp table's MsgError column.
                    For Each pRowTemp In pQRY.Data.Rows
                        ' A DBNull in columna_largo or columna_valorxdefecto makes the CType
                        ' conversion throw, which sends the load to the catch.
                        Validar_TipoDato_Longitud_ValorXDefecto(CType(pRowTemp("columna_nombre_tabla"), String), CType(pRowTemp("columna_tipo"), String), CType(pRowTemp("columna_largo"), Integer), CType(pRowTemp("columna_valorxdefecto"), String), pTablaTempCarMas, 0)
                    Next

                    'SELECT MsgError FROM Temp_Carga_Masiva_TablaId228_A3BFA834 Where MsgError<>''
                    Dim pQRYError As New TQuery(_Transaccion.Conexion)
                    pQRYError.Selected(New TField("MsgError"))
                    pQRYError.From(New TFrom(pTablaTempCarMas, True))
                    pQRYError.Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

                    If pQRYError.Open Then
                        Dim ValorError As String = Nothing
                        ' Any single flagged row rejects the whole file: no destination table is
                        ' touched and the three temp tables are dropped first.
                        If pQRYError.RowCount > 0 Then
                            Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
                            If Not HayErrores Then
                                Throw New Exception("|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual.")
                            End If

                            Dim HayErroresA = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA)
                            If Not HayErroresA Then
                                Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasA & " se debe eliminar dicha tabla de forma manual.")
                            End If

                            Dim HayErroresAp = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasArtProvAg)
                            If Not HayErroresAp Then
                                Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasArtProvAg & " se debe eliminar dicha tabla de forma manual.")
                            End If

                            ' The messages are concatenated with no separator, so rows "a;" and
                            ' "b;" produce "a;b;".
                            ValorError = String.Join("", pQRYError.Data.Rows.Cast(Of Object).Select(Function(A) A("MsgError")).ToArray())
                            Return ValorError
                        Else
                            'No existen errores, se almacena en la tabla destino
                            Dim pId As Integer = -1
                            If pDt.Columns.Contains("Usuario_Id") Then
                                pId = CType(pDt.Rows(0)("Usuario_Id"), Integer)
                            End If

                            ' Writes the main rows to the destination table first; the agency
                            ' records built next depend on those rows existing.
                            Dim pActualizo As Boolean = Ejecutar_Acciones_Sobre_Excel_Proveedor_Articulo(pBD, pTabla, pTableName, pTablaTempCarMas, pAccion, pColumnLlave, pColumnasTabla, pId)
                            If Not pActualizo Then
                                Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                            End If

                            'Esto se ejecutar´ luego que exista la llave prim,apra crear los registros dse la agencia, enviar los datos de la tabla que contiene las agencias
                            Dim pActualizoA As Boolean = Ejecutar_Acciones_Crear_ArticuloXProveedorAgencia(pTablaTempCarMasA, pTablaTempCarMas, pTablaTempArtProvAg)
                            If Not pActualizoA Then
                                Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                            End If

                            ' The identity Select leaves the array unchanged, so this is just the
                            ' comma-joined AP column list in the given order.
                            Dim pColumns As String = String.Join(",", pColumnasArtProvAgencia.Select(Function(A) A).ToArray())

                            ' Table id 51 and the table name are fixed here rather than taken from
                            ' the arguments, and the user id read above is reused.
                            Dim pActualizoAp As Boolean = Ejecutar_Acciones_Sobre_ProveedorAgencia_Articulo(pBD, 51, "Articulo_x_Proveedor_Agencia", pTablaTempCarMasArtProvAg, pAccion, pColumnLlaveAp, pColumns, pId)
                            If Not pActualizoAp Then
                                Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                            End If

                            ' On success the tables are dropped in the order agencies, AP, main; a
                            ' failed drop throws, so the catch retries all three drops and the
                            ' destination changes already made are reported with an error message.
                            Dim HayErroresA = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA)
                            If Not HayErroresA Then
                                Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasA & " se debe eliminar dicha tabla de forma manual.")
                            End If

                            Dim HayErroresAp = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasArtProvAg)
                            If Not HayErroresAp Then
                                Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasArtProvAg & " se debe eliminar dicha tabla de forma manual.")
                            End If

                            Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
                            If Not HayErrores Then
                                Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual.")
                            End If
                        End If
                    Else
                        ' This and the two throws below are caught below and returned as the
                        ' result rather than propagated.
                        Throw New Exception("No se pudo un error al obtener los errores en el archivo de excel.")
                    End If
                    pQRYError = Nothing
                Else
                    Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                End If
            Else
                Throw New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
            End If
            pQRY = Nothing

            ' Reached only after the destination writes and all three drops succeeded.
            Return ""
        Catch ex As Exception
            ' Starts from the exception text, then appends a pipe-separated note for each temp
            ' table whose drop returns False.
            Dim MsgError As String = ex.Message
            Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
            If Not HayErrores Then
                MsgError &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual."
            End If

            ' All three drops are attempted even when an earlier one fails, so each leftover table
            ' is named in the message.
            Dim HayErroresA = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasA)
            If Not HayErroresA Then
                MsgError &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasA & " se debe eliminar dicha tabla de forma manual."
            End If

            Dim HayErroresAp = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMasArtProvAg)
            If Not HayErroresAp Then
                MsgError &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMasArtProvAg & " se debe eliminar dicha tabla de forma manual."
            End If

            ' The message is saved and kept in _MsgError as well as returned, so callers can read
            ' it either way.
            LD.MENSAJES.Metodos.Save_Msg(Me, MsgError, ex.Source)
            Me._MsgError = MsgError
            Return MsgError

        End Try
    End Function

    ''' <summary>
    ''' Single-table variant for the agency-article data itself. It uses one temp table and the key
    ''' configured for table id 51, and runs the same validation sequence and destination action
    ''' pattern as the method above.
    ''' </summary>
    Public Function Carga_Masiva_BulkCopy_Proveedor_Articulo_Agencia(ByVal pDt As DataTable, ByVal pAccion As Integer, ByVal pBD As Integer, ByVal pTabla As Integer, ByVal pColumnas As String()) As String

        Dim pGuid = System.Guid.NewGuid.ToString()

        Dim pTablaTempCarMas As String = "Temp_Carga_Masiva_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)
        Dim pTablaTemp As String = "Temp_Carga_Masiva_TablaId" + pTabla.ToString() + "_" + Mid(pGuid, 1, 8)

        ' The key comes from table id 51 regardless of pTabla; pTabla still selects the columns,
        ' dependencies and destination table below.
        Dim pColumnLlave As String = Consultar_Llave_CXTabla(pBD, 51)

        Try

            If pColumnLlave = "" Then
                Throw New Exception("La tabla destino no tiene configurada su llave primaria en la base de datos, para ejecutar el proceso de la carga masiva de datos.")
            End If

            'Selecciona' si no existe la creará la tabla temporal, según la tabla para almacenar los datos de forma temporal
            Dim pExisteTablaTemp As Boolean = Crear_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas, pTablaTemp, pColumnLlave, pColumnas, -1)
            If Not pExisteTablaTemp Then
                Throw New Exception("Se produjo un error en la creación de la tabla temporal para ejecutar el proceso de la carga masiva de los datos.")
            End If

            'Agrega los datos a la tabla temporal creada
            Dim pInsertado As Boolean = Execute_BulkCopy(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas, 30, pDt)
            If Not pInsertado Then
                Throw New Exception("Se produjo un error almacenando los datos.")
            End If

            'Busca los artículos equivalentes y los actualiza con el que es
            If Tiene_Columna_Articulo(pBD, pTabla) Then
                Dim pActualizoArtEqv = Actualizar_Articulos_Equivalentes(pTablaTempCarMas)
                If Not pActualizoArtEqv Then
                    Throw New Exception("Se produjo un error actualizando el valor de los artículos a sus equivalentes.")
                End If
            End If

            'Buscar los cargos duplicados a crear 
            Dim pMsgError As String = Validar_Duplicados_Descuento_Articulo(pTablaTempCarMas, pColumnLlave)
            ' This validation result and the next two are returned directly as the call's result.
            If Not String.IsNullOrEmpty(pMsgError) Then
                Return pMsgError
            End If

            'Buscar las dependencias que existen sobre las columnas de la tabla temporal
            'Para asegurar que no exista columnas con el iden del detalle, ya que el campo que se debe enviar es el uno en ese caso
            Dim pMsgErrorDependencias As String = Validar_Dependencias(pBD, pTabla, pTablaTempCarMas)
            If Not String.IsNullOrEmpty(pMsgErrorDependencias) Then
                Return pMsgErrorDependencias
            End If

            'Buscar el tipo de artículo que admite la tabla para cargar los artículos adecuados
            Dim pMsgErrorTipoArt As String = Validar_Tipo_Articulo(pTablaTempCarMas)
            If Not String.IsNullOrEmpty(pMsgErrorTipoArt) Then
                Return pMsgErrorTipoArt
            End If

            'Obtiene las columnas que existen en la cx_tabla_columna
            Dim pQRY As TQuery
            Dim pJo As New TJoin(TTipoJoin.Inner, "cx_tabla", "B", True)
            pJo.Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TField("B", "bd_id"))
            pJo.Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TField("B", "tabla_id"))
            pQRY = New TQuery(Me._Transaccion.Conexion)
            pQRY.Selected(New TField("A", "columna_nombre_tabla"))
            pQRY.Selected(New TField("A", "columna_tipo"))
            pQRY.Selected(New TField("A", "columna_largo"))
            pQRY.Selected(New TField("A", "columna_valorxdefecto"))
            pQRY.Selected(New TField("B", "tabla_nombre"))
            pQRY.From(New TFrom("cx_Tabla_columna", "A", True))
            pQRY.From(pJo)
            pQRY.Where(New TField("A", "bd_id"), OperadoresFiltros.Igual, New TValue(pBD))
            pQRY.Where(New TField("A", "tabla_id"), OperadoresFiltros.Igual, New TValue(pTabla))
            pQRY.Where(New TField("A", "columna_cargar"), OperadoresFiltros.Igual, New TValue(1))
            pQRY.OrdenBy(New TField("A", "columna_orden"), TipoOrden.Ascendente)

            If pQRY.Open Then

                ' An empty column configuration is treated as an error rather than as a no-op
                ' load.
                If pQRY.RowCount > 0 Then
                    Dim pColumnasTabla As String = String.Join(",", pQRY.Data.Rows.Cast(Of Object).Select(Function(A) CType(A("columna_nombre_tabla"), String)).ToArray())

                    Dim pTableName As String = CType(pQRY.Data.Rows(0)("tabla_nombre"), String)

                    'Se validan los tipos de datos de cada una de las columnas en la tabla temporal
                    Dim pRowTemp As DataRow
                    For Each pRowTemp In pQRY.Data.Rows
                        Validar_TipoDato_Longitud_ValorXDefecto(CType(pRowTemp("columna_nombre_tabla"), String), CType(pRowTemp("columna_tipo"), String), CType(pRowTemp("columna_largo"), Integer), CType(pRowTemp("columna_valorxdefecto"), String), pTablaTempCarMas, 0)
                    Next

                    'SELECT MsgError FROM Temp_Carga_Masiva_TablaId228_A3BFA834 Where MsgError<>''
                    Dim pQRYError As New TQuery(_Transaccion.Conexion)
                    ' Reads back the messages written by the per-column checks in the loop above.
                    pQRYError.Selected(New TField("MsgError"))
                    pQRYError.From(New TFrom(pTablaTempCarMas, True))
                    pQRYError.Where(New TField("MsgError"), OperadoresFiltros.Diferente, New TValue(""))

                    If pQRYError.Open Then
                        Dim ValorError As String = Nothing
                        ' Any flagged row rejects the whole load before the destination action
                        ' runs.
                        If pQRYError.RowCount > 0 Then
                            ' The result of this drop is not checked, unlike the other drops in
                            ' this file.
                            Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
                            ValorError = String.Join("", pQRYError.Data.Rows.Cast(Of Object).Select(Function(A) A("MsgError")).ToArray())
                            Return ValorError
                        Else
                            'No existen errores, se almacena en la tabla destino
                            Dim pId As Integer = -1
                            ' As in the method above, the user id comes from the first row only
                            ' and defaults to -1.
                            If pDt.Columns.Contains("Usuario_Id") Then
                                pId = CType(pDt.Rows(0)("Usuario_Id"), Integer)
                            End If

                            ' Single destination write for this variant; there is no follow-up
                            ' agency step.
                            Dim pActualizo As Boolean = Ejecutar_Acciones_Sobre_Excel_Proveedor_Agencia_Articulo(pBD, pTabla, pTableName, pTablaTempCarMas, pAccion, pColumnLlave, pColumnasTabla, pId)
                            If Not pActualizo Then
                                Throw New Exception("Se produjo un error ejecutando la acción seleccionada en la base de datos.")
                            End If
                            ' The temp table is dropped only after the destination action
                            ' succeeds, so a failed action leaves the drop to the catch.
                            Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
                            If Not HayErrores Then
                                Throw New Exception("Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual.")
                            End If
                        End If
                    Else
                        Throw New Exception("No se pudo un error al obtener los errores en el archivo de excel.")
                    End If
                    pQRYError = Nothing
                Else
                    Throw New Exception("No existen columnas configuradas para el proceso de carga masiva.")
                End If
            Else
                Throw New Exception("Se produjo un error validando los tipos de datos de las columnas del archivo excel.")
            End If
            pQRY = Nothing

            ' An empty string signals success, matching the method above.
            Return ""
        Catch ex As Exception
            ' Only the one temp table exists in this method, so the catch has a single drop to
            ' attempt before saving and returning the message.
            Dim MsgError As String = ex.Message
            Dim HayErrores = Drop_Tabla_Temporal_Carga_Masiva(Me._Transaccion.Conexion.StringDeConexion, pTablaTempCarMas)
            If Not HayErrores Then
                MsgError &= "|Se produjo un error al eliminar la estructura de la tabla temporal " & pTablaTempCarMas & " se debe eliminar dicha tabla de forma manual."
            End If
            LD.MENSAJES.Metodos.Save_Msg(Me, MsgError, ex.Source)
            Me._MsgError = MsgError
            Return MsgError
        End Try
    End Function

End Class
