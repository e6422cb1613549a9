''' <summary>
''' Maintains delivery zones in Exp_Zona_Entrega, each identified by company (Emp_id) and zone id
''' and carrying a name and a dispatching branch. Col holds the single record: callers set both keys
''' before ListKey, Modify or Remove, and fill Emp_id, Nombre and Suc_id_Despacho before Insert,
''' which works out the zone id itself. ListKey and List both replace _Data with their query result,
''' but only ListKey copies a row back into Col, while List leaves its rows in the data table and
''' Col reset. Each failure returns False and leaves the reason in _MsgError without logging it.
''' </summary>
Public Class TZona_Entrega
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' Implementación de la APi
    ''' </summary>
    Private _Cols As WELVAVEX.AccesoTablas.TRegZona_Entrega = New WELVAVEX.AccesoTablas.TRegZona_Entrega

    ''' <summary>
    ''' Idioma Español (VENEZUELA)
    ''' 2 */ Cuando se crea una instancia de la clase se debe derivar el objeto Acceso_Generico 
    ''' </summary>
    ''' <param name="pConexion">Conexion</param>
    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        ' The connection goes to the inherited TManagerTable, whose _Transaccion.Conexion every
        ' statement here uses.
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    '''  Es la Columna a trabajar, la misma debe ser contralada por los argumentos de llamadas para que solo traiga un REGISTRO
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegZona_Entrega
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegZona_Entrega)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try
            Dim pInsert As New AccesoDatos.TInsert(_Transaccion.Conexion)
            pInsert.Table = "Exp_Zona_Entrega"
            pInsert.Into("Emp_id", New AccesoDatos.TValue(_Cols.Emp_id))
            ' The next id is read while the insert is being built, using Col.Emp_id; if that query
            ' fails, its exception lands in the Catch below and Insert returns False. The new id
            ' is not written back to Col.Zona_id, so after Insert Col keeps whatever Zona_id it
            ' held before.
            pInsert.Into("Zona_id", New AccesoDatos.TValue(GetNext_Identity()))
            ' Col exposes the name as Nombre, while the table column is Zona_Nombre.
            pInsert.Into("Zona_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            pInsert.Into("Suc_id_Despacho", New AccesoDatos.TValue(_Cols.Suc_id_Despacho))
            If pInsert.Execute() Then
                Return True
            Else
                _MsgError = pInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Modify() As Boolean
        Try
            ' Only the name and dispatching branch change; Emp_id and Zona_id are passed only as
            ' filters, so this method cannot move a zone to another company or renumber it.
            Dim pModify As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            pModify.Table = "Exp_Zona_Entrega"
            pModify.SetValue("Zona_Nombre", New AccesoDatos.TValue(_Cols.Nombre))
            pModify.SetValue("Suc_id_Despacho", New AccesoDatos.TValue(_Cols.Suc_id_Despacho))

            pModify.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pModify.Where(New AccesoDatos.TField("Zona_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Zona_id))
            If pModify.Execute() Then
                Return True
            Else
                _MsgError = pModify.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Try
            ' Remove uses the same two key filters as Modify, so Col needs only Emp_id and Zona_id
            ' set.
            Dim pDelete As New AccesoDatos.TDelete(_Transaccion.Conexion)
            pDelete.Table = "Exp_Zona_Entrega"
            pDelete.Where(New AccesoDatos.TField("Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pDelete.Where(New AccesoDatos.TField("Zona_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Zona_id))
            If pDelete.Execute() Then
                Return True
            Else
                _MsgError = pDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            ' ListKey fetches the four stored columns for Col's company and zone.
            Dim pQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            pQuery.Selected(New AccesoDatos.TField("A", "Emp_id"))
            pQuery.Selected(New AccesoDatos.TField("A", "Zona_id"))
            pQuery.Selected(New AccesoDatos.TField("A", "Zona_Nombre"))
            pQuery.Selected(New AccesoDatos.TField("A", "Suc_id_Despacho"))
            pQuery.From(New AccesoDatos.TFrom("Exp_Zona_Entrega", "A", True))
            pQuery.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
            pQuery.Where(New AccesoDatos.TField("A", "Zona_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Zona_id))

            If pQuery.Open() Then
                ' When no row matches, _Eof is set and Col is reset, which clears the keys the
                ' caller supplied; on a query failure Col keeps them.
                If pQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(pQuery.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                _MsgError = pQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim pQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' The columns are aliased as ID and Nombre, so code reading _Data after List sees
            ' those names and not the table's.
            pQuery.Selected(New AccesoDatos.TField("A", "Zona_id", "ID"))
            pQuery.Selected(New AccesoDatos.TField("A", "Zona_Nombre", "Nombre"))
            pQuery.From(New AccesoDatos.TFrom("Exp_Zona_Entrega", "A", True))
            ' The company filter is always applied. TipoFiltro then adds an exact match on the
            ' zone id for Codigo, or a Parecido match on the name for Nombre; any other value
            ' lists every zone of the company.
            pQuery.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Codigo Then
                pQuery.Where(New AccesoDatos.TField("A", "Zona_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = WELVAVEX.AccesoTablas.TParam.Nombre Then
                pQuery.Where(New AccesoDatos.TField("A", "Zona_Nombre"), AccesoDatos.OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If
            pQuery.OrdenBy(New AccesoDatos.TField("A", "Zona_Nombre"), AccesoDatos.TipoOrden.Ascendente)

            If pQuery.Open() Then
                ' An empty result still returns True; callers tell "no zones" apart from a failure
                ' through _Eof, not through the return value.
                _Eof = pQuery.RowCount <= 0
                Clear()
                _Data.Tables.Add(pQuery.Data)
                _MsgError = ""
                ' Col is reset rather than loaded, because List returns a set of rows, not a
                ' single record.
                _Cols.Initialize()
                Return True
            Else
                _MsgError = pQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Para poder recibir un solo registro
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' This needs a non-empty first table; ListKey calls it only after RowCount > 0.
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Zona_id = .Item("Zona_id")
            ' A null name becomes an empty string; the other three columns are copied as they
            ' come.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Zona_Nombre")), .Item("Zona_Nombre"), "")
            _Cols.Suc_id_Despacho = .Item("Suc_id_Despacho")
        End With
    End Sub

    ''' <summary>
    ''' Returns the company's highest Zona_id plus one, so gaps are not reused. For example,
    ''' zones 1, 2 and 5 give 6. A company with no zones gets 1 because MAX is NULL. The method
    ''' throws with the query's error when the query fails to open.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim pQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)
        pQuery.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Zona_id"), "Maximo"))
        pQuery.From(New AccesoDatos.TFrom("Exp_Zona_Entrega", "A", True))
        pQuery.Where(New AccesoDatos.TField("A", "Emp_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_id))
        If pQuery.Open Then
            If IsDBNull(pQuery.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return pQuery.Data.Rows(0).Item("Maximo") + 1
            End If

        Else
            ' No Try surrounds this method, so the exception reaches the caller; Insert catches it
            ' and returns False with this message in _MsgError.
            Throw New Exception(pQuery.MSG_Error)
        End If

    End Function

 
End Class
