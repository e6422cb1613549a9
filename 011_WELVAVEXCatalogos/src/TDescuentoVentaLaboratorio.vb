' Maps rules in the Laboratorio_Descuento_Venta table to and from a TRegLaboratorioDescuentoVenta
' record. Each method builds a statement from the TInsert, TUpdate, TDelete or TQuery builders on
' the base class's transaction connection, then runs it. Writes and single-key reads take their
' values from the shared _Cols record and put results back into it. List queries either keep a
' DataTable in the base class's _Data or return lists of new records. On failure every method logs
' through Save_Msg and leaves the text in _MsgError for the caller to read after a False or
' Nothing result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

''' <summary>
''' Builds on TManagerTable, whose _Transaccion, _Data, _Eof, _MsgError and Clear members are used
''' throughout; the overridden Insert, Modify, Remove, ListKey, List and Record_Load fill its CRUD
''' contract for this one table.
''' </summary>
Public Class TDescuentoVentaLaboratorio
    Inherits TManagerTable

    ''' <summary>
    ''' The current record: Insert, Modify, Remove, ListKey and ListKey_Cliente read their key or
    ''' column values from it, and ListKey, Record_Load and ListKey_Cliente write the loaded row
    ''' back into it.
    ''' </summary>
    Private _Cols As TRegLaboratorioDescuentoVenta

    ''' <summary>
    ''' The connection goes to the base class; the record starts as a fresh, empty
    ''' TRegLaboratorioDescuentoVenta so the write methods have an object to read even before a
    ''' caller fills it.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegLaboratorioDescuentoVenta()
    End Sub

    ''' <summary>
    ''' Exposes the shared record by reference; assigning a new object replaces _Cols, so a caller
    ''' still holding the old instance will not see later loads or the Id set by Insert.
    ''' </summary>
    Public Property Col() As TRegLaboratorioDescuentoVenta
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegLaboratorioDescuentoVenta)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one rule from _Cols and, on success, writes the generated key back into _Cols.Id so a
    ''' following Modify or Remove can target the new row; returns False with _MsgError set if the
    ''' statement fails.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try
            Dim _sql As New TInsert(_Transaccion.Conexion)
            With _sql

                ' Every column except the key is written, including Emp_Id, which Modify leaves
                ' unchanged after creation.
                .Table = "Laboratorio_Descuento_Venta"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Laboratorio_Nombre", New TValue(_Cols.Nombre))
                .Into("Laboratorio_Monto", New TValue(_Cols.Monto))
                .Into("Laboratorio_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
                .Into("Laboratorio_Fecha_Final", New TValue(_Cols.Fecha_Final))
                .Into("Laboratorio_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
                .Into("Laboratorio_Hora_Final", New TValue(_Cols.Hora_Final))
                .Into("Laboratorio_Dia1", New TValue(_Cols.Dia1))
                .Into("Laboratorio_Dia2", New TValue(_Cols.Dia2))
                .Into("Laboratorio_Dia3", New TValue(_Cols.Dia3))
                .Into("Laboratorio_Dia4", New TValue(_Cols.Dia4))
                .Into("Laboratorio_Dia5", New TValue(_Cols.Dia5))
                .Into("Laboratorio_Dia6", New TValue(_Cols.Dia6))
                .Into("Laboratorio_Dia7", New TValue(_Cols.Dia7))
                .Into("Casa_Id", New TValue(_Cols.CasaId))
                .Into("Laboratorio_Activo", New TValue(_Cols.Activo))
                .Into("Laboratorio_AcumulaMonedero", New TValue(_Cols.AcumulaMonedero))
                .Into("Laboratorio_RequiereRequisitos", New TValue(_Cols.RequiereRequisitos))
                .Into("Laboratorio_Global", New TValue(_Cols.GlobalDescuento))
                ' The update stamp comes from the application machine's clock at the time of the
                ' call, not from any value in _Cols.
                .Into("Laboratorio_Fec_Actualizacion", New TValue(Now))
                ' The identity is read only after a successful insert, and on the same connection,
                ' so it refers to the row just added.
                If .Execute Then
                    Dim _sqlId As New TQuery(_Transaccion.Conexion)
                    ' The key column is not written above, so the database generates it.
                    ' @@IDENTITY returns the last identity value this connection generated,
                    ' and that value becomes the new rule's Id.
                    _sqlId.Selected(New TField("@@IDENTITY"))
                    ' If the identity query does not open, Insert still returns True and _Cols.Id
                    ' keeps whatever value it held before.
                    If _sqlId.Open() Then _Cols.Id = _sqlId.Data.Rows(0).Item(0)
                    Return True
                Else
                    ' The builder's own error text is both logged, tagged with the method name,
                    ' and stored for the caller.
                    Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            ' Any exception from building or running the statement ends up here, so Insert reports
            ' failure through its return value rather than throwing.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the row whose key equals _Cols.Id with the current field values, so _Cols must
    ''' hold a loaded or inserted Id before this is called; returns False with _MsgError set on
    ''' failure.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try
            Dim _sql As New TUpdate(_Transaccion.Conexion)
            With _sql
                .Table = "Laboratorio_Descuento_Venta"

                ' Emp_Id and the key are not in the SET list, so a rule keeps the company it was
                ' created under.
                .SetValue("Laboratorio_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Laboratorio_Monto", New TValue(_Cols.Monto))
                .SetValue("Laboratorio_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
                .SetValue("Laboratorio_Fecha_Final", New TValue(_Cols.Fecha_Final))
                .SetValue("Laboratorio_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
                .SetValue("Laboratorio_Hora_Final", New TValue(_Cols.Hora_Final))
                .SetValue("Laboratorio_Dia1", New TValue(_Cols.Dia1))
                .SetValue("Laboratorio_Dia2", New TValue(_Cols.Dia2))
                .SetValue("Laboratorio_Dia3", New TValue(_Cols.Dia3))
                .SetValue("Laboratorio_Dia4", New TValue(_Cols.Dia4))
                .SetValue("Laboratorio_Dia5", New TValue(_Cols.Dia5))
                .SetValue("Laboratorio_Dia6", New TValue(_Cols.Dia6))
                .SetValue("Laboratorio_Dia7", New TValue(_Cols.Dia7))
                .SetValue("Casa_Id", New TValue(_Cols.CasaId))
                .SetValue("Laboratorio_Activo", New TValue(_Cols.Activo))
                .SetValue("Laboratorio_AcumulaMonedero", New TValue(_Cols.AcumulaMonedero))
                .SetValue("Laboratorio_RequiereRequisitos", New TValue(_Cols.RequiereRequisitos))
                .SetValue("Laboratorio_Global", New TValue(_Cols.GlobalDescuento))
                ' Each successful Modify refreshes the update stamp with the current local time.
                .SetValue("Laboratorio_Fec_Actualizacion", New TValue(Now))

                ' The only filter is the key; if _Cols.Id matches no row, nothing changes.
                .Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TValue(_Cols.Id))


                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Modify")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the rule identified by _Cols.Id within the company in _Cols.Emp_Id; both must be
    ''' set, since a row matches only when both conditions hold.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _sql As New TDelete(_Transaccion.Conexion)
            With _sql
                .Table = "Laboratorio_Descuento_Venta"
                ' Adding two Where clauses here requires both values to match.
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TValue(_Cols.Id))
                If .Execute Then
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one rule by _Cols.Id into _Data and then into _Cols through Record_Load; returns False
    ''' with _Eof set and an empty record when no row matches.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)
            With _sql

                ' The column list matches what Record_Load reads, including Emp_Id and the update
                ' stamp, which the list queries leave out.
                .Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Laboratorio_Nombre"))
                .Selected(New TField("A", "Laboratorio_Monto"))
                .Selected(New TField("A", "Laboratorio_Fecha_Inicio"))
                .Selected(New TField("A", "Laboratorio_Fecha_Final"))
                .Selected(New TField("A", "Laboratorio_Hora_Inicio"))
                .Selected(New TField("A", "Laboratorio_Hora_Final"))
                .Selected(New TField("A", "Laboratorio_Dia1"))
                .Selected(New TField("A", "Laboratorio_Dia2"))
                .Selected(New TField("A", "Laboratorio_Dia3"))
                .Selected(New TField("A", "Laboratorio_Dia4"))
                .Selected(New TField("A", "Laboratorio_Dia5"))
                .Selected(New TField("A", "Laboratorio_Dia6"))
                .Selected(New TField("A", "Laboratorio_Dia7"))
                .Selected(New TField("A", "Casa_Id"))
                .Selected(New TField("A", "Laboratorio_Activo"))
                .Selected(New TField("A", "Laboratorio_AcumulaMonedero"))
                .Selected(New TField("A", "Laboratorio_RequiereRequisitos"))
                .Selected(New TField("A", "Laboratorio_Global"))
                .Selected(New TField("A", "Laboratorio_Fec_Actualizacion"))
                .From(New TFrom("Laboratorio_Descuento_Venta", "A", True))
                ' Only the key is used, so the caller must set _Cols.Id first, typically from a
                ' row chosen out of List.
                .Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TValue(_Cols.Id))

                If .Open() Then
                    ' Opening with zero rows counts as a successful query but a failed load; that
                    ' case is reported as "No hay datos" and the record is reset rather than left
                    ' holding the previous rule.
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Record_Load reads _Data.Tables(0).Rows(0), so Clear runs before the new
                        ' table is added.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _Data with the company's rules for a grid or lookup, narrowed by Param.TipoFiltro,
    ''' ordered by name; it returns True even when no rows match and signals that case only through
    ''' _Eof.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)
            With _sql

                ' The key is aliased to Id, so consumers of this table read the key as "Id" rather
                ' than by its column name.
                .Selected(New TField("A", "Laboratorio_Descuento_Venta_Id", "Id"))
                .Selected(New TField("A", "Laboratorio_Nombre", "Laboratorio_Nombre"))
                .Selected(New TField("A", "Laboratorio_Monto", "Laboratorio_Monto"))
                .Selected(New TField("A", "Laboratorio_Fecha_Inicio", "Laboratorio_Fecha_Inicio"))
                .Selected(New TField("A", "Laboratorio_Fecha_Final", "Laboratorio_Fecha_Final"))
                .Selected(New TField("A", "Laboratorio_Hora_Inicio", "Laboratorio_Hora_Inicio"))
                .Selected(New TField("A", "Laboratorio_Hora_Final", "Laboratorio_Hora_Final"))
                .Selected(New TField("A", "Laboratorio_Dia1", "Laboratorio_Dia1"))
                .Selected(New TField("A", "Laboratorio_Dia2", "Laboratorio_Dia2"))
                .Selected(New TField("A", "Laboratorio_Dia3", "Laboratorio_Dia3"))
                .Selected(New TField("A", "Laboratorio_Dia4", "Laboratorio_Dia4"))
                .Selected(New TField("A", "Laboratorio_Dia5", "Laboratorio_Dia5"))
                .Selected(New TField("A", "Laboratorio_Dia6", "Laboratorio_Dia6"))
                .Selected(New TField("A", "Laboratorio_Dia7", "Laboratorio_Dia7"))
                .Selected(New TField("A", "Casa_Id", "Casa_Id"))
                .Selected(New TField("A", "Laboratorio_Activo", "Laboratorio_Activo"))
                .Selected(New TField("A", "Laboratorio_AcumulaMonedero", "Laboratorio_AcumulaMonedero"))
                .Selected(New TField("A", "Laboratorio_RequiereRequisitos", "Laboratorio_RequiereRequisitos"))
                .Selected(New TField("A", "Laboratorio_Global", "Laboratorio_Global"))
                .From(New TFrom("Laboratorio_Descuento_Venta", "A", True))
                ' The company filter always applies; the TipoFiltro branches below only add
                ' conditions on top of it.
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
                ' Nombre uses the Parecido operator on the name, Id requires an exact key, and
                ' Activo keeps only active rules; any other TipoFiltro value returns every rule of
                ' the company.
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Laboratorio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Activo Then
                    .Where(New TField("A", "Laboratorio_Activo"), OperadoresFiltros.igual, New TValue(True))
                End If
                .OrdenBy(New TField("A", "Laboratorio_Nombre"))
                If .Open() Then
                    ' Zero rows sets _Eof to True, one or more sets it to False; the table is
                    ' stored either way.
                    _Eof = If(.RowCount <= 0, True, False)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    ' Record_Load is not run here, and this query omits Emp_Id and the update
                    ' stamp that it reads, so the record is reset instead of reflecting any listed
                    ' row.
                    _Cols.Initialize()
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same kind of filtered query as List but converts each row into a new record and
    ''' returns them as a list, leaving _Data and _Cols untouched; an empty list means no matches
    ''' and Nothing means an error.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegLaboratorioDescuentoVenta)
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)
            Dim Results As New List(Of TRegLaboratorioDescuentoVenta)

            With _sql
                .Selected(New TField("A", "Laboratorio_Descuento_Venta_Id", "Id"))
                .Selected(New TField("A", "Laboratorio_Nombre", "Laboratorio_Nombre"))
                .Selected(New TField("A", "Laboratorio_Monto", "Laboratorio_Monto"))
                .Selected(New TField("A", "Laboratorio_Fecha_Inicio", "Laboratorio_Fecha_Inicio"))
                .Selected(New TField("A", "Laboratorio_Fecha_Final", "Laboratorio_Fecha_Final"))
                .Selected(New TField("A", "Laboratorio_Hora_Inicio", "Laboratorio_Hora_Inicio"))
                .Selected(New TField("A", "Laboratorio_Hora_Final", "Laboratorio_Hora_Final"))
                .Selected(New TField("A", "Laboratorio_Dia1", "Laboratorio_Dia1"))
                .Selected(New TField("A", "Laboratorio_Dia2", "Laboratorio_Dia2"))
                .Selected(New TField("A", "Laboratorio_Dia3", "Laboratorio_Dia3"))
                .Selected(New TField("A", "Laboratorio_Dia4", "Laboratorio_Dia4"))
                .Selected(New TField("A", "Laboratorio_Dia5", "Laboratorio_Dia5"))
                .Selected(New TField("A", "Laboratorio_Dia6", "Laboratorio_Dia6"))
                .Selected(New TField("A", "Laboratorio_Dia7", "Laboratorio_Dia7"))
                .Selected(New TField("A", "Casa_Id", "Casa_Id"))
                .Selected(New TField("A", "Laboratorio_Activo", "Laboratorio_Activo"))
                .Selected(New TField("A", "Laboratorio_AcumulaMonedero", "Laboratorio_AcumulaMonedero"))
                .Selected(New TField("A", "Laboratorio_RequiereRequisitos", "Laboratorio_RequiereRequisitos"))
                .Selected(New TField("A", "Laboratorio_Global", "Laboratorio_Global"))
                .From(New TFrom("Laboratorio_Descuento_Venta", "A", True))
                ' Emp_Id is not selected, so records built below keep the default Emp_Id of a new
                ' TRegLaboratorioDescuentoVenta.
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))

                ' Beyond the filters List supports, this method also handles ProductoId; any
                ' unlisted TipoFiltro returns all rules of the company.
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Laboratorio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.ProductoId Then
                    ' The key is converted to text and joined to the name, so one Parecido search
                    ' on Param.Nombre can match either; for a key of 12 and a name of ABC, the
                    ' searched text is 12ABC. Only active rules pass.
                    .Where(New TField("convert(varchar,A.Laboratorio_Descuento_Venta_Id) + A.Laboratorio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                    .Where(New TField("A", "Laboratorio_Activo"), OperadoresFiltros.igual, New TValue(True))
                ElseIf Param.TipoFiltro = TParam.Activo Then
                    .Where(New TField("A", "Laboratorio_Activo"), OperadoresFiltros.igual, New TValue(True))
                End If
                .OrdenBy(New TField("A", "Laboratorio_Nombre"))
                If .Open() Then
                    ' Each row is read through late binding on the column aliases, and each value
                    ' is converted directly, with no null checks like those in Record_Load; a null
                    ' value that a field cannot take makes the conversion throw, and the Catch
                    ' turns that into a Nothing result.
                    Results = .Data.Rows.Cast(Of Object).Select(Function(A)
                                                                    Dim Resultado As New TRegLaboratorioDescuentoVenta
                                                                    Resultado.Id = A("Id")
                                                                    Resultado.Nombre = A("Laboratorio_Nombre")
                                                                    Resultado.Monto = A("Laboratorio_Monto")
                                                                    Resultado.Fecha_Inicio = A("Laboratorio_Fecha_Inicio")
                                                                    Resultado.Fecha_Final = A("Laboratorio_Fecha_Final")
                                                                    Resultado.Hora_Inicio = A("Laboratorio_Hora_Inicio")
                                                                    Resultado.Hora_Final = A("Laboratorio_Hora_Final")
                                                                    Resultado.Dia1 = A("Laboratorio_Dia1")
                                                                    Resultado.Dia2 = A("Laboratorio_Dia2")
                                                                    Resultado.Dia3 = A("Laboratorio_Dia3")
                                                                    Resultado.Dia4 = A("Laboratorio_Dia4")
                                                                    Resultado.Dia5 = A("Laboratorio_Dia5")
                                                                    Resultado.Dia6 = A("Laboratorio_Dia6")
                                                                    Resultado.Dia7 = A("Laboratorio_Dia7")
                                                                    Resultado.CasaId = A("Casa_Id")
                                                                    Resultado.Activo = A("Laboratorio_Activo")
                                                                    Resultado.AcumulaMonedero = A("Laboratorio_AcumulaMonedero")
                                                                    Resultado.RequiereRequisitos = A("Laboratorio_RequiereRequisitos")
                                                                    Resultado.GlobalDescuento = A("Laboratorio_Global")
                                                                    Return Resultado
                                                                End Function).ToList()
                Else
                    ' A failed open is turned into an exception so the single Catch below logs it
                    ' and returns Nothing.
                    Throw New Exception(_sql.MSG_Error)
                End If
            End With
            ' When the query opens with no rows, Results is still the empty list produced by
            ' ToList, not Nothing.
            Return Results
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like Lista but returns only rules whose Casa_Id matches a Casa row of the same
    ''' company, and replaces each rule's name with a combination of the rule name and the Casa
    ''' name.
    ''' </summary>
    Public Function Lista_DescConCasa(ByVal Param As ParamFilter) As List(Of TRegLaboratorioDescuentoVenta)
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)
            Dim Results As New List(Of TRegLaboratorioDescuentoVenta)

            With _sql
                .Selected(New TField("A", "Laboratorio_Descuento_Venta_Id", "Id"))
                ' The concatenation of A.Laboratorio_Nombre and B.Casa_Nombre, with "-" as the
                ' separator argument, is aliased as Laboratorio_Nombre, so the mapping below
                ' stores that combined text in Nombre.
                .Selected(New TConcat("A", "Laboratorio_Nombre", "B", "Casa_Nombre", "Laboratorio_Nombre", "-"))
                .Selected(New TField("A", "Laboratorio_Monto"))
                .Selected(New TField("A", "Laboratorio_Fecha_Inicio"))
                .Selected(New TField("A", "Laboratorio_Fecha_Final"))
                .Selected(New TField("A", "Laboratorio_Hora_Inicio"))
                .Selected(New TField("A", "Laboratorio_Hora_Final"))
                .Selected(New TField("A", "Laboratorio_Dia1"))
                .Selected(New TField("A", "Laboratorio_Dia2"))
                .Selected(New TField("A", "Laboratorio_Dia3"))
                .Selected(New TField("A", "Laboratorio_Dia4"))
                .Selected(New TField("A", "Laboratorio_Dia5"))
                .Selected(New TField("A", "Laboratorio_Dia6"))
                .Selected(New TField("A", "Laboratorio_Dia7"))
                .Selected(New TField("A", "Casa_Id"))
                .Selected(New TField("A", "Laboratorio_Activo"))
                .Selected(New TField("A", "Laboratorio_AcumulaMonedero"))
                .Selected(New TField("A", "Laboratorio_RequiereRequisitos"))
                .Selected(New TField("A", "Laboratorio_Global"))
                .From(New TFrom("Laboratorio_Descuento_Venta", "A", True))
                ' The second From entry adds the Casa table; its Where conditions below pair it
                ' with each rule.
                .From(New TFrom("Casa", "B", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))
                ' Matching Casa rows on both Emp_Id and Casa_Id keeps one company's Casa from
                ' pairing with another company's rule that reuses the same Casa_Id.
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Casa_Id"), OperadoresFiltros.igual, New TField("A", "Casa_Id"))
                ' This method has no ProductoId branch; that value, like any other unlisted one,
                ' leaves only the company and Casa conditions.
                If Param.TipoFiltro = TParam.Nombre Then
                    .Where(New TField("A", "Laboratorio_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                ElseIf Param.TipoFiltro = TParam.Id Then
                    .Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TValue(Param.Id))
                ElseIf Param.TipoFiltro = TParam.Activo Then
                    .Where(New TField("A", "Laboratorio_Activo"), OperadoresFiltros.igual, New TValue(True))
                End If
                .OrdenBy(New TField("A", "Laboratorio_Nombre"))
                If .Open() Then
                    Results = .Data.Rows.Cast(Of Object).Select(Function(A)
                                                                    Dim Resultado As New TRegLaboratorioDescuentoVenta
                                                                    Resultado.Id = A("Id")
                                                                    Resultado.Nombre = A("Laboratorio_Nombre")
                                                                    Resultado.Monto = A("Laboratorio_Monto")
                                                                    Resultado.Fecha_Inicio = A("Laboratorio_Fecha_Inicio")
                                                                    Resultado.Fecha_Final = A("Laboratorio_Fecha_Final")
                                                                    Resultado.Hora_Inicio = A("Laboratorio_Hora_Inicio")
                                                                    Resultado.Hora_Final = A("Laboratorio_Hora_Final")
                                                                    Resultado.Dia1 = A("Laboratorio_Dia1")
                                                                    Resultado.Dia2 = A("Laboratorio_Dia2")
                                                                    Resultado.Dia3 = A("Laboratorio_Dia3")
                                                                    Resultado.Dia4 = A("Laboratorio_Dia4")
                                                                    Resultado.Dia5 = A("Laboratorio_Dia5")
                                                                    Resultado.Dia6 = A("Laboratorio_Dia6")
                                                                    Resultado.Dia7 = A("Laboratorio_Dia7")
                                                                    Resultado.CasaId = A("Casa_Id")
                                                                    Resultado.Activo = A("Laboratorio_Activo")
                                                                    Resultado.AcumulaMonedero = A("Laboratorio_AcumulaMonedero")
                                                                    Resultado.RequiereRequisitos = A("Laboratorio_RequiereRequisitos")
                                                                    Resultado.GlobalDescuento = A("Laboratorio_Global")
                                                                    Return Resultado
                                                                End Function).ToList()
                Else
                    Throw New Exception(_sql.MSG_Error)
                End If
            End With
            Return Results
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads a rule by _Cols.Id together with a client linked through
    ''' Laboratorio_Descuento_Venta_Cadena, filling only Id, Cliente_Id and AcumulaMonedero in _Cols
    ''' rather than the full record.
    ''' </summary>
    Public Function ListKey_Cliente() As Boolean
        Try

            Dim _sql As New TQuery(_Transaccion.Conexion)
            With _sql

                ' A left join keeps the rule in the result even when it has no row in
                ' Laboratorio_Descuento_Venta_Cadena.
                Dim _Join1 As New TJoin(TTipoJoin.Left, "Laboratorio_Descuento_Venta_Cadena", "B", True)
                With _Join1
                    .Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TField("B", "Laboratorio_Descuento_Venta_Id"))
                End With

                .Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
                .Selected(New TField("A", "Laboratorio_Nombre"))
                .Selected(New TField("A", "Laboratorio_AcumulaMonedero"))
                .Selected(New TField("B", "Cliente_Id"))
                .From(New TFrom("Laboratorio_Descuento_Venta", "A", True))
                .From(_Join1)
                ' The caller must set _Cols.Id first; the rule key is the only filter.
                .Where(New TField("A", "Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.igual, New TValue(_Cols.Id))

                If .Open() Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        ' Only the first row is copied into _Cols; when a rule has several linked
                        ' rows, the rest stay available only in _Data.
                        _Cols.Id = .Data.Rows(0)("Laboratorio_Descuento_Venta_Id")
                        _Cols.Cliente_Id = .Data.Rows(0)("Cliente_Id")
                        _Cols.AcumulaMonedero = .Data.Rows(0)("Laboratorio_AcumulaMonedero")
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Cliente")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Always returns 0; Insert does not use it and takes the key from the database identity
    ''' instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols, so it must run only after a query that
    ''' selected every column read here; ListKey is the caller that does this.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        ' Resetting the record first means any field not assigned below keeps its initial value
        ' rather than a value from an earlier rule.
        With _Data.Tables(0).Rows(0)

            ' The key and company columns are read without a null check, while every other column
            ' falls back to a default when it is null.
            _Cols.Id = .Item("Laboratorio_Descuento_Venta_Id")
            _Cols.Emp_Id = .Item("Emp_Id")
            ' Null values become neutral defaults: an empty name, a zero amount or Casa_Id, and
            ' False for every flag and weekday.
            _Cols.Nombre = IIf(IsDBNull(.Item("Laboratorio_Nombre")) = False, .Item("Laboratorio_Nombre"), "")
            _Cols.Monto = IIf(IsDBNull(.Item("Laboratorio_Monto")) = False, .Item("Laboratorio_Monto"), 0)
            ' Null dates and times become 1900/01/01, so code reading _Cols can compare against
            ' that date to find values that were never set.
            _Cols.Fecha_Inicio = IIf(IsDBNull(.Item("Laboratorio_Fecha_Inicio")) = False, .Item("Laboratorio_Fecha_Inicio"), CDate("1900/01/01"))
            _Cols.Fecha_Final = IIf(IsDBNull(.Item("Laboratorio_Fecha_Final")) = False, .Item("Laboratorio_Fecha_Final"), CDate("1900/01/01"))
            _Cols.Hora_Inicio = IIf(IsDBNull(.Item("Laboratorio_Hora_Inicio")) = False, .Item("Laboratorio_Hora_Inicio"), CDate("1900/01/01"))
            _Cols.Hora_Final = IIf(IsDBNull(.Item("Laboratorio_Hora_Final")) = False, .Item("Laboratorio_Hora_Final"), CDate("1900/01/01"))
            _Cols.Dia1 = IIf(IsDBNull(.Item("Laboratorio_Dia1")) = False, .Item("Laboratorio_Dia1"), False)
            _Cols.Dia2 = IIf(IsDBNull(.Item("Laboratorio_Dia2")) = False, .Item("Laboratorio_Dia2"), False)
            _Cols.Dia3 = IIf(IsDBNull(.Item("Laboratorio_Dia3")) = False, .Item("Laboratorio_Dia3"), False)
            _Cols.Dia4 = IIf(IsDBNull(.Item("Laboratorio_Dia4")) = False, .Item("Laboratorio_Dia4"), False)
            _Cols.Dia5 = IIf(IsDBNull(.Item("Laboratorio_Dia5")) = False, .Item("Laboratorio_Dia5"), False)
            _Cols.Dia6 = IIf(IsDBNull(.Item("Laboratorio_Dia6")) = False, .Item("Laboratorio_Dia6"), False)
            _Cols.Dia7 = IIf(IsDBNull(.Item("Laboratorio_Dia7")) = False, .Item("Laboratorio_Dia7"), False)
            _Cols.CasaId = IIf(IsDBNull(.Item("Casa_Id")) = False, .Item("Casa_Id"), 0)
            _Cols.Activo = IIf(IsDBNull(.Item("Laboratorio_Activo")) = False, .Item("Laboratorio_Activo"), False)
            _Cols.AcumulaMonedero = IIf(IsDBNull(.Item("Laboratorio_AcumulaMonedero")) = False, .Item("Laboratorio_AcumulaMonedero"), False)
            _Cols.RequiereRequisitos = IIf(IsDBNull(.Item("Laboratorio_RequiereRequisitos")) = False, .Item("Laboratorio_RequiereRequisitos"), False)
            _Cols.GlobalDescuento = IIf(IsDBNull(.Item("Laboratorio_Global")) = False, .Item("Laboratorio_Global"), False)
            _Cols.Fec_Actualizacion = IIf(IsDBNull(.Item("Laboratorio_Fec_Actualizacion")) = False, .Item("Laboratorio_Fec_Actualizacion"), CDate("1900/01/01"))

        End With

    End Sub

End Class
