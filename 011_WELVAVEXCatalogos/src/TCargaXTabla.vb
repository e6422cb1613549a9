' Reads the CX_Tabla catalog entry that describes a loadable table and runs bulk-load writes
' against target tables. The _Cols record is shared state: callers fill its BD_Id and Tabla_Id
' through Col, then ListKey or ListKey_Tipo query CX_Tabla with them and store the column list
' back into it. The Carga Masiva methods take explicit table names and value lists instead.
' Dependency checks read CX_Tabla_Dependencia and probe the dependent table, InsertarRow writes
' one row, and the two InsertarRowsMasivo methods write whole batches inside one transaction.
' Exceptions are caught inside every method, logged through WELVAVEX.MENSAJES.Save_Msg and kept in
' _MsgError, so callers check return values instead of catching.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad


Partial Public Class TCargaXTabla
    Inherits TManagerTable

    ''' <summary>
    ''' Holds both the lookup key (BD_Id, Tabla_Id) read by ListKey and ListKey_Tipo and the
    ''' Columnas list they fill. It must be set before those calls and read after them.
    ''' </summary>
    Private _Cols As New TRegCXTabla
    ''' <summary>
    ''' Constructor de la Clase 
    ''' </summary>
    ''' <remarks></remarks>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' Lets callers replace the whole record. Replacing it after ListKey discards the Columnas list
    ''' that was loaded into the previous instance.
    ''' </summary>
    Property Col() As TRegCXTabla
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegCXTabla)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try

            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "BD_id"))
            Q.Selected(New TField("A", "Tabla_id"))
            Q.Selected(New TField("A", "Tabla_Orden"))
            Q.Selected(New TField("A", "Tabla_Nombre"))
            Q.Selected(New TField("A", "Tabla_Descripcion"))
            Q.Selected(New TField("A", "Tabla_Hoja_XLS"))
            Q.Selected(New TField("A", "Tabla_Cargar"))
            Q.Selected(New TField("A", "Tabla_Conjunto"))
            Q.Selected(New TField("A", "Tabla_Inactiva_Identity"))
            Q.Selected(New TField("A", "Tabla_Llave"))
            Q.Selected(New TField("A", "Tabla_Titulo"))
            Q.From(New TFrom("CX_Tabla", "A", True))
            ' Both filters read _Cols, so BD_Id and Tabla_Id must be set through Col before
            ' calling.
            Q.Where(New TField("A", "BD_id"), OperadoresFiltros.En, New TValue(_Cols.BD_Id))
            Q.Where(New TField("A", "Tabla_id"), OperadoresFiltros.En, New TValue(_Cols.Tabla_Id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before Q.Data is added and Record_Load runs after it.
                    ' _Cols.Columnas is filled only once the row has been loaded.
                    Me.Clear()
                    _Data.Tables.Add(Q.Data)
                    Record_Load()

                    'Aqui debo generar la lista de columnas
                    _Cols.Columnas = Lista_Columnas()
                    Return True
                Else
                    ' No matching row is returned as False with _Eof set and the message "No hay
                    ' datos", without logging. _Cols.Initialize() is called in place of loading.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A query that fails to open is logged with Q.MSG_Error and returned as False. It
                ' differs from the empty case because _Eof is left unchanged.
                WELVAVEX.MENSAJES.Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same CX_Tabla query and loading steps as ListKey, keyed by _Cols.BD_Id and
    ''' _Cols.Tabla_Id. It has the same three outcomes: True with data loaded, False with _Eof set
    ''' when nothing matches, and False with the query error otherwise.
    ''' </summary>
    Public Function ListKey_Tipo(ByVal pTipo As Integer) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "BD_id"))
            Q.Selected(New TField("A", "Tabla_id"))
            Q.Selected(New TField("A", "Tabla_Orden"))
            Q.Selected(New TField("A", "Tabla_Nombre"))
            Q.Selected(New TField("A", "Tabla_Descripcion"))
            Q.Selected(New TField("A", "Tabla_Hoja_XLS"))
            Q.Selected(New TField("A", "Tabla_Cargar"))
            Q.Selected(New TField("A", "Tabla_Conjunto"))
            Q.Selected(New TField("A", "Tabla_Inactiva_Identity"))
            Q.Selected(New TField("A", "Tabla_Llave"))
            Q.Selected(New TField("A", "Tabla_Titulo"))
            Q.From(New TFrom("CX_Tabla", "A", True))
            Q.Where(New TField("A", "BD_id"), OperadoresFiltros.En, New TValue(_Cols.BD_Id))
            Q.Where(New TField("A", "Tabla_id"), OperadoresFiltros.En, New TValue(_Cols.Tabla_Id))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(Q.Data)
                    Record_Load()

                    'Aqui debo generar la lista de columnas
                    _Cols.Columnas = Lista_Columnas()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Q.MSG_Error, "ListKey")
                _MsgError = Q.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Return False
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#Region "Carga Masiva"

    'VALIDA ANTES DE INSERTAR O MODIFICAR EL ROW, SI EXISTE EN LA TABLA DEPENDIENTE FORANEA LA LLAVE
    Public Function ValidarLlaveTablaDependencia(ByVal pTablaDependencia As String, ByVal pListaWheres As List(Of TWhere)) As String
        ' Returns a String with three meanings. "0" means at least one row of pTablaDependencia
        ' matches the filters in pListaWheres, "1" means none does, and any other text is an error
        ' message from the failed query or the exception. Top 1 stops at the first match because
        ' only existence matters. For example, a single key filter that finds a row gives "0".
        Try
            Dim q As New TQuery(_Transaccion.Conexion)
            q.Top = 1
            q.Selected(New TAsterisco())
            q.From(New TFrom(pTablaDependencia, True))

            ' With an empty pListaWheres no filter is added. Any row in the table then yields "0",
            ' and only an empty table yields "1".
            For Each Where As TWhere In pListaWheres
                q.Where(Where)
            Next

            If q.Open Then
                If q.RowCount > 0 Then
                    Return "0"
                Else
                    Return "1"
                End If
            Else
                Return "Se produjo un error creando la consulta para la base de datos."
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads the dependency entries for one table from CX_Tabla_Dependencia, building one
    ''' TRegCXTablaDependencia per row from its Tabla_Dep_Nombre and Tabla_Dep_LLave values. Nothing
    ''' is returned for no rows, for a query that fails to open and for an exception, so callers
    ''' must treat Nothing as "no list". Only the exception case sets _MsgError.
    ''' </summary>
    Public Function ValidarDependenciasTabla(ByVal pBD_Id As Integer, ByVal pTabla_Id As Integer) As List(Of TRegCXTablaDependencia)
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)

            Q.Selected(New TField("A", "Tabla_Dep_Nombre"))
            Q.Selected(New TField("A", "Tabla_Dep_LLave"))
            Q.From(New TFrom("CX_Tabla_Dependencia", "A", True))
            Q.Where(New TField("A", "BD_id"), OperadoresFiltros.En, New TValue(pBD_Id))
            Q.Where(New TField("A", "Tabla_id"), OperadoresFiltros.En, New TValue(pTabla_Id))
            If Q.Open Then
                If Q.RowCount > 0 Then
                    Return (From A In Q.Data.Rows
                            Select New TRegCXTablaDependencia With {.Tabla_Dep_LLave = A("Tabla_Dep_LLave"),
                                                     .Tabla_Dep_Nombre = A("Tabla_Dep_Nombre")}).ToList()
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row into pTabla from key/value pairs, using each Reg.Key as the column name. The
    ''' CX_Tabla lookup acts as a guard: the insert runs only if pTabla appears there as a
    ''' Tabla_Nombre, and Tabla_Llave itself is not read. Failures at any step become exceptions, so
    ''' the single catch logs them and returns False.
    ''' </summary>
    Public Function InsertarRow(ByVal pTabla As String, ByVal pListaInsert As List(Of TRegCXTablaInsertUpdate)) As Boolean
        Try
            ' A non-empty result is taken as the name of an identity column, which the database
            ' fills itself, so the pair with that key is left out. For example, with "Id" returned
            ' and pairs Id=7 and Nombre=X, only Nombre goes into the insert.
            Dim Identity As String = Tabla_Contiene_Columna_Identity(pTabla)
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Tabla_Llave"))
            Q.From(New TFrom("CX_Tabla", "A", True))
            Q.Where(New TField("A", "Tabla_Nombre"), OperadoresFiltros.En, New TValue(pTabla))

            If Q.Open Then
                If Q.RowCount > 0 Then
                    Dim Ins As New TInsert(_Transaccion.Conexion)
                    Ins.Table = pTabla
                    If Identity <> "" Then
                        For Each Reg As TRegCXTablaInsertUpdate In pListaInsert
                            If Identity <> Reg.Key Then
                                Ins.Into(Reg.Key, New TValue(Reg.Value))
                            End If
                        Next
                    Else
                        For Each Reg As TRegCXTablaInsertUpdate In pListaInsert
                            Ins.Into(Reg.Key, New TValue(Reg.Value))
                        Next
                    End If
                    If Not Ins.Execute Then
                        Throw New Exception(Ins.MSG_Error)
                    End If
                Else
                    Throw New Exception("No se pudo obtener el consecutivo para realizar la inserción de los datos.")
                End If
            Else
                Throw New Exception("Se produjo un problema realizando la consulta en base de datos para obtener el consecutivo.")
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts every TRegCajaResolucion into pTabla inside one transaction opened on _Transaccion.
    ''' The first failing Execute throws and the catch rolls back, so either all records are written
    ''' or none. An empty list still begins and commits a transaction and returns True. The column
    ''' names are fixed here, so pTabla must contain all of them.
    ''' </summary>
    Public Function InsertarRowsMasivoEnTransaccion(ByVal pTabla As String, ByVal pListaInsert As List(Of TRegCajaResolucion)) As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' One TInsert is reused for all records. Ins.Clear() runs after each Execute, before
            ' the next record adds its columns.
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = pTabla
            For Each Reg As TRegCajaResolucion In pListaInsert
                Ins.Into("Emp_Id", New TValue(Reg.Emp_Id))
                Ins.Into("Suc_Id", New TValue(Reg.Suc_Id))
                Ins.Into("Caja_Id", New TValue(Reg.Caja_Id))
                Ins.Into("SubDoc_Tipo_Consecutivo", New TValue(Reg.SubDoc_Tipo_Consecutivo))
                Ins.Into("Detalle_Id", New TValue(Reg.Detalle_Id))
                Ins.Into("Serie_Id", New TValue(Reg.Serie_Id))
                Ins.Into("Resolucion_Id", New TValue(Reg.Resolucion_Id))
                ' Date.MinValue marks an unset date, and the column then gets GETDATE(), the
                ' server's current time, instead of a parameter value. The same applies to
                ' Resolucion_Fec_Ingreso, while Resolucion_Fec_Vencimiento is always sent as
                ' given.
                Ins.Into("Resolucion_Fecha", IIf(Reg.Resolucion_Fecha = Date.MinValue, New TField("GETDATE()"), New TValue(Reg.Resolucion_Fecha)))
                Ins.Into("Resolucion_Doc_Inicio", New TValue(Reg.Resolucion_Doc_Inicio))
                Ins.Into("Resolucion_Doc_Final", New TValue(Reg.Resolucion_Doc_Final))
                Ins.Into("Resolucion_Estado", New TValue(Reg.Resolucion_Estado))
                Ins.Into("Usuario_Id", New TValue(Reg.Usuario_Id))
                Ins.Into("Resolucion_Fec_Ingreso", IIf(Reg.Resolucion_Fec_Ingreso = Date.MinValue, New TField("GETDATE()"), New TValue(Reg.Resolucion_Fec_Ingreso)))
                Ins.Into("Resolucion_Fec_Vencimiento", New TValue(Reg.Resolucion_Fec_Vencimiento))
                Ins.Into("Resolucion_Tipo_Comprobante_FE", New TValue(Reg.Resolucion_Tipo_Comprobante_FE))
                Ins.Into("Resolucion_Establecimiento", New TValue(Reg.Resolucion_Establecimiento))
                Ins.Into("Resolucion_Punto_Emision", New TValue(Reg.Resolucion_Punto_Emision))
                If Not Ins.Execute Then
                    Throw New Exception(Ins.MSG_Error)
                End If
                Ins.Clear()
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Rollback runs for any exception, including an Execute error turned into one, so rows
            ' already inserted in this batch are undone.
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same all-or-nothing batch as InsertarRowsMasivoEnTransaccion, here for
    ''' TRegSucursalResolucion records. It has no Caja_Id and adds Resolucion_Doc_Sig_Numero.
    ''' Fec_Ult_Actualizacion is always set to GETDATE(), whatever the record holds. An empty list
    ''' commits and returns True.
    ''' </summary>
    Public Function InsertarRowsMasivoEnTransaccionSucursal(ByVal pTabla As String, ByVal pListaInsert As List(Of TRegSucursalResolucion)) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = pTabla
            For Each Reg As TRegSucursalResolucion In pListaInsert
                Ins.Into("Emp_Id", New TValue(Reg.Emp_Id))
                Ins.Into("Suc_Id", New TValue(Reg.Suc_Id))
                Ins.Into("SubDoc_Tipo_Consecutivo", New TValue(Reg.SubDoc_Tipo_Consecutivo))
                Ins.Into("Detalle_Id", New TValue(Reg.Detalle_Id))
                Ins.Into("Serie_Id", New TValue(Reg.Serie_Id))
                Ins.Into("Resolucion_Id", New TValue(Reg.Resolucion_Id))
                ' Unset dates (Date.MinValue) fall back to GETDATE(), as in the caja batch.
                Ins.Into("Resolucion_Fecha", IIf(Reg.Resolucion_Fecha = Date.MinValue, New TField("GETDATE()"), New TValue(Reg.Resolucion_Fecha)))
                Ins.Into("Resolucion_Fec_Ingreso", IIf(Reg.Resolucion_Fec_Ingreso = Date.MinValue, New TField("GETDATE()"), New TValue(Reg.Resolucion_Fec_Ingreso)))
                Ins.Into("Resolucion_Doc_Inicio", New TValue(Reg.Resolucion_Doc_Inicio))
                Ins.Into("Resolucion_Doc_Final", New TValue(Reg.Resolucion_Doc_Final))
                Ins.Into("Resolucion_Estado", New TValue(Reg.Resolucion_Estado))
                Ins.Into("Resolucion_Fec_Vencimiento", New TValue(Reg.Resolucion_Fec_Vencimiento))
                Ins.Into("Resolucion_Tipo_Comprobante_FE", New TValue(Reg.Resolucion_Tipo_Comprobante_FE))
                Ins.Into("Usuario_Id", New TValue(Reg.Usuario_Id))
                Ins.Into("Fec_Ult_Actualizacion", New TField("GETDATE()"))
                Ins.Into("Resolucion_Doc_Sig_Numero", New TValue(Reg.Resolucion_Doc_Sig_Numero))
                Ins.Into("Resolucion_Establecimiento", New TValue(Reg.Resolucion_Establecimiento))
                Ins.Into("Resolucion_Punto_Emision", New TValue(Reg.Resolucion_Punto_Emision))
                If Not Ins.Execute Then
                    Throw New Exception(Ins.MSG_Error)
                End If
                Ins.Clear()
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Any exception rolls back the whole batch before it is logged, so a failure on the
            ' last record also removes the earlier ones.
            _Transaccion.RollBack()
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
