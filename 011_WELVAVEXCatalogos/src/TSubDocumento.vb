' Reads and writes rows of the SubDocumento table. Each row is keyed by company (Emp_Id), document
' (Doc_Id) and sub-document (SubDoc_Id), and every statement is built with query builder objects
' on _Transaccion.Conexion. The record being worked on lives in _Cols: callers fill its key
' fields, then Insert, Modify, Remove, ListKey, ConsultaPorTipo or GetSubDocumento read those
' keys, and ListKey, ConsultaPorTipo and GetSubDocumento copy a fetched row back into it. The
' listing methods put their result table into the inherited _Data set. Some of them call Clear
' first and set _Eof, others append without clearing, and Lista instead returns its own list.
' Every query method catches its own exceptions, logs them with Save_Msg, stores the text in
' _MsgError and returns False or Nothing.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES.Metodos
Public Class TSubDocumento
    Inherits TManagerTable
    ''' <summary>
    ''' Current record; key fields must be set here before the keyed methods run, and ListKey,
    ''' ConsultaPorTipo, GetSubDocumento and the listings overwrite or re-initialize it.
    ''' </summary>
    Private _Cols As New TRegSubDocumento
    ''' <summary>
    ''' Company parameters filled only by List_PV; it stays Nothing until a Load succeeds and keeps
    ''' the last loaded company's values between calls.
    ''' </summary>
    Private RegParam As TRegParamEmpresa = Nothing
    Public Sub New(pConexion As Acceso_Generico)
        ' Only forwards the connection to the base constructor; nothing in this class keeps its
        ' own reference to it.
        MyBase.New(pConexion)
    End Sub
    Public Property [Col] As TRegSubDocumento
        Get
            ' Returns the live object, not a copy, so changes a caller makes through Col are what
            ' Insert, Modify and Remove write.
            Return _Cols
        End Get
        Set(value As TRegSubDocumento)
            ' Setting Col replaces the whole record object, so a caller can prepare a
            ' TRegSubDocumento with its keys and hand it over before calling Insert, Modify or
            ' Remove.
            _Cols = value
        End Set
    End Property
#Region "Procedimiento de Actualizacion de Datos"
    ''' <summary>
    ''' Adds a sub-document under _Cols.Emp_Id and _Cols.Doc_Id; SubDoc_Id is always computed here,
    ''' so any value the caller put in it is overwritten, and Consecutivo is not written by this
    ''' insert.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The id is taken before the insert is built so the same value goes into the SubDoc_Id
            ' column and stays in _Cols for the caller to read; if GetNext_Identity throws, the
            ' Catch below returns False with its message.
            Dim Ins As New TInsert(_Transaccion.Conexion)
            '---------------------------------
            _Cols.SubDoc_Id = GetNext_Identity()
            '---------------------------------
            Ins.Table = "SubDocumento"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Ins.Into("Doc_Id", New TValue(_Cols.Doc_Id))
            Ins.Into("SubDoc_Id", New TValue(_Cols.SubDoc_Id))
            Ins.Into("SubDoc_Nombre", New TValue(_Cols.Nombre))
            ' GETDATE() is passed as a TField rather than a TValue, so the date comes from the
            ' database expression, while Modify sends the application clock's Now as a plain
            ' value.
            Ins.Into("SubDoc_Fec_Actualizacion", New TField("GETDATE()"))
            Ins.Into("SubDoc_Comportamiento", New TValue(_Cols.Comportamiento))
            Ins.Into("SubDoc_Tipo_Consecutivo", New TValue(_Cols.TipoConsecutivo))
            Ins.Into("SubDoc_Id_Referencia", New TValue(_Cols.Id_Referencia))
            Ins.Into("SubDoc_Control_Resolucion", New TValue(_Cols.Control_Resolucion))
            Ins.Into("SubDoc_EsAnulacion", New TValue(_Cols.EsAnulacion))
            Ins.Into("SubDoc_DevuelveFP", New TValue(_Cols.DevuelveFP))
            Ins.Into("SubDoc_Solicita_Identificacion_PV", New TValue(_Cols.Solicita_Identificacion))
            Ins.Into("SubDoc_Solicita_Identificacion_Monto", New TValue(_Cols.Solicita_Identificacion_Monto))

            ' The flag is stored from _Cols.SubDoc_EsFacturaElectronica as it stands;
            ' GetSubDocumento fills that property from a different column, so a record loaded
            ' there and then inserted carries that other column's value.
            Ins.Into("SubDoc_EsFacturaElectronica", New TValue(_Cols.SubDoc_EsFacturaElectronica))

            If Ins.Execute Then
                Ins = Nothing
                Return True
            Else
                ' On a rejected insert _Cols.SubDoc_Id still holds the computed id even though no
                ' row was written.
                Call Save_Msg(Me, Ins.MSG_Error)
                _MsgError = Ins.MSG_Error
                Ins = Nothing
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates every non-key column of the row matched by all three keys; the key columns and
    ''' Consecutivo are never changed, and the caller must have set all three keys in _Cols
    ''' beforehand.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)
            '---------------------------------
            Update.Table = "SubDocumento"
            Update.SetValue("SubDoc_Nombre", New TValue(_Cols.Nombre))
            ' Now is the application machine's clock sent as a value, whereas Insert lets the
            ' database fill this column with GETDATE().
            Update.SetValue("SubDoc_Fec_Actualizacion", New TValue(Now))
            Update.SetValue("SubDoc_Comportamiento", New TValue(_Cols.Comportamiento))
            Update.SetValue("SubDoc_Tipo_Consecutivo", New TValue(_Cols.TipoConsecutivo))
            Update.SetValue("SubDoc_Id_Referencia", New TValue(_Cols.Id_Referencia))
            Update.SetValue("SubDoc_Control_Resolucion", New TValue(_Cols.Control_Resolucion))
            Update.SetValue("SubDoc_EsAnulacion", New TValue(_Cols.EsAnulacion))
            Update.SetValue("SubDoc_DevuelveFP", New TValue(_Cols.DevuelveFP))
            Update.SetValue("SubDoc_Solicita_Identificacion_PV", New TValue(_Cols.Solicita_Identificacion))
            Update.SetValue("SubDoc_Solicita_Identificacion_Monto", New TValue(_Cols.Solicita_Identificacion_Monto))

            Update.SetValue("SubDoc_EsFacturaElectronica", New TValue(_Cols.SubDoc_EsFacturaElectronica))
            '---------------------------------
            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("Doc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Doc_Id))
            Update.Where(New TField("SubDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Id))
            '---------------------------------
            If Update.Execute Then
                Update = Nothing
                Return True
            Else
                Call Save_Msg(Me, Update.MSG_Error, "Modify")
                _MsgError = Update.MSG_Error
                Update = Nothing
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes one sub-document and then records the deletion through TBitTablaBorrar.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Delete As New TDelete(_Transaccion.Conexion)
            ' ListKey runs first for two reasons: it returns False when the key has no row, so
            ' nothing is deleted or logged, and on a hit it reloads _Cols from the database, which
            ' is the only place Consecutivo for the log entry comes from.
            If ListKey() Then
                Delete.Table = "SubDocumento"
                Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                Delete.Where(New TField("Doc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Doc_Id))
                Delete.Where(New TField("SubDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Id))
                If Delete.Execute Then
                    ' The log entry is written only after the delete succeeded and identifies the
                    ' row by table name plus its Consecutivo value rather than by the three keys.
                    Dim Bitacora As New TBitTablaBorrar(_Transaccion.Conexion) '---- Inserta en la bitacora
                    Bitacora.Col.Tabla_Nombre = "SubDocumento"
                    Bitacora.Col.Consecutivo = _Cols.Consecutivo
                    If Not Bitacora.Insert Then
                        ' A failed log insert is turned into an exception so the shared Catch logs
                        ' it; by then the delete has already executed, and the method returns
                        ' False.
                        Throw New System.Exception(Bitacora.MSG_Error)
                    End If
                    Return True
                Else
                    Call Save_Msg(Me, Delete.MSG_Error)
                    _MsgError = Delete.MSG_Error
                    Return False
                End If
            Else
                ' Reached when the key was not found or ListKey's query failed; _MsgError already
                ' holds ListKey's text, for example "No hay datos".
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Consulta una clave en la tabla
    ''' </summary>
    ''' <remarks>Esta clase se puede usar para listar solo un registro pero no para modificacion</remarks>
    Public Overrides Function ListKey() As Boolean
        ' Fetches the single row matching the three keys in _Cols, selecting every column
        ' Record_Load reads, including Consecutivo, which Insert and Modify never write.
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            '--------------------------------------
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Doc_Id"))
            Query.Selected(New TField("A", "SubDoc_Id"))
            Query.Selected(New TField("A", "SubDoc_Nombre"))
            Query.Selected(New TField("A", "SubDoc_Comportamiento"))
            Query.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Query.Selected(New TField("A", "SubDoc_Id_Referencia"))
            Query.Selected(New TField("A", "SubDoc_Control_Resolucion"))
            Query.Selected(New TField("A", "SubDoc_EsAnulacion"))
            Query.Selected(New TField("A", "SubDoc_DevuelveFP"))
            Query.Selected(New TField("A", "Consecutivo"))
            Query.Selected(New TField("A", "SubDoc_Solicita_Identificacion_PV"))
            Query.Selected(New TField("A", "SubDoc_Solicita_Identificacion_Monto"))
            Query.Selected(New TField("A", "SubDoc_EsFacturaElectronica"))
            Query.From(New TFrom("SubDocumento", "A"))
            '--------------------------------------
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Doc_Id))
            Query.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Id))
            '--------------------------------------
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the table is added because Record_Load always reads
                    ' Tables(0) row 0 and must see this result.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Call Record_Load()
                    Query = Nothing
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On a miss _Cols is re-initialized, so a caller that still needs the keys it
                    ' searched for should keep its own copy before calling.
                    _Cols.Initialize()
                    Query = Nothing
                    Return False
                End If
            Else
                Call Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Query = Nothing
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hace una consulta general sobre la tabla y carga el set de datos
    ''' </summary>
    ''' <remarks>Esta clase se puede usar para crear controles en pantalla, en la cual, no se puede usar para insert o updates</remarks>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        ' Builds a short lookup table for screen controls with columns aliased Tipo_Id, Id and
        ' Nombre, always scoped to Param.Empresa and Param.DocId.
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            '--------------------------------------
            Query.Selected(New TField("A", "Doc_Id", "Tipo_Id"))
            Query.Selected(New TField("A", "SubDoc_Id", "Id"))
            Query.Selected(New TField("A", "SubDoc_Nombre", "Nombre"))
            Query.From(New TFrom("SubDocumento", "A", True))
            '--------------------------------------
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(Param.DocId))
            ' TipoFiltro adds at most one condition: Id narrows to one sub-document, Nombre does a
            ' pattern match through TConjunto, and any other value lists every sub-document of the
            ' document.
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                If Param.TipoFiltro = TParam.Nombre Then Query.Where(New TField("A", "SubDoc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            '--------------------------------------
            If Query.Open Then
                ' Returns True even for zero rows; callers detect an empty result through _Eof,
                ' not the return value.
                _Eof = Not (Query.RowCount > 0)
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                ' Record_Load is not called and _Cols is re-initialized, so after a listing there
                ' is no current record to pass to Modify or Remove.
                _Cols.Initialize()
                Query = Nothing
                Return True
            Else
                Call Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Query = Nothing
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    'Consulta
    Public Function List_PV(Param As ParamFilter, pSuc_Id_FE As Boolean) As Boolean
        ' Lists sub-documents joined to their consecutive type in SubDocumento_Tipo_Consecutivo,
        ' limited to types whose destination is CAJ, with filters that depend on the company's
        ' Formato_Pais and on Param.DocId.
        Try

            Dim ParametrosEmpresa As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            ' The country format read here decides the filters below; if Load fails RegParam keeps
            ' its earlier value, which is Nothing on the first call, and reading Formato_Pais then
            ' raises an exception that the Catch turns into False.
            If ParametrosEmpresa.Load(Param.Empresa) Then RegParam = ParametrosEmpresa.Param
            '-------------------------------------------
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "SubDoc_Id", "Id"))
            Query.Selected(New TField("A", "SubDoc_Nombre", "Nombre"))
            Query.Selected(New TField("A", "SubDoc_Tipo_Consecutivo", "SubDoc_Tipo_Consecutivo"))
            Query.From(New TFrom("SubDocumento", "A", True))
            Query.From(New TFrom("SubDocumento_Tipo_Consecutivo", "B", True))
            ' The two-table From plus this equality acts as an inner join, so a sub-document whose
            ' type code has no row in SubDocumento_Tipo_Consecutivo is never listed.
            Query.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("B", "SubDoc_Tipo_Consecutivo"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(Param.DocId))

            ' Formato_Pais 0 with DocId 1, 3, 4 or 5 adds two WhereOR conditions,
            ' EsFacturaElectronica = 1 and type code other than "NA"; Formato_Pais 0 with any
            ' other DocId adds neither; any other format excludes "NA" for every DocId.
            If RegParam.Formato_Pais = 0 Then
                If Param.DocId = 1 Or Param.DocId = 4 Or Param.DocId = 3 Or Param.DocId = 5 Then
                    Query.WhereOR(New TField("A", "SubDoc_EsFacturaElectronica"), OperadoresFiltros.Igual, New TValue(1))
                    Query.WhereOR(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Diferente, New TValue("NA"))
                End If
            Else
                Query.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Diferente, New TValue("NA"))
            End If


            ' DocId 2 keeps only type "NA"; for example, Formato_Pais 0 with DocId 2 gives
            ' company, DocId 2, type "NA" and destination CAJ.
            If Param.DocId = 2 Then
                Query.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue("NA"))
            End If
            Query.Where(New TField("B", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New TValue("CAJ"))
            ' Same TipoFiltro rule as List: Id or Nombre adds one condition, any other value adds
            ' none.
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "SubDoc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Query.Open Then
                ' As in List, True with zero rows; emptiness shows only in _Eof, and _Cols is
                ' re-initialized.
                _Eof = Not (Query.RowCount > 0)
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Query = Nothing
                Return True
            Else
                Call Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Query = Nothing
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the List_PV filters but returns the rows as TRegSubDocumento objects holding only
    ''' SubDoc_Id and Nombre, leaving _Data, _Eof and _Cols untouched.
    ''' </summary>
    Public Function Lista(Param As ParamFilter, pSuc_Id_FE As Boolean) As List(Of TRegSubDocumento)
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim _lista As New List(Of TRegSubDocumento)
            Dim ParamGlobales = New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            ' Formato_Pais is read on each call with ParametroValor and CInt instead of through
            ' RegParam, so this method does not depend on List_PV having run; a value CInt cannot
            ' convert raises an exception that ends in Nothing.
            Dim FChk As Integer = CInt(ParamGlobales.ParametroValor(Param.Empresa, "Formato_Pais"))
            '-------------------------------------------
            Query.Selected(New TField("A", "SubDoc_Id", "Id"))
            Query.Selected(New TField("A", "SubDoc_Nombre", "Nombre"))
            Query.From(New TFrom("SubDocumento", "A", True))
            Query.From(New TFrom("SubDocumento_Tipo_Consecutivo", "B", True))
            Query.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("B", "SubDoc_Tipo_Consecutivo"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(Param.DocId))


            ' Unlike List_PV there is no branch for a nonzero format, so "NA" types are not
            ' excluded here when Formato_Pais is not 0.
            If FChk = 0 Then
                If Param.DocId = 1 Or Param.DocId = 4 Or Param.DocId = 3 Or Param.DocId = 5 Then
                    Query.WhereOR(New TField("A", "SubDoc_EsFacturaElectronica"), OperadoresFiltros.Igual, New TValue(1))
                    Query.WhereOR(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Diferente, New TValue("NA"))
                End If
            End If

            Query.Where(New TField("B", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New TValue("CAJ"))
            If Param.DocId = 2 Then
                Query.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TValue("NA"))
            End If
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "SubDoc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' An open with zero rows yields an empty list while any failure yields Nothing, so
            ' callers must test for Nothing before iterating.
            If Query.Open Then
                ' Id and Nombre are read from each DataRow by alias; no other property of the new
                ' records is filled.
                _lista = (From C In Query.Data.Rows Select New TRegSubDocumento With {.SubDoc_Id = C("Id"),
                                                                                      .Nombre = C("Nombre")}).ToList
            Else
                Throw New System.Exception(Query.MSG_Error)
            End If
            Return _lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    'Consulta
    Public Function List_Subdocumentos_Caja(Param As ParamFilter, pSuc_Id_FE As Boolean) As Boolean
        ' Lists distinct Id and Nombre pairs for Param.Empresa and Param.DocId; _result starts
        ' True and only the Catch sets it False, so zero rows still returns True.
        Dim _result As Boolean = True
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Distinct = True
            Query.Selected(New TField("A", "SubDoc_Id", "Id"))
            Query.Selected(New TField("A", "SubDoc_Nombre", "Nombre"))
            Query.From(New TFrom("Subdocumento", "A", True))
            Query.From(New TFrom("SubDocumento_Tipo_Consecutivo", "B", True))
            ' The join to the type table applies whether or not pSuc_Id_FE is set, so
            ' sub-documents without a matching type row are always left out.
            Query.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("B", "SubDoc_Tipo_Consecutivo"))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Query.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(Param.DocId))
            ''----------------------------------------------------------------------------------------------------
            'Se agrego campo Suc_Id_FE a tabla subdocumento
            If pSuc_Id_FE Then
                ' With pSuc_Id_FE True three more conditions apply to the type table: Cliente_FE
                ' equal to 0, destination CAJ and type code other than "NA"; with False only the
                ' join, company, document and TipoFiltro filters remain.
                Query.Where(New TField("B", "SubDoc_Tipo_Consecutivo_Cliente_FE"), OperadoresFiltros.Igual, New TValue(0)) 'Factura electronica sucursales
                Query.Where(New TField("B", "SubDoc_Tipo_Destino"), OperadoresFiltros.Igual, New TValue("CAJ"))
                Query.Where(New TField("B", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Diferente, New TValue("NA"))
            End If
            '----------------------------------------------------------------------------------------------------
            If Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Query.Where(New TField("A", "SubDoc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' The table is appended without clearing _Data and only when it has rows, so
                    ' after an empty result _Data keeps whatever it held before and _Eof is not
                    ' updated.
                    _Data.Tables.Add(Query.Data)
                End If
            Else
                Throw New System.Exception(Query.MSG_Error)
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _result = False
        End Try
        Return _result
    End Function


    ''' <summary>
    ''' Loads every sub-document of _Cols.Emp_Id and _Cols.Doc_Id into _Data and makes the first
    ''' returned row the current record; no order is requested, so which row that is depends on the
    ''' database.
    ''' </summary>
    Public Function ConsultaPorTipo() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            '--------------------------------------
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Doc_Id"))
            Query.Selected(New TField("A", "SubDoc_Id"))
            Query.Selected(New TField("A", "SubDoc_Nombre"))
            Query.Selected(New TField("A", "SubDoc_Comportamiento"))
            Query.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            Query.Selected(New TField("A", "SubDoc_Id_Referencia"))
            Query.Selected(New TField("A", "SubDoc_Control_Resolucion"))
            Query.Selected(New TField("A", "SubDoc_EsAnulacion"))
            Query.Selected(New TField("A", "SubDoc_DevuelveFP"))
            Query.Selected(New TField("A", "Consecutivo"))
            Query.Selected(New TField("A", "SubDoc_Solicita_Identificacion_PV"))
            Query.Selected(New TField("A", "SubDoc_Solicita_Identificacion_Monto"))

            Query.Selected(New TField("A", "SubDoc_EsFacturaElectronica"))

            Query.From(New TFrom("SubDocumento", "A"))
            '--------------------------------------
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Doc_Id))
            '--------------------------------------
            If Query.Open Then
                _Eof = Not (Query.RowCount > 0)
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                ' _Cols is initialized first and refilled by Record_Load only when rows exist, so
                ' True means _Cols holds a row, while False after a successful open means none
                ' exists, with _Eof True and _MsgError empty.
                If Query.RowCount > 0 Then
                    Call Record_Load()
                    Query = Nothing
                    Return True
                End If
                Query = Nothing
                Return False
            Else
                Call Save_Msg(Me, Query.MSG_Error, "ConsultaPorTipo")
                _MsgError = Query.MSG_Error
                Query = Nothing
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Report listing of every sub-document of pEmpresa paired with a general parameter whose value
    ''' is returned as Tipo_Nombre.
    ''' </summary>
    Public Function ConsultaParaReporte(pEmpresa As Integer) As Boolean
        Try
            Dim Join As New TJoin(TTipoJoin.Inner, "Parametro_Generales", "B", True)
            ' Doc_Id is compared with the 13th character of B.Parametro_Nombre (SUBSTRING is
            ' 1-based, length 1); "Factura_Tipo" has 12 characters, so for names starting with it
            ' the next character is used, e.g. a trailing 3 pairs with Doc_Id 3, and only
            ' one-digit Doc_Id values can match.
            Join.Where(New TField("a", "Doc_Id"), OperadoresFiltros.Igual, New TField("", "SUBSTRING( B.Parametro_Nombre,13,1)"))
            'M2\10=Facturad Electronica
            'Modulo=2, Numero Parametro=10

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Doc_Id")) 'Doc_Id
            Query.Selected(New TField("A", "SubDoc_Id", "Id"))
            Query.Selected(New TField("A", "SubDoc_Nombre", "Nombre"))
            Query.Selected(New TField("B", "Parametro_Valor", "Tipo_Nombre"))
            '--------------------------------------
            Query.From(New TFrom("SubDocumento", "A", True))
            Query.From(Join)
            '--------------------------------------
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            ' The pattern operand is passed as a TField rather than a TValue, the same way the
            ' join above passes its SUBSTRING expression.
            Query.Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.Parecido, New TField("Factura_Tipo"))
            '--------------------------------------
            If Query.Open Then
                _Eof = Not (Query.RowCount > 0)
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
            Else
                Throw New System.Exception(Query.MSG_Error)
            End If
            ' Returns True after any successful open, including zero rows; _Eof marks the empty
            ' case.
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ConsultaParaReporte")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one sub-document by the three keys in _Cols together with its consecutive type and
    ''' copies the row into _Cols without touching _Data or _Eof; here B is SubDocumento and A is
    ''' the type table, the reverse of the aliases in List_PV and Lista.
    ''' </summary>
    Public Function GetSubDocumento() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            '--------------------------------------
            Query.Selected(New TField("B", "SubDoc_id"))
            Query.Selected(New TField("B", "SubDoc_Nombre"))
            Query.Selected(New TField("B", "SubDoc_Tipo_Consecutivo"))
            Query.Selected(New TField("B", "SubDoc_Control_Resolucion"))
            Query.Selected(New TField("B", "SubDoc_Id_Referencia"))
            Query.Selected(New TField("A", "SubDoc_Tipo_Consecutivo_Cliente_FE"))  'Facturador electronico
            Query.Selected(New TField("A", "SubDoc_Codigo_Interfaz")) 'Facturador electronico

            Query.Selected(New TField("B", "SubDoc_Comportamiento"))
            Query.Selected(New TField("B", "SubDoc_EsAnulacion"))
            Query.Selected(New TField("B", "SubDoc_DevuelveFP"))
            Query.Selected(New TField("B", "Consecutivo"))
            Query.Selected(New TField("B", "SubDoc_Solicita_Identificacion_PV"))
            Query.Selected(New TField("B", "SubDoc_Solicita_Identificacion_Monto"))

            '-------------------------------------------
            Query.From(New TFrom("Subdocumento", "B", True))
            Query.From(New TFrom("Subdocumento_Tipo_Consecutivo", "A", True))

            Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("B", "Doc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Doc_Id))
            Query.Where(New TField("B", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubDoc_Id))
            '--------------------------------------
            Query.Where(New TField("B", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Igual, New TField("A", "SubDoc_Tipo_Consecutivo"))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    ' Only row 0 is used; Emp_Id and Doc_Id are not reassigned, so they keep the
                    ' caller's values.
                    Dim Row As DataRow = Query.Data.Rows(0)
                    _Cols.SubDoc_Id = Row("SubDoc_id")
                    _Cols.Nombre = Row("SubDoc_Nombre")
                    _Cols.TipoConsecutivo = Row("SubDoc_Tipo_Consecutivo")
                    _Cols.Control_Resolucion = Row("SubDoc_Control_Resolucion")
                    _Cols.Id_Referencia = Row("SubDoc_Id_Referencia")

                    ' SubDoc_EsFacturaElectronica is filled from the type table's
                    ' SubDoc_Tipo_Consecutivo_Cliente_FE, not from SubDocumento's own
                    ' SubDoc_EsFacturaElectronica column that Record_Load reads, so the two
                    ' loaders can give different values for the same key.
                    _Cols.SubDoc_EsFacturaElectronica = Row("SubDoc_Tipo_Consecutivo_Cliente_FE")
                    ' Comportamiento, the flags and the amount are converted explicitly with CInt,
                    ' CBool, CLng and CDbl; a NULL in any of them raises an exception and the
                    ' method returns False with _Cols partly filled.
                    _Cols.Comportamiento = CType(CInt(Row("SubDoc_Comportamiento")), TRegSubDocumento.tipoComportamiento)
                    _Cols.EsAnulacion = CBool(Row("SubDoc_EsAnulacion"))
                    _Cols.DevuelveFP = CBool(Row("SubDoc_DevuelveFP"))
                    _Cols.Consecutivo = CLng(Row("Consecutivo"))
                    _Cols.Solicita_Identificacion = CBool(Row("SubDoc_Solicita_Identificacion_PV"))
                    _Cols.Solicita_Identificacion_Monto = CDbl(Row("SubDoc_Solicita_Identificacion_Monto"))

                    Query = Nothing
                    Return True
                End If
            Else
                Throw New System.Exception(Query.MSG_Error)
            End If
            ' Reached when the query opened but found no row; False then comes with _MsgError left
            ' from any earlier call and _Cols unchanged.
            Return False
        Catch ex As Exception

            Call Save_Msg(Me, ex.Message, "GetSubDocumento")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends the consecutive types, except code "CO", to _Data as Id and Nombre without clearing
    ''' earlier tables or touching _Eof and _Cols; with zero rows nothing is added and the result is
    ''' still True.
    ''' </summary>
    Public Function GetSubDocumento_Tipo_Consecutivo() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            '--------------------------------------
            Query.Selected(New TField("A", "SubDoc_Tipo_Consecutivo", "Id"))
            Query.Selected(New TField("A", "SubDoc_Tipo_Nombre", "Nombre"))
            '--------------------------------------
            Query.From(New TFrom("Subdocumento_Tipo_Consecutivo", "A", True))
            '--------------------------------------
            Query.Where(New TField("A", "SubDoc_Tipo_Consecutivo"), OperadoresFiltros.Diferente, New TValue("CO"))
            '--------------------------------------
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Data.Tables.Add(Query.Data)
                End If
            Else
                Throw New System.Exception(Query.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Precondition: _Data.Tables(0) has at least one row with every column ListKey and
    ''' ConsultaPorTipo select; both call this only after Clear and a RowCount check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim Row As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Doc_Id = Row("Doc_Id")
        _Cols.SubDoc_Id = Row("SubDoc_Id")
        _Cols.Nombre = Row("SubDoc_Nombre")
        ' The stored integer is cast to the tipoComportamiento enum; a NULL in Comportamiento,
        ' Solicita_Identificacion_PV or Solicita_Identificacion_Monto makes CInt, CBool or CDbl
        ' throw, which the calling method's Catch reports as False.
        _Cols.Comportamiento = CType(CInt(Row("SubDoc_Comportamiento")), TRegSubDocumento.tipoComportamiento)
        _Cols.TipoConsecutivo = Row("SubDoc_Tipo_Consecutivo")
        _Cols.Id_Referencia = Row("SubDoc_Id_Referencia")
        _Cols.Control_Resolucion = Row("SubDoc_Control_Resolucion")
        _Cols.EsAnulacion = Row("SubDoc_EsAnulacion")
        _Cols.DevuelveFP = Row("SubDoc_DevuelveFP")
        _Cols.Consecutivo = Row("Consecutivo")
        _Cols.Solicita_Identificacion = CBool(Row("SubDoc_Solicita_Identificacion_PV"))
        _Cols.Solicita_Identificacion_Monto = CDbl(Row("SubDoc_Solicita_Identificacion_Monto"))
        _Cols.SubDoc_EsFacturaElectronica = Row("SubDoc_EsFacturaElectronica")
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Next SubDoc_Id is the highest id within the same Emp_Id and Doc_Id plus one, so numbering is
    ''' per document: ids 1, 2 and 5 give 6, and a document with no sub-documents gives 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TMax(New TField("A", "SubDoc_Id"), "Maximo"))
        Query.From(New TFrom("SubDocumento", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Query.Where(New TField("A", "Doc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Doc_Id))
        If Query.Open Then
            ' MAX over zero matching rows still returns one row holding NULL, which is why Rows(0)
            ' can be read without a row-count check and the NULL case maps to 1.
            If IsDBNull(Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' A failed query raises an error carrying the query message.
            Throw New System.Exception(Query.MSG_Error)
        End If
    End Function
End Class
