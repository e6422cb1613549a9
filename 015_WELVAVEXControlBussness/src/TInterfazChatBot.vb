' Chatbot-facing operations: an article query that prices results through a physical temporary
' table, plus login, branch and client lookups through TSolicitudSeguridad. Each public method
' closes the shared _Transaccion connection in its Finally block. Errors are logged with
' Metodos.Save_Msg. The article query then returns an error dataset from GenereDSError, and the
' lookups return Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TInterfazChatBot
    Inherits TControlBusiness

#Region "Constructor"
    Public Sub New()
        MyBase.New(GalvoVel.INVENTARIO)
    End Sub
#End Region

#Region "Métodos"

#Region "Artículos"
    ''' <summary>
    ''' Lists the articles, bulk-copies them into a new temp table, then runs the tax, discount,
    ''' price and list-price updates and ListKey_Articulos in that order. Each step stops the chain
    ''' by throwing its MSG_Error, so a failure skips the rest.
    ''' </summary>
    Public Function Consultar_Articulo(ByVal pParam As ParamFilter, ByVal pCliente As TRegCliente) As DataSet
        Dim vRes As DataSet = Nothing
        Dim vSolicitudArticulo As New ChatBot.TSolicitudArticulo(_Transaccion.Conexion)

        Try
            If Not vSolicitudArticulo.List(pParam) Then
                Throw New Exception(_MsgError)
            End If

            Dim vDtArt_ChatBot As DataTable = vSolicitudArticulo.Data.Tables("Articulos")

            ' The bulk copy below sets no column mappings, so columns pair by position. These six
            ' are appended in the same order that ends the temp table's definition, from
            ' AxS_Precio through Desc_Porcentaje.
            vDtArt_ChatBot.Columns.Add(New DataColumn("AxS_Precio", System.Type.GetType("System.Decimal"), 0))
            vDtArt_ChatBot.Columns.Add(New DataColumn("Lista_Precio", System.Type.GetType("System.Decimal"), 0))
            vDtArt_ChatBot.Columns.Add(New DataColumn("Descuento_Precio_Default", System.Type.GetType("System.Boolean"), 0))
            vDtArt_ChatBot.Columns.Add(New DataColumn("Descuento_Precio", System.Type.GetType("System.Int32"), 0))
            vDtArt_ChatBot.Columns.Add(New DataColumn("Impuesto_Porcentaje", System.Type.GetType("System.Double"), 0))
            vDtArt_ChatBot.Columns.Add(New DataColumn("Desc_Porcentaje", System.Type.GetType("System.Double"), 0))

            vDtArt_ChatBot.AcceptChanges()

            ' An empty list returns at once with the added columns. No temp table is created, and
            ' Finally still closes the connection.
            If vSolicitudArticulo.Data.Tables("Articulos").Rows.Count = 0 Then
                Return vSolicitudArticulo.Data
            End If

            Dim vNombreTablasFisicasTemporales As String = String.Empty
            ' The generated table name comes back through the ByRef argument. It is stored in
            ' NombreTablaTemp before the update calls, so those calls and the Catch cleanup can
            ' both reach the table.
            If Not Crear_Tabla_Temporal_Articulos_Interfaz(vNombreTablasFisicasTemporales, vSolicitudArticulo.Data.Tables("Articulos")) Then
                Throw New Exception(_MsgError)
            End If
            vSolicitudArticulo.NombreTablaTemp = vNombreTablasFisicasTemporales


            If Not vSolicitudArticulo.ActualizarImpuesto(pParam) Then
                Throw New Exception(vSolicitudArticulo.MSG_Error)
            End If

            If Not vSolicitudArticulo.ActualizarDescuento(pParam, pCliente) Then
                Throw New Exception(vSolicitudArticulo.MSG_Error)
            End If

            If Not vSolicitudArticulo.ActualizarPrecio(pParam) Then
                Throw New Exception(vSolicitudArticulo.MSG_Error)
            End If

            'agrega la lista de precios

            If Not vSolicitudArticulo.ActualizarListaPrecio(pParam) Then
                Throw New Exception(vSolicitudArticulo.MSG_Error)
            End If

            ' Last step of the chain. The Data it leaves is what the caller receives.
            If Not vSolicitudArticulo.ListKey_Articulos(pParam) Then
                Throw New Exception(vSolicitudArticulo.MSG_Error)
            End If

            vRes = vSolicitudArticulo.Data

            ' The temp table is dropped only on the success path here. Finalizar runs after it.
            Borrar_Tabla_Temporal(vNombreTablasFisicasTemporales)
            vSolicitudArticulo.Finalizar()

        Catch ex As Exception
            ' The dropped-table attempt is wrapped in its own Try. A drop failure is only logged,
            ' so the caller still gets the error dataset built from the original message.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            vRes = GenereDSError(ex.Message)
            Try
                Borrar_Tabla_Temporal(vSolicitudArticulo.NombreTablaTemp)
            Catch exBorrar As Exception
                Metodos.Save_Msg(Me, exBorrar.Message, exBorrar.Source)
            End Try
        Finally
            ' Runs on success, on the early empty return and on error alike.
            _Transaccion.Conexion.Close()
        End Try

        Return vRes
    End Function

#End Region

#Region "Seguridad"
    ''' <summary>
    ''' Any exception returns Nothing, and it is logged but not rethrown. Callers cannot tell an
    ''' error from an empty result.
    ''' </summary>
    Public Function Login(pLogin As String, pPassword As String, pTipoValidacion As Integer) As TRegSegUsuario
        Dim vRes As TRegSegUsuario = Nothing

        Try
            ' A new TSolicitudSeguridad is created per call on the shared connection. The three
            ' arguments pass through unchanged.
            vRes = New ChatBot.TSolicitudSeguridad(_Transaccion.Conexion).Login(pLogin, pPassword, pTipoValidacion)
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            vRes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Any exception is logged and gives Nothing, the same result as a branch that is not found.
    ''' The connection is closed either way.
    ''' </summary>
    Public Function Sucursal_ListKey(pEmp_Id As Integer, pSuc_Id As Integer) As TRegSucursal
        Dim vRes As TRegSucursal = Nothing

        Try
            vRes = New ChatBot.TSolicitudSeguridad(_Transaccion.Conexion).ListKey_Sucursal(pEmp_Id, pSuc_Id)
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            vRes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vRes
    End Function

    ''' <summary>
    ''' Same pattern as Sucursal_ListKey, applied to a client key.
    ''' </summary>
    Public Function Cliente_ListKey(pEmp_Id As Integer, pCliente_Id As Integer) As TRegCliente
        Dim vRes As TRegCliente = Nothing

        Try
            vRes = New ChatBot.TSolicitudSeguridad(_Transaccion.Conexion).ListKey_Cliente(pEmp_Id, pCliente_Id)
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            vRes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vRes
    End Function

#End Region

#Region "Funciones Generales"
    ''' <summary>
    ''' Builds a uniquely named table and fills it from the DataTable. On failure it sets _MsgError,
    ''' tries to drop the table and returns False. The caller throws _MsgError.
    ''' </summary>
    Private Function Crear_Tabla_Temporal_Articulos_Interfaz(ByRef pNombreTabla As String, ByVal pDtArticulos_ChatBot As DataTable) As Boolean
        Dim vRes As Boolean = True
        Dim vGuid As String = Guid.NewGuid().ToString

        ' Mid is 1-based, so the first 8 GUID characters (the hex before the first hyphen) are
        ' appended. For example, a GUID starting "3f2a9c1e-" gives Temp_Articulos_ChatBot3f2a9c1e.
        pNombreTabla = "Temp_Articulos_ChatBot" & Mid(vGuid, 1, 8)

        'Creando Tabla
        Try
            ' The name has no # prefix, so this is a real table. It stays visible to the separate
            ' connections used by the bulk copy, the updates and the drop.
            Using vCnx As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion) 'Crear la tabla física temporal
                Try
                    ' One batch creates the table and a nonclustered index on (Emp_Id, Suc_Id,
                    ' Articulo_Id). The index name is IX_ followed by the table name.
                    Dim vCmg As New SqlClient.SqlCommand("Create Table " & pNombreTabla &
                                                    " (Emp_Id SmallInt" &
                                                    ", Suc_Id SmallInt" &
                                                    ", Articulo_Id Varchar(13)" &
                                                    ", Articulo_Nombre Varchar(60)" &
                                                    ", Articulo_Factor_Unidades SmallInt" &
                                                    ", AxS_Precio1 Decimal(12,6)" &
                                                    ", AxS_Precio2 Decimal(12,6)" &
                                                    ", AxS_Precio3 Decimal(12,6)" &
                                                    ", AxS_Precio4 Decimal(12,6)" &
                                                    ", AxS_Precio5 Decimal(12,6)" &
                                                    ", AxS_Precio6 Decimal(12,6)" &
                                                    ", AxS_Costo_Actual money" &
                                                    ", AxS_Margen1 money" &
                                                    ", AxS_Margen2 money" &
                                                    ", AxS_Margen3 money" &
                                                    ", AxS_Margen4 money" &
                                                    ", AxS_Margen5 money" &
                                                    ", AxS_Margen6 money" &
                                                    ", Es_Suelto Varchar(4)" &
                                                    ", Score SmallInt" &
                                                    ", SoundexCode Varchar(4)" &
                                                    ", AxS_Precio Decimal(12,6)" &
                                                    ", Lista_Precio Decimal(12,6)" &
                                                    ", Descuento_Precio_Default bit" &
                                                    ", Descuento_Precio SmallInt" &
                                                    ", Impuesto_Porcentaje money" &
                                                    ", Desc_Porcentaje money)" &
                                                    " Create NonClustered Index IX_" & pNombreTabla & " On " & pNombreTabla & " (Emp_Id, Suc_Id, Articulo_Id)", vCnx)

                    vCmg.Connection.Open()
                    vCmg.ExecuteNonQuery()
                Catch ex As Exception
                    ' The wrapped message reaches the outer Catch, which stores it in _MsgError.
                    Throw New Exception("Error al crear la tabla física-temporal: " & ex.Message)
                End Try
            End Using

            'Insertando los datos
            Using vBulkCopy As New SqlClient.SqlBulkCopy(_Transaccion.Conexion.StringDeConexion)
                vBulkCopy.DestinationTableName = pNombreTabla
                ' SqlBulkCopy opens its own connection from the connection string. The copy is
                ' abandoned if it takes longer than 30 seconds.
                vBulkCopy.BulkCopyTimeout = 30 'Timeout de 30 segundos

                Try
                    vBulkCopy.WriteToServer(pDtArticulos_ChatBot)
                Catch ex As Exception
                    Throw New Exception("Error al insertar los datos provenientes de la interfaz cedi: " & ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' The drop checks for existence first, so it also runs when the failure happened
            ' before the table was created.
            Borrar_Tabla_Temporal(pNombreTabla)
            _MsgError = ex.Message
            vRes = False
        End Try

        Return vRes
    End Function

    Private Sub Borrar_Tabla_Temporal(ByRef pTabla As String)
        Using vCnx As SqlClient.SqlConnection = New SqlClient.SqlConnection(_Transaccion.Conexion.StringDeConexion)
            Try
                Dim vCmg As New SqlClient.SqlCommand("If Exists(Select 1 From sys.objects Where Name = @Tabla) Begin Declare @Sql NVarchar(300) = N'Drop Table ' + QuoteName(@Tabla); Exec(@Sql) End", vCnx)
                vCmg.Parameters.AddWithValue("@Tabla", pTabla)

                vCmg.Connection.Open()
                vCmg.ExecuteNonQuery()
            Catch ex As Exception
                Throw New Exception("Error al eliminar la tabla física-temporal: " & ex.Message)
            End Try
        End Using
    End Sub
#End Region

#End Region

End Class
